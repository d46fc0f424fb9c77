Public Class SystemNotificationCenter

    ''' <summary>
    ''' NotificationCenter storage variable
    ''' </summary>
    ''' <remarks></remarks>
    Private ReadOnly myArrayList As New ArrayList
    ''' <summary>
    ''' List of Notification observers
    ''' </summary>
    ''' <remarks></remarks>
    Private ReadOnly myNotificationCenter As ArrayList = ArrayList.Synchronized(myArrayList)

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
        If Not Me.myNotificationCenter.Contains(observer) Then
            myNotificationCenter.Add(observer)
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
                If Me.myNotificationCenter.Contains(observer) Then
                    myNotificationCenter.Remove(observer)
                End If
            ElseIf name.Length > 0 Then
                ' If delegate reference is nothing remove  by name   
                Dim objectDelegate As SystemNotificationObserver
                For Each objectDelegate In Me.myNotificationCenter.ToArray()
                    If objectDelegate.Name = name Then
                        myNotificationCenter.Remove(objectDelegate)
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
        myNotificationCenter.Clear()
    End Sub

    ''' <summary>
    ''' Post notification to NotificationCenter 
    ''' </summary>
    ''' <param name="message"></param>
    ''' <remarks></remarks>
    Public Sub PostNotification(ByVal message As SystemNotificationMessage)
        Dim itm As SystemNotificationObserver
        For Each itm In Me.myNotificationCenter
            itm.PostNotification(message)
        Next
    End Sub

    Public ReadOnly Property Count() As Integer
        Get
            Return Me.myNotificationCenter.Count
        End Get
    End Property

End Class
