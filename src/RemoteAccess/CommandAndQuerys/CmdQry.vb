' Base for commands and queries. It holds the message identity (Guid Id and Version, fixed after
' construction), the AppKey, the routing Origin and Target, and the JSON-RPC body that subclasses
' set through RpcMessage. SerializeMessage wraps that body in an RAMessage envelope with the
' caller's client id and tokens, returns the JSON and caches it in JsonString.
Imports EvreFen.JSON
Imports EvreFen.RemoteAccess
Imports EvreFen.RemoteAccess.Com
Imports EvreFen.RemoteAccess.Enums
Imports EvreFen.RemoteAccess.Rpc

Namespace RemoteAccess.CommandAndQuerys
Public MustInherit Class CmdQry

#Region "Properties"
    Private m_id As Guid
    Public Property Id As Guid
        Get
            Return m_id
        End Get
        Private Set(ByVal value As Guid)
            m_id = value
        End Set
    End Property

    Private m_version As Integer
    Public Property Version As Integer
        Get
            Return m_version
        End Get
        Private Set(ByVal value As Integer)
            m_version = value
        End Set
    End Property

    Private m_appKey As String
    Public Property AppKey As String
        Get
            Return m_appKey
        End Get
        Friend Set(ByVal value As String)
            m_appKey = value
        End Set
    End Property

    Private m_jsonString As String
    Public Property JsonString As String
        Get
            Return m_jsonString
        End Get
        Friend Set(ByVal value As String)
            m_jsonString = value
        End Set
    End Property

    Private m_rpcMessage As JsonRpcMessage
    Public Property RpcMessage As JsonRpcMessage
        Get
            Return m_rpcMessage
        End Get
        Protected Set(value As JsonRpcMessage)
            m_rpcMessage = value
        End Set
    End Property

    Private m_origin As OriginTarget
    Public Property Origin As OriginTarget
        Get
            Return m_origin
        End Get
        Set(ByVal value As OriginTarget)
            m_origin = value
        End Set
    End Property

    Private m_target As OriginTarget
    Public Property Target As OriginTarget
        Get
            Return m_target
        End Get
        Set(ByVal value As OriginTarget)
            m_target = value
        End Set
    End Property
#End Region

#Region "Constructors & Destructors"

    ''' <summary>
    ''' Both shorter constructors chain to the full one with Version 1, and this one also creates a
    ''' fresh random Guid so each instance gets its own Id.
    ''' </summary>
    Public Sub New(ByVal appKey As String)
        Me.New(System.Guid.NewGuid(), 1, appKey)
    End Sub

    Public Sub New(ByVal id As Guid, ByVal appKey As String)
        Me.New(id, 1, appKey)
    End Sub

    Public Sub New(ByVal id As Guid, version As Integer, ByVal appKey As String)
        Me.Id = id
        Me.Version = version
        Me.AppKey = appKey
    End Sub
#End Region

#Region "Public Methods"

    ''' <summary>
    ''' Serializes twice: first the RPC body, whose JSON is passed to the RAMessage constructor,
    ''' then the whole envelope. DataType is the runtime class name, so a CmdCpuMessage instance is
    ''' sent as "CmdCpuMessage". Id is written as the default hyphenated Guid text, and each call
    ''' overwrites JsonString.
    ''' </summary>
    Public Function SerializeMessage(ByVal clientId As String, ByVal accessToken As String, ByVal refreshToken As String, ByVal securityStamp As String) As String

        Dim json As String = JsonConverter.Serialize(m_rpcMessage)
        Dim msg As RAMessage = New RAMessage(json)
        msg.Id = Id.ToString()
        msg.ClientId = clientId
        msg.AppKey = AppKey
        msg.Origin = Origin
        msg.Target = Target
        msg.DataType = [GetType]().Name
        msg.AccessToken = accessToken
        msg.RefreshToken = refreshToken
        msg.SecurityStamp = securityStamp
        m_jsonString = JsonConverter.Serialize(msg)
        Return m_jsonString
    End Function

#End Region 'Public Methods
End Class
End Namespace
