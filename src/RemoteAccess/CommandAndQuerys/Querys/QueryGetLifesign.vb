Imports EvreFen.RemoteAccess.Rpc

Namespace RemoteAccess.CommandAndQuerys.Querys

    Public Class QueryGetLifesign
        Inherits Query

        ''' <summary>
        ''' Requires a non-empty clientId, which is the only RPC parameter; appKey is used only by
        ''' the base.
        ''' </summary>
        Public Sub New(appKey As String, clientId As String)
            MyBase.New(appKey)

            If String.IsNullOrEmpty(clientId) Then Throw New ArgumentNullException("clientId")
            ' The single-element array still keeps Params in the same positional array form that
            ' the other messages use.
            Me.RpcMessage = Me.CreateMessage(New String() {clientId})
        End Sub

        Private Function CreateMessage(parameters As Object) As JsonRpcMessage
            Return New JsonRpcMessage With {
                .Method = "GetLifesign",
                .Params = parameters,
                .Id = Me.Id.ToString().ToUpper()
            }
        End Function

    End Class

End Namespace
