Imports EvreFen.RemoteAccess.Extension
Imports EvreFen.RemoteAccess.Rpc

Namespace RemoteAccess.CommandAndQuerys.Commands

    ''' <summary>
    ''' Requires non-empty clientId, username, password and secret, and throws ArgumentNullException
    ''' on the first one that is empty; appKey goes to the base constructor without a check here.
    ''' </summary>
    Public Class CmdAuthenticateUser
        Inherits Command

        Public Sub New(appKey As String, clientId As String, username As String, password As String, secret As String)
            MyBase.New(appKey)

            If String.IsNullOrEmpty(clientId) Then Throw New ArgumentNullException("clientId")
            If String.IsNullOrEmpty(username) Then Throw New ArgumentNullException("username")
            If String.IsNullOrEmpty(password) Then Throw New ArgumentNullException("password")
            If String.IsNullOrEmpty(secret) Then Throw New ArgumentNullException("secret")
            ' clientId is also the encryption key, so it must be Guid text; otherwise the Guid
            ' constructor inside EncryptToBase64String throws before any message is built.
            Dim pwd As String = SecurityMethods.EncryptToBase64String(password, clientId)
            ' Params is a plain array, so the values are told apart only by position: clientId,
            ' appKey, secret, username, then the encrypted password.
            MyBase.RpcMessage = Me.CreateMessage(New String() {clientId, appKey, secret, username, pwd})
        End Sub

        ''' <summary>
        ''' The message Id is the upper-cased text of this command's Id, which lets a reply be
        ''' matched back to the command that sent it.
        ''' </summary>
        Private Function CreateMessage(parameters As Object) As JsonRpcMessage
            Return New JsonRpcMessage With {
                .Method = "TryLoginSqlUser",
                .Params = parameters,
                .Id = Me.Id.ToString().ToUpper()
            }
        End Function

    End Class

End Namespace
