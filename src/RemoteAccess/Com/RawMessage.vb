' Carries one raw remote-access message as event arguments. Through IMessage it holds payload
' bytes, id, security stamp and data type, and it also holds the app key, connection id, received
' packet bytes, byte count and packet text. The two constructors fill different fields, so which
' properties hold data depends on which one built the object. All properties are plain get/set
' with no checks, and arrays are stored by reference as passed.
Namespace RemoteAccess.Com
Public Class RawMessage
    Inherits EventArgs
    Implements IMessage

#Region "Fields"

    Private m_payload As Byte()

#End Region 'Fields

#Region "Properties"

    Public Property Payload() As Byte() Implements IMessage.Payload
        Get
            Return m_payload
        End Get

        Set(ByVal value As Byte())
            m_payload = value
        End Set
    End Property

    Public Property Id() As String Implements IMessage.Id
        Get
            Return m_id
        End Get
        Set(ByVal value As String)
            m_id = value
        End Set
    End Property

    Private m_id As String

    Public Property AppKey() As String
        Get
            Return m_appKey
        End Get
        Set(ByVal value As String)
            m_appKey = value
        End Set
    End Property

    Private m_appKey As String

    Public Property SecurityStamp() As String Implements IMessage.SecurityStamp
        Get
            Return m_securityStamp
        End Get
        Set(ByVal value As String)
            m_securityStamp = value
        End Set
    End Property

    Private m_securityStamp As String

    Public Property DataType() As String Implements IMessage.DataType
        Get
            Return m_dataType
        End Get
        Set(ByVal value As String)
            m_dataType = value
        End Set
    End Property

    Private m_dataType As String

#End Region 'Properties


    Public Property ConnectionID As Integer
        Get
            Return m_connectionId
        End Get
        Set(ByVal value As Integer)
            m_connectionId = value
        End Set
    End Property

    ''' <summary>
    ''' Neither constructor sets this, so it stays 0 until assigned.
    ''' </summary>
    Public Property BytesReceived As Integer
        Get
            Return m_byteReceived
        End Get
        Set(ByVal value As Integer)
            m_byteReceived = value
        End Set
    End Property

#Region "Constructors"

    ''' <summary>
    ''' Receiving side: the bytes go to PacketBytesReceived, while Payload, AppKey and the other
    ''' strings stay Nothing.
    ''' </summary>
    Public Sub New(ByVal connectionId As Integer, ByVal data As Byte())
        m_connectionId = connectionId
        Me.PacketBytesReceived = data
    End Sub

    ''' <summary>
    ''' Sending side: the bytes go to Payload together with the app key, while ConnectionID stays 0
    ''' and PacketBytesReceived stays Nothing.
    ''' </summary>
    Public Sub New(ByVal appKey As String, ByVal data As Byte())
        m_payload = data
        m_appKey = appKey
    End Sub

    Public Property PacketBytesReceived As Byte()
        Get
            Return m_packetBytesReceived
        End Get
        Set(ByVal value As Byte())
            m_packetBytesReceived = value
        End Set
    End Property

    Private m_packetBytesReceived As Byte()
    Private m_byteReceived As Integer
    Private m_connectionId As Integer
    Private m_packet As String

    Public Property Packet() As String
        Get
            Return m_packet
        End Get
        Set(value As String)
            m_packet = value
        End Set
    End Property

#End Region 'Constructors
End Class
End Namespace
