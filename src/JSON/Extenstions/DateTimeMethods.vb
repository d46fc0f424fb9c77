Namespace JSON.Extenstions
Public Module DateTimeMethods
    Private ReadOnly m_epoch As New DateTime(1970, 1, 1)

    ''' <summary>
    ''' TotalSeconds is a Double; converting it to Integer rounds to a whole second, and results
    ''' outside the Int32 range throw OverflowException.
    ''' </summary>
    Public Function ToUnixTime(Byval time As DateTime) As Integer
        ' subtract the epoch and wrap the time diff in total seconds
        Return time.Subtract(m_epoch).TotalSeconds
    End Function
End Module
End Namespace
