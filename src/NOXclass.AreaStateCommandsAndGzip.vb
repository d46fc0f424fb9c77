' Turns area-state names into command words and converts strings to and from GZip data. The GZip
' methods use StringToBytes before compressing and BytesToString after, so whatever those helpers
' do to the text is reversed by the matching call. Compression writes through a GZipStream into a
' MemoryStream. Decompression reads the result back in chunks into a growing byte array.
Option Strict Off
Option Explicit On
Imports System.IO
Imports System.IO.Compression

Partial Public Class NOXclass
    Implements EvreFen.INOXClass, IDisposable

    Public Function MakeBefehlStringAreaState(ByVal areaStateName As String) As String

        ' Matching is exact and case-sensitive: "Désarmé" gives "Désarmer", but "ARMED" matches
        ' nothing and is returned unchanged.
        Select Case areaStateName
            Case "armed"
                Return "Arm"
            Case "disarmed"
                Return "Disarm"

            Case "Armado"
                Return "Arme"
            Case "Desarmado"
                Return "Desarme"

            Case "Armé"
                Return "Armer"
            Case "Désarmé"
                Return "Désarmer"

            Case "Frakoblet"
                Return "Frakoble"
            Case "Tilkoblet"
                Return "Tilkoble"

            Case "Open"
                Return "Openen"
            Case "Gesloten"
                Return "Sluiten"

            Case "Ingeschakeld"
                Return "Inschakelen"
            Case "Uitgeschakeld"
                Return "Uitschakelen"


            Case Else
        End Select

        ' Any name with no mapping falls through and is returned as given.
        Return areaStateName
    End Function

    Public Function GZIPcompress(ByVal stringToCompress As String) As String

        Dim arr() As Byte
        Dim newStr As String

        Using writeStream As New MemoryStream()

            ' The True argument keeps writeStream open after the GZip stream closes, so ToArray
            ' can still read it.
            Using compressionStream As New GZipStream(writeStream, CompressionMode.Compress, True)
                Dim binData() As Byte = StringToBytes(stringToCompress)
                compressionStream.Write(binData, 0, binData.Length)
                ' Closing writes the final compressed block and trailer; calling ToArray before
                ' that would return truncated data.
                compressionStream.Close()
            End Using

            arr = writeStream.ToArray
            ' UBound plus one is the array's length, so every compressed byte is converted.
            newStr = BytesToString(arr, 0, UBound(arr) + 1)
        End Using

        Return newStr

    End Function

    ''' <summary>
    ''' Compresses the same way as GZIPcompress but returns the raw bytes without converting them to
    ''' a string.
    ''' </summary>
    Public Function GZIPcompressToBytes(ByVal stringToCompress As String) As Byte()

        Using writeStream As New MemoryStream()

            Using compressionStream As New GZipStream(writeStream, CompressionMode.Compress, True)
                Dim binData() As Byte = StringToBytes(stringToCompress)
                compressionStream.Write(binData, 0, binData.Length)
                compressionStream.Close()
            End Using

            Return writeStream.ToArray
        End Using

    End Function

    ''' <summary>
    '''    Decompresses the GZIP compressed input.  Returns the result as a string. 
    ''' </summary>
    ''' <param name="compressedString">The GZIP compressed input to decompress</param>
    ''' <returns>The decompressed form as a string.</returns>
    Public Function GZIPdecompress(ByVal compressedString As String) As String

        ' The buffer always carries one spare byte at its end. For example, a 5-byte chunk resizes
        ' {0} to six bytes and fills indexes 0 to 4; the next chunk is copied starting at index 5.
        Dim buffer() As Byte = New Byte() {0}
        Dim len As Int32
        Dim chunk() As Byte

        ' decompress 
        Dim compressedBytes() As Byte = StringToBytes(compressedString)
        Using readStream As New MemoryStream(compressedBytes)
            Using decompressionStream As New GZipStream(readStream, _
                                                        CompressionMode.Decompress)
                Dim reader As New BinaryReader(decompressionStream)
                Do
                    chunk = reader.ReadBytes(10000000)
                    ' ReadBytes returns an empty array at end of stream, which ends the loop.
                    If UBound(chunk) > -1 Then
                        len = UBound(buffer)
                        ReDim Preserve buffer(UBound(buffer) + UBound(chunk) + 1)
                        Array.Copy(chunk, 0, buffer, len, chunk.Length)
                    End If
                Loop Until UBound(chunk) = -1
            End Using
            ' This trims the spare byte. If the output was empty, the one-byte buffer becomes an
            ' empty array.
            ReDim Preserve buffer(UBound(buffer) - 1)
            Return BytesToString(buffer, 0, UBound(buffer) + 1)
        End Using
    End Function

End Class
