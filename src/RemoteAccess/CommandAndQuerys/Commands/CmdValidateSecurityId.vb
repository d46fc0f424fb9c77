Imports EvreFen.RemoteAccess.Rpc

Namespace RemoteAccess.CommandAndQuerys.Commands

    Public Class CmdValidateSecurityId
        Inherits Command


        ''' <summary>
        ''' securityStamp and userKey must be non-empty; no clientId is involved in this call.
        ''' </summary>
        Public Sub New(appKey As String, securityStamp As String, userKey As String)
            MyBase.New(appKey)

            If String.IsNullOrEmpty(securityStamp) Then Throw New ArgumentNullException("securityStamp")
            If String.IsNullOrEmpty(userKey) Then Throw New ArgumentNullException("userKey")
            ' userKey is placed before securityStamp, which is the reverse of their constructor
            ' order.
            Me.RpcMessage = Me.CreateMessage(New String() {appKey, userKey, securityStamp})
        End Sub

        Private Function CreateMessage(parameters As Object) As JsonRpcMessage
            Return New JsonRpcMessage With {
                .Method = "ValidateSecurityId",
                .Params = parameters,
                .Id = Me.Id.ToString().ToUpper()
            }
        End Function

    End Class
End Namespace
