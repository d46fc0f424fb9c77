Partial Public Class NOXclass
    ' The shared one-second tick counter, the same logic IPSystemTime (WatchdogThread.vb) keeps
    ' for itself: one tick per pass of a background loop that sleeps a second.

    ''' <summary>
    ''' Seconds counted since the counter started. Reading it starts the counter if it is not
    ''' running.
    ''' </summary>
    Public ReadOnly Property SystemTicks As Integer Implements INOXClass.SystemTicks
        Get
            If Not mySystemTickCounterStarted Then StartSystemTickCounter()
            Return mySystemTicks
        End Get
    End Property

    Public Sub StartSystemTickCounter()
        If mySystemTickCounterStarted Then Exit Sub
        myStartDate = New Date(2000, 1, 1)
        mySystemTickCounterStarted = True
        myThreadSystemTicks = New System.Threading.Thread(AddressOf SystemTicksLoop)
        myThreadSystemTicks.IsBackground = True
        myThreadSystemTicks.Start()
    End Sub

    ''' <summary>
    ''' Stops the counter; the loop ends after its current sleep. The count is kept.
    ''' </summary>
    Public Sub StopSystemTickCounter()
        myThreadSystemTicks = Nothing
        mySystemTickCounterStarted = False
    End Sub

    Private Shared Sub SystemTicksLoop()
        ' Each loop belongs to the thread that started it, so a stop followed by a start never
        ' leaves two loops counting.
        Dim thisThread As System.Threading.Thread = System.Threading.Thread.CurrentThread
        While myThreadSystemTicks Is thisThread
            System.Threading.Thread.Sleep(1000)
            If myThreadSystemTicks IsNot thisThread Then Exit While
            mySystemTicks += 1
            mySecondsSince2000Now = CInt(DateDiff(DateInterval.Second, myStartDate, Now))
        End While
    End Sub
End Class
