''' <summary>General helpers of the library.</summary>
Public Class General

    ''' <summary>The byte as two upper-case hex digits, e.g. 10 gives "0A".</summary>
    Public Shared Function myHex(ByVal value As Byte) As String
        Return value.ToString("X2")
    End Function

End Class
