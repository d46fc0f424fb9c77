Option Explicit On 

Public Class clsCultureInfo

    Private Shared OriginalCultureInfo As Globalization.CultureInfo

    Shared Sub SetupGermanCultureInfo()
        OriginalCultureInfo = Threading.Thread.CurrentThread.CurrentCulture
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("de-DE")
        Threading.Thread.CurrentThread.CurrentUICulture = Threading.Thread.CurrentThread.CurrentCulture
    End Sub

    Shared Sub RestoreCultureInfo()
        Threading.Thread.CurrentThread.CurrentCulture = OriginalCultureInfo
        Threading.Thread.CurrentThread.CurrentUICulture = OriginalCultureInfo
    End Sub

End Class
