Imports System.Runtime.InteropServices
Imports Rebex.Security.Cryptography
Imports System.IO
Imports System.Security.Cryptography
Imports System.Text

''' <summary>
''' Class exposed to COM with an AutoDual interface. It wraps one shared Rijndael cryptor for byte,
''' string and base64 encryption, and it builds hex hash strings with MD5 or SHA512.
''' </summary>
<ClassInterface(ClassInterfaceType.AutoDual)> <Guid("F123F88F-AD38-4a9a-9A69-0F8DC0EDB4E3")> _
Public Class Encryption

#Region "LORVITORCryptography-Class"


   ''' <summary>
   ''' This field is shared by every Encryption instance, so the key cached inside the cryptor is
   ''' shared too. Calls that alternate between two passwords rebuild the cipher on each switch.
   ''' </summary>
   Private Shared ReadOnly myCryptor As New LORVITORCryptor()

   Public Function AES_EncryptBytes(ByRef bytes As Byte(), ByVal password As String) As Byte()
      Return myCryptor.EncryptBytes(bytes, password)
   End Function

   ''' <summary>
   ''' Converts the string to bytes with NOXclass, encrypts them, then base64-encodes the result
   ''' into bytes. AES_Decrypt_fromBase64bytes does the same steps in the opposite order.
   ''' </summary>
   Public Function AES_Encrypt_toBase64bytes(ByVal stringToEncrypt As String, ByVal password As String) As Byte()
      Dim bytes As Byte() = NOXclass.StringToBytes(stringToEncrypt)
      Dim encryptedBytes As Byte() = myCryptor.EncryptBytes(bytes, password)
      Return FAFLStatic.EvreFenEncoding().EncodeToBase64Bytes2Bytes(encryptedBytes)
   End Function
   Public Function AES_Encrypt_toBase64(ByVal stringToEncrypt As String, ByVal password As String) As String
      Dim bytes As Byte() = NOXclass.StringToBytes(stringToEncrypt)
      Dim encryptedBytes As Byte() = myCryptor.EncryptBytes(bytes, password)
      Return FAFLStatic.EvreFenEncoding().EncodeToBase64Bytes2String(encryptedBytes)
   End Function
   Public Function AES_Encrypt_fromBytesToBytes(ByRef bytesToEncrypt As Byte(), ByVal password As String) As Byte()
      Return myCryptor.EncryptBytes(bytesToEncrypt, password)
   End Function
   Public Function AES_DecryptBytes(ByRef bytes As Byte(), ByVal password As String) As Byte()
      Return myCryptor.DecryptBytes(bytes, password)
   End Function
   ''' <summary>
   ''' Any failure in decoding, decrypting or converting returns an empty string. DecryptBytes
   ''' already returns an empty array instead of throwing, so a failure cannot be told apart from an
   ''' empty plaintext.
   ''' </summary>
   Public Function AES_Decrypt_fromBase64(ByVal stringToDecrypt As String, ByVal password As String) As String
      Try
         Dim bytes() As Byte = FAFLStatic.EvreFenEncoding().DecodeFromBase64Bytes(stringToDecrypt)
         Dim decryptedBytes() As Byte = myCryptor.DecryptBytes(bytes, password)
         Return NOXclass.BytesToString(decryptedBytes, 0, decryptedBytes.Length)
      Catch ex As Exception
         Return ""
      End Try
   End Function
   Public Function AES_Decrypt_fromBase64bytes(ByRef bytesToDecrypt As Byte(), ByVal password As String) As String
      Try
         Dim bytes() As Byte = FAFLStatic.EvreFenEncoding().DecodeFromBase64BytesToBytes(bytesToDecrypt)
         Dim decryptedBytes() As Byte = myCryptor.DecryptBytes(bytes, password)
         Return NOXclass.BytesToString(decryptedBytes, 0, decryptedBytes.Length)
      Catch ex As Exception
         Return ""
      End Try
   End Function
   Public Function AES_Decrypt_fromBytesToBytes(ByRef bytesToDecrypt As Byte(), ByVal password As String) As Byte()
      Return myCryptor.DecryptBytes(bytesToDecrypt, password)
   End Function

#End Region

   ''' <summary>
   ''' The whole file is read into memory with ReadBytesFromFile before hashing, rather than
   ''' streamed.
   ''' </summary>
   Public Function SHA512_GetSHA512fromFile(ByVal fileName As String) As String
      Dim algorithm As New HashingAlgorithm(HashingAlgorithmId.SHA512)   '' init the algorithm
      Return Me.BuildHashString(algorithm.ComputeHash(FAFLStatic.EvreFenFileIO().ReadBytesFromFile(fileName)))
   End Function
   Public Function SHA512_GetSHA512fromString(ByVal stringToHash As String) As String
      Dim algorithm As New HashingAlgorithm(HashingAlgorithmId.SHA512)   '' init the algorithm
      Return Me.BuildHashString(algorithm.ComputeHash(NOXclass.StringToBytes(stringToHash)))
   End Function

   ''' <summary>
   ''' Appends General.myHex of each byte in index order. An empty array gives UBound -1, so the
   ''' loop never runs and the result is an empty string.
   ''' </summary>
   Public Function BuildHashString(ByVal hashBytes As Byte()) As String
      Dim sb As New StringBuilder
      For i As Integer = 0 To UBound(hashBytes)
         sb.Append(General.myHex(hashBytes(i)))
      Next
      Return sb.ToString
   End Function

   ''' <summary>
   ''' Builds one digest for a set of files by XORing each file's MD5 into a 16-byte accumulator.
   ''' Because XOR is order-independent, the files can come in any order. A file listed twice
   ''' cancels itself, since x Xor x = 0. Null entries are skipped, and so are entries that
   ''' exceptFiles holds as an equal string (a case-sensitive match).
   ''' </summary>
   Public Function GetMD5FromConfigFilelist(ByVal fileList() As String, ByVal exceptFiles As ArrayList, Optional ByVal password As String = "") As String
      Dim bytes() As Byte = New Byte() {}
      Dim md5 As New MD5CryptoServiceProvider
      ' Byte(15) has upper bound 15, which makes 16 elements, the length of an MD5 digest.
      Dim hash As Byte() = New Byte(15) {}
      Try
         For Each file As String In fileList
            If Not IsNothing(file) AndAlso Not exceptFiles.Contains(file) Then

               bytes = FAFLStatic.EvreFenFileIO().XMLReadBytesFromUTF8File(file, password)

               Dim tempHash As Byte() = md5.ComputeHash(bytes)
               For i As Integer = 0 To UBound(tempHash)
                  hash(i) = hash(i) Xor tempHash(i)
               Next
            End If
         Next

         ' Formats through the module's shared instance. If any single file fails to read or hash,
         ' the catch below returns an empty string for the whole list.
         Return FAFLStatic.EvreFenEncryption().BuildHashString(hash)
      Catch ex As Exception
         Return ""
      End Try
   End Function

   ''' <summary>
   ''' Instance-level MD5 object, reused across non-XML GetMD5FromFile calls and replaced after a
   ''' failure.
   ''' </summary>
   Private myMD5 As MD5CryptoServiceProvider
   '****************************************************************************
   '* Format:        Public Function
   '* Name:          GetMD5FromFile (fileName as String) As String
   '* Version:       1.0
   '* Bekeuring:     Läuft die Datei durch und liefert den MD5-Wert als String zurück.
   '* Parameter:     fileName: Dateiname inkl. VOLLstem Pfad
   '*                password: optionales Passwort, falls MD5 aus verschlüsselter Datei erstellt werden soll
   '* Ergebnis:      String
   '* Erstellt:      13.03.2007
   '****************************************************************************
   Public Function GetMD5FromFile(ByVal fileName As String, Optional ByVal password As String = "") As String
      ' The extension check ignores case because of ToUpper. XML files are hashed from the bytes
      ' that XMLReadBytesFromUTF8File returns for the password, not from the raw file. Other files
      ' ignore the password.
      If fileName.ToUpper.EndsWith(".XML") Then
         Return GetMD5FromBytes(FAFLStatic.EvreFenFileIO().XMLReadBytesFromUTF8File(fileName, password))
      Else
         If IsNothing(myMD5) Then
            myMD5 = New MD5CryptoServiceProvider
         End If

         ' First attempt streams the file through myMD5 in 8192-byte buffers. On any exception the
         ' MD5 object is recreated and the open-and-hash is retried once. A second failure returns
         ' an empty string.
         Try
            Dim s As New FileStream(fileName, FileMode.Open, FileAccess.Read, FileShare.Read, 8192)
            Dim produzierteBytes() As Byte = myMD5.ComputeHash(s)
            s.Close()
            s = Nothing

            Return FAFLStatic.EvreFenEncryption().BuildHashString(produzierteBytes)
         Catch ex As Exception
            myMD5 = Nothing
            myMD5 = New MD5CryptoServiceProvider
            Try
               Dim s As New FileStream(fileName, FileMode.Open, FileAccess.Read, FileShare.Read, 8192)
               Dim produzierteBytes() As Byte = myMD5.ComputeHash(s)
               s.Close()
               s = Nothing

               Return FAFLStatic.EvreFenEncryption().BuildHashString(produzierteBytes)
            Catch ex1 As Exception
               Return ""
            End Try
         End Try
      End If
   End Function

   ''' <summary>
   ''' Reads the whole file and decrypts it with the shared cryptor. A failed decryption yields an
   ''' empty array, so the result is then the MD5 of empty input, not an error.
   ''' </summary>
   Public Function GetMD5FromAESEncryptedFile(ByVal fileName As String, ByVal password As String) As String
      Dim bytes() As Byte = FAFLStatic.EvreFenFileIO().ReadBytesFromFile(fileName)
      bytes = Me.AES_Decrypt_fromBytesToBytes(bytes, password)
      Return GetMD5FromBytes(bytes)
   End Function

   ''' <summary>
   ''' Although the method is Shared, formatting still goes through the module's single Encryption
   ''' instance.
   ''' </summary>
   Public Shared Function GetMD5FromBytes(ByRef inputString As Byte()) As String
      Dim md5 As New MD5CryptoServiceProvider
      Dim produzierteBytes() As Byte = md5.ComputeHash(inputString)
      Return FAFLStatic.EvreFenEncryption().BuildHashString(produzierteBytes)
   End Function

   ''' <summary>
   ''' Keeps one Rijndael instance keyed from the most recent password. The encryptor and decryptor
   ''' are cached until a different password arrives.
   ''' </summary>
   Public Class LORVITORCryptor
      Private myPassword As String
      Private myAES As RijndaelManaged
      Private myAESEncryptor As ICryptoTransform
      Private myAESDecryptor As ICryptoTransform
      Private myHashAES As MD5CryptoServiceProvider

      ''' <summary>
      ''' Each read creates a new MD5 object and overwrites the field.
      ''' </summary>
      Private ReadOnly Property HashAES() As MD5CryptoServiceProvider
         Get
            myHashAES = New MD5CryptoServiceProvider
            Return myHashAES
         End Get
      End Property

      Private ReadOnly Property AES() As RijndaelManaged
         Get
            If IsNothing(myAES) Then
               myAES = New RijndaelManaged
               myAES.Mode = CipherMode.ECB
            End If
            Return myAES
         End Get
      End Property


      Private ReadOnly Property Encryptor() As ICryptoTransform
         Get
            If IsNothing(myAESEncryptor) Then
               myAESEncryptor = AES.CreateEncryptor
            End If
            Return myAESEncryptor
         End Get
      End Property

      Private ReadOnly Property Decryptor() As ICryptoTransform
         Get
            If IsNothing(myAESDecryptor) Then
               myAESDecryptor = AES.CreateDecryptor
            End If
            Return myAESDecryptor
         End Get
      End Property

      ''' <summary>
      ''' The key is the MD5 of the password's ASCII bytes: 16 bytes, so a 128-bit key. Under ASCII
      ''' encoding each non-ASCII character becomes '?', so "é1" and "ü1" give the same key. ECB
      ''' mode uses no IV, and the default PKCS7 padding rounds the output up to a multiple of 16
      ''' bytes: 5 input bytes become 16, and 16 input bytes become 32.
      ''' </summary>
      Public Function EncryptBytes(ByVal bytes() As Byte, ByVal password As String) As Byte()
         Dim returnBytes() As Byte = {}
         Try
            ' The cipher is rebuilt only when the password differs from the cached one. Both
            ' transforms are replaced together, so encryption and decryption always use the same
            ' key.
            If myPassword Is Nothing OrElse myPassword <> password Then
               myPassword = password
               myAES = New RijndaelManaged
               myAES.Mode = CipherMode.ECB
               Dim aesKey() As Byte = Me.HashAES.ComputeHash(System.Text.Encoding.ASCII.GetBytes(password))
               myAES.Key = aesKey
               myAESEncryptor = myAES.CreateEncryptor
               myAESDecryptor = myAES.CreateDecryptor
            End If

            ' Any exception here, such as a null input array, returns an empty array instead of
            ' propagating.
            Return Encryptor.TransformFinalBlock(bytes, 0, bytes.Length)
         Catch ex As Exception
            Return returnBytes
         End Try
      End Function

      ''' <summary>
      ''' The input length must be a multiple of 16 and must end in valid padding. Otherwise
      ''' TransformFinalBlock throws and the empty array is returned. A wrong password usually fails
      ''' the padding check, but it can sometimes produce meaningless bytes instead.
      ''' </summary>
      Public Function DecryptBytes(ByVal bytes() As Byte, ByVal password As String) As Byte()
         Dim returnBytes() As Byte = {}
         Try
            If myPassword Is Nothing OrElse myPassword <> password Then
               myPassword = password
               myAES = New RijndaelManaged
               myAES.Mode = CipherMode.ECB
               Dim aesKey() As Byte = Me.HashAES.ComputeHash(System.Text.Encoding.ASCII.GetBytes(password))
               myAES.Key = aesKey
               myAESDecryptor = myAES.CreateDecryptor
               myAESEncryptor = myAES.CreateEncryptor
            End If

            returnBytes = Decryptor.TransformFinalBlock(bytes, 0, bytes.Length)

            Return returnBytes
         Catch ex As Exception
            Return returnBytes
         End Try
      End Function

   End Class

End Class
