Imports Org.BouncyCastle.Crypto.Engines
Imports Org.BouncyCastle.Crypto.Parameters

Partial Public Class IPBlowfish
    ''' <summary>A Blowfish key schedule.</summary>
    Public Class Blowfish
        Friend ReadOnly Key As KeyParameter
        Public Sub New(ByVal key As Byte())
            Me.Key = New KeyParameter(key)
        End Sub
    End Class

    ''' <summary>Encrypts and decrypts 8-byte blocks (ECB) with a Blowfish key schedule.</summary>
    Public Class BlowfishCrypto
        Private ReadOnly myEncryptor As New BlowfishEngine()
        Private ReadOnly myDecryptor As New BlowfishEngine()
        Public Sub New(ByVal blowfish As Blowfish)
            myEncryptor.Init(True, blowfish.Key)
            myDecryptor.Init(False, blowfish.Key)
        End Sub
        Public Sub EncryptBlock(ByVal src As Byte(), ByVal srcOffset As Integer, ByVal count As Integer, ByVal dst As Byte(), ByVal dstOffset As Integer)
            For i As Integer = 0 To count - 1 Step 8
                myEncryptor.ProcessBlock(src, srcOffset + i, dst, dstOffset + i)
            Next
        End Sub
        Public Sub DecryptBlock(ByVal src As Byte(), ByVal srcOffset As Integer, ByVal count As Integer, ByVal dst As Byte(), ByVal dstOffset As Integer)
            For i As Integer = 0 To count - 1 Step 8
                myDecryptor.ProcessBlock(src, srcOffset + i, dst, dstOffset + i)
            Next
        End Sub
    End Class
End Class
