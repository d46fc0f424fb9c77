Imports EvreFen.RemoteAccess.Rpc

Namespace RemoteAccess.CommandAndQuerys.Querys

    Public Class QueryGetUserCpuAccessList
        Inherits Query

        Public Sub New(appKey As String, userKey As String)
            MyBase.New(appKey)

            Me.RpcMessage = Me.CreateMessage(New String() {userKey})
        End Sub

        Private Function CreateMessage(obj As Object) As JsonRpcMessage
            Dim msg As New JsonRpcMessage With {
                .Method = "GetUserCpuAccessList",
                .Params = obj,
                .Id = Me.Id.ToString().ToUpper()
            }
            Return msg
        End Function

    End Class

End Namespace
