' Error part of a JSON-RPC message: a numeric code, the message text and extra data.
Namespace RemoteAccess.Rpc
    Public Class JsonRpcError
        Public Code As Integer
        Public Message As String
        Public Data As Object
    End Class
End Namespace
