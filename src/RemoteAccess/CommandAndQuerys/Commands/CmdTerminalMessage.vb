Imports EvreFen.RemoteAccess.Rpc

Namespace RemoteAccess.CommandAndQuerys.Commands

    Public Class CmdTerminalMessage
        Inherits Command

        ''' <summary>
        ''' Only clientId is validated; the other strings and terminalData are sent as given, even
        ''' when empty or Nothing.
        ''' </summary>
        Public Sub New(appKey As String, clientId As String, securityStamp As String, accessToken As String, userKey As String, terminalData() As Byte)
            MyBase.New(appKey)

            If String.IsNullOrEmpty(clientId) Then Throw New ArgumentNullException("clientId")
            ' Uses the same six-slot layout as CmdCpuMessage and CmdLoaderMessage, with the byte
            ' payload last.
            Me.RpcMessage = Me.CreateMessage(New Object() {appKey, clientId, securityStamp, accessToken, userKey, terminalData})
        End Sub

        Private Function CreateMessage(parameters As Object) As JsonRpcMessage
            Return New JsonRpcMessage With {
                .Method = "TerminalMessage",
                .Params = parameters,
                .Id = Me.Id.ToString().ToUpper()
            }
        End Function

    End Class
End Namespace
