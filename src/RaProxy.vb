' Bridges the application to a remote-access service through one RAClient. Outgoing commands,
' queries and loader, CPU and terminal payloads go out through the client's Execute. Incoming
' connection, byte and RPC notifications come back as ProxyState changes and typed events.
' SendToServer records each command or query in an in-memory queue keyed by its Guid Id, and the
' receive handlers remove the matching entry under one shared lock when a reply with that Id
' arrives. Initialize registers the client handlers and connects; Dispose tears down the client,
' the queue and the handler registration.
Imports EvreFen.RemoteAccess.CommandAndQuerys
Imports EvreFen.RemoteAccess.CommandAndQuerys.Commands
Imports EvreFen.JSON
Imports EvreFen.RemoteAccess
Imports EvreFen.RemoteAccess.CommandAndQuerys.Storage
Imports EvreFen.RemoteAccess.Com
Imports EvreFen.RemoteAccess.Enums
Imports EvreFen.RemoteAccess.Events.Args
Imports EvreFen.RemoteAccess.Rpc

Partial Public Class RaProxy
    Implements IProxy
#Region "Fields"

    ''' <summary>
    ''' The single client that every send goes through; each Send*Message call reads its access
    ''' token, client ID and security stamp fresh.
    ''' </summary>
    Private ReadOnly m_extRaClient As RAClient

    ''' <summary>
    ''' Held by the receive handlers while they look up and remove queue entries, so overlapping
    ''' handler calls are serialized around the queue.
    ''' </summary>
    Private ReadOnly m_lockObject As Object

    ''' <summary>
    ''' Pending commands and queries, keyed by their Guid Id; SendToServer adds entries and the
    ''' receive handlers remove them when a reply carrying the same Id is processed.
    ''' </summary>
    Private ReadOnly m_memoryQueue As InMemoryQueue

#End Region 'Fields

#Region "Events"

    ''' <summary>
    ''' Raised for endpoint connection changes, communication errors and the recognized RPC replies
    ''' and errors, each carrying the ProxyState that describes the new condition.
    ''' </summary>
    Public Event ProxyStateChanged As EventHandler(Of ProxyArg) Implements IProxy.ProxyStateChanged

    Public Event ProxySessionStateChanged As EventHandler(Of ProxyArg) Implements IProxy.ProxySessionStateChanged

    Public Event ProxyReceivedBytes As EventHandler(Of ProxyMessageArg) Implements IProxy.ProxyReceivedBytes

    Public Event ProxyReceivedRpc As EventHandler(Of ProxyRpcMessageArg) Implements IProxy.ProxyReceivedRpc

    Public Event ProxyReceivedRpcError As EventHandler(Of ProxyRpcMessageArg) Implements IProxy.ProxyReceivedRpcError

    Public Event ProxyDebugMessage As EventHandler(Of ProxyDebugMessageArg) Implements IProxy.ProxyDebugMessage

#End Region 'Events

#Region "Constructors"

    Public Sub New()
        m_extRaClient = New RAClient()
        m_memoryQueue = New InMemoryQueue()
        m_lockObject = New Object()
    End Sub

#End Region 'Constructors

#Region "Public Methods"

    Public Sub Initialize() Implements IProxy.Initialize
        InitCom()
    End Sub

    ''' <summary>
    ''' Queues the command, then hands it to the client. Null input throws and is caught at once,
    ''' like any failure from the queue or Execute, so callers never receive an exception, only a
    ''' ProxyDebugMessage with its text.
    ''' </summary>
    Public Sub SendToServer(ByVal cmd As Command) Implements IProxy.SendToServer
        Try

            If cmd IsNot Nothing Then

                OnProxyDebugMessage(String.Format("Proxy sending RPC CMD {0} ID {1}", cmd.[GetType]().Name, cmd.Id.ToString().ToUpper()))

                ' Queued before Execute, so the entry already exists by the time any reply with
                ' this Id is processed.
                m_memoryQueue.Add(cmd)
                m_extRaClient.Execute(cmd)
            Else
                Throw New ArgumentNullException("Cannot send a NULL CMD")
            End If

        Catch ex As Exception
            OnProxyDebugMessage(String.Format("Exception: {0}", ex.Message))

        End Try
    End Sub

    ''' <summary>
    ''' Same flow as the Command overload, except that the query's Id goes into the debug text as
    ''' is, not upper-cased.
    ''' </summary>
    Public Sub SendToServer(ByVal qry As Query) Implements IProxy.SendToServer
        Try
            If qry IsNot Nothing Then

                OnProxyDebugMessage(String.Format("Proxy sending RPC QRY {0} ID {1}", qry.[GetType]().Name, qry.Id))

                m_memoryQueue.Add(qry)
                m_extRaClient.Execute(qry)

            Else
                Throw New ArgumentNullException("Cannot send a NULL QRY")
            End If
        Catch ex As Exception
            OnProxyDebugMessage(String.Format("Exception: {0}", ex.Message))
        End Try
    End Sub

    ''' <summary>
    ''' Sends only when the client already holds a non-empty access token; otherwise only a debug
    ''' message is raised and the data is dropped. These messages are not put in the memory queue,
    ''' so their replies find no queue entry.
    ''' </summary>
    Public Sub SendLoaderMessage(ByVal loaderData As Byte()) Implements IProxy.SendLoaderMessage
        If String.IsNullOrEmpty(m_extRaClient.AccessToken) Then
            OnProxyDebugMessage("Sending loader message failed. Access denied!!!")
        Else
            Dim command As Command = New CmdLoaderMessage(Settings.Instance.AppKey, m_extRaClient.ClientID, m_extRaClient.SecurityStamp, m_extRaClient.AccessToken, Settings.Instance.UserKey, loaderData)
            ' Origin and Target route this message to the loader; the CPU and terminal senders
            ' differ only in command type and Target.
            command.Origin = OriginTarget.RemoteAccessProxyLorvitorConfig
            command.Target = OriginTarget.LorvitorLoader
            m_extRaClient.Execute(command)
        End If
    End Sub

    Public Sub SendCpuMessage(ByVal cpuData As Byte()) Implements IProxy.SendCpuMessage
        If String.IsNullOrEmpty(m_extRaClient.AccessToken) Then
            OnProxyDebugMessage("Sending cpu message failed. Access denied!!!")
        Else
            Dim command As Command = New CmdCpuMessage(Settings.Instance.AppKey, m_extRaClient.ClientID, m_extRaClient.SecurityStamp, m_extRaClient.AccessToken, Settings.Instance.UserKey, cpuData)
            command.Origin = OriginTarget.RemoteAccessProxyLorvitorConfig
            command.Target = OriginTarget.LorvitorCpu
            m_extRaClient.Execute(command)
        End If
    End Sub

    Public Sub SendTerminalMessage(ByVal loaderData As Byte()) Implements IProxy.SendTerminalMessage
        If String.IsNullOrEmpty(m_extRaClient.AccessToken) Then
            OnProxyDebugMessage("Sending terminal message failed. Access denied!!!")
        Else
            Dim command As Command = New CmdTerminalMessage(Settings.Instance.AppKey, m_extRaClient.ClientID, m_extRaClient.SecurityStamp, m_extRaClient.AccessToken, Settings.Instance.UserKey, loaderData)
            command.Origin = OriginTarget.RemoteAccessProxyLorvitorConfig
            command.Target = OriginTarget.LorvitorTerminal
            m_extRaClient.Execute(command)
        End If
    End Sub
#End Region 'Public Methods

#Region "Private Methods"

    Private Sub OnProxyStateChanged(ByVal e As ProxyArg)
        RaiseEvent ProxyStateChanged(Me, e)
    End Sub

    Private Sub OnProxySessionStateChanged(ByVal e As ProxyArg)
        RaiseEvent ProxySessionStateChanged(Me, e)
    End Sub

    Private Sub OnProxyReceivedBytes(ByVal e As ProxyMessageArg)
        RaiseEvent ProxyReceivedBytes(Me, e)
    End Sub

    Private Sub OnProxyReceivedRpc(ByVal e As ProxyRpcMessageArg)
        RaiseEvent ProxyReceivedRpc(Me, e)
    End Sub

    Private Sub OnProxyReceivedRpcError(ByVal e As ProxyRpcMessageArg)
        RaiseEvent ProxyReceivedRpcError(Me, e)
    End Sub

    ''' <summary>
    ''' Wraps plain text in a new ProxyDebugMessageArg before raising the event.
    ''' </summary>
    Private Overloads Sub OnProxyDebugMessage(ByVal e As String)
        RaiseEvent ProxyDebugMessage(Me, New ProxyDebugMessageArg(e))
    End Sub

    Private Overloads Sub OnProxyDebugMessage(ByVal e As ProxyDebugMessageArg)
        RaiseEvent ProxyDebugMessage(Me, e)
    End Sub

    ''' <summary>
    ''' Handler registration runs before Connect, and the endpoint address and port come from
    ''' Settings.Instance.
    ''' </summary>
    Private Sub InitCom()
        RegisterHandlerForRAClient()
        m_extRaClient.Connect(Settings.Instance.EndpointAddress, Settings.Instance.EndpointPort)
    End Sub

    ''' <summary>
    ''' Reports the endpoint connection as ProxyState.ConnectedToEndpoint, with the connection id in
    ''' the debug text.
    ''' </summary>
    Private Sub ExtRaClient_OnEndpointConnected(ByVal sender As Object, ByVal e As IPConnectionInfo)
        OnProxyDebugMessage(String.Format("Proxy connected to endpoint {0}", e.ConnectionID))
        OnProxyStateChanged(New ProxyArg(ProxyState.ConnectedToEndpoint))
    End Sub

    Private Sub ExtRaClient_OnEndpointDisconnected(ByVal sender As Object, ByVal e As IPConnectionInfo)
        OnProxyDebugMessage(String.Format("Proxy disconnected from endpoint {0}", e.ConnectionID))
        OnProxyStateChanged(New ProxyArg(ProxyState.DisconnectedFromEndpoint))
    End Sub

    Private Sub ExtRaClient_OnCommunicationError(ByVal sender As Object, ByVal e As IPConnectionInfo)
        ' Error code 8 maps to SslError, and every other code, including 0, maps to
        ' CommunicationError. No debug message is raised here.
        If e.ErrorCode = 8 Then
            OnProxyStateChanged(New ProxyArg(ProxyState.SslError))
        Else
            OnProxyStateChanged(New ProxyArg(ProxyState.CommunicationError))
        End If
    End Sub

    ''' <summary>
    ''' Handles a byte reply: it removes the pending queue entry, then maps the DataType string to a
    ''' ProxyState. Only ClientIdResponseMessage also raises ProxyStateChanged (CommunicationOK).
    ''' The three Query*Data types raise only ProxyReceivedBytes, and any other type raises nothing
    ''' beyond the debug message. All events here are raised while m_lockObject is held, so
    ''' subscribers run inside the lock.
    ''' </summary>
    Private Sub ExtRaClient_OnReceivedBytes(ByVal sender As Object, ByVal e As RAMessage)
        SyncLock m_lockObject
            OnProxyDebugMessage(String.Format("Proxy received bytes for {0}", e.DataType))
            ' This handler has no Try, so an Id that is not GUID text lets the exception from
            ' GetMemoryQueueItem leave the handler.
            Dim item As QueueItem = GetMemoryQueueItem(e.Id)
            If Not item Is Nothing Then
                m_memoryQueue.Remove(item.Item.Id)
            End If
            Select Case e.DataType
                Case "ClientIdResponseMessage"
                    OnProxyStateChanged(New ProxyArg(ProxyState.CommunicationOK))
                    OnProxyReceivedBytes(New ProxyMessageArg(ProxyState.CommunicationOK, e))
                Case "QueryLoderData"
                    OnProxyReceivedBytes(New ProxyMessageArg(ProxyState.QueryLoderData, e))
                Case "QueryCpuData"
                    OnProxyReceivedBytes(New ProxyMessageArg(ProxyState.QueryCpuData, e))
                Case "QueryTerminalData"
                    OnProxyReceivedBytes(New ProxyMessageArg(ProxyState.QueryTerminalData, e))
            End Select
        End SyncLock
    End Sub

    Private Sub ExtRaClient_OnReceivedBytesError(ByVal sender As Object, ByVal e As RAMessage)
        ' Payload is cast to Array only to report its length; nothing is dequeued and no state
        ' change is raised.
        Dim frame As Array = TryCast(e.Payload, Array)
        OnProxyDebugMessage(String.Format("Proxy received bytes {0} with Error", frame.Length))
    End Sub

    ''' <summary>
    ''' Any exception in this handler is caught and reported as a debug message.
    ''' </summary>
    Private Sub ExtRaClient_OnReceivedRpcMessage(ByVal sender As Object, ByVal e As ProxyRpcMessageArg)
        Dim result As JsonRpcMessage = e.JsonMessage
        Try
            SyncLock m_lockObject
                ' Looked up by the JSON-RPC Id, not by the envelope Id that the byte handler uses.
                Dim item = GetMemoryQueueItem(result.Id)
                If Not item Is Nothing Then
                    m_memoryQueue.Remove(item.Item.Id)
                End If


                OnProxyDebugMessage(String.Format("Proxy received RPC message: {0} DataType: {1} ID: {2}", result.Result, e.Message.DataType, result.Id.ToString().ToUpper()))
                Dim eventArgs As ProxyRpcMessageArg = Nothing
                ' Each recognized reply type raises ProxyStateChanged and then ProxyReceivedRpc
                ' with the same args instance; unrecognized types raise only the debug message
                ' above.
                Select Case e.Message.DataType
                    Case "RpcLoginResponseMessage"
                        eventArgs = New ProxyRpcMessageArg(ProxyState.LoginOK, e.Message, result)
                        OnProxyStateChanged(eventArgs)
                        OnProxyReceivedRpc(eventArgs)


                    Case "RpcLogoutResponseMessage"
                        eventArgs = New ProxyRpcMessageArg(ProxyState.LogoutOK, e.Message, result)
                        OnProxyStateChanged(eventArgs)
                        OnProxyReceivedRpc(eventArgs)

                    Case "RpcUserDisconnectResponseMessage"
                        eventArgs = New ProxyRpcMessageArg(ProxyState.DisconnectOK, e.Message, result)
                        OnProxyStateChanged(eventArgs)
                        OnProxyReceivedRpc(eventArgs)

                    ' This reply type is recognized but raises no event.
                    Case "RpcSecurityIdResponseMessage"

                    Case "RpcBrokenSecurityIdResponseMessage"
                        eventArgs = New ProxyRpcMessageArg(ProxyState.BrokenSecurityId, e.Message, result)
                        OnProxyStateChanged(eventArgs)
                        OnProxyReceivedRpc(eventArgs)

                    Case "RpcUserCpuAccessResponseMessage"
                        eventArgs = New ProxyRpcMessageArg(ProxyState.ConnectedToCpu, e.Message, result)
                        OnProxyStateChanged(eventArgs)
                        OnProxyReceivedRpc(eventArgs)


                    Case "RpcConnectWithCpuResponseMessage"
                        eventArgs = New ProxyRpcMessageArg(ProxyState.CpuConnected_Successful, e.Message, result)
                        OnProxyStateChanged(eventArgs)
                        OnProxyReceivedRpc(eventArgs)

                    Case "RpcCpuDisconnectResponseMessage"
                        eventArgs = New ProxyRpcMessageArg(ProxyState.StoppedQueryCpuData, e.Message, result)
                        OnProxyStateChanged(eventArgs)
                        OnProxyReceivedRpc(eventArgs)
                End Select
            End SyncLock
        Catch ex As Exception
            OnProxyDebugMessage(String.Format("Exception: {0}", ex.Message))
        End Try
    End Sub

    ''' <summary>
    ''' Parses the raw RPC text again instead of using an already parsed message, then removes the
    ''' pending entry under the lock. The events below are raised after the lock is released, unlike
    ''' in the other receive handlers.
    ''' </summary>
    Private Sub ExtRaClient_OnReceivedRpcMessageError(ByVal sender As Object, ByVal e As ProxyRpcMessageArg)
        Dim rpc As JsonRpcMessage = JSON.JsonConverter.Deserialize(Of JsonRpcMessage)(e.Message.RawRPC)
        OnProxyDebugMessage(String.Format("Proxy received RPC Error Code: {0} Message: {1} Data: {2}", rpc.[Error].Code, rpc.[Error].Message, rpc.[Error].Data))
        Dim eventArgs As ProxyRpcMessageArg = Nothing
        SyncLock m_lockObject
            Dim item As QueueItem = GetMemoryQueueItem(rpc.Id)
            If Not item Is Nothing Then
                m_memoryQueue.Remove(item.Item.Id)
            End If
        End SyncLock
        ' ConnectionFailed and Unauthorized raise a state change and an error event with new args.
        ' Every other code raises only the error event, passing on the original args.
        Select Case rpc.[Error].Code

            ' A failed connection is surfaced as StoppedQueryCpuData.
            Case RpcErrorCode.ApplicationError_ConnectionFailed
                eventArgs = New ProxyRpcMessageArg(ProxyState.StoppedQueryCpuData, e.Message, rpc)
                OnProxyStateChanged(eventArgs)
                OnProxyReceivedRpcError(eventArgs)

            ' Unauthorized is surfaced as RaCpuLimitReached.
            Case RpcErrorCode.ApplicationError_Unauthorized
                eventArgs = New ProxyRpcMessageArg(ProxyState.RaCpuLimitReached, e.Message, rpc)
                OnProxyStateChanged(eventArgs)
                OnProxyReceivedRpcError(eventArgs)

            Case Else
                OnProxyReceivedRpcError(e)
        End Select
    End Sub

    Private Sub ExtRaClient_OnDebugMessage(ByVal sender As Object, ByVal e As DebugMessage)
        OnProxyDebugMessage(New ProxyDebugMessageArg(e.Message))
    End Sub

    ''' <summary>
    ''' Turns any Id into a Guid key through its text form. For example, a Guid Id written by
    ''' SerializeMessage arrives as its hyphenated 36-character text, which New Guid parses back to
    ''' the same key in either letter case. Nothing returns Nothing, and text that is not a GUID
    ''' makes the Guid constructor throw FormatException to the caller.
    ''' </summary>
    Private Function GetMemoryQueueItem(ByVal id As Object) As QueueItem
        Dim item As QueueItem = Nothing
        If id IsNot Nothing Then
            Dim key As Guid = New Guid(String.Format("{0}", id))
            item = m_memoryQueue.GetValue(key)
        End If

        Return item
    End Function

#End Region 'Private Methods

#Region "IDisposable Members"

    Private m_disposed As Boolean

#Region "Protected Methods"

    ''' <summary>
    ''' Managed parts are released only when disposing is True, and m_disposed is set either way, so
    ''' later calls do nothing. The debug message goes out before the client is disposed, and
    ''' handlers are unregistered last.
    ''' </summary>
    Protected Overridable Overloads Sub Dispose(ByVal disposing As Boolean)
        If Not m_disposed Then
            If disposing Then
                OnProxyDebugMessage(String.Format("Disposing ({0})", [GetType]().Name))
                m_extRaClient.Dispose()
                m_memoryQueue.Dispose()
                UnregisterHandlerForRAClient()
            End If

        End If
        m_disposed = True
    End Sub

#End Region 'Protected Methods

#End Region 'IDisposable Members

#Region "Properties"

    ''' <summary>
    ''' True once Dispose has run, whether or not disposing was True.
    ''' </summary>
    Public ReadOnly Property IsDisposed() As Boolean
        Get
            Return m_disposed
        End Get
    End Property

#End Region 'Properties

#Region "IDisposable Members"

    ''' <summary>
    ''' Runs the managed cleanup and tells the garbage collector that this instance needs no
    ''' finalization.
    ''' </summary>
    Public Overloads Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

#End Region 'IDisposable Members
End Class
