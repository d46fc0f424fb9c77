' Contract for a disposable network client that connects to an IP endpoint and reports connect,
' disconnect, failure, timeout and communication errors as events carrying connection info.
' Received messages, receive errors and debug output also arrive as events. It exposes the active
' connection ID, the client ID and token values, and whether it is started or cancellation was
' requested.
Namespace RemoteAccess.Com
    Public Interface IClient
        Inherits IDisposable

        Event EndpointConnected As EventHandler(Of IPConnectionInfo)
        Event EndpointDisconnected As EventHandler(Of IPConnectionInfo)
        Event CommunicationError As EventHandler(Of IPConnectionInfo)
        Event ConnectionFailed As EventHandler(Of IPConnectionInfo)
        Event ConnectionTimeout As EventHandler(Of IPConnectionInfo)
        Event ReceivedBytes As EventHandler(Of RAMessage)
        Event ReceivedBytesError As EventHandler(Of RAMessage)
        Event DebugMessage As EventHandler(Of DebugMessage)

        ReadOnly Property ActiveConnectionID As Integer
        ReadOnly Property ClientID As String
        ReadOnly Property AccessToken As String
        ReadOnly Property RefreshToken As String
        ReadOnly Property SecurityStamp As String
        ReadOnly Property IsStarted As Boolean
        ReadOnly Property IsCancellationRequested As Boolean

        Sub Connect(ByVal ipAdr As String, ByVal port As Integer, ByVal respTimeout As Integer, ByVal debugType As String)
        ''' <summary>
        ''' Overload of Connect that also takes a security level and a security upgrade level.
        ''' </summary>
        Sub Connect(ByVal ipAdr As String, ByVal port As Integer, ByVal secLevel As SECURITY_LEVEL, ByVal secUpgLevel As SECURITY_LEVEL, ByVal respTimeout As Integer, ByVal debugType As String)
    End Interface
End Namespace
