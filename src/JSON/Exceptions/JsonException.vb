' Exception subclass that adds no state; each of its three constructors passes its arguments
' straight to the matching base Exception constructor.
Namespace JSON.Exceptions
Public Class JsonException
    Inherits Exception
    Public Sub New()
        MyBase.New()
    End Sub
    Public Sub New(ByVal message As String)
        MyBase.New(message)
    End Sub
    Public Sub New(ByVal message As String, ByVal innerException As Exception)
        MyBase.New(message, innerException)
    End Sub
End Class
End Namespace
