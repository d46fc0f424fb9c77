' JSON-RPC message with a fixed private version string "2.0", an ID, a method and params for
' requests, and a result or error for replies.
Namespace RemoteAccess.Rpc
    Public Class JsonRpcMessage
        Private JsonRpc As String = "2.0"
        Public Id As Object
        Public Method As String
        Public Params As Object
        Public Result As Object
        Public [Error] As JsonRpcError
    End Class
End Namespace
