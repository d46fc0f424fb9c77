Namespace JSON.Extenstions
Module IntegerMethods
    Private ReadOnly m_epoch As New DateTime(1970, 1, 1)

    ''' <summary>
    ''' Converts the integer into a DateTime object.
    ''' </summary>
    ''' <param name="seconds">Integer to convert</param>
    ''' <returns></returns>
    Public Function FromUnixTime(ByVal seconds As Integer) As DateTime
        ' Treats the integer as seconds from the start of 1970. For example, 86400 gives one day
        ' later, and negative values give times before it.
        Return m_epoch.AddSeconds(seconds)
    End Function
End Module
End Namespace
