Imports EvreFen.RemoteAccess.Rpc

Namespace RemoteAccess.CommandAndQuerys.Commands

    Public Class CmdLogoutUser
        Inherits Command

        ''' <summary>
        ''' Needs only a non-empty clientId.
        ''' </summary>
        Public Sub New(appKey As String, clientId As String)
            MyBase.New(appKey)

            If String.IsNullOrEmpty(clientId) Then Throw New ArgumentNullException("clientId")
            ' clientId comes before appKey, which is the same order the login command uses for its
            ' first two values.
            MyBase.RpcMessage = Me.CreateMessage(New String() {clientId, appKey})
        End Sub

        Private Function CreateMessage(parameters As Object) As JsonRpcMessage
            Return New JsonRpcMessage With {
                .Method = "TryLogoutSqlUser",
                .Params = parameters,
                .Id = Me.Id.ToString().ToUpper()
            }
        End Function

    End Class

End Namespace
