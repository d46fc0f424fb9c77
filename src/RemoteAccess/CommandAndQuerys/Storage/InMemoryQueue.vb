Namespace RemoteAccess.CommandAndQuerys.Storage

    ''' <summary>
    ''' Keeps pending commands and queries by Id under a single lock, and a timer sweep deletes
    ''' entries that are more than 120 seconds old.
    ''' </summary>
    Public Class InMemoryQueue
        Implements IDisposable

        ''' <summary>
        ''' Keyed by each item's Id; all reads and writes go through m_lockObject.
        ''' </summary>
        Private ReadOnly m_qryCmdQueue As Dictionary(Of Guid, QueueItem)
        Private ReadOnly m_lockObject As Object
        Private ReadOnly m_queueTimer As Threading.Timer
        Private m_disposed As Boolean


        Public Sub New()
            m_lockObject = New Object
            m_qryCmdQueue = New Dictionary(Of Guid, QueueItem)
            ' The first sweep runs 6 seconds after construction and then every 6 seconds; Me is
            ' passed as the callback state.
            m_queueTimer = New System.Threading.Timer(New Threading.TimerCallback(AddressOf OnQueueTimer), Me, 6000, 6000)
        End Sub


        ''' <summary>
        ''' Throws on Nothing, and returns False without adding when the Id is Guid.Empty or is
        ''' already stored.
        ''' </summary>
        Public Function Add(cmdQry As CmdQry) As Boolean
            If cmdQry Is Nothing Then Throw New ArgumentNullException("cmdQry")

            SyncLock m_lockObject
                Dim result As Boolean = False
                ' FindKey takes the same lock again, which SyncLock allows on the thread that
                ' already holds it.
                If Me.FindKey(cmdQry.Id) OrElse cmdQry.Id = Guid.Empty Then Return result
                m_qryCmdQueue.Add(cmdQry.Id, New QueueItem(cmdQry))
                result = True
                Return result
            End SyncLock
        End Function

        ''' <summary>
        ''' Returns False for Guid.Empty or an unknown key, and True only when an entry was actually
        ''' removed.
        ''' </summary>
        Public Function Remove(key As Guid) As Boolean
            SyncLock m_lockObject
                Dim result As Boolean = False

                If Not key = Guid.Empty Then
                    result = m_qryCmdQueue.Remove(key)
                End If
                Return result
            End SyncLock
        End Function

        ''' <summary>
        ''' Guid.Empty always yields False, even though Add never stores it anyway.
        ''' </summary>
        Public Function FindKey(key As Guid) As Boolean
            SyncLock m_lockObject
                Dim result As Boolean = False

                If Not key = Guid.Empty Then
                    result = m_qryCmdQueue.ContainsKey(key)
                End If
                Return result
            End SyncLock
        End Function

        ''' <summary>
        ''' Returns Nothing for Guid.Empty or a missing key, so callers must check the result.
        ''' </summary>
        Public Function GetValue(key As Guid) As QueueItem
            SyncLock m_lockObject
                Dim result As QueueItem = Nothing
                If key <> Guid.Empty Then
                    m_qryCmdQueue.TryGetValue(key, result)
                End If
                Return result
            End SyncLock
        End Function

        ''' <summary>
        ''' Runs on a timer thread; state is always this instance, because the constructor passes
        ''' Me.
        ''' </summary>
        Private Sub OnQueueTimer(state As Object)
            SyncLock m_lockObject
                If state IsNot Nothing Then
                    Dim inMemoryQueue As InMemoryQueue = CType(state, InMemoryQueue)
                    Console.WriteLine(String.Format("Check InMemoryQueue ({0})", inMemoryQueue.m_qryCmdQueue.Count))
                    ' The values are copied into a list first, because removing from the
                    ' dictionary while enumerating it directly would throw.
                    Dim queueItems As List(Of QueueItem) = New List(Of QueueItem)(inMemoryQueue.m_qryCmdQueue.Values)
                    For Each qi As QueueItem In queueItems
                        ' Both times are UTC time of day, so a gap that crosses midnight comes out
                        ' negative. Example: stamped at 23:59:00 (86340 s) and checked at 00:01:00
                        ' (60 s), the result is -86280 s, plus 86400 s gives 120 s.
                        Dim dtNow As TimeSpan = DateTime.UtcNow.TimeOfDay
                        Dim elapsedTicks As Long = dtNow.Ticks - qi.TimeStamp.Ticks
                        If elapsedTicks < 0 Then elapsedTicks += TimeSpan.TicksPerDay
                        ' The test is strictly greater than 120 seconds, so the 120 s item in the
                        ' midnight example survives and is removed on a later sweep.
                        If elapsedTicks > New TimeSpan(0, 0, 120).Ticks Then
                            Console.WriteLine(String.Format("Orphan Queue-Item detected, delete GUID: {0}", qi.Item.Id.ToString().ToUpper()))
                            ' Remove re-enters the lock this thread already holds, so the sweep
                            ' does not block itself.
                            inMemoryQueue.Remove(qi.Item.Id)
                        End If
                    Next
                End If
            End SyncLock
        End Sub

#Region "IDisposable"

        Public ReadOnly Property IsDisposed As Boolean
            Get
                Return Me.m_disposed
            End Get
        End Property

        ''' <summary>
        ''' Only a call with disposing True stops the timer and empties the queue, but m_disposed is
        ''' set in either case, so a later Dispose does nothing.
        ''' </summary>
        Protected Overridable Sub Dispose(disposing As Boolean)
            If Not Me.m_disposed AndAlso disposing Then
                Console.WriteLine(String.Format("Disposing ({0})", Me.GetType().Name))
                Me.m_queueTimer.Dispose()
                Me.m_qryCmdQueue.Clear()
            End If
            Me.m_disposed = True
        End Sub

        ''' <summary>
        ''' Suppressing finalization keeps the runtime from running a finalizer for this object
        ''' after an explicit Dispose.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            Me.Dispose(True)
            GC.SuppressFinalize(Me)
        End Sub

#End Region

    End Class
End Namespace
