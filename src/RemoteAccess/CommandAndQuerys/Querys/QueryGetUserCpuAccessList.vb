Imports EvreFen.RemoteAccess.Rpc

Namespace RemoteAccess.CommandAndQuerys.Querys

    Public Class QueryGetUserCpuAccessList
        Inherits Query

        ''' <summary>
        ''' userKey is not checked, so an empty value or Nothing goes into Params as it is.
        ''' </summary>
        Public Sub New(appKey As String, userKey As String)
            MyBase.New(appKey)

            Me.RpcMessage = Me.CreateMessage(New String() {userKey})
        End Sub

        ''' <summary>
        ''' Builds a GetUserCpuAccessList call carrying only userKey, with the Id taken from this
        ''' query's Id and upper-cased.
        ''' </summary>
        Private Function CreateMessage(parameters As Object) As JsonRpcMessage
            Return New JsonRpcMessage With {
                .Method = "GetUserCpuAccessList",
                .Params = parameters,
                .Id = Me.Id.ToString().ToUpper()
            }
        End Function

    End Class

End Namespace
