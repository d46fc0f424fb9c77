Public Class LorvitorEncoding
End Class
