Public Class SystemNotificationMessage

    ''' <summary>
    ''' Notification described by this message
    ''' </summary>
    ''' <remarks></remarks>
    Private ReadOnly myNotification As SYSTEM_NOTIFICATION

    ''' <summary>
    ''' Sender of notification
    ''' </summary>
    ''' <remarks></remarks>
    Private mySender As Object
    ''' <summary>
    ''' User data. Defaults to Null
    ''' </summary>
    ''' <remarks></remarks>
    Private ReadOnly myData As Object

    ''' <summary>
    ''' Create new Notification Message object
    ''' </summary>
    ''' <param name="notification">Notification name defined in Enum SYSTEM_NOTIFICATION</param>
    ''' <param name="sender">Sender of notification</param>
    ''' <param name="data">Notification user data</param>
    ''' <remarks></remarks>
    Public Sub New(ByVal notification As SYSTEM_NOTIFICATION, ByVal sender As Object, Optional ByVal data As Object = Nothing)
        Me.myNotification = notification
        Me.mySender = sender
        Me.myData = data
    End Sub

    ''' <summary>
    ''' Return notification name
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property Notification() As SYSTEM_NOTIFICATION
        Get
            Return Me.myNotification
        End Get
    End Property

    ''' <summary>
    ''' Return or set notification sender
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property Sender() As Object
        Get
            Return Me.mySender
        End Get
        Set(ByVal value As Object)
            Me.mySender = value
        End Set
    End Property

    ''' <summary>
    ''' Notification user data
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property Data() As Object
        Get
            Return Me.myData
        End Get
    End Property

End Class
