' Defines two event-argument types, both derived from EventArgs so they can be passed to event
' handlers. DebugMessage carries one text message. IPConnectionInfo carries the details of one
' connection: address, security level, start time, numeric id, client id, app key and name, plus
' error and state fields. Its shorter constructors chain to the seven-parameter one, which is the
' only place the fields are filled at construction. Error code, error message and state are set
' only through their properties afterwards.
Option Explicit On 
Option Strict On

Imports System
Imports System.Net.Sockets
Imports System.Windows.Forms

Imports Rebex.Net

Imports EvreFen.RemoteAccess.Com

Namespace RemoteAccess.Com

    Public Class DebugMessage
        Inherits EventArgs

        ''' <summary>
        ''' Public field rather than property. The parameterless constructor leaves it Nothing, so a
        ''' handler may receive a message with no text.
        ''' </summary>
        Public Message As String

        Public Sub New()
        End Sub

        Public Sub New(ByVal msg As String)
            Message = msg
        End Sub
    End Class

    Public Class IPConnectionInfo
        Inherits System.EventArgs
        Private m_ipAddress, m_connectSecurityLevel As String
        Private m_connectionEstablished As Date
        Private m_connectionID As Int32
        Private m_appKey As String
        Private m_appName As String
        ''' <summary>
        ''' Read-only and assigned only in the seven-parameter constructor, which the other two
        ''' constructors call, so the client id cannot change once the object exists.
        ''' </summary>
        Private ReadOnly m_clientId As String
        ''' <summary>
        ''' No constructor sets the error code, error message or state, so they start at 0, Nothing
        ''' and ConnectionState.Closed (the enum's zero value) until assigned.
        ''' </summary>
        Private m_errorCode As Integer
        Private m_errorMessage As String
        Private m_connectionState As System.Data.ConnectionState

        Property IpAddress() As String
            Get
                Return m_ipAddress
            End Get
            Set(ByVal Value As String)
                m_ipAddress = Value
            End Set
        End Property

        Property ConnectSecurityLevel() As String
            Get
                Return m_connectSecurityLevel
            End Get
            Set(ByVal Value As String)
                m_connectSecurityLevel = Value
            End Set
        End Property

        Property ConnectionEstablished() As Date
            Get
                Return m_connectionEstablished
            End Get
            Set(ByVal Value As Date)
                m_connectionEstablished = Value
            End Set
        End Property

        Property ConnectionID() As Int32
            Get
                Return m_connectionID
            End Get
            Set(ByVal Value As Int32)
                m_connectionID = Value
            End Set
        End Property

        Property AppKey() As String
            Get
                Return m_appKey
            End Get
            Set(ByVal value As String)
                m_appKey = value
            End Set
        End Property

        Property AppName() As String
            Get
                Return m_appName
            End Get
            Set(ByVal value As String)
                m_appName = value
            End Set
        End Property

        ReadOnly Property ClientID() As String
            Get
                Return m_clientId
            End Get
        End Property

        Property ErrorCode() As Integer
            Get
                Return m_errorCode
            End Get
            Set(ByVal value As Integer)
                m_errorCode = value
            End Set
        End Property

        Property ErrorMessage() As String
            Get
                Return m_errorMessage
            End Get
            Set(ByVal value As String)
                m_errorMessage = value
            End Set
        End Property

        Property State() As System.Data.ConnectionState
            Get
                Return m_connectionState
            End Get
            Set(ByVal value As System.Data.ConnectionState)
                m_connectionState = value
            End Set
        End Property

        ''' <summary>
        ''' Passes String.Empty for client id, app key and app name, so these read as empty strings
        ''' rather than Nothing.
        ''' </summary>
        Sub New(ByVal ipAdr As String, ByVal conSecLevel As String, ByVal conEstablished As Date, ByVal conID As Int32)
            Me.New(ipAdr, conSecLevel, conEstablished, conID, String.Empty, String.Empty, String.Empty)
        End Sub

        ''' <summary>
        ''' App key and app name default to String.Empty here.
        ''' </summary>
        Sub New(ByVal ipAdr As String, ByVal conSecLevel As String, ByVal conEstablished As Date, ByVal conID As Int32, ByVal clientId As String)
            Me.New(ipAdr, conSecLevel, conEstablished, conID, clientId, String.Empty, String.Empty)
        End Sub

        ''' <summary>
        ''' Copies each argument into its field as given, with no checks, so Nothing or empty values
        ''' are stored unchanged.
        ''' </summary>
        Sub New(ByVal ipAdr As String, ByVal conSecLevel As String, ByVal conEstablished As Date, ByVal conID As Int32, ByVal clientId As String, ByVal appKey As String, ByVal appName As String)
            m_ipAddress = ipAdr
            m_connectSecurityLevel = conSecLevel
            m_connectionEstablished = conEstablished
            m_connectionID = conID
            m_appKey = appKey
            Me.m_clientId = clientId
            m_appName = appName
        End Sub

    End Class

End Namespace
