' Provides a once-per-second tick clock and a watchdog thread that polices the connection
' delegate's sessions. IPSystemTime returns Ticks from a supplied INOXClass. Without one, it runs
' a nested SystemTicksThread worker that raises its own counter and seconds since 2000 each
' second, and reading Ticks starts that worker on demand. IPWatchdogThread wakes every 100 ms on a
' background thread and snapshots the session keys under the table's SyncRoot. About once a second
' it compares each session's time stamps with the delegate's IPSystemTime.Ticks to flag timeouts,
' disconnect, remove and send random data. A stop request ends the watchdog only once no session
' keys remain.
Partial Public Class IPSystemTime

    ''' <summary>
    ''' The worker increments this once right after starting and then once per second, so after
    ''' about 2.5 seconds it is 3.
    ''' </summary>
    Private mySystemTicks As Integer
    Private mySystemTickCounterStarted As Boolean
    Private ReadOnly mySyncRoot As New Object
    ''' <summary>
    ''' Whole seconds from myStartDate to the wall clock, refreshed on each tick; it is 0 until the
    ''' first tick.
    ''' </summary>
    Private mySecondsSince2000Now As Integer
    Private ReadOnly myStartDate As Date

    ''' <summary>
    ''' Runs on the worker thread and reports its lifecycle through the owner's
    ''' ThreadStateSystemTicks, which StopSystemTickCounter polls.
    ''' </summary>
    Private Class SystemTicksThread

        Private ReadOnly myIPDelegate As IPThreadDelegate
        ''' <summary>
        ''' Read once per pass, so a stop takes effect only after the current one-second sleep.
        ''' </summary>
        Private myShouldStop As Boolean = False
        Private ReadOnly myDelegateSystemTime As IPSystemTime

        Public Sub New(ByVal ipDelegate As IPThreadDelegate, ByVal delegateSystemTime As IPSystemTime)
            myIPDelegate = ipDelegate
            myDelegateSystemTime = delegateSystemTime
            myDelegateSystemTime.ThreadStateSystemTicks = THREAD_STATE.THREAD_STARTING
        End Sub

        Public Sub StartTicks()
            myDelegateSystemTime.ThreadStateSystemTicks = THREAD_STATE.THREAD_STARTED
            While Not myShouldStop
                Try
                    myDelegateSystemTime.IncrementTicks()
                Catch ex As Exception
                    ' The error is reported and the loop continues, so one failing tick does not
                    ' stop the clock.
                    myIPDelegate.EventExceptionError(THREAD_ID.THREAD_ID_WATCHDOG, "Start Ticks " & ex.ToString)
                End Try
                Threading.Thread.Sleep(1000)
            End While
            myDelegateSystemTime.ThreadStateSystemTicks = THREAD_STATE.THREAD_ENDED
        End Sub

        Public Sub StopTicks()
            myDelegateSystemTime.ThreadStateSystemTicks = THREAD_STATE.THREAD_ENDING
            myShouldStop = True
        End Sub
    End Class

    ''' <summary>
    ''' Day and month are both 01, so CDate gives the same date whichever day/month order the
    ''' current culture uses.
    ''' </summary>
    Private Const NULL_TIME As String = "01/01/2000 00:00:00"

    Private mySystemTick As SystemTicksThread
    Private mySystemTickThread As Threading.Thread
    ''' <summary>
    ''' When set, Ticks is delegated to it and never starts the internal worker.
    ''' </summary>
    Private ReadOnly myLorvitorClass As INOXClass
    Private ReadOnly myIPDelegate As IPThreadDelegate
    Private myThreadStateSystemTicks As THREAD_STATE
    Public Property ThreadStateSystemTicks() As THREAD_STATE
        Get
            Return myThreadStateSystemTicks
        End Get
        Set(ByVal value As THREAD_STATE)
            myThreadStateSystemTicks = value
        End Set
    End Property
    ''' <summary>
    ''' With no lorvitorClass, this instance keeps its own counter from 2000-01-01 and starts it at
    ''' once. Otherwise Ticks is read from lorvitorClass and myStartDate is never set.
    ''' </summary>
    Public Sub New(ByVal ipDelegate As IPThreadDelegate, ByVal lorvitorClass As INOXClass)
        myIPDelegate = ipDelegate
        myThreadStateSystemTicks = THREAD_STATE.THREAD_ENDED
        If IsNothing(lorvitorClass) Then
            myStartDate = CDate(NULL_TIME)
            StartSystemTickCounter()
        Else
            myLorvitorClass = lorvitorClass
        End If
    End Sub

    ''' <summary>
    ''' Waits while the worker thread runs. The worker sets THREAD_ENDED after its current
    ''' one-second sleep, so this can block for about a second.
    ''' </summary>
    Public Sub StopSystemTickCounter()
        ' No worker exists, for example when ticks come from lorvitorClass, so there is nothing to
        ' stop.
        If Not IsNothing(mySystemTick) Then
            mySystemTick.StopTicks()
            If mySystemTickThread.IsAlive Then
                While myThreadStateSystemTicks <> THREAD_STATE.THREAD_ENDED
                    Threading.Thread.Sleep(1)
                End While
            End If
            ' A later read of Ticks starts the counter again.
            mySystemTickCounterStarted = False
        End If
    End Sub

    ''' <summary>
    ''' Starts the worker that raises the tick count once a second, unless it is already running.
    ''' </summary>
    Public Sub StartSystemTickCounter()
        SyncLock mySyncRoot
            ' Checked under the lock so concurrent first reads of Ticks create only one worker.
            If mySystemTickCounterStarted Then Return
            mySystemTickCounterStarted = True
            mySystemTick = New SystemTicksThread(myIPDelegate, Me)
            ' A fresh worker with a cleared stop flag allows a restart after a stop; mySystemTicks
            ' keeps its value and continues from there.
            mySystemTickThread = New Threading.Thread(AddressOf mySystemTick.StartTicks)
            ' Background, so the worker does not keep the process alive.
            mySystemTickThread.IsBackground = True
            mySystemTickThread.Start()
        End SyncLock
    End Sub

    Public Sub IncrementTicks()
        mySystemTicks = mySystemTicks + 1
        ' mySystemTicks has already advanced if this throws; CInt raises OverflowException once
        ' the difference exceeds Integer.MaxValue seconds, and StartTicks then reports it on each
        ' tick.
        mySecondsSince2000Now = CInt(DateDiff(DateInterval.Second, myStartDate, Now))
    End Sub

    Public ReadOnly Property SystemTickCounterStarted() As Boolean
        Get
            Return mySystemTickCounterStarted
        End Get
    End Property

    ''' <summary>
    ''' Reading this property starts the internal counter if it is not yet running. It is never
    ''' started when ticks come from lorvitorClass.
    ''' </summary>
    Public ReadOnly Property Ticks() As Integer
        Get
            ' An external source takes precedence; the internal counter and SecondsSince2000Now
            ' are left untouched.
            If Not IsNothing(myLorvitorClass) Then
                Return myLorvitorClass.SystemTicks
            Else
                If Not mySystemTickCounterStarted Then
                    StartSystemTickCounter()
                End If
                ' The first read can still return 0 because the new worker may not have ticked
                ' yet.
                Return mySystemTicks
            End If
        End Get
    End Property

    ''' <summary>
    ''' Refreshed only by the worker, so it stays 0 while no worker runs.
    ''' </summary>
    Public ReadOnly Property SecondsSince2000Now() As Integer
        Get
            Return mySecondsSince2000Now
        End Get
    End Property
End Class

Public Class IPWatchdogThread
    ''' <summary>
    ''' Connection ID used for messages that belong to no session.
    ''' </summary>
    Private Const LORVITOR_DLL_GENERIC_SESSION As Integer = -1
    ''' <summary>
    ''' Start and RequestStop compare this with &lt; and =, relying on STARTING, STARTED, ENDING,
    ''' ENDED being increasing values.
    ''' </summary>
    Private myThreadState As THREAD_STATE
    Private ReadOnly myIPThreadDelegate As IPThreadDelegate
    Private ReadOnly myIPConnectionDelegate As IPConnectionDelegate
    Private myShouldStop As Boolean
    ''' <summary>
    ''' Counts 100 ms passes: per-second work runs at multiples of 10, and the count resets at 200
    ''' for the 20-second check.
    ''' </summary>
    Private myStatusTics As Integer
    Public Sub New(ByVal ipthreadDelegate As IPThreadDelegate, ByVal ipconnectiondelegate As IPConnectionDelegate)
        myIPThreadDelegate = ipthreadDelegate
        myIPConnectionDelegate = ipconnectiondelegate
        ' The setter notifies the thread delegate, so that delegate must already be usable here.
        ThreadState = THREAD_STATE.THREAD_STARTING
        myStatusTics = 0
    End Sub
    Public Property ThreadState() As THREAD_STATE
        Get
            Return myThreadState
        End Get
        Set(ByVal value As THREAD_STATE)
            ' Every assignment raises ThreadStateChanged, even with an unchanged value.
            myThreadState = value
            myIPThreadDelegate.ThreadStateChanged(THREAD_ID.THREAD_ID_WATCHDOG, myThreadState)
        End Set
    End Property

    ''' <summary>
    ''' Runs the watchdog on a new background thread unless runningThread, its last thread, still
    ''' runs it, and returns the thread it runs on. A watchdog that has ended is started again.
    ''' </summary>
    Public Function Start(ByVal runningThread As Threading.Thread) As Threading.Thread
        ' A live thread below ENDED is still looping and is returned as is.
        If Not IsNothing(runningThread) AndAlso runningThread.IsAlive Then
            If myThreadState < THREAD_STATE.THREAD_ENDED Then Return runningThread
            ' A live thread at ENDED is only finishing its Finally block; wait up to a second
            ' before starting a replacement.
            runningThread.Join(1000)
        End If
        ThreadState = THREAD_STATE.THREAD_STARTING
        Dim watchdogThread As New Threading.Thread(AddressOf StartWatchDog)
        watchdogThread.IsBackground = True
        watchdogThread.Start()
        Return watchdogThread
    End Function

    Public Sub StartWatchDog()
        ' Starts empty so the first loop check depends only on the stop flag.
        Dim sessionIDs As New Collection
        Dim ipSession As IPSession
        Dim checkStates As Boolean
        Dim lastCount As Integer

        Dim timeStamp As Integer
        Dim timeout As Boolean

        Try
            ThreadState = THREAD_STATE.THREAD_STARTED

            myIPConnectionDelegate.EventLogMessage(LORVITOR_DLL_GENERIC_SESSION, "Watchdog started")

            ' Or, not OrElse: after a stop request the sweeps continue while any session key
            ' remains, so sessions still time out and get removed; the loop exits only when
            ' stopping with an empty snapshot.
            Do While Not myShouldStop Or sessionIDs.Count > 0

                Threading.Thread.Sleep(100)
                If myShouldStop Then
                    myIPConnectionDelegate.EventLogMessage(LORVITOR_DLL_GENERIC_SESSION, "Should stop...")
                End If
                ' Keys are copied under the lock so the sweep can iterate while other threads
                ' change the table; each entry is looked up again below because it may be gone by
                ' then.
                SyncLock myIPConnectionDelegate.IPSessions.SyncRoot
                    sessionIDs = myIPConnectionDelegate.IPSessions.GetKeys
                End SyncLock
                myStatusTics = myStatusTics + 1

                If myStatusTics Mod 10 = 0 Then ' status every second
                    ' Logs only on the change from some sessions to none, since lastCount is
                    ' updated right after.
                    If lastCount > 0 And sessionIDs.Count = 0 Then
                        If myIPConnectionDelegate.DebugType > DEBUG_TYPE.DEBUG_DEFAULT Then
                            myIPConnectionDelegate.EventLogMessage(LORVITOR_DLL_GENERIC_SESSION, "All Sessions closed")
                        End If
                    End If
                    lastCount = sessionIDs.Count
                    If myStatusTics > 199 Then ' status every 20 seconds
                        checkStates = True
                        myStatusTics = 0
                        myIPConnectionDelegate.EventLogMessage(LORVITOR_DLL_GENERIC_SESSION, "Watchdog: checking valid sessions count=" & sessionIDs.Count)
                    Else
                        checkStates = False
                    End If

                    ' Read once per sweep so all sessions are compared with the same time stamp.
                    timeStamp = myIPConnectionDelegate.IPSystemTime.Ticks
                    For Each sessionID As String In sessionIDs
                        SyncLock myIPConnectionDelegate.IPSessions.SyncRoot
                            If myIPConnectionDelegate.IPSessions.Contains(sessionID) Then
                                ipSession = CType(myIPConnectionDelegate.IPSessions.Item(sessionID), IPSession)
                            Else
                                ipSession = Nothing
                            End If
                        End SyncLock
                        Try
                            If Not IsNothing(ipSession) Then

                                If myIPConnectionDelegate.DebugType > DEBUG_TYPE.DEBUG_DEFAULT And checkStates Then
                                    myIPConnectionDelegate.EventLogMessage(ipSession.ID, "Session " & ipSession.ID & " start time: " & ipSession.StartTime & " state:" & ipSession.State & " send:" & ipSession.MessagesSend & " received:" & ipSession.MessagesReceived)
                                End If

                                ' A ResponseTimeout of 0 or less turns off both the connecting and
                                ' the response timeout checks.
                                If ipSession.ResponseTimeout > 0 Then

                                    ' Check response time outs
                                    Try
                                        timeout = False
                                        If (ipSession.IsConnected Or ipSession.IsConnecting) And Not ipSession.IsClosing Then
                                            If ipSession.IsConnecting Then
                                                ' Example: a last response at tick 40, Ticks 75 and
                                                ' ConnectingTimeout 30 give 35 > 30, a timeout;
                                                ' Math.Abs also counts a time stamp ahead of Ticks
                                                ' as elapsed time.
                                                If Math.Abs(timeStamp - ipSession.TimeStampLastResponse) > ipSession.ConnectingTimeout Then
                                                    myIPConnectionDelegate.EventLogMessage(ipSession.ID, "Connecting timeout")
                                                    timeout = True
                                                End If
                                            ElseIf ipSession.IsConnected Then
                                                If Math.Abs(timeStamp - ipSession.TimeStampLastResponse) > ipSession.ResponseTimeout Then
                                                    myIPConnectionDelegate.EventLogMessage(ipSession.ID, "Response timeout")
                                                    timeout = True
                                                End If
                                            End If
                                            ' Later sweeps skip this while ShouldRemove stays
                                            ' True, so the timeout event is raised once, and only
                                            ' for a socket that is still connected.
                                            If Not ipSession.ShouldRemove And timeout Then
                                                ipSession.ShouldRemove = True
                                                If ipSession.IsSocketConnected Then
                                                    myIPConnectionDelegate.EventConnectionTimeout(ipSession.ID)
                                                End If
                                            End If
                                        End If
                                    Catch ex As Exception
                                        myIPConnectionDelegate.EventLogMessage(LORVITOR_DLL_GENERIC_SESSION, "Watchdog Error (1):" & ex.ToString)
                                    End Try

                                End If
                                If ipSession.AcceptUpgradeConnection And Not ipSession.ShouldRemove Then

                                    If ipSession.IsConnecting And Not ipSession.IsClosing And Not ipSession.IsUpgradingConnection Then
                                        ' Example: with UpgradeStartTime 100, the timeout fires
                                        ' once Ticks exceeds 100 + IPSession.REQUEST_UPGRADE_TIMEOUT.
                                        If timeStamp - ipSession.UpgradeStartTime > IPSession.REQUEST_UPGRADE_TIMEOUT Then
                                            ipSession.RequestingUpgradeConnectionTimeout()
                                        End If
                                    End If
                                End If
                                ' Repeated on each sweep until the session reports IsClosing or
                                ' CanRemove.
                                If ipSession.ShouldRemove And Not ipSession.IsClosing And Not ipSession.CanRemove Then
                                    If myIPConnectionDelegate.DebugType > DEBUG_TYPE.DEBUG_DEFAULT Then
                                        myIPConnectionDelegate.EventLogMessage(ipSession.ID, "Disconnect session")
                                    End If
                                    myIPConnectionDelegate.DisconnectSession(ipSession)

                                End If
                                If ipSession.CanRemove Then
                                    Try
                                        myIPConnectionDelegate.RemoveSession(ipSession)
                                    Catch ex As Exception
                                        myIPConnectionDelegate.EventLogMessage(LORVITOR_DLL_GENERIC_SESSION, "Watchdog Error Removing Session:" & ex.ToString)
                                    Finally
                                        ' In Finally, so this is logged even when RemoveSession
                                        ' threw.
                                        If myIPConnectionDelegate.DebugType > DEBUG_TYPE.DEBUG_DEFAULT Then
                                            myIPConnectionDelegate.EventLogMessage(ipSession.ID, "Session removed")
                                        End If
                                    End Try

                                End If

                                ' Called on every per-second sweep for each session whose
                                ' RandomDataTicks is above zero.
                                If ipSession.RandomDataTicks > 0 Then
                                    ipSession.SendRandomData()
                                End If

                            ElseIf IsNothing(ipSession) Then
                                ' remove empty session
                                If checkStates Then
                                    ' Missing or Nothing entries are purged only on the 20-second
                                    ' sweep; Contains is rechecked under the lock because another
                                    ' thread may have removed the key.
                                    myIPConnectionDelegate.EventLogMessage(LORVITOR_DLL_GENERIC_SESSION, "Watchdog: removing empty session session #" & sessionID)
                                    SyncLock myIPConnectionDelegate.IPSessions.SyncRoot
                                        If myIPConnectionDelegate.IPSessions.Contains(sessionID) Then myIPConnectionDelegate.IPSessions.Remove(sessionID)
                                    End SyncLock

                                    myIPConnectionDelegate.EventLogMessage(LORVITOR_DLL_GENERIC_SESSION, "Watchdog: removing empty session done for session #" & sessionID)
                                End If
                            End If
                        Catch ex As Exception
                            ' The error is reported without details, and the sweep moves on to the
                            ' next session.
                            myIPConnectionDelegate.EventExceptionError(LORVITOR_DLL_GENERIC_SESSION, "Watchdog check sessions")
                        End Try
                    Next
                End If
            Loop
        Catch ex As Exception
            ' Any error outside the per-session handlers ends the watchdog thread.
            myIPConnectionDelegate.EventLogMessage(LORVITOR_DLL_GENERIC_SESSION, "Watchdog Error (2):" & ex.ToString)
        Finally
            ThreadState = THREAD_STATE.THREAD_ENDED
            ' Cleared so a later Start runs the loop; with the flag still True and an empty key
            ' collection, the loop would exit at once.
            myShouldStop = False
            myIPConnectionDelegate.EventLogMessage(LORVITOR_DLL_GENERIC_SESSION, "Watchdog stopped")
        End Try
    End Sub

    Public Sub RequestStop()
        ' A request while STARTING, before the thread sets STARTED, is only logged, and the
        ' watchdog keeps running.
        If myThreadState < THREAD_STATE.THREAD_STARTED Then
            myIPConnectionDelegate.EventLogMessage(LORVITOR_DLL_GENERIC_SESSION, "Watchdog not started")
        ElseIf myThreadState < THREAD_STATE.THREAD_ENDING Then
            myIPConnectionDelegate.EventLogMessage(LORVITOR_DLL_GENERIC_SESSION, "Watchdog Request Stop")
            ThreadState = THREAD_STATE.THREAD_ENDING
            myShouldStop = True
        ElseIf myThreadState = THREAD_STATE.THREAD_ENDING Then
            myIPConnectionDelegate.EventLogMessage(LORVITOR_DLL_GENERIC_SESSION, "Watchdog already stopping")
        ElseIf myThreadState = THREAD_STATE.THREAD_ENDED Then
            myIPConnectionDelegate.EventLogMessage(LORVITOR_DLL_GENERIC_SESSION, "Watchdog already stopped")
        End If
    End Sub
End Class
