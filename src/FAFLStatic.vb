''' <summary>
''' Creates one General, Encryption, FileIO and LorvitorEncoding on first request and returns that
''' same object on every later call. All callers therefore share each object's state, such as the
''' Encryption's reused MD5 field. The Encryption methods reach one another's formatting through
''' EvreFenEncryption.
''' </summary>
Module FAFLStatic


   Private myEvreFenGeneral As General
   Public Function EvreFenGeneral() As General
      If myEvreFenGeneral Is Nothing Then
         myEvreFenGeneral = New General
      End If
      Return myEvreFenGeneral
   End Function


   Private myEvreFenEncryption As Encryption
   Public Function EvreFenEncryption() As Encryption
      If myEvreFenEncryption Is Nothing Then
         myEvreFenEncryption = New Encryption
      End If
      Return myEvreFenEncryption
   End Function


   Private myEvreFenFileIO As FileIO
   Public Function EvreFenFileIO() As FileIO
      If myEvreFenFileIO Is Nothing Then
         myEvreFenFileIO = New FileIO
      End If
      Return myEvreFenFileIO
   End Function


   Private myEvreFenEncoding As LorvitorEncoding
   Public Function EvreFenEncoding() As LorvitorEncoding
      If myEvreFenEncoding Is Nothing Then
         myEvreFenEncoding = New LorvitorEncoding
      End If
      Return myEvreFenEncoding
   End Function

End Module
