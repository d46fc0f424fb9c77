Imports EvreFen.RemoteAccess.Rpc

Namespace RemoteAccess.CommandAndQuerys.Commands

    Public Class CmdRefreshSecurityToken
        Inherits Command

        ''' <summary>
        ''' Every argument after appKey must be non-empty, and an empty one throws
        ''' ArgumentNullException.
        ''' </summary>
        Public Sub New(appKey As String, clientId As String, securityStamp As String, refreshToken As String, userKey As String)
            MyBase.New(appKey)

            If String.IsNullOrEmpty(clientId) Then Throw New ArgumentNullException("clientId")
            If String.IsNullOrEmpty(securityStamp) Then Throw New ArgumentNullException("securityStamp")
            If String.IsNullOrEmpty(refreshToken) Then Throw New ArgumentNullException("refreshToken")
            If String.IsNullOrEmpty(userKey) Then Throw New ArgumentNullException("userKey")
            ' The order matches CmdCheckSecurityId, with refreshToken in the slot where that
            ' command sends accessToken: appKey, clientId, securityStamp, refreshToken, userKey.
            Me.RpcMessage = Me.CreateMessage(New String() {appKey, clientId, securityStamp, refreshToken, userKey})
        End Sub

        ''' <summary>
        ''' The method name is RefreshSecurityToken, and the Id is the upper-cased text of this
        ''' command's Id.
        ''' </summary>
        Private Function CreateMessage(parameters As Object) As JsonRpcMessage
            Return New JsonRpcMessage With {
                .Method = "RefreshSecurityToken",
                .Params = parameters,
                .Id = Me.Id.ToString().ToUpper()
            }
        End Function

    End Class
End Namespace
