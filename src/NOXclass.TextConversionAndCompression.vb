Imports System.Text
Imports System.IO

Partial Public Class NOXclass
    Implements INOXClass, IDisposable


    Public Function ShowSendenFromBytes(byteArray() As Byte, wieviele As Integer) As String
        Dim i As Integer
        Dim sendenSB As StringBuilder = New StringBuilder : Dim senden As String = ""

        If wieviele > 0 Then
            For i = 0 To wieviele - 1
                If i <= UBound(byteArray) Then sendenSB.Append(byteArray(i) & ",")
            Next
            senden = sendenSB.ToString : senden = Left(senden, Len(senden) - 1)
        End If
        Return senden
    End Function
    Public Function ShowSendenFromBytesExt(byteArray() As Byte, from As Integer, wieviele As Integer) As String
        Dim i As Integer
        Dim sendenSB As StringBuilder = New StringBuilder : Dim senden As String = ""

        If wieviele > 0 Then
            For i = from To from + wieviele - 1
                If i <= UBound(byteArray) Then sendenSB.Append(byteArray(i) & ",")
            Next
            senden = sendenSB.ToString : senden = Left(senden, Len(senden) - 1)
        End If
        Return senden
    End Function

    Public Function MakeEncrypt(toEnc As String, vKey As Byte) As String
        Dim i As Integer
        Dim output As String = ""


        For i = 1 To Len(toEnc)
            output = output & lorvitorChr(Asc(Mid(toEnc, i, 1)) Xor vKey)
        Next
        Return output
    End Function

    Public Function HowMany(inString As String, searchChar As String) As Integer
        Dim i As Integer, j As Integer
        j = 0
        For i = 0 To inString.Length - 1
            If inString.Chars(i) = searchChar Then
                j += 1
            End If
        Next
        Return j
    End Function

    Public Function GetLanguageText(allLanguages As String, whichLanguage As Byte, notFoundShowEnglish As Boolean) As String
        Dim languageText As String, myIndex As Integer, secondIndex As Integer
        Dim myDetect As String = ""
        Dim actualLanguage As Integer, actualText As String

        If allLanguages Is Nothing Then Return ""
        myIndex = InStr(allLanguages, "{")
        If myIndex > 0 Then
            While myIndex > 0

                secondIndex = InStr(myIndex, allLanguages, "}")
                If secondIndex > 0 Then
                    languageText = Mid(allLanguages, myIndex + 1, secondIndex - myIndex - 1)

                    actualLanguage = myCInt(Left(languageText, 2))
                    actualText = Right(languageText, Len(languageText) - 2)

                    If actualLanguage = whichLanguage Then
                        Return actualText
                    End If

                Else
                    Exit While
                End If
                myIndex = InStr(secondIndex, allLanguages, "{")
            End While

            If whichLanguage > 1 Then
                If notFoundShowEnglish Then
                    Return GetLanguageText(allLanguages, 1, False)
                Else
                    Return ""
                End If
            End If

        Else
            Return allLanguages
        End If
        Return myDetect
    End Function

    Public Function Normalize(was As String) As String
        Dim last As String
        If was Is Nothing Then was = ""
        Do
            last = String.Copy(was)
            was = was.Replace("  ", " ")
        Loop While (was <> last)

        Return was.Trim
    End Function

    Public Function CByteBool(was As Boolean) As Byte
        Dim res As Byte
        res = was
        If res > 1 Then res = 1
        Return res
    End Function

    Public Function GetStartNumberFromString(instring As String) As Integer
        Dim intPoint As Integer
        intPoint = InStr(instring, ".")
        If intPoint > 0 Then
            Return CInt(Left(instring, intPoint - 1))
        Else
            Return 0
        End If
    End Function


    Public Function GetAdrFromText(was As String, enabled As Boolean) As String
        Dim firstPart As String
        Dim rt As String
        firstPart = Left(was, 3)
        Dim lastPart As String
        lastPart = Right(was, 3)
        If firstPart = "   " Then firstPart = "000"
        If lastPart = "   " Then lastPart = "000"
        rt = CInt(firstPart) * 1000 + CInt(lastPart)

        If Not enabled Then rt = "*" & rt
        Return rt
    End Function

    Public Function FormatAddress(adresse As String, showStern As Boolean) As String
        Dim rt As String
        Dim rtt As String
        rtt = adresse

        If adresse.StartsWith("C") Then
            rt = Left(adresse, 3) & "." & Right(adresse, 3)
        Else
            If Len(adresse) = 12 Then ' IPNumeric
                rt = Left(adresse, 4) & "." & Mid(adresse, 5, 4) & "." & Right(adresse, 4)
            Else
                rt = Replace(adresse, "*", "")
                rt = Format(Val(rt), "000000")
                rt = Left(rt, 3) & "." & Right(rt, 3)
            End If

            If showStern Then
                If Left(rtt, 1) = "*" Then
                    rt = "*" & rt
                End If
            End If
        End If
        Return rt
    End Function

    Public Function BoolTo01(booleanWert As Boolean) As Byte
        If booleanWert Then Return 1 Else Return 0
    End Function
    Public Function MyCBool(wert As Integer) As Boolean
        If wert = 0 Then Return False Else Return True
    End Function

    Public Function Dec2(inString As String) As Int16
        If inString.Length = 2 Then
            Dim toByte = StringToBytes(inString)
            Return 256 * toByte(0) + toByte(1)
        Else
            Return 0
        End If
    End Function
    Public Function Dec2Int(inString As String) As Integer
        If inString.Length = 2 Then
            Dim toByte = StringToBytes(inString)
            Return 256 * toByte(0) + toByte(1)
        Else
            Return 0
        End If
    End Function
    Public Function Dec3(inString As String) As Integer
        If inString.Length = 3 Then
            Dim toByte = StringToBytes(inString)
            Return 256 * 256 * toByte(0) + 256 * toByte(1) + toByte(2)
        Else
            Return 0
        End If
    End Function
    Public Function Dec4(inString As String) As Integer
        If inString.Length = 4 Then
            Dim toByte = StringToBytes(inString)
            If toByte(0) < 128 Then
                Return 256 * 256 * 256 * toByte(0) + 256 * 256 * toByte(1) + 256 * toByte(2) + toByte(3)
            Else
                Return Integer.MaxValue
            End If
        Else
            Return 0
        End If

    End Function
    Public Function Dec4Lng(inString As String) As Long
        If inString.Length = 4 Then
            Dim toByte = StringToBytes(inString)
            Return CLng(toByte(0)) * 256 * 256 * 256 + 256 * 256 * toByte(1) + 256 * toByte(2) + toByte(3)
        Else
            Return 0
        End If

    End Function

    ' Make2, Make3 and Make4 are the inverses of Dec2, Dec3 and Dec4: big-endian, one lorvitorChr per byte.
    Public Function Make2(value As Integer) As String
        Return lorvitorChr(CByte((value >> 8) And 255)) & lorvitorChr(CByte(value And 255))
    End Function
    Public Function Make3(value As Integer) As String
        Return lorvitorChr(CByte((value >> 16) And 255)) & Make2(value)
    End Function
    Public Function Make4(value As Long) As String
        Return lorvitorChr(CByte((value >> 24) And 255)) & Make3(CInt(value And &HFFFFFF))
    End Function

    ''' <summary>
    ''' Returns field number location (1-based) of text split at separator. Empty fields count;
    ''' text without separator is field 1; a missing field or empty text gives "".
    ''' </summary>
    Public Function GetLocation(location As Integer, text As String, separator As String) As String
        If String.IsNullOrEmpty(text) OrElse location < 1 Then Return ""
        Dim fields() As String = Split(text, separator)
        If location > fields.Length Then Return ""
        Return fields(location - 1)
    End Function


    Public Function ReplaceLanguageText(whichLanguageText As Byte, completeOldLanguageText As String, newLanguageText As String) As String
        Dim i As Integer, langText(0 To MAX_LANG) As String, rs As String = ""
        For i = 0 To MAX_LANG
            langText(i) = GetLanguageText(completeOldLanguageText, i, False)
        Next
        langText(whichLanguageText) = newLanguageText
        For i = 0 To MAX_LANG
            If Len(langText(i)) > 0 Then
                rs = rs & "{" & Format(i, "00") & langText(i) & "}"
            End If
        Next
        Return rs
    End Function

    Public Function MakeMultiLineText2OneLine(multiLineText As String) As String
        Dim firstLine As String
        Dim secondLine As String
        Dim intPoint As Integer
        Dim i As Integer
        If multiLineText Is Nothing Then Return ""

        intPoint = InStr(multiLineText, "Â¦")
        If intPoint > 0 Then
            i = 1
        Else
            intPoint = InStr(multiLineText, "¦")
            i = 0
        End If

        If intPoint > 0 Then
            firstLine = Trim(Left(multiLineText, intPoint - 1))
            secondLine = Right(multiLineText, Len(multiLineText) - intPoint - i)
            If Right(firstLine, 1) = "-" Then
                firstLine = Left(firstLine, Len(firstLine) - 1)
            ElseIf firstLine.Length = 21 Then
                If Left(secondLine, 1) = UCase(Left(secondLine, 1)) Then
                    firstLine = firstLine & " "
                End If
            Else
                firstLine = firstLine & " "
            End If
            Return Trim(firstLine & secondLine)
        Else
            Return multiLineText
        End If
    End Function

    Public Function Compress2Bytes12(string2Compress As String) As Byte()
        Return Global.lorvitor.Compression.Text.Compress(string2Compress)
    End Function

    Public Function Compress2Bytes(string2Compress As String) As Byte()
        Dim Bytes() As Byte
        Bytes = Global.lorvitor.Compression.Text.Compress14(string2Compress)
        Return StringToBytes("LZW14" & BytesToString(Bytes, 0, UBound(Bytes) + 1))
    End Function
    Public Function Compress12(string2Compress As String) As String
        Dim Bytes() As Byte
        Bytes = Global.lorvitor.Compression.Text.Compress(string2Compress)
        Return BytesToString(Bytes, 0, UBound(Bytes) + 1)
    End Function

    Public Function CompressZIP(string2Compress As String) As String
        Dim compr As Wrapper = New Wrapper
        Dim Bytes() As Byte
        Bytes = compr.Compress(Encoding.UTF8.GetBytes(string2Compress))
        Return "ZIP01" & BytesToString(Bytes, 0, UBound(Bytes) + 1)
    End Function

    Public Function CompressZiPbytes(ByRef string2Compress() As Byte) As Byte()
        Dim compr As Wrapper = New Wrapper
        Const prefix As String = "ZIP02"
        Dim Bytes() As Byte
        Dim rs() As Byte
        Bytes = compr.Compress(string2Compress)
        ReDim rs(0 To UBound(Bytes) + 5)
        rs(0) = lorvitorAsc(Mid(prefix, 1, 1))
        rs(1) = lorvitorAsc(Mid(prefix, 2, 1))
        rs(2) = lorvitorAsc(Mid(prefix, 3, 1))
        rs(3) = lorvitorAsc(Mid(prefix, 4, 1))
        rs(4) = lorvitorAsc(Mid(prefix, 5, 1))
        Array.Copy(Bytes, 0, rs, 5, UBound(Bytes) + 1)
        Return rs
    End Function

    Public Function CompressZIP2BytesLoader(string2Compress As String) As Byte()
        Const prefix As String = "ZIP01"
        Dim compr As Wrapper = New Wrapper
        Dim Bytes() As Byte
        Bytes = compr.Compress(StringToBytes(string2Compress))
        Return StringToBytes(prefix & BytesToString(Bytes, 0, UBound(Bytes) + 1))
    End Function

    Public Function CompressZIP2BytesLoader(string2Compress() As Byte) As Byte()
        Const prefix As String = "ZIP01"
        Dim compr As Wrapper = New Wrapper
        Dim Bytes() As Byte
        Bytes = compr.Compress(string2Compress)
        Return StringToBytes(prefix & BytesToString(Bytes, 0, UBound(Bytes) + 1)) ' Format:  Prefix (5 Chars) and Zipped Text
    End Function




    Public Function DeCompressBytes(string2Decompress As String) As Byte()
        Const prefix14 As String = "LZW14"
        Const prefixZip As String = "ZIP01"
        Dim prefix As String = Left(string2Decompress, 5)
        Dim rs As String
        Select Case prefix
            Case prefix14
                rs = Global.lorvitor.Compression.Text.Expand14(StringToBytes(Right(string2Decompress, Len(string2Decompress) - 5)), 999999)
            Case prefixZip
                Dim compr As Wrapper = New Wrapper
                Return compr.DeCompress(StringToBytes(string2Decompress.Remove(0, 5)))
            Case Else
                rs = Global.lorvitor.Compression.Text.Expand(StringToBytes(string2Decompress), 999999)
        End Select
        Return StringToBytes(rs)
    End Function

    Public Function DeCompressToBase64(string2Decompress As String) As String
        Const prefix14 As String = "LZW14"
        Const prefixZip As String = "ZIP01"
        Dim prefix As String = Left(string2Decompress, 5)
        Dim rs As String
        Select Case prefix
            Case prefix14
                rs = Global.lorvitor.Compression.Text.Expand14(StringToBytes(Right(string2Decompress, Len(string2Decompress) - 5)), 999999)
            Case prefixZip
                Dim compr As Wrapper = New Wrapper
                Dim myBytes() As Byte = compr.DeCompress(StringToBytes(Right(string2Decompress, Len(string2Decompress) - 5)))
                Return Convert.ToBase64String(myBytes, 0, UBound(myBytes) + 1)
            Case Else
                rs = Global.lorvitor.Compression.Text.Expand(StringToBytes(string2Decompress), 999999)
        End Select
        Dim rBytes() As Byte = StringToBytes(rs)
        Return Convert.ToBase64String(rBytes, 0, UBound(rBytes) + 1)

    End Function

    Public Function DecompressZIP(string2Decompress As String) As String
        Dim compr As Wrapper = New Wrapper
        Dim Bytes() As Byte
        Bytes = compr.DeCompress(StringToBytes(Right(string2Decompress, Len(string2Decompress) - 5)))
        Return Encoding.UTF8.GetString(Bytes, 0, UBound(Bytes) + 1)
    End Function

    Public Function DeCompress(string2Decompress As String, textEncoding As String) As String
        Const prefix14 As String = "LZW14"
        Const prefixZip As String = "ZIP01"
        Const prefixZip2 As String = "ZIP02"
        Dim prefix As String = Left(string2Decompress, 5)
        Select Case prefix
            Case prefix14
                Return Global.lorvitor.Compression.Text.Expand14(StringToBytes(Right(string2Decompress, Len(string2Decompress) - 5)), 999999)

            Case prefixZip
                Dim compr As Wrapper = New Wrapper
                Dim Bytes() As Byte
                Bytes = compr.DeCompress(StringToBytes(Right(string2Decompress, Len(string2Decompress) - 5)))
                Return Encoding.UTF8.GetString(Bytes, 0, UBound(Bytes) + 1)
            Case prefixZip2
                Dim compr As Wrapper = New Wrapper
                Dim Bytes() As Byte
                Bytes = compr.DeCompress(StringToBytes(Right(string2Decompress, Len(string2Decompress) - 5)))
                Select Case textEncoding
                    Case "UTF8"
                        Return Encoding.UTF8.GetString(Bytes, 0, UBound(Bytes) + 1)
                    Case "1252"
                        Return BytesToString(Bytes, 0, UBound(Bytes) + 1)
                    Case Else
                        Return Encoding.UTF8.GetString(Bytes, 0, UBound(Bytes) + 1)
                End Select


            Case Else
                Return Global.lorvitor.Compression.Text.Expand(StringToBytes(string2Decompress), 999999)
        End Select
    End Function

    Public Function DeCompressBytes2Bytes(ByRef string2Decompress() As Byte) As Byte()
        Dim compr As Wrapper = New Wrapper
        Dim zipBytes(0 To UBound(string2Decompress) - 5) As Byte
        Array.Copy(string2Decompress, 5, zipBytes, 0, UBound(string2Decompress) - 4)
        Return compr.DeCompress(zipBytes)
    End Function

    Public Function DeCompressLoaderAndSave(string2Decompress As String, fileName As String) As String
        Const prefixZip As String = "ZIP01"
        Dim prefix As String = Left(string2Decompress, 5)

        If prefix = prefixZip Then
            Dim compr As Wrapper = New Wrapper
            Dim Bytes() As Byte
            Bytes = compr.DeCompress(StringToBytes(Right(string2Decompress, Len(string2Decompress) - 5)))
            FAFLStatic.EvreFenFileIO().WriteBytesToFile(Bytes, fileName)
        End If
        Return ""
    End Function

    Public Function ConvertBytes2String(ByRef bytes() As Byte) As String
        Dim sb As New StringBuilder
        For i As Integer = 0 To UBound(bytes)
            sb.Append(lorvitorChr(bytes(i)))
        Next
        Return sb.ToString
    End Function

    Public Function ResortInps(inps As String) As String
        Dim searchText As String, lastInp As Integer
        Dim i As Integer, myIndex As Integer
        Dim one(0 To MAX_INPS) As Boolean, hasA(0 To MAX_INPS) As Boolean
        searchText = inps & " "
        While Len(searchText) > 0 AndAlso searchText <> " "
            myIndex = InStr(searchText, " ")
            If Left(searchText, 1) = "A" Then
                lastInp = myCInt(Mid(searchText, 2, myIndex - 1))
                hasA(lastInp) = True
            Else
                lastInp = myCInt(Mid(searchText, 1, myIndex))
                hasA(lastInp) = False
            End If
            one(lastInp) = True
            searchText = Right(searchText, Len(searchText) - myIndex)
        End While
        inps = ""
        For i = 0 To MAX_INPS
            If one(i) Then
                If hasA(i) Then
                    inps = inps & "A" & i & " "
                Else
                    inps = inps & i & " "
                End If
            End If
        Next
        Return Trim(inps)
    End Function

    Public Function LastTime() As Integer
        Return Integer.MaxValue
    End Function


    Public Sub SaveStringUTF8(whichString As String, fileName As String)
        Dim fs As FileStream = Nothing
        Dim sw As StreamWriter = Nothing
        Try
            fs = New FileStream(fileName, FileMode.Create, FileAccess.Write, FileShare.Write)
            sw = New StreamWriter(fs, Encoding.UTF8)
            If Len(whichString) > 1000000 Then
                Do
                    Dim was As String = Left(whichString, 1000000)
                    Dim lent As Integer = Len(whichString)
                    If lent > 1000000 Then lent = 1000000
                    whichString = Mid(whichString, lent + 1)
                    sw.Write(was)
                    Threading.Thread.Sleep(10)
                    sw.Flush()
                    sw.Close()
                    fs.Close()
                    fs = New FileStream(fileName, FileMode.Append, FileAccess.Write, FileShare.Write)
                    sw = New StreamWriter(fs, Encoding.UTF8)
                Loop While Len(whichString) > 0
            Else
                sw.Write(whichString)
            End If
        Finally
            If sw IsNot Nothing Then
                sw.Flush() : sw.Close()
            End If
            If fs IsNot Nothing Then
                fs.Close()
            End If
        End Try

    End Sub

    Public Sub SaveStringUTF8Append(whichString As String, fileName As String)
        Dim fs As FileStream = Nothing
        Dim sw As StreamWriter = Nothing
        Try
            fs = New FileStream(fileName, FileMode.Append, FileAccess.Write, FileShare.Write)
            sw = New StreamWriter(fs, Encoding.UTF8)
            sw.Write(whichString) : sw.Flush()
        Finally
            If sw IsNot Nothing Then
                sw.Flush() : sw.Close()
            End If
            If fs IsNot Nothing Then
                fs.Close()
            End If
        End Try
    End Sub


    Public Function ReadStringUTF8(fileName As String, Optional fromIndex As Integer = 0) As String
        Dim ansiBytes() As Byte = System.Text.Encoding.Convert(System.Text.Encoding.UTF8, System.Text.Encoding.GetEncoding(1252), FAFLStatic.EvreFenFileIO().ReadBytesFromFile(fileName))
        Return BytesToString(ansiBytes, fromIndex, UBound(ansiBytes) + 1 - fromIndex)
    End Function


    Public Function CountParameters(inWhichString As String) As Int16
        Dim i As Integer, count As Int16 : count = 0
        Dim normalizedString As String = Normalize(inWhichString)
        For i = 1 To Len(normalizedString)
            If Mid(normalizedString, i, 1) = " " Then count += 1
        Next
        If Len(normalizedString) > 0 Then count += 1 Else count = 0
        Return count
    End Function

    Public Function EncryptString(aString As String) As String
        Dim aByteArray() As Byte
        Dim myLen As Integer, padLen As Integer, str2Enc As String, erg() As Byte, i As Integer
        myLen = Len(aString)
        padLen = (myLen \ 8) * 8 + 8 - myLen
        str2Enc = aString & mySpad(padLen)
        aByteArray = StringToBytes(str2Enc)
        ReDim erg(0 To UBound(aByteArray))

        For i = 0 To str2Enc.Length - 1 Step 8
            myClientBlowfishCrypto.EncryptBlock(aByteArray, i, 8, erg, i)
        Next
        Return System.Convert.ToBase64String(erg, 0, UBound(erg) + 1)


    End Function

    Public Function EncryptStringToBytes(aString As String) As Byte()
        Dim aByteArray() As Byte
        Dim myLen As Integer, padLen As Integer, str2Enc As String
        Dim erg() As Byte, i As Integer
        myLen = Len(aString)

        padLen = (myLen \ 8) * 8 + 8 - myLen
        str2Enc = aString & mySpad(padLen)
        aByteArray = StringToBytes(str2Enc)
        ReDim erg(0 To UBound(aByteArray))

        For i = 0 To str2Enc.Length - 1 Step 8
            myClientBlowfishCrypto.EncryptBlock(aByteArray, i, 8, erg, i)
        Next
        Return erg


    End Function

    Public Function DecryptString(aString As String) As String
        Dim aByteArray() As Byte, erg() As Byte
        Dim s As String, i As Integer, b As Integer

        aByteArray = System.Convert.FromBase64String(aString)
        ReDim erg(0 To UBound(aByteArray))

        For i = 0 To UBound(aByteArray) - 1 Step 8
            myClientBlowfishCrypto.DecryptBlock(aByteArray, i, 8, erg, i)
        Next
        s = BytesToString(erg, 0, UBound(erg) + 1)
        b = lorvitorAsc(Right(s, 1))
        If b > 8 Then b = 0

        Return Left(s, Len(s) - b)
    End Function

    Public Function DecryptBytes(inputBytes() As Byte) As Byte()
        Dim erg() As Byte
        Dim s As Integer, i As Integer

        ReDim erg(0 To UBound(inputBytes))
        For i = 0 To UBound(inputBytes) - 1 Step 8
            myClientBlowfishCrypto.DecryptBlock(inputBytes, i, 8, erg, i)
        Next
        s = erg(UBound(erg))
        If s > 8 Then s = 0
        If s > 0 Then ReDim Preserve erg(0 To UBound(erg) - s)
        Return erg
    End Function

    Public Function GetTrueFalseTextJaNein(inWhichLanguage As Byte, trueFalse As Boolean) As String
        If trueFalse Then
            Select Case inWhichLanguage
                Case SystemLanguage.German : Return "ja"
                Case SystemLanguage.English : Return "yes"
                Case SystemLanguage.Swedish : Return "ja"
                Case Else : Return "yes"
            End Select
        Else
            Select Case inWhichLanguage
                Case SystemLanguage.German : Return "nein"
                Case SystemLanguage.English : Return "no"
                Case SystemLanguage.Swedish : Return "nej"
                Case Else : Return "no"
            End Select
        End If
    End Function

    Public Function GetTrueFalseTextJaNeinUnknown(inWhichLanguage As Byte, state As Byte) As String
        Select Case state
            Case 0
                Select Case inWhichLanguage
                    Case SystemLanguage.German : Return "nein"
                    Case SystemLanguage.English : Return "no"
                    Case SystemLanguage.Swedish : Return "nej"
                    Case Else : Return "no"
                End Select
            Case 1
                Select Case inWhichLanguage
                    Case SystemLanguage.German : Return "ja"
                    Case SystemLanguage.English : Return "yes"
                    Case SystemLanguage.Swedish : Return "ja"
                    Case Else : Return "yes"
                End Select
            Case 2
                Return "?"
        End Select
        Return Nothing
    End Function
    Public Function GetTrueFalseText(inWhichLanguage As Byte, trueFalse As Boolean) As String
        If trueFalse Then
            Select Case inWhichLanguage
                Case SystemLanguage.German : Return "wahr"
                Case SystemLanguage.English : Return "true"
                Case Else : Return "true"
            End Select
        Else
            Select Case inWhichLanguage
                Case SystemLanguage.German : Return "falsch"
                Case SystemLanguage.English : Return "false"
                Case Else : Return "false"
            End Select
        End If
    End Function
End Class
