' Holds the settings a connection is configured from: endpoint, timeouts, send pacing, security
' levels and protocol choice, exposed to COM through the ComClass attribute. Most properties
' simply wrap a field. Setting ConnectSecurityLevel also derives the read-only ConnectionType and,
' unless the protocol is CUSTOM, the ProtocolType. Assigning a non-null CustomProtocol forces
' ProtocolType to CUSTOM. Because of this coupling, order matters: setting ProtocolType after
' ConnectSecurityLevel overrides the derived protocol, while assigning CustomProtocol first keeps
' CUSTOM through any later security change.
Option Strict On

''' <summary>
''' Communication parameters
''' </summary>
''' <remarks></remarks>
<ComClass(IPParams.ClassId, IPParams.InterfaceId, IPParams.EventsId)> _
Public Class IPParams

#Region "COM GUIDs"
    ''' <summary>
    ''' The three GUIDs identify the class, its interface and its events interface to COM clients,
    ''' so changing any of them makes COM see a different type.
    ''' </summary>
    Public Const ClassId As String = "822E47CF-915B-4f59-94F6-ACA19560671E"
    Public Const InterfaceId As String = "22f7a162-df2e-4a63-b42b-e384fe5ca679"
    Public Const EventsId As String = "a223a591-e289-45d5-93db-2af8ace2e8d6"
#End Region

    Dim myPort As Int32
    Dim myIPAddress As String
    Dim myReceiveByteArray As Boolean
    Dim myResponseTimeout As Int32
    Dim myConnectingTimeout As Int32
    Dim mySendBlockDelay As Int32
    Dim mySendBlockCount As Int32
    ''' <summary>
    ''' No property setter writes this field; only the ConnectSecurityLevel setter does, so it holds
    ''' the enum's zero value until a connect level is set.
    ''' </summary>
    Dim myConnectionType As CONNECTION_TYPE
    Dim myProtocolType As PROTOCOL_TYPE
    Dim myConnectSecurityLevel As SECURITY_LEVEL
    Dim myUpgradeSecurityLevel As SECURITY_LEVEL
    Dim myCustomProtocol As IIPProtocol
    Dim myRandomDataTicks As Integer

    ''' <summary>
    ''' A public parameterless constructor is needed for COM creation, and all fields keep their
    ''' defaults until Init or the setters run.
    ''' </summary>
    Public Sub New()
        MyBase.New()
    End Sub

    Public Property SendBlockDelay() As Integer
        Get
            Return mySendBlockDelay
        End Get
        Set(ByVal value As Integer)
            mySendBlockDelay = value
        End Set
    End Property

    Public Property SendBlockCount() As Integer
        Get
            Return mySendBlockCount
        End Get
        Set(ByVal value As Integer)
            mySendBlockCount = value
        End Set
    End Property


    ''' <summary>
    ''' It is read-only because its value always follows from the last ConnectSecurityLevel
    ''' assigned.
    ''' </summary>
    Public ReadOnly Property ConnectionType() As CONNECTION_TYPE
        Get
            Return myConnectionType
        End Get
    End Property


    Public Property IPAddress() As String
        Get
            Return myIPAddress
        End Get
        Set(ByVal value As String)
            myIPAddress = value
        End Set
    End Property

    Public Property RandomDataTicks() As Integer
        Get
            Return myRandomDataTicks
        End Get
        Set(ByVal value As Integer)
            myRandomDataTicks = value
        End Set
    End Property
    ''' <summary>
    ''' A value set here is not checked against the security level, and a later ConnectSecurityLevel
    ''' assignment overwrites it unless it is CUSTOM.
    ''' </summary>
    Public Property ProtocolType() As PROTOCOL_TYPE
        Get
            Return myProtocolType
        End Get
        Set(ByVal value As PROTOCOL_TYPE)
            myProtocolType = value
        End Set
    End Property

    Public Property Port() As Int32
        Get
            Return myPort
        End Get
        Set(ByVal value As Int32)
            myPort = value
        End Set
    End Property

    Public Property ReceiveByteArray() As Boolean
        Get
            Return myReceiveByteArray
        End Get
        Set(ByVal value As Boolean)
            myReceiveByteArray = value
        End Set
    End Property

    Public Property ResponseTimeout() As Int32
        Get
            Return myResponseTimeout
        End Get
        Set(ByVal value As Int32)
            myResponseTimeout = value
        End Set
    End Property

    Public Property ConnectingTimeout() As Int32
        Get
            Return myConnectingTimeout
        End Get
        Set(ByVal value As Int32)
            myConnectingTimeout = value
        End Set
    End Property

    Public Property UpgradeSecurityLevel() As SECURITY_LEVEL
        Get
            Return myUpgradeSecurityLevel
        End Get
        Set(ByVal value As SECURITY_LEVEL)
            myUpgradeSecurityLevel = value
        End Set
    End Property

    Public Property CustomProtocol() As IIPProtocol
        Get
            Return myCustomProtocol
        End Get
        Set(ByVal value As IIPProtocol)
            myCustomProtocol = value
            ' Assigning Nothing stores the null but leaves ProtocolType unchanged, so a CUSTOM set
            ' earlier remains.
            If myCustomProtocol IsNot Nothing Then myProtocolType = PROTOCOL_TYPE.CUSTOM
        End Set
    End Property

    Public Property ConnectSecurityLevel() As SECURITY_LEVEL
        Get
            Return myConnectSecurityLevel
        End Get
        Set(ByVal value As SECURITY_LEVEL)
            myConnectSecurityLevel = value

            ' For example, LEVEL2 with ProtocolType RAW gives BLOWFISH and V1, and LEVEL4 gives
            ' TLS and V3. UNDEFINED or any unlisted level falls to Case Else, giving UNENCRYPTED
            ' and RAW.
            Select Case myConnectSecurityLevel
                Case SECURITY_LEVEL.LEVEL4_DYNAMIC_KEY_AUTHENTICATION
                    myConnectionType = CONNECTION_TYPE.TLS
                    If myProtocolType <> PROTOCOL_TYPE.CUSTOM Then myProtocolType = PROTOCOL_TYPE.V3
                Case SECURITY_LEVEL.LEVEL3_DYNAMIC_KEY_USERCODE
                    myConnectionType = CONNECTION_TYPE.TLS
                    If myProtocolType <> PROTOCOL_TYPE.CUSTOM Then myProtocolType = PROTOCOL_TYPE.V3

                Case SECURITY_LEVEL.LEVEL2_STATIC_KEY_USERCODE
                    myConnectionType = CONNECTION_TYPE.BLOWFISH
                    If myProtocolType <> PROTOCOL_TYPE.CUSTOM Then myProtocolType = PROTOCOL_TYPE.V1
                Case Else
                    myConnectionType = CONNECTION_TYPE.UNENCRYPTED
                    If myProtocolType <> PROTOCOL_TYPE.CUSTOM Then myProtocolType = PROTOCOL_TYPE.RAW
            End Select
        End Set
    End Property

    ''' <summary>
    ''' Calling Init() with no arguments gives port 0, an empty address, a LEVEL2 connect level (so
    ''' BLOWFISH and V1), an UNDEFINED upgrade level and ReceiveByteArray True. CustomProtocol and
    ''' ConnectingTimeout are not touched and keep their earlier values.
    ''' </summary>
    Public Sub Init(Optional ByVal port As Int32 = 0, Optional ByVal ipAddress As String = "", Optional ByVal connectsecurityLevel As SECURITY_LEVEL = SECURITY_LEVEL.LEVEL2_STATIC_KEY_USERCODE, Optional ByVal upgradesecurityLevel As SECURITY_LEVEL = SECURITY_LEVEL.UNDEFINED, Optional ByVal receiveByteArray As Boolean = True, Optional ByVal responseTimeout As Int32 = 0, Optional ByVal sendBlockDelay As Int32 = 0, Optional ByVal sendBlockCount As Integer = 0, Optional ByVal randomDataTicks As Integer = 0)
        myPort = port
        myIPAddress = ipAddress
        ' This goes through the property rather than the field so that ConnectionType and
        ' ProtocolType are derived as well.
        Me.ConnectSecurityLevel = connectsecurityLevel
        ' The upgrade level is stored as given, with no effect on the connection or protocol type.
        myUpgradeSecurityLevel = upgradesecurityLevel
        myReceiveByteArray = receiveByteArray
        myResponseTimeout = responseTimeout
        mySendBlockDelay = sendBlockDelay
        mySendBlockCount = sendBlockCount
        myRandomDataTicks = randomDataTicks
    End Sub

End Class
