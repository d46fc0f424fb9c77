Partial Public Class IPBlowfish
    Public Enum BLOWFISH_ALTKEY_DIRECTION
        NONE
        BOTH
        ENCRYPTING
        DECRYPTING
    End Enum

    ''' <summary>The level 2 static key; the library's own, not a panel's key.</summary>
    Friend Shared ReadOnly StaticKey As Byte() = System.Text.Encoding.ASCII.GetBytes("EvreFen-static-key-1")

    Private Const BLOCK_SIZE As Integer = 8
    Private Shared ReadOnly mySyncRoot As New Object
    Private Shared myStaticCrypto As BlowfishCrypto
    Private Shared myAltCrypto As BlowfishCrypto

    ''' <summary>
    ''' Sets the alternate key (12 characters) used by sessions whose key direction asks for it.
    ''' Returns False when no key schedule can be made from it.
    ''' </summary>
    Public Shared Function SetAltKey(ByVal key As String) As Boolean
        Try
            If String.IsNullOrEmpty(key) Then Return False
            Dim crypto As New BlowfishCrypto(New Blowfish(System.Text.Encoding.Default.GetBytes(key)))
            SyncLock mySyncRoot
                myAltCrypto = crypto
            End SyncLock
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    Private Shared Function GetCrypto(ByVal useAltKey As Boolean) As BlowfishCrypto
        SyncLock mySyncRoot
            If useAltKey Then Return myAltCrypto
            If IsNothing(myStaticCrypto) Then myStaticCrypto = New BlowfishCrypto(New Blowfish(StaticKey))
            Return myStaticCrypto
        End SyncLock
    End Function

    ''' <summary>
    ''' Encrypts data with the static or the alternate key: padded to whole 8-byte blocks (PKCS#7),
    ''' Blowfish ECB. For V1 the cipher is written as hexadecimal text, so it holds no 02 or 03.
    ''' Returns an empty array when it cannot encrypt.
    ''' </summary>
    Public Shared Function EncryptBytes(ByVal data As Byte(), ByVal useAltKey As Boolean, ByVal isV1 As Boolean) As Byte()
        Try
            Dim crypto As BlowfishCrypto = GetCrypto(useAltKey)
            If IsNothing(crypto) Or IsNothing(data) Then Return New Byte() {}
            Dim pad As Integer = BLOCK_SIZE - (data.Length Mod BLOCK_SIZE)
            Dim plain(data.Length + pad - 1) As Byte
            Array.Copy(data, plain, data.Length)
            For i As Integer = data.Length To plain.Length - 1
                plain(i) = CByte(pad)
            Next
            Dim cipher(plain.Length - 1) As Byte
            crypto.EncryptBlock(plain, 0, plain.Length, cipher, 0)
            If isV1 Then
                Return System.Text.Encoding.ASCII.GetBytes(BitConverter.ToString(cipher).Replace("-", ""))
            End If
            Return cipher
        Catch ex As Exception
            Return New Byte() {}
        End Try
    End Function

    ''' <summary>
    ''' Reverses EncryptBytes. Returns an empty array, never Nothing, when the bytes are not a
    ''' cipher of that key (bad hexadecimal text, length or padding).
    ''' </summary>
    Public Shared Function DecryptBytes(ByVal bytes As Byte(), ByVal useAltKey As Boolean, ByVal isV1 As Boolean) As Byte()
        Try
            Dim crypto As BlowfishCrypto = GetCrypto(useAltKey)
            If IsNothing(crypto) Or IsNothing(bytes) Then Return New Byte() {}
            Dim cipher As Byte() = bytes
            If isV1 Then
                If bytes.Length Mod 2 <> 0 Then Return New Byte() {}
                ReDim cipher(bytes.Length \ 2 - 1)
                For i As Integer = 0 To cipher.Length - 1
                    cipher(i) = Convert.ToByte(System.Text.Encoding.ASCII.GetString(bytes, i * 2, 2), 16)
                Next
            End If
            If cipher.Length = 0 Or cipher.Length Mod BLOCK_SIZE <> 0 Then Return New Byte() {}
            Dim plain(cipher.Length - 1) As Byte
            crypto.DecryptBlock(cipher, 0, cipher.Length, plain, 0)
            Dim pad As Integer = plain(plain.Length - 1)
            If pad < 1 Or pad > BLOCK_SIZE Then Return New Byte() {}
            For i As Integer = plain.Length - pad To plain.Length - 1
                If plain(i) <> pad Then Return New Byte() {}
            Next
            Dim data(plain.Length - pad - 1) As Byte
            Array.Copy(plain, data, data.Length)
            Return data
        Catch ex As Exception
            Return New Byte() {}
        End Try
    End Function
End Class
