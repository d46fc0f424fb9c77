' Contract for a disposable proxy. Callers send it commands, queries, or raw loader, CPU and
' terminal bytes, and it reports state and session changes, received bytes, RPC results and
' errors, and debug text through its events.
Imports EvreFen.RemoteAccess.Events.Args
Imports EvreFen.RemoteAccess.CommandAndQuerys

Public Interface IProxy
    Inherits IDisposable

    Sub Initialize()
    Sub SendToServer(ByVal cmd As Command)
    Sub SendToServer(ByVal qry As Query)
    Sub SendLoaderMessage(ByVal loaderData As Byte())
    Sub SendCpuMessage(ByVal cpuData As Byte())
    Sub SendTerminalMessage(ByVal terminalData As Byte())

    Event ProxyStateChanged As EventHandler(Of ProxyArg)
    Event ProxySessionStateChanged As EventHandler(Of ProxyArg)
    Event ProxyReceivedBytes As EventHandler(Of ProxyMessageArg)
    Event ProxyReceivedRpc As EventHandler(Of ProxyRpcMessageArg)
    Event ProxyReceivedRpcError As EventHandler(Of ProxyRpcMessageArg)
    Event ProxyDebugMessage As EventHandler(Of ProxyDebugMessageArg)
End Interface
