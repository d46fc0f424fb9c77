' COM-visible client that owns a single proxy, turns caller requests into commands and queries for
' the server, and republishes the proxy's events in COM-friendly form. InitializeProxy creates the
' proxy, subscribes the private On* handlers, then initializes it. Login, GetUserCpuAccessList and
' ConnectWithCpu stamp each message with an origin and a target before sending it through the
' proxy. Incoming proxy events pass through the handlers, which reraise them with state and
' message fields unpacked into plain parameters and reshape CPU access results into
' semicolon-joined strings. DisconnetProxy disposes the proxy, drops the subscriptions and clears
' the field, so a later InitializeProxy starts fresh.
Imports System.Runtime.InteropServices
Imports EvreFen.RemoteAccess.Events.Args
Imports EvreFen.RemoteAccess.Rpc
Imports EvreFen.RemoteAccess.CommandAndQuerys.Commands
Imports EvreFen.RemoteAccess.CommandAndQuerys.Querys
Imports EvreFen.RemoteAccess.CommandAndQuerys
Imports EvreFen.RemoteAccess.Enums

Namespace RemoteAccess.Wrapper
    ''' <summary>
    ''' COM Client
    ''' </summary>
    <Guid("5ad2b827-447e-4d3b-9a8f-af7ddd4cdde4"), _
    ComClass("5ad2b827-447e-4d3b-9a8f-af7ddd4cdde4", "9e18633e-6f99-4cfe-886a-df7c07eed853", "ff79d856-bfca-4998-88e4-d6359ff1e6f1")> _
    Public Class NetRaWrapper
        ''' <summary>
        ''' These match the GUIDs in the ComClass attribute; COM identifies the class, its interface
        ''' and its event interface by these values.
        ''' </summary>
        Public Const ClassId As String = "5ad2b827-447e-4d3b-9a8f-af7ddd4cdde4"
        Public Const InterfaceId As String = "9e18633e-6f99-4cfe-886a-df7c07eed853"
        Public Const EventsId As String = "ff79d856-bfca-4998-88e4-d6359ff1e6f1"

        'Events cannot be exposed as public interface members, so publik events must be defined first in the wrapper and then be forwarded to the proxy

#Region "PublicEvents"
        Public Event ProxyStateChanged(ByVal state As ProxyState)
        ''' <summary>
        ''' Logs the new state to the console, then reraises only the state, dropping the sender and
        ''' the rest of the args.
        ''' </summary>
        Private Sub OnProxyStateChanged(ByVal sender As Object, ByVal e As ProxyArg)
            Console.WriteLine(String.Format("Proxy state changed: {0}", e.State))
            RaiseEvent ProxyStateChanged(e.State)
        End Sub

        Public Event ProxySessionStateChanged(ByVal state As ProxyState)
        ''' <summary>
        ''' Works like OnProxyStateChanged but for session state changes.
        ''' </summary>
        Private Sub OnProxySessionStateChanged(ByVal sender As Object, ByVal e As ProxyArg)
            Console.WriteLine(String.Format("Proxy session changed: {0}", e.State))
            RaiseEvent ProxySessionStateChanged(e.State)
        End Sub

        Public Event ProxyReceivedBytes(ByVal state As ProxyState, ByVal clientId As String, ByVal dataType As String, ByRef payload() As Byte)
        Private Sub OnProxyReceivedBytes(ByVal sender As Object, ByVal e As ProxyMessageArg)
            Console.WriteLine(String.Format("Proxy received bytes: {0}", e.Message.DataType))
            Dim payloadBytes As Byte() = Nothing
            ' A missing payload becomes an empty array, so handlers get no Nothing from that case;
            ' a non-null payload that is not a Byte() still comes out of TryCast as Nothing.
            If Not e.Message.Payload Is Nothing Then
                payloadBytes = TryCast(e.Message.Payload, Byte())
            Else
                payloadBytes = New Byte() {}
            End If
            RaiseEvent ProxyReceivedBytes(e.State, e.Message.ClientId, e.Message.DataType, payloadBytes)
        End Sub

        Public Event ProxyReceivedRpc(ByVal state As ProxyState, ByVal dataType As String, ByRef result As Object)
        Private Sub OnProxyReceivedRpc(ByVal sender As Object, ByVal e As ProxyRpcMessageArg)
            Console.WriteLine(String.Format("Proxy received rpc: {0}", e.Message.DataType))
            ' Two states get their Dictionary(Of String, String) result flattened into a String
            ' array of "position;serial;online;cpuClientId;userName;connectedAt" lines, and every
            ' other state forwards the raw result object unchanged.
            Select Case (e.State)
                Case ProxyState.UserCpuAcceess_Received
                    Dim resultObj As Dictionary(Of String, String) = TryCast(e.JsonMessage.Result, Dictionary(Of String, String))
                    ' The "index" entry holds the entry count and is removed from the received
                    ' dictionary itself, so later readers of e.JsonMessage.Result no longer see
                    ' it. Because VB array bounds are upper bounds, index "2" gives result(1),
                    ' which has two slots filled from the _0 and _1 keys, and index "0" gives an
                    ' empty array. Every key must exist for each i, or the lookup throws
                    ' KeyNotFoundException.
                    Dim index As Integer = Convert.ToInt32(resultObj("index"))
                    resultObj.Remove("index")
                    Dim result(index - 1) As String
                    For i As Integer = 0 To index - 1
                        Dim serialNumber = resultObj(String.Format("Serial_{0}", i))
                        Dim isOnline = resultObj(String.Format("IsOnline_{0}", i))
                        Dim cpuClientId = resultObj(String.Format("CpuApplicationClientId_{0}", i))
                        Dim userName = resultObj(String.Format("UserName_{0}", i))
                        Dim lastConnection = resultObj(String.Format("ConnectedAt_{0}", i))
                        ' The position i is written first so a receiver can map each line back to
                        ' its entry number.
                        result(i) = String.Format("{0};{1};{2};{3};{4};{5}", i, serialNumber, isOnline, cpuClientId, userName, lastConnection)
                    Next
                    RaiseEvent ProxyReceivedRpc(e.State, e.Message.DataType, result)
                Case ProxyState.CpuConnected_Successful
                    ' The result must be a Dictionary(Of String, String) holding these five keys
                    ' without a number suffix; a failed cast or a missing key throws.
                    Dim resultObj As Dictionary(Of String, String) = TryCast(e.JsonMessage.Result, Dictionary(Of String, String))
                    Dim result(0) As String
                    Dim serialNumber = resultObj("Serial")
                    Dim isOnline = resultObj("IsOnline")
                    Dim cpuClientId = resultObj("CpuApplicationClientId")
                    Dim userName = resultObj("UserName")
                    Dim lastConnection = resultObj("ConnectedAt")

                    ' -1 in the first field marks a single connected CPU rather than a list
                    ' position, while the line keeps the same six-field layout as the access list.
                    result(0) = String.Format("{0};{1};{2};{3};{4};{5}", -1, serialNumber, isOnline, cpuClientId, userName, lastConnection)

                    RaiseEvent ProxyReceivedRpc(e.State, e.Message.DataType, result)
                Case Else
                    RaiseEvent ProxyReceivedRpc(e.State, e.Message.DataType, e.JsonMessage.Result)
            End Select
        End Sub

        Public Event ProxyReceivedRpcError(ByVal state As ProxyState, ByVal dataType As String, ByVal errorCode As Integer, ByVal errorMsg As String)
        Private Sub OnProxyReceivedRpcError(ByVal sender As Object, ByVal e As ProxyRpcMessageArg)
            Console.WriteLine(String.Format("Proxy received rpc: {0}", e.Message.DataType))
            ' Needs JsonMessage.Error to be set; only its code and message reach the COM event,
            ' and its Data is not passed on.
            RaiseEvent ProxyReceivedRpcError(e.State, e.Message.DataType, e.JsonMessage.Error.Code, e.JsonMessage.Error.Message)
        End Sub

        ''' <summary>
        ''' Unlike the other events, this one keeps the EventHandler signature and forwards the
        ''' original sender and args unchanged.
        ''' </summary>
        Public Event ProxyDebugMessage As EventHandler(Of ProxyDebugMessageArg)
        Private Sub OnProxyDebugMessage(ByVal sender As Object, ByVal e As ProxyDebugMessageArg)
            Dim message As String = e.Message & vbCrLf
            message = String.Format("{0: HH:mm:ss} | Debug messsage | {1}", DateTime.Now, message)
            RaiseEvent ProxyDebugMessage(sender, e)
        End Sub
#End Region

        ''' <summary>
        ''' The single proxy. It is Nothing until InitializeProxy runs and again after
        ''' DisconnetProxy; every send method dereferences it, so calling them first throws
        ''' NullReferenceException.
        ''' </summary>
        Private m_proxy As IProxy

        ''' <summary>
        ''' Builds a Settings object from the keys and endpoint; it is only returned, not stored or
        ''' given to the proxy here.
        ''' </summary>
        Public Function InitializeSettings(ByVal appKey As String, ByVal companyKey As String, ByVal endpointAdr As String, ByVal endpointPort As Integer) As Settings
            Dim settings As New Settings(appKey, companyKey)
            settings.EndpointAddress = endpointAdr
            settings.EndpointPort = endpointPort
            Return settings
        End Function

        Public Function InitializeProxy() As IProxy
            ' Only the first call creates a proxy; later calls return the existing one without
            ' initializing it again.
            If (Me.m_proxy Is Nothing) Then
                Me.m_proxy = New RaProxy

                ' Handlers are attached before Initialize, so events raised during initialization
                ' already reach the wrapper.
                Me.RegisterHandler()

                Me.m_proxy.Initialize()
            End If
            Return Me.m_proxy
        End Function

        Public Function DisconnetProxy() As IProxy
            If (Not Me.m_proxy Is Nothing) Then
                ' The proxy is disposed before its handlers are removed, so events it raises while
                ' disposing are still forwarded.
                Me.m_proxy.Dispose()

                Me.UnRegisterHandler()

                Me.m_proxy = Nothing
            End If

            ' The return value is always Nothing here, whether or not a proxy existed.
            Return Me.m_proxy
        End Function

        Public Sub Login(ByVal appKey As String, ByVal clientId As String, ByVal userName As String, ByVal password As String, ByVal secret As String)
            ' All three send methods stamp origin RemoteAccessProxyLorvitorConfig and target
            ' RemoteAccessServer before handing the message to the proxy.
            Dim cmd As New CmdAuthenticateUser(appKey, clientId, userName, password, secret)
            cmd.Origin = OriginTarget.RemoteAccessProxyLorvitorConfig
            cmd.Target = OriginTarget.RemoteAccessServer
            Me.m_proxy.SendToServer(cmd)
        End Sub

        Public Sub GetUserCpuAccessList(ByVal appKey As String, ByVal userKey As String)
            Dim qry As New QueryGetUserCpuAccessList(appKey, userKey)
            qry.Origin = OriginTarget.RemoteAccessProxyLorvitorConfig
            qry.Target = OriginTarget.RemoteAccessServer
            Me.m_proxy.SendToServer(qry)
        End Sub

        Public Sub ConnectWithCpu(ByVal appKey As String, ByVal userClientId As String, ByVal cpuClientId As String, ByVal cpuSerial As String)
            Dim cmd As New CmdConnectWithCpu(appKey, userClientId, cpuClientId, cpuSerial)
            cmd.Origin = OriginTarget.RemoteAccessProxyLorvitorConfig
            cmd.Target = OriginTarget.RemoteAccessServer
            Me.m_proxy.SendToServer(cmd)
        End Sub

#Region "Private methods"
        ''' <summary>
        ''' Subscribes each of the six proxy events to its matching handler; UnRegisterHandler
        ''' removes the same six pairs, in a different order, which RemoveHandler does not depend
        ''' on.
        ''' </summary>
        Private Sub RegisterHandler()
            AddHandler Me.m_proxy.ProxyDebugMessage, AddressOf Me.OnProxyDebugMessage
            AddHandler Me.m_proxy.ProxyReceivedRpc, AddressOf Me.OnProxyReceivedRpc
            AddHandler Me.m_proxy.ProxyReceivedRpcError, AddressOf Me.OnProxyReceivedRpcError
            AddHandler Me.m_proxy.ProxyReceivedBytes, AddressOf Me.OnProxyReceivedBytes
            AddHandler Me.m_proxy.ProxySessionStateChanged, AddressOf Me.OnProxySessionStateChanged
            AddHandler Me.m_proxy.ProxyStateChanged, AddressOf Me.OnProxyStateChanged
        End Sub

        Private Sub UnRegisterHandler()
            RemoveHandler Me.m_proxy.ProxyReceivedRpc, AddressOf Me.OnProxyReceivedRpc
            RemoveHandler Me.m_proxy.ProxyReceivedBytes, AddressOf Me.OnProxyReceivedBytes
            RemoveHandler Me.m_proxy.ProxySessionStateChanged, AddressOf Me.OnProxySessionStateChanged
            RemoveHandler Me.m_proxy.ProxyStateChanged, AddressOf Me.OnProxyStateChanged
            RemoveHandler Me.m_proxy.ProxyReceivedRpcError, AddressOf Me.OnProxyReceivedRpcError
            RemoveHandler Me.m_proxy.ProxyDebugMessage, AddressOf Me.OnProxyDebugMessage
        End Sub
#End Region

    End Class
End Namespace
