''' <summary>
''' Base64 forms of the library's strings (one byte per character, NOXclass.StringToBytes) and bytes,
''' keeping every byte.
''' </summary>
Public Class LorvitorEncoding

    ''' <summary>The string's bytes as Base64 text.</summary>
    Public Function EncodeToBase64String2String(ByVal value As String) As String
        Return Convert.ToBase64String(NOXclass.StringToBytes(value))
    End Function

    ''' <summary>Base64 text back to the string EncodeToBase64String2String was given.</summary>
    Public Function DecodeFromBase64(ByVal base64 As String) As String
        Dim bytes() As Byte = Convert.FromBase64String(base64)
        Return NOXclass.BytesToString(bytes, 0, bytes.Length)
    End Function

    ''' <summary>Bytes to Base64 text, returned as the text's bytes.</summary>
    Public Function EncodeToBase64Bytes2Bytes(ByVal bytes() As Byte) As Byte()
        Return System.Text.Encoding.ASCII.GetBytes(Convert.ToBase64String(bytes))
    End Function

    Public Function EncodeToBase64Bytes2String(ByVal bytes() As Byte) As String
        Return Convert.ToBase64String(bytes)
    End Function

    Public Function DecodeFromBase64Bytes(ByVal base64 As String) As Byte()
        Return Convert.FromBase64String(base64)
    End Function

    ''' <summary>Base64 text given as bytes (as EncodeToBase64Bytes2Bytes makes them) back to the bytes.</summary>
    Public Function DecodeFromBase64BytesToBytes(ByVal base64Bytes() As Byte) As Byte()
        Return Convert.FromBase64String(System.Text.Encoding.ASCII.GetString(base64Bytes))
    End Function

End Class
