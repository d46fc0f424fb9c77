Imports EvreFen.RemoteAccess.Rpc

Namespace RemoteAccess.CommandAndQuerys.Commands

    Public Class CmdCpuMessage
        Inherits Command

        Public Sub New(appKey As String, clientId As String, securityStamp As String, accessToken As String, userKey As String, cpuData() As Byte)
            MyBase.New(appKey)

            If String.IsNullOrEmpty(clientId) Then Throw New ArgumentNullException("clientId")
            Me.RpcMessage = Me.CreateMessage(New Object() {appKey, clientId, securityStamp, accessToken, userKey, cpuData})
        End Sub

        Private Function CreateMessage(obj As Object) As JsonRpcMessage
            Dim msg As New JsonRpcMessage With {
                .Method = "CpuMessage",
                .Params = obj,
                .Id = Me.Id.ToString().ToUpper()
            }
            Return msg
        End Function

    End Class
End Namespace
