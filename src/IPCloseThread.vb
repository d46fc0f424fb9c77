' Tears down one IPSession: it closes the session's secure stream or socket, asks the session's
' connect, send and receive threads to stop, and waits a short while for each to reach
' THREAD_ENDED. Whatever happens on the way, the Finally block raises the closed and DISCONNECTED
' events, clears the session's connecting and closing flags and sets CanRemove. ThreadState goes
' from THREAD_STARTING through THREAD_STARTED to THREAD_ENDED. RequestStop sets a flag that ends
' the wait loops early.
Imports System.Net.Sockets

''' <summary>
''' the IPCloseThread Class
''' </summary>
'''
Public Class IPCloseThread

    ''' <summary>
    ''' the delegate for the IP sessions
    ''' </summary>
    Private ReadOnly myIPDelegate As IPConnectionDelegate
    ''' <summary>
    ''' the session for the IP connection
    ''' </summary>
    Private ReadOnly mySession As IPSession
    ''' <summary>
    ''' state of the current thread
    ''' </summary>
    Private myThreadState As THREAD_STATE
    ''' <summary>
    ''' state of the current shouldStop
    ''' </summary>
    Private myShouldStop As Boolean

    ''' <summary>
    ''' The class IPCloseThread Sub New()
    ''' sets initial parameter
    ''' </summary>
    ''' <param name="ipDelegate">The IP delegate.</param>
    ''' <param name="session">The session.</param>
    Public Sub New(ByVal ipDelegate As IPConnectionDelegate, ByVal session As IPSession)
        myIPDelegate = ipDelegate
        mySession = session
        ThreadState = THREAD_STATE.THREAD_STARTING
    End Sub


    ''' <summary>
    ''' Thread state
    ''' </summary>
    ''' 
    ''' <value>where of type THREAD_STATE</value>
    ''' 
    ''' <remarks>.</remarks>
    '''
    Public Property ThreadState() As THREAD_STATE
        Get
            Return myThreadState
        End Get
        Set(ByVal value As THREAD_STATE)
            myThreadState = value
        End Set
    End Property


    ''' <summary>
    ''' Close the connection
    ''' </summary>
    ''' 
    ''' <remarks>.</remarks>
    '''
    Public Sub Close()
        Dim shouldSendConnectionClosed As Boolean

        Try
            myThreadState = THREAD_STATE.THREAD_STARTED

            ' Read before anything is closed, so the Finally block decides on
            ' EventConnectionClosed from the session's value on entry; if an exception comes
            ' before this line, the local stays False and no closed event is raised.
            shouldSendConnectionClosed = mySession.ShouldSendConnectionClosed

            If myIPDelegate.DebugType > DEBUG_TYPE.DEBUG_DEFAULT Then myIPDelegate.EventLogMessage(mySession.ID, "Closing session")

            ' Errors while closing the socket are reported inside CloseSocket and do not prevent
            ' the thread shutdown below.
            CloseSocket()

            If Not IsNothing(mySession.ConnectThread) Then

                mySession.ConnectThread.RequestStop()

                ' The wait is bounded: it polls every 100 ms and gives up once IPSystemTime.Ticks
                ' has moved more than 10 past waitStart, or as soon as RequestStop sets
                ' myShouldStop.
                If mySession.ConnectThread.ThreadState < THREAD_STATE.THREAD_ENDED Then
                    If myIPDelegate.DebugType > DEBUG_TYPE.DEBUG_DEFAULT Then myIPDelegate.EventLogMessage(mySession.ID, "Waiting for Connection Thread end")
                    Dim waitStart As Integer = myIPDelegate.IPSystemTime.Ticks
                    While mySession.ConnectThread.ThreadState < THREAD_STATE.THREAD_ENDED And Not myShouldStop
                        System.Threading.Thread.Sleep(100)
                        If myIPDelegate.IPSystemTime.Ticks - waitStart > 10 Then Exit While
                    End While
                End If
            End If

            If Not IsNothing(mySession.SendThread) Then

                mySession.SendThread.RequestStop()

                If mySession.SendThread.ThreadState < THREAD_STATE.THREAD_ENDED Then
                    If myIPDelegate.DebugType > DEBUG_TYPE.DEBUG_DEFAULT Then myIPDelegate.EventLogMessage(mySession.ID, "Waiting for Send Thread end")
                    Dim waitStart As Integer = myIPDelegate.IPSystemTime.Ticks
                    ' Unlike the connect wait, this loop waits for exactly THREAD_ENDED rather
                    ' than any later state; the same 100 ms poll and 10-tick limit apply.
                    While Not mySession.SendThread.ThreadState = THREAD_STATE.THREAD_ENDED And Not myShouldStop
                        System.Threading.Thread.Sleep(100)
                        If myIPDelegate.IPSystemTime.Ticks - waitStart > 10 Then Exit While
                    End While
                End If
            End If

            If Not IsNothing(mySession.ReceiveThread) Then

                mySession.ReceiveThread.RequestStop()

                If mySession.ReceiveThread.ThreadState < THREAD_STATE.THREAD_ENDED Then
                    If myIPDelegate.DebugType > DEBUG_TYPE.DEBUG_DEFAULT Then myIPDelegate.EventLogMessage(mySession.ID, "Waiting for Receive Thread end")
                    Dim waitStart As Integer = myIPDelegate.IPSystemTime.Ticks
                    While Not mySession.ReceiveThread.ThreadState = THREAD_STATE.THREAD_ENDED And Not myShouldStop
                        System.Threading.Thread.Sleep(100)
                        If myIPDelegate.IPSystemTime.Ticks - waitStart > 10 Then Exit While
                    End While
                End If
            End If

            If myIPDelegate.DebugType > DEBUG_TYPE.DEBUG_DEFAULT Then myIPDelegate.EventLogMessage(mySession.ID, "Session closed")

        Catch ex As Exception

            ' Errors are reported, not rethrown; the Finally block still performs the cleanup.
            myIPDelegate.EventExceptionError(mySession.ID, "Session Close:" & ex.ToString)

        Finally
            Try
                ' The inner Try swallows any exception, so a failure in one event handler leaves
                ' the later flags and THREAD_ENDED unset.
                Dim sID As Integer = mySession.ID

                If shouldSendConnectionClosed Then myIPDelegate.EventConnectionClosed(sID)

                ' Cleared so that a second close of this session reads False at the capture on
                ' entry and raises no second closed event.
                mySession.ShouldSendConnectionClosed = False

                mySession.IsClosing = False
                mySession.IsConnecting = False
                ' CanRemove becomes True only here; IPConnectThread sets it False when a
                ' connection attempt begins.
                mySession.CanRemove = True

                myIPDelegate.EventConnectionStateChanged(sID, CONNECTION_STATE.DISCONNECTED)

                ' Set last, so anyone polling for THREAD_ENDED sees the session already
                ' disconnected and removable.
                myThreadState = THREAD_STATE.THREAD_ENDED

            Catch ex As Exception

            End Try
        End Try
    End Sub


    ''' <summary>
    ''' Close Thread request
    ''' </summary>
    ''' 
    ''' <remarks>.</remarks>
    '''
    Public Sub RequestStop()
        ' Has no effect once Close has finished, so a late request cannot move THREAD_ENDED back
        ' to THREAD_ENDING.
        If myThreadState < THREAD_STATE.THREAD_ENDED Then
            ThreadState = THREAD_STATE.THREAD_ENDING

            myShouldStop = True
        End If
    End Sub

    ''' <summary>
    '''  Close Socket request
    ''' </summary>
    ''' 
    ''' <remarks>.</remarks>
    '''
    Private Sub CloseSocket()
        Try
            ' A SecureStream takes precedence: when present, only it is closed and the TcpClient
            ' and Socket branch is skipped.
            If Not IsNothing(mySession.SecureStream) Then
                If myIPDelegate.DebugType > DEBUG_TYPE.DEBUG_DEFAULT Then myIPDelegate.EventLogMessage(mySession.ID, "Closing socket")

                mySession.SecureStream.Close()

            ElseIf Not IsNothing(mySession.Socket) Then
                If myIPDelegate.DebugType > DEBUG_TYPE.DEBUG_DEFAULT Then myIPDelegate.EventLogMessage(mySession.ID, "Closing socket")

                ' With a TcpClient, the socket is shut down in both directions before the client
                ' is closed; a Shutdown failure, such as on a socket that never connected, is
                ' ignored so the Close still runs.
                If Not IsNothing(mySession.TcpClient) Then
                    If Not IsNothing(mySession.TcpClient.Client) AndAlso Not IsNothing(mySession.Socket) Then
                        Try
                            mySession.TcpClient.Client.Shutdown(SocketShutdown.Both)

                        Catch ex As Exception

                        End Try
                    End If
                    If Not IsNothing(mySession.TcpClient.Client) Then mySession.TcpClient.Close()
                Else
                    If Not IsNothing(mySession.Socket) Then mySession.Socket.Close()
                End If
            End If

        Catch ex As Exception
            myIPDelegate.EventExceptionError(mySession.ID, "Close socket exception:" & ex.ToString)
        End Try
    End Sub

End Class
