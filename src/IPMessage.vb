Public Class IPMessage
End Class
Public Class IPMessageParams
End Class
