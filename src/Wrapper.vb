Imports System.Text

''' <summary>
''' Deflate-compresses strings or byte arrays into byte arrays and decompresses them again, using
''' Rebex compression streams over in-memory buffers. Each method turns any exception into an empty
''' array instead of throwing, so an empty result may mean failure.
''' </summary>
Public Class Wrapper
    Public Function Compress(ByVal strInput As String) As Byte()
        Try
            ' Encoded as UTF-8, so callers must decode the decompressed bytes as UTF-8 to get the
            ' text back.
            Dim uncompressed_data As Byte() = Encoding.UTF8.GetBytes(strInput)
            Dim fs As System.IO.Stream = New System.IO.MemoryStream()
            Dim cs As Rebex.IO.Compression.Streams.CompressionStream = New Rebex.IO.Compression.Streams.CompressionStream(fs, Rebex.IO.Compression.Streams.OpenMode.Write, Rebex.IO.Compression.Streams.CompressionFormat.Deflate, Rebex.IO.Compression.CompressionMethod.Deflate)
            cs.Write(uncompressed_data, 0, uncompressed_data.Length)
            ' Close flushes the final compressed block into the memory stream, so calling ToArray
            ' before Close would miss it.
            cs.Close()
            Return CType(fs, System.IO.MemoryStream).ToArray()
        Catch ex As System.Exception
            Return New Byte() {}
        Finally
        End Try
    End Function

    Public Function Compress(ByVal unCompressedData As Byte()) As Byte()
        Try
            Dim fs As System.IO.Stream = New System.IO.MemoryStream()
            Dim cs As Rebex.IO.Compression.Streams.CompressionStream = New Rebex.IO.Compression.Streams.CompressionStream(fs, Rebex.IO.Compression.Streams.OpenMode.Write, Rebex.IO.Compression.Streams.CompressionFormat.Deflate, Rebex.IO.Compression.CompressionMethod.Deflate)
            cs.Write(unCompressedData, 0, unCompressedData.Length)
            cs.Close()
            Return CType(fs, System.IO.MemoryStream).ToArray()
        Catch ex As System.Exception
            Return New Byte() {}
        Finally
        End Try
    End Function

    Public Function DeCompress(ByVal compressedData As Byte()) As Byte()
        Dim deCompressedData As Byte() = Nothing
        Dim pos As Integer = 0, len As Integer = 0
        Try
            ' The buffer holds 512001 elements, but each read asks for at most 512000 bytes.
            Dim buffer(512000) As Byte
            Dim fs As System.IO.Stream = New System.IO.MemoryStream(compressedData)
            Dim ds As Rebex.IO.Compression.Streams.DecompressionStream = New Rebex.IO.Compression.Streams.DecompressionStream(fs, Rebex.IO.Compression.Streams.OpenMode.Read, Rebex.IO.Compression.Streams.CompressionFormat.Deflate, Rebex.IO.Compression.CompressionMethod.Deflate)

            Dim readBytes As Integer = ds.Read(buffer, 0, 512000)
            While readBytes > 0
                len += readBytes

                ' Grows the result by each chunk. For example, reads of 512000 and 100000 bytes
                ' resize it to 512000 and then 612000 elements, with the second chunk copied at
                ' offset 512000.
                ReDim Preserve deCompressedData(len - 1)
                System.Array.Copy(buffer, 0, deCompressedData, pos, readBytes)
                pos = len
                readBytes = ds.Read(buffer, 0, 512000)
            End While
            ' If nothing was read, len is 0 and this yields an empty array rather than Nothing.
            ReDim Preserve deCompressedData(len - 1)
            Return deCompressedData

        Catch ex As System.Exception
            ' Only the local parameter is replaced, so the caller's array is unchanged and an
            ' empty array is returned.
            compressedData = New Byte() {}
        Finally
        End Try
        Return compressedData
    End Function
End Class
