Public Class IPListenerThread
End Class
Public Interface IPServerDelegate
End Interface
