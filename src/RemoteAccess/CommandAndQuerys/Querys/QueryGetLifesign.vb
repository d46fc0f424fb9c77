Imports EvreFen.RemoteAccess.Rpc

Namespace RemoteAccess.CommandAndQuerys.Querys

    Public Class QueryGetLifesign
        Inherits Query

        Public Sub New(appKey As String, clientId As String)
            MyBase.New(appKey)

            If String.IsNullOrEmpty(clientId) Then Throw New ArgumentNullException("clientId")
            Me.RpcMessage = Me.CreateMessage(New String() {clientId})
        End Sub

        Private Function CreateMessage(obj As Object) As JsonRpcMessage
            Dim msg As New JsonRpcMessage With {
                .Method = "GetLifesign",
                .Params = obj,
                .Id = Me.Id.ToString().ToUpper()
            }
            Return msg
        End Function

    End Class

End Namespace
