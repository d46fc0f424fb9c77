Imports System.Runtime.InteropServices
Imports System.IO

<ClassInterface(ClassInterfaceType.AutoDual)> <Guid("F123F88F-AD38-4a9a-9A69-0F8DC0EDB433")> _
Public Class FileIO

   '****************************************************************************
   '* Format:        Public Function
   '* Name:          FindByteSequence (Integer)
   '* Version:       1.0
   '* Bekeuring:     Sucht nach einer Bytefolge und liefert die Lage als Integer. Wird nichts gefunden, wird -1 zurückgegeben!
   '* Parameter:     list - B1 B2 ... B10
   '*                value - B3 B4 
   '*                maxOffset: Max Suchbereich
   '* Ergebnis:      B3 B4 liegt ab Position 2. B3=2, B4=3, B2=1
   '* Erstellt:      13.03.2007
   '****************************************************************************
   Public Function FindByteSequence(ByVal list() As Byte, ByVal value() As Byte, Optional ByVal maxOffset As Integer = -1) As Integer
      'Find the index of the first item in the array that equals value(0)
      Dim candidateStartOffset As Integer = Array.IndexOf(list, value(0))

      'Loop while value(0) was found in the array (i.e. candidate start offset not -1)
      '  and there are sufficient items to search for the rest of value()
      While candidateStartOffset <> -1 AndAlso _
        list.Length - candidateStartOffset >= value.Length

         If candidateStartOffset > maxOffset And maxOffset <> -1 Then
            Return -1
         End If

         Dim found As Integer = 0

         'For each item in Value,
         For valueIdx As Integer = 0 To value.Length - 1
            'check whether it equals the cooresponding item in list
            If value(valueIdx) <> list(candidateStartOffset + valueIdx) Then Exit For
            'if so, increment the found counter...
            found += 1
         Next

         'If the found counter equals the length of value(), we've found the sequence and return the offset
         If found = value.Length Then Return candidateStartOffset

         'Search for value(0) again, starting at the next item after candidateStartOffset
         candidateStartOffset = Array.IndexOf(list, value(0), candidateStartOffset + 1)
      End While

      'Array or value sequence not found, return -1
      Return -1
   End Function

   '****************************************************************************
   '* Format:        Public Function
   '* Name:          ReadBytesFromFile (string)
   '* Version:       1.0
   '* Bekeuring:     Liest die angegebene Datei und liefert sie zurück.
   '* Parameter:     fileName:Name und Pfad zur Datei
   '* Ergebnis:      Byte()
   '* Erstellt:      13.03.2007
   '****************************************************************************
   Public Function ReadBytesFromFile(ByVal fileName As String) As Byte()
      Dim returnBytes() As Byte
      If (File.Exists(fileName)) Then
         Dim fs As FileStream
         fs = New FileStream(fileName, FileMode.Open, FileAccess.Read, FileShare.Read)
         Dim br As New BinaryReader(fs)
         returnBytes = br.ReadBytes(GetFileSize(fileName))
         br.Close()
         fs.Close()
      Else
         Dim empty(-1) As Byte
         Return empty
      End If
      Return returnBytes
   End Function


   Public Function ReadBytesFromFileWithSystemKey(ByVal fileName As String, ByVal systemKey As String) As Byte()
      Dim fileBytes() As Byte = ReadBytesFromFile(fileName)
      Return FAFLStatic.EvreFenEncryption().AES_Decrypt_fromBytesToBytes(fileBytes, systemKey)
   End Function

   '****************************************************************************
   '* Format:        Public Function
   '* Name:          FileExists()
   '* Version:       1.0
   '* Bekeuring:     True, wenn Datei existiert, False wenn nicht
   '* Parameter:     filename: Datei inkl. Pfad
   '* Ergebnis:      Boolean
   '* Erstellt:      13.03.2007
   '****************************************************************************
   Public Function FileExists(ByVal filename As String) As Boolean
      Return File.Exists(filename)
   End Function

   '****************************************************************************
   '* Format:        Public Function
   '* Name:          FileLen()
   '* Version:       1.0
   '* Bekeuring:     Dateigröße in Bytes
   '* Parameter:     filename: Datei inkl. Pfad
   '*                returns Integer
   '* Erstellt:      28.12.2007
   '****************************************************************************
   Public Function FileLen(ByVal filename As String) As Integer
      If Me.FileExists(filename) Then
         Dim fi As FileInfo
         fi = New FileInfo(filename)
         Dim length As Long
         length = fi.Length
         Return CInt(length)
      End If
      Return 0
   End Function


   '****************************************************************************
   '* Format:        Public Sub
   '* Name:          WriteBytesToFile
   '* Version:       1.0
   '* Bekeuring:     schreibt die Bytes in Datei
   '* Parameter:     whichBytes: Byte()
   '*                fileName: Datei inkl. Pfad in die geschrieben werden soll
   '* Erstellt:      13.03.2007
   '****************************************************************************
   Public Sub WriteBytesToFile(ByRef whichBytes() As Byte, ByVal fileName As String)
      Dim fs As FileStream = Nothing
      Dim bw As BinaryWriter = Nothing
      If Me.FileExists(fileName & ".temp") Then
         File.Delete(fileName & ".temp")
      End If
      Try
         fs = New FileStream(fileName & ".temp", FileMode.Create, FileAccess.Write, FileShare.Write)
         bw = New BinaryWriter(fs)
         bw.Write(whichBytes)
      Finally
         If bw IsNot Nothing Then
            bw.Flush()
            bw.Close()
         End If
         If (Not fs Is Nothing) Then
            fs.Close()
         End If
      End Try
      If Me.FileExists(fileName & ".temp") AndAlso Me.FileLen(fileName & ".temp") > 0 Then
         If Me.FileExists(fileName) Then
            File.Delete(fileName)
         End If
         File.Move(fileName & ".temp", fileName)
      End If
   End Sub

   '****************************************************************************
   '* Format:        Public Sub
   '* Name:          WriteStringToFile
   '* Version:       1.0
   '* Bekeuring:     schreibt den String in Datei
   '* Parameter:     whichString: String
   '*                fileName: Datei inkl. Pfad in die geschrieben werden soll
   '* Erstellt:      13.03.2007
   '****************************************************************************
   Public Sub WriteStringToFile(ByRef whichString As String, ByVal fileName As String)
      Dim fs As FileStream = Nothing
      Dim bw As BinaryWriter = Nothing
      Try
         Dim whichBytes As Byte() = NOXclass.StringToBytes(whichString)
         fs = New FileStream(fileName, FileMode.Create, FileAccess.Write, FileShare.Write)
         bw = New BinaryWriter(fs)
         bw.Write(whichBytes)
      Finally
         If bw IsNot Nothing Then
            bw.Flush()
            bw.Close()
         End If
         If (Not fs Is Nothing) Then
            fs.Close()
         End If
      End Try
   End Sub

   '****************************************************************************
   '* Format:        Public Sub
   '* Name:          WriteBytesToFileEncrypted
   '* Version:       1.0
   '* Bekeuring:     schreibt die Bytes in Datei nach der Verschlüsselung
   '* Parameter:     fileName: Datei inkl. Pfad in die geschrieben werden soll
   '*                bytes: Byte()
   '*                systemKey: Systemkey zum Verschlüsseln
   '* Erstellt:      13.03.2007
   '****************************************************************************
   Public Sub WriteBytesToFileEncrypted(ByVal fileName As String, ByVal bytes() As Byte, ByVal systemKey As String)
      Me.WriteBytesToFile(FAFLStatic.EvreFenEncryption().AES_Encrypt_fromBytesToBytes(bytes, systemKey), fileName)
   End Sub

   '****************************************************************************
   '* Format:        Public Function
   '* Name:          XMLReadBytesFromUTF8File
   '* Version:       1.0
   '* Bekeuring:     Liest XML-Datei und liefert Inhalt als Byte()
   '* Parameter:     xmlFile: Dateiname inkl. Pfad
   '*                systemKey: Systemkey zum Entschlüsseln, falls nötig
   '* Ergebnis:      Byte()
   '* Erstellt:      13.03.2007
   '****************************************************************************
   Private myLastXMLFileWasEncrypted As Boolean

   Public Function XMLReadBytesFromUTF8File(ByVal xmlFile As String, ByVal systemKey As String) As Byte()
      Dim fileBytes() As Byte = ReadBytesFromFile(xmlFile)

      Dim xml As Byte() = System.Text.Encoding.UTF8.GetBytes("<?xml version")
      If Me.FindByteSequence(fileBytes, xml, 5) < 0 Then
         fileBytes = FAFLStatic.EvreFenEncryption().AES_Decrypt_fromBytesToBytes(fileBytes, systemKey)
         myLastXMLFileWasEncrypted = True
      Else
         myLastXMLFileWasEncrypted = False
      End If
      Return fileBytes
   End Function


   Public Function XMLReadUTF8FileToStringArray(ByVal xmlFile As String, ByVal systemKey As String) As String()
      Dim fileBytes() As Byte = XMLReadBytesFromUTF8File(xmlFile, systemKey)
      Dim fileString As String = System.Text.Encoding.UTF8.GetString(fileBytes, 0, fileBytes.Length)
      fileBytes = Nothing

      Dim lineArray() As String
      If Len(fileString) > 0 Then
         Dim h As String = Replace(Replace(fileString, vbCrLf, vbCr), vbLf, vbCr)
         lineArray = h.Split(vbCr)
      Else
         Dim empty(-1) As String
         lineArray = empty
      End If
      fileString = Nothing
      Return lineArray
   End Function

   Public Sub XMLWriteUTF8FileFromStringArray(ByVal filename As String, ByVal lines() As String, ByVal encrypted As Boolean, ByVal systemKey As String)
      Dim fileString As New System.Text.StringBuilder
      For Each line As String In lines
         fileString.Append(line & vbCrLf)
      Next
      lines = Nothing
      Dim byteArray() As Byte = System.Text.Encoding.UTF8.GetBytes(fileString.ToString)
      fileString = Nothing
      If encrypted = True Then
         WriteBytesToFileEncrypted(filename, byteArray, systemKey)
      Else
         WriteBytesToFile(byteArray, filename)
      End If
      byteArray = Nothing
   End Sub
   Public Sub XMLWriteUTF8FileFromString(ByVal filename As String, ByVal lines As String, ByVal encrypted As Boolean, ByVal systemKey As String)
      Dim byteArray() As Byte = System.Text.Encoding.UTF8.GetBytes(lines)
      lines = Nothing
      If encrypted = True Then
         WriteBytesToFileEncrypted(filename, byteArray, systemKey)
      Else
         WriteBytesToFile(byteArray, filename)
      End If
      byteArray = Nothing
   End Sub

   Public Function LastXMLFileWasEncrypted() As Boolean
      Return myLastXMLFileWasEncrypted
   End Function


#Region "File Infos"

   Public Function GetFileLastWriteDate(ByVal filePath As String) As DateTime
      Dim retorno As DateTime = New DateTime()

      If File.Exists(filePath) Then
         Dim fi As FileInfo
         fi = New FileInfo(filePath)
         retorno = fi.LastWriteTime
      End If
      Return retorno
   End Function

   Private Shared Function GetFileSize(ByVal filePath As String) As Integer
      Dim fi As FileInfo
      fi = New FileInfo(filePath)
      Dim length As Long
      length = fi.Length
      Return CInt(length)
   End Function

#End Region


End Class
