Imports EvreFen.RemoteAccess.Com
Imports EvreFen.RemoteAccess.Enums
Imports EvreFen.RemoteAccess.Rpc

Namespace RemoteAccess.Events.Args

    ''' <summary>
    ''' Base event data that carries the proxy's ProxyState; the derived classes add the message
    ''' they report.
    ''' </summary>
    Public Class ProxyArg
        Inherits EventArgs

        Public Property State As ProxyState

        ''' <summary>
        ''' State keeps the enum's default value.
        ''' </summary>
        Public Sub New()
        End Sub

        Public Sub New(state As ProxyState)
            Me.State = state
        End Sub

    End Class

    Public Class ProxyDebugMessageArg
        Inherits ProxyArg

        Public Property Message As String


        Public Sub New()
        End Sub

        ''' <summary>
        ''' Always marks the event as ProxyState.Debug, whatever the message says.
        ''' </summary>
        Public Sub New(msg As String)
            MyBase.New(ProxyState.Debug)
            Me.Message = msg
        End Sub
    End Class

    Public Class ProxyMessageArg
        Inherits ProxyArg

        ''' <summary>
        ''' Carries an RAMessage alongside the state given by the caller.
        ''' </summary>
        Public Property Message As RAMessage

        Public Sub New()
        End Sub

        Public Sub New(state As ProxyState, msg As RAMessage)
            MyBase.New(state)
            Me.Message = msg
        End Sub

    End Class

    Public Class ProxyRpcMessageArg
        Inherits ProxyArg

        ''' <summary>
        ''' Message holds the RAMessage, and JsonMessage holds the decoded JsonRpcMessage when there
        ''' is one.
        ''' </summary>
        Public Property Message As RAMessage
        Public Property JsonMessage As JsonRpcMessage

        Public Sub New()
        End Sub

        ''' <summary>
        ''' Forwards to the three-argument constructor with JsonMessage set to Nothing.
        ''' </summary>
        Public Sub New(state As ProxyState, rpcMsg As RAMessage)
            Me.New(state, rpcMsg, Nothing)
        End Sub

        ''' <summary>
        ''' Does not pass a state to the base, so State stays at the enum's default value.
        ''' </summary>
        Public Sub New(rpcMsg As RAMessage, jsonMsg As JsonRpcMessage)
            Me.Message = rpcMsg
            Me.JsonMessage = jsonMsg
        End Sub

        ''' <summary>
        ''' The only constructor here that sets the state and both messages together.
        ''' </summary>
        Public Sub New(state As ProxyState, rpcMsg As RAMessage, jsonMsg As JsonRpcMessage)
            MyBase.New(state)
            Me.Message = rpcMsg
            Me.JsonMessage = jsonMsg
        End Sub

    End Class

End Namespace
