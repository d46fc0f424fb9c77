' Stand-in for Rebex's compression streams (Rebex.IO.Compression, not to be had): raw Deflate
' (RFC 1951) through System.IO.Compression.DeflateStream.
Imports System.IO
Imports System.IO.Compression

Namespace Global.Rebex.IO.Compression
    Public Enum CompressionMethod
        Deflate
    End Enum
End Namespace

Namespace Global.Rebex.IO.Compression.Streams
    Public Enum OpenMode
        Read
        Write
    End Enum

    Public Enum CompressionFormat
        Deflate
    End Enum

    ''' <summary>Compresses what is written to it into the underlying stream.</summary>
    Public Class CompressionStream
        Private ReadOnly myDeflate As DeflateStream
        Public Sub New(ByVal stream As Stream, ByVal mode As OpenMode, ByVal format As CompressionFormat, ByVal method As Global.Rebex.IO.Compression.CompressionMethod)
            myDeflate = New DeflateStream(stream, System.IO.Compression.CompressionMode.Compress)
        End Sub
        Public Sub Write(ByVal buffer As Byte(), ByVal offset As Integer, ByVal count As Integer)
            myDeflate.Write(buffer, offset, count)
        End Sub
        Public Sub Close()
            myDeflate.Close()
        End Sub
    End Class

    ''' <summary>Reads the decompressed data of the underlying stream.</summary>
    Public Class DecompressionStream
        Private ReadOnly myInflate As DeflateStream
        Public Sub New(ByVal stream As Stream, ByVal mode As OpenMode, ByVal format As CompressionFormat, ByVal method As Global.Rebex.IO.Compression.CompressionMethod)
            myInflate = New DeflateStream(stream, System.IO.Compression.CompressionMode.Decompress)
        End Sub
        Public Function Read(ByVal buffer As Byte(), ByVal offset As Integer, ByVal count As Integer) As Integer
            Return myInflate.Read(buffer, offset, count)
        End Function
    End Class
End Namespace
