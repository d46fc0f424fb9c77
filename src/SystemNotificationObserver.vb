''' <summary>
''' Keeps a thread-safe set of notification kinds for one observer and forwards a posted message to
''' its ISystemNotification delegate only when the message's kind is in that set. The constructor
''' registers the first kind, and AddNotification and RemoveNotification change the set afterwards.
''' </summary>
Public Class SystemNotificationObserver

    ''' <summary>
    ''' SystemNotification delegate
    ''' </summary>
    ''' <remarks></remarks>
    Private ReadOnly myDelegate As ISystemNotification
    ''' <summary>
    ''' Accessed only through the synchronized wrapper below.
    ''' </summary>
    Private ReadOnly myMessagesUnsynchronized As New ArrayList
    ''' <summary>
    ''' List of observer notification messages
    ''' </summary>
    ''' <remarks></remarks>
    Private ReadOnly myMessages As ArrayList = ArrayList.Synchronized(Me.myMessagesUnsynchronized)
    ''' <summary>
    ''' Notification center observer name. Default is "".
    ''' </summary>
    ''' <remarks></remarks>
    Private ReadOnly myName As String
    Public Sub New(ByVal notificationDelegate As ISystemNotification, ByVal message As SYSTEM_NOTIFICATION, Optional ByVal name As String = "")
        Me.myDelegate = notificationDelegate
        Me.myMessages.Add(message)
        Me.myName = name
    End Sub

    Public ReadOnly Property Name() As String
        Get
            Return Me.myName
        End Get
    End Property

    ''' <summary>
    ''' Add notification message
    ''' </summary>
    ''' <param name="message"></param>
    ''' <remarks></remarks>
    Public Sub AddNotification(ByVal message As SYSTEM_NOTIFICATION)
        ' SyncLock makes the Contains check and the Add one step, so two threads adding the same
        ' kind cannot both insert it.
        SyncLock myMessages
            If Not myMessages.Contains(message) Then
                myMessages.Add(message)
            End If
        End SyncLock
    End Sub

    Public Sub RemoveNotification(ByVal message As SYSTEM_NOTIFICATION)
        SyncLock myMessages
            If myMessages.Contains(message) Then
                myMessages.Remove(message)
            End If
        End SyncLock
    End Sub

    Public Sub PostNotification(ByVal message As SystemNotificationMessage)
        ' Reads without SyncLock because the synchronized wrapper covers this single Contains
        ' call. The delegate runs on the posting thread.
        If Me.myMessages.Contains(message.Notification) Then
            Me.myDelegate.Notification(message)
        End If
    End Sub
End Class
