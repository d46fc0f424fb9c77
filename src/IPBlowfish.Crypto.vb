Partial Public Class IPBlowfish
    ''' <summary>A Blowfish key schedule.</summary>
    Public Class Blowfish
        Public Sub New(ByVal key As Byte())
        End Sub
    End Class

    ''' <summary>Encrypts and decrypts 8-byte blocks (ECB) with a Blowfish key schedule.</summary>
    Public Class BlowfishCrypto
        Public Sub New(ByVal blowfish As Blowfish)
        End Sub
        Public Sub EncryptBlock(ByVal src As Byte(), ByVal srcOffset As Integer, ByVal count As Integer, ByVal dst As Byte(), ByVal dstOffset As Integer)
        End Sub
        Public Sub DecryptBlock(ByVal src As Byte(), ByVal srcOffset As Integer, ByVal count As Integer, ByVal dst As Byte(), ByVal dstOffset As Integer)
        End Sub
    End Class
End Class
