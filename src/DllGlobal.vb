''' <summary>
''' Holds one shared instance of each helper class for the whole project; only Lorvitor cannot be
''' reassigned.
''' </summary>
Module DllGlobal
    Public ReadOnly Lorvitor As NOXclass = New NOXclass
    Public EvreFenEncoding As LorvitorEncoding = New LorvitorEncoding
    Public EvreFenEncryption As Encryption = New Encryption
    Public EvreFenGeneral As General = New General
    Public EvreFenFileIO As FileIO = New FileIO
End Module
