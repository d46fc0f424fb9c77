Namespace RemoteAccess.Extension

    Public Module SecurityMethods

        ''' <summary>
        ''' key must be Guid text. Its 16 bytes are the key, and the 32-byte array from
        ''' ConcatAndReverse (the bytes followed by their reverse) is passed as the IV. An empty key
        ''' throws ArgumentException.
        ''' </summary>
        Public Function EncryptToBase64String(plainText As String, key As String) As String
            If String.IsNullOrEmpty(key) Then
                Throw New ArgumentException("Cannot encrypt string. The key is null or empty.")
            End If

            Dim strEncrypt As String = String.Empty
            Try
                Dim encryptedBytes As Byte()

                ' Text that is not in Guid format makes the Guid constructor throw a
                ' FormatException, which the Catch passes on to the caller.
                Dim guid As Guid = New Guid(key)
                Dim keyBytes As Byte() = guid.ToByteArray()
                Dim ivBytes As Byte() = ConcatAndReverse(keyBytes)
                Dim encClass As NOXclass = New NOXclass()
                ' The arguments go in the order plain text, IV bytes, key bytes;
                ' DecryptFromBase64String uses the same order.
                encryptedBytes = encClass.Crypt_EncrypToBytes(plainText, ivBytes, keyBytes)
                ' Base64 turns the encrypted bytes into text that can travel as a JSON string
                ' parameter.
                strEncrypt = Convert.ToBase64String(encryptedBytes)
            Catch ex As Exception
                Throw ex
            End Try
            Return strEncrypt
        End Function

        ''' <summary>
        ''' Reverses EncryptToBase64String; the same Guid key must be used, and pwd must be valid
        ''' Base64, or Convert.FromBase64String throws.
        ''' </summary>
        Public Function DecryptFromBase64String(pwd As String, key As String) As String
            If String.IsNullOrEmpty(key) Then
                Throw New ArgumentException("Cannot decrypt string. The key is null or empty.")
            End If

            Dim strDecrypt As String = String.Empty
            Try
                Dim guid As Guid = New Guid(key)
                Dim keyBytes As Byte() = guid.ToByteArray()
                ' Derives the IV exactly as the encrypt side does, so a matching key yields a
                ' matching IV.
                Dim ivBytes As Byte() = ConcatAndReverse(keyBytes)
                Dim encryptedBytes() As Byte
                Dim dec As NOXclass = New NOXclass()
                encryptedBytes = Convert.FromBase64String(pwd)
                strDecrypt = dec.Crypt_DecryptFromBytes(encryptedBytes, ivBytes, keyBytes)
            Catch ex As Exception
                Throw ex
            End Try

            Return strDecrypt
        End Function

    End Module

End Namespace
