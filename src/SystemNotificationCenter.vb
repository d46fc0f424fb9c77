Public Class SystemNotificationCenter

    ''' <summary>
    ''' Storage of the observer list; used only through myObservers
    ''' </summary>
    ''' <remarks></remarks>
    Private ReadOnly myObserversUnsynchronized As New ArrayList
    ''' <summary>
    ''' List of Notification observers
    ''' </summary>
    ''' <remarks></remarks>
    Private ReadOnly myObservers As ArrayList = ArrayList.Synchronized(myObserversUnsynchronized)

    ''' <summary>
    ''' Create new notification center
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub New()
    End Sub

    ''' <summary>
    ''' Add notification observer to NotificationCenter
    ''' </summary>
    ''' <param name="observer"></param>
    ''' <remarks></remarks>
    Public Sub AddObserver(ByVal observer As SystemNotificationObserver)
        If Not Me.myObservers.Contains(observer) Then
            myObservers.Add(observer)
        End If
    End Sub

    ''' <summary>
    ''' Remove notification observer from NotificationCenter  
    ''' </summary>
    ''' <param name="observer"></param>
    ''' <param name="name"></param>
    ''' <remarks></remarks>
    Public Sub RemoveObserver(ByVal observer As SystemNotificationObserver, Optional ByVal name As String = "")
        Try
            ' Remove delegate by reference
            If Not IsNothing(observer) Then
                If Me.myObservers.Contains(observer) Then
                    myObservers.Remove(observer)
                End If
            ElseIf name.Length > 0 Then
                ' If delegate reference is nothing remove  by name   
                Dim registeredObserver As SystemNotificationObserver
                For Each registeredObserver In Me.myObservers.ToArray()
                    If registeredObserver.Name = name Then
                        myObservers.Remove(registeredObserver)
                    End If
                Next
            End If
        Catch ex As Exception
            'Exceptions are ignored
        End Try
    End Sub

    ''' <summary>
    ''' Purge notifications from NotificationCenter 
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub Clear()
        myObservers.Clear()
    End Sub

    ''' <summary>
    ''' Post notification to NotificationCenter 
    ''' </summary>
    ''' <param name="message"></param>
    ''' <remarks></remarks>
    Public Sub PostNotification(ByVal message As SystemNotificationMessage)
        Dim observer As SystemNotificationObserver
        For Each observer In Me.myObservers
            observer.PostNotification(message)
        Next
    End Sub

    Public ReadOnly Property Count() As Integer
        Get
            Return Me.myObservers.Count
        End Get
    End Property

End Class
