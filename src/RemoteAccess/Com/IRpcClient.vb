' Contract for a disposable client that raises received RPC messages and RPC errors as events.
Imports EvreFen.RemoteAccess.Events.Args

Namespace RemoteAccess.Com
    Public Interface IRpcClient
        Inherits IDisposable

        Event ReceivedRpcMessage As EventHandler(Of ProxyRpcMessageArg)
        Event ReceivedRpcMessageError As EventHandler(Of ProxyRpcMessageArg)
    End Interface
End Namespace
