Namespace RemoteAccess.CommandAndQuerys.Storage

    Public Class QueueItem

        Private m_item As CmdQry
        ''' <summary>
        ''' Holds only the UTC time of day, not a full date, so values wrap at midnight;
        ''' InMemoryQueue's sweep makes up for that.
        ''' </summary>
        Private m_timeStamp As TimeSpan

        Public Property Item As CmdQry
            Get
                Return m_item
            End Get
            Private Set(value As CmdQry)
                m_item = value
            End Set
        End Property

        ''' <summary>
        ''' Read-only from outside; the value is fixed once the item is created.
        ''' </summary>
        Public Property TimeStamp As TimeSpan
            Get
                Return m_timeStamp
            End Get
            Private Set(value As TimeSpan)
                m_timeStamp = value
            End Set
        End Property

        ''' <summary>
        ''' Rejects Nothing and stamps the creation time, which InMemoryQueue later compares against
        ''' to decide when an entry has expired.
        ''' </summary>
        Public Sub New(item As CmdQry)
            If item Is Nothing Then
                Throw New ArgumentNullException("item")
            End If
            m_item = item
            m_timeStamp = DateTime.UtcNow.TimeOfDay
        End Sub

    End Class

End Namespace
