Imports EvreFen.RemoteAccess.Rpc

Namespace RemoteAccess.CommandAndQuerys.Commands

    Public Class CmdLoaderMessage
        Inherits Command

        ''' <summary>
        ''' Only clientId is checked; the stamp, token, user key and loaderData are forwarded
        ''' unchecked, possibly empty or Nothing.
        ''' </summary>
        Public Sub New(appKey As String, clientId As String, securityStamp As String, accessToken As String, userKey As String, loaderData() As Byte)
            MyBase.New(appKey)

            If String.IsNullOrEmpty(clientId) Then Throw New ArgumentNullException("clientId")
            ' The array is Object-typed so that loaderData can sit last, after the five strings.
            Me.RpcMessage = Me.CreateMessage(New Object() {appKey, clientId, securityStamp, accessToken, userKey, loaderData})
        End Sub

        Private Function CreateMessage(parameters As Object) As JsonRpcMessage
            Return New JsonRpcMessage With {
                .Method = "LoaderMessage",
                .Params = parameters,
                .Id = Me.Id.ToString().ToUpper()
            }
        End Function

    End Class

End Namespace
