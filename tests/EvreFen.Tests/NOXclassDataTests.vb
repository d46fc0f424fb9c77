Imports System.Drawing
Imports System.Drawing.Imaging

' Compression, zip, encryption and hashing, files and desktop, images, MDB/XML.
Public Class NOXclassDataTests
    Implements IDisposable

    Private ReadOnly nox As New NOXclass
    Private ReadOnly dir As String = Path.Combine(Path.GetTempPath(), "evrefen-data-" & Guid.NewGuid().ToString("N"))

    Public Sub New()
        Directory.CreateDirectory(dir)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        If Directory.Exists(dir) Then Directory.Delete(dir, True)
    End Sub

    Private Function MakeFile(relative As String, content As String) As String
        Dim p As String = Path.Combine(dir, relative)
        Directory.CreateDirectory(Path.GetDirectoryName(p))
        File.WriteAllText(p, content)
        Return p
    End Function

    <Fact>
    Public Sub TextCompressionRoundTrips()
        Dim text As String = "Bereich 1 Tür offen äöüß € " & New String("x"c, 300) & " Ende"
        ' LZW 12-bit (no prefix) and 14-bit ("LZW14" prefix).
        Assert.Equal(text, nox.DeCompress(nox.Compress12(text), "UTF8"))
        Dim lzw14 As Byte() = nox.Compress2Bytes(text)
        Assert.Equal("LZW14", Encoding.ASCII.GetString(lzw14, 0, 5))
        Assert.Equal(text, nox.DeCompress(NOXclass.BytesToString(lzw14), "UTF8"))
        ' ZIP01: Deflate of the UTF-8 text, by every reader of the prefix.
        Dim zip01 As String = nox.CompressZIP(text)
        Assert.StartsWith("ZIP01", zip01)
        Assert.Equal(text, nox.DeCompress(zip01, "UTF8"))
        Assert.Equal(text, nox.DecompressZIP(zip01))
        Assert.Equal(Encoding.UTF8.GetBytes(text), nox.DeCompressBytes(zip01))
        ' ZIP02: Deflate of raw bytes.
        Dim raw As Byte() = NOXclass.StringToBytes(text)
        Dim zip02 As Byte() = nox.CompressZiPbytes(raw)
        Assert.Equal(raw, nox.DeCompressBytes2Bytes(zip02))
        Assert.Equal(text, nox.DeCompress(NOXclass.BytesToString(zip02), "1252"))
        ' GZip, as string and as bytes.
        Assert.Equal(text, nox.GZIPdecompress(nox.GZIPcompress(text)))
        Assert.Equal(raw, nox.DeCompress(nox.Compress(text)))
    End Sub

    <Fact>
    Public Sub ZipFilesAndFolders()
        Dim a As String = MakeFile("in/a.txt", "alpha")
        Dim b As String = MakeFile("in/sub/b.txt", "beta")
        Dim deep As String = MakeFile("in/sub/deeper/c.txt", "gamma")
        Dim zip1 As String = Path.Combine(dir, "files.zip")
        ' Doubled tabs give empty entries, which are skipped; files go in under their own names.
        Assert.True(nox.ZIPaddToNewFile(zip1, a & vbTab & vbTab & b))
        Assert.True(nox.UnZIPfolder(zip1, Path.Combine(dir, "out1")))
        Assert.Equal("alpha", File.ReadAllText(Path.Combine(dir, "out1", "a.txt")))
        Assert.Equal("beta", File.ReadAllText(Path.Combine(dir, "out1", "b.txt")))
        ' A folder with its subfolders comes back in the same shape.
        Dim zip2 As String = Path.Combine(dir, "folder.zip")
        Assert.True(nox.ZIPfolder(zip2, Path.Combine(dir, "in")))
        Assert.True(nox.UnZIPfolder(zip2, Path.Combine(dir, "out2")))
        Assert.Equal("gamma", File.ReadAllText(Path.Combine(dir, "out2", "sub", "deeper", "c.txt")))
        ' Failures give False.
        Assert.False(nox.UnZIPfolder(Path.Combine(dir, "missing.zip"), Path.Combine(dir, "out3")))
        Assert.False(nox.ZIPaddToNewFile(Path.Combine(dir, "bad.zip"), Path.Combine(dir, "missing.txt")))
    End Sub

    <Fact>
    Public Sub NOXclassEncryptionAndHashing()
        ' Every padding length, including a full block of padding for multiples of 8.
        For n As Integer = 0 To 17
            Dim s As String = Left("Code 1234 Tür äöü ß!", n)
            Dim enc As String = nox.EncryptString(s)
            Assert.Equal(0, Convert.FromBase64String(enc).Length Mod 8)
            Assert.NotEqual(s, NOXclass.BytesToString(Convert.FromBase64String(enc)))
            Assert.Equal(s, nox.DecryptString(enc))
            Assert.Equal(NOXclass.StringToBytes(s), nox.DecryptBytes(nox.EncryptStringToBytes(s)))
        Next
        Assert.Equal("900150983CD24FB0D6963F7D28E17F72", nox.GetMD5("abc").ToUpperInvariant())
        Dim scrambled As String = nox.MakeEncrypt("Geheim 42", 77)
        Assert.NotEqual("Geheim 42", scrambled)
        Assert.Equal("Geheim 42", nox.MakeEncrypt(scrambled, 77))
        ' "-ENC:" names: special characters are encoded and come back; plain names pass through.
        Dim encoded As String = nox.EncodeName("Tür-Zone #1")
        Assert.StartsWith("-ENC:", encoded)
        Assert.Equal("Tür-Zone #1", nox.GetEncodedName(encoded))
        Assert.Equal("Tür-Zone #1", nox.DoENCdecode(encoded))
        Assert.Equal("Zone1", nox.GetEncodedName("Zone1"))
        Assert.Equal("", nox.EncodeName(""))
    End Sub

    <Fact>
    Public Sub EncryptionClassAndEncryptedFiles()
        Dim crypt As New Encryption
        Dim enc As String = crypt.AES_Encrypt_toBase64("Panel 7 Passwort äöü", "key1")
        Assert.Equal("Panel 7 Passwort äöü", crypt.AES_Decrypt_fromBase64(enc, "key1"))
        Assert.NotEqual("Panel 7 Passwort äöü", crypt.AES_Decrypt_fromBase64(enc, "other"))
        Const sha512abc As String = "DDAF35A193617ABACC417349AE20413112E6FA4E89A97EA20A9EEEE64B55D39A2192992A274FC1A836BA3C23A3FEEBBD454D4423643CE80E2A9AC94FA54CA49F"
        Assert.Equal(sha512abc, crypt.SHA512_GetSHA512fromString("abc").ToUpperInvariant())
        Dim plain As String = MakeFile("abc.txt", "abc")
        Assert.Equal(sha512abc, crypt.SHA512_GetSHA512fromFile(plain).ToUpperInvariant())
        Assert.Equal("900150983CD24FB0D6963F7D28E17F72", crypt.GetMD5FromFile(plain).ToUpperInvariant())
        ' FileIO: plain and AES-encrypted files; XML files are recognised as plain by their header.
        Dim io As New FileIO
        Dim bin As String = Path.Combine(dir, "data.bin")
        io.WriteBytesToFile(New Byte() {0, 1, 2, 255}, bin)
        Assert.Equal(New Byte() {0, 1, 2, 255}, io.ReadBytesFromFile(bin))
        ' An empty write keeps the file and leaves its .temp; the next one deletes only that .temp.
        io.WriteBytesToFile(New Byte() {}, bin)
        io.WriteBytesToFile(New Byte() {}, bin)
        Assert.Equal(New Byte() {0, 1, 2, 255}, io.ReadBytesFromFile(bin))
        Dim secret As String = Path.Combine(dir, "secret.bin")
        io.WriteBytesToFileEncrypted(secret, Encoding.ASCII.GetBytes("abc"), "sys")
        Assert.NotEqual(Encoding.ASCII.GetBytes("abc"), io.ReadBytesFromFile(secret))
        Assert.Equal(Encoding.ASCII.GetBytes("abc"), io.ReadBytesFromFileWithSystemKey(secret, "sys"))
        Assert.Equal("900150983CD24FB0D6963F7D28E17F72", crypt.GetMD5FromAESEncryptedFile(secret, "sys").ToUpperInvariant())
        Const xml As String = "<?xml version=""1.0""?>" & vbCrLf & "<Name>Tür</Name>"
        Dim xmlEnc As String = Path.Combine(dir, "enc.xml"), xmlPlain As String = Path.Combine(dir, "plain.xml")
        io.XMLWriteUTF8FileFromString(xmlEnc, xml, True, "sys")
        io.XMLWriteUTF8FileFromString(xmlPlain, xml, False, "sys")
        Assert.Equal(xml, Encoding.UTF8.GetString(io.XMLReadBytesFromUTF8File(xmlEnc, "sys")))
        Assert.True(io.LastXMLFileWasEncrypted())
        Assert.Equal({"<?xml version=""1.0""?>", "<Name>Tür</Name>"}, io.XMLReadUTF8FileToStringArray(xmlPlain, "sys"))
        Assert.False(io.LastXMLFileWasEncrypted())
        Assert.Equal(crypt.GetMD5FromFile(xmlPlain), crypt.GetMD5FromFile(xmlEnc, "sys"))
    End Sub

    <Fact>
    Public Sub FilesAndDesktop()
        Dim utf As String = Path.Combine(dir, "text.txt")
        ' SaveStringUTF8 writes a byte order mark, which reads back as one character: fromIndex 1 skips it.
        nox.SaveStringUTF8("Tür zu €", utf)
        Assert.Equal("Tür zu €", nox.ReadStringUTF8(utf, 1))
        Assert.Equal("zu €", nox.ReadStringUTF8(utf, 5))
        File.WriteAllText(utf, "ohne Marke äß")
        Assert.Equal("ohne Marke äß", nox.ReadStringUTF8(utf))
        ' CopyFolder copies every level but skips .svn folders; DeleteFolder removes the whole tree.
        MakeFile("tree/a.txt", "A")
        MakeFile("tree/sub/b.txt", "B")
        MakeFile("tree/sub/.svn/entries", "x")
        Dim copy As String = Path.Combine(dir, "copy")
        nox.CopyFolder(Path.Combine(dir, "tree"), copy)
        Assert.Equal("B", File.ReadAllText(Path.Combine(copy, "sub", "b.txt")))
        Assert.True(File.Exists(Path.Combine(copy, "a.txt")))
        Assert.False(Directory.Exists(Path.Combine(copy, "sub", ".svn")))
        nox.DeleteFolder(copy)
        Assert.False(Directory.Exists(copy))
        Assert.StartsWith("2.9.3", nox.GetExeVersion(GetType(FactAttribute).Assembly.Location))
        Assert.True(nox.IsProcessRunning(Process.GetCurrentProcess().ProcessName))
        Assert.False(nox.IsProcessRunning("no-such-process-" & Guid.NewGuid().ToString("N")))
        Assert.True(nox.GetHowManyScreenOnPC() >= 1)
    End Sub

    <Fact>
    Public Sub ImageConversions()
        Dim bmp As String = Path.Combine(dir, "in.bmp")
        Using b As New Bitmap(4, 2, PixelFormat.Format24bppRgb)
            b.SetPixel(0, 0, Color.Red) : b.SetPixel(3, 1, Color.Blue)
            b.Save(bmp, ImageFormat.Bmp)
        End Using
        Dim png As String = Path.Combine(dir, "out.png")
        nox.ConvertBmp2Png(bmp, png)
        Assert.Equal(New Byte() {&H89, &H50, &H4E, &H47}, File.ReadAllBytes(png).Take(4).ToArray())
        Dim back As String = Path.Combine(dir, "back.bmp")
        nox.ConvertPNG2BMP(png, back)
        Using b As New Bitmap(back)
            Assert.Equal(Color.Red.ToArgb(), b.GetPixel(0, 0).ToArgb())
            Assert.Equal(Color.Blue.ToArgb(), b.GetPixel(3, 1).ToArgb())
        End Using
        ' The 8-bit form goes through a temporary GIF beside the output, which is removed.
        Dim bmp8 As String = Path.Combine(dir, "out8.bmp")
        nox.ConvertPNG2BMP8Pp(png, bmp8)
        Dim header As Byte() = File.ReadAllBytes(bmp8)
        Assert.Equal("BM", Encoding.ASCII.GetString(header, 0, 2))
        Assert.Equal(8, BitConverter.ToInt16(header, 28))
        Assert.False(File.Exists(Path.Combine(dir, "out8.gif")))
    End Sub

    <Fact>
    Public Sub XmlIntoMdbTableThroughADO()
        Dim db As String = Path.Combine(dir, "nox.mdb")
        Dim table As New DataTable("Users")
        table.Columns.Add("ID", GetType(Integer)) : table.Columns.Add("Name") : table.Columns.Add("Code")
        table.Rows.Add(0, "Anna", "1234") : table.Rows.Add(7, "Bert", DBNull.Value)
        Dim xml As New DataSet("NOX")
        xml.Tables.Add(table)
        xml.WriteXml(Path.Combine(dir, "Users.xml"))
        Dim oldDir As String = Environment.CurrentDirectory
        Try
            ' The table's XML file is read from the current folder.
            Environment.CurrentDirectory = dir
            Assert.Equal("", nox.ConvertXML2MdbTable(db, "Users", -1))
            Assert.Equal("", nox.ConvertXML2MdbTable(db, "Users", 42))
            Assert.StartsWith("Exception Row: 0", nox.ConvertXML2MdbTable(db, "Missing", 1))
        Finally
            Environment.CurrentDirectory = oldDir
        End Try
        ' ID 0 takes newID; with newID >= 0 every row gets it; null fields stay empty.
        Dim stored As New DataSet
        stored.ReadXml(db & ".Users.xml")
        Dim rows = stored.Tables("Users").Rows.Cast(Of DataRow)().Select(Function(r) r("ID").ToString() & ":" & r("Name").ToString() & ":" & r("Code").ToString()).ToArray()
        Assert.Equal({"-1:Anna:1234", "7:Bert:", "42:Anna:1234", "42:Bert:"}, rows)
    End Sub
End Class
