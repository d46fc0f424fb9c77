Namespace Global.Rebex.IO.Compression
    Public Enum CompressionMethod
        Deflate
    End Enum
End Namespace
Namespace Global.Rebex.IO.Compression.Streams
    Public Class CompressionStream
    End Class
    Public Class DecompressionStream
    End Class
End Namespace
