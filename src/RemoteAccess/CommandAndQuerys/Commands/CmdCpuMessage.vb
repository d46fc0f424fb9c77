Imports EvreFen.RemoteAccess.Rpc

Namespace RemoteAccess.CommandAndQuerys.Commands

    Public Class CmdCpuMessage
        Inherits Command

        ''' <summary>
        ''' Only clientId is checked; securityStamp, accessToken, userKey and cpuData pass through
        ''' even when empty or Nothing.
        ''' </summary>
        Public Sub New(appKey As String, clientId As String, securityStamp As String, accessToken As String, userKey As String, cpuData() As Byte)
            MyBase.New(appKey)

            If String.IsNullOrEmpty(clientId) Then Throw New ArgumentNullException("clientId")
            ' An Object array is used because the last element is a byte array rather than a
            ' string.
            Me.RpcMessage = Me.CreateMessage(New Object() {appKey, clientId, securityStamp, accessToken, userKey, cpuData})
        End Sub

        Private Function CreateMessage(parameters As Object) As JsonRpcMessage
            Return New JsonRpcMessage With {
                .Method = "CpuMessage",
                .Params = parameters,
                .Id = Me.Id.ToString().ToUpper()
            }
        End Function

    End Class
End Namespace
