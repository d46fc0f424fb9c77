Namespace Global.Rebex.Security.Cryptography
    Public Class HashingAlgorithm
    End Class
End Namespace
