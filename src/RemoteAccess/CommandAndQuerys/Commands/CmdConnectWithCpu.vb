Imports EvreFen.RemoteAccess.Rpc

Namespace RemoteAccess.CommandAndQuerys.Commands

    Public Class CmdConnectWithCpu
        Inherits Command

        ''' <summary>
        ''' Each of the three ids must be non-empty; appKey is only handed to the base and is not
        ''' part of the RPC parameters.
        ''' </summary>
        Public Sub New(appKey As String, userClientId As String, cpuClientId As String, serial As String)
            MyBase.New(appKey)

            If String.IsNullOrEmpty(userClientId) Then
                Throw New ArgumentNullException("userClientId")
            End If
            If String.IsNullOrEmpty(cpuClientId) Then
                Throw New ArgumentNullException("cpuClientId")
            End If
            If String.IsNullOrEmpty(serial) Then
                Throw New ArgumentNullException("serial")
            End If
            ' Params holds exactly three strings, with userClientId first, cpuClientId second and
            ' serial third.
            Me.RpcMessage = Me.CreateMessage(New String() {userClientId, cpuClientId, serial})
        End Sub

        ''' <summary>
        ''' Wraps the parameters in a TryConnectWithCpu call whose Id is the upper-cased text of
        ''' this command's Id.
        ''' </summary>
        Private Function CreateMessage(parameters As Object) As JsonRpcMessage
            Return New JsonRpcMessage With {
                .Method = "TryConnectWithCpu",
                .Params = parameters,
                .Id = Me.Id.ToString().ToUpper()
            }
        End Function

    End Class

End Namespace
