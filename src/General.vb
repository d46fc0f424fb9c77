Public Class General
End Class
