' Helpers for a partial class. GetLanguageName turns a pair of 1–13 language numbers into a
' translated language name. SplitLineText converts "¦" markers into line breaks, and
' HasSpecialChars, EncodeName and GetEncodedName decide when a name gets the "-ENC:" Base64 form.
' ReplaceSpacesInXMLfile applies that same form while rewriting an XML file through a temporary
' copy. BuildAreaSettingsForAnalog packs four analog threshold groups into one delimited string,
' and both ReBuildAreaSettingsForAnalog overloads unpack it; all three use the class-level
' myLevelText as scratch text for the level field. Other members scale battery readings, GZip
' strings, build fixed-layout file records or pass work to NOXnt.
Imports System.IO

Partial Public Class NOXclass

    ''' <summary>
    ''' Two nested Select blocks do the lookup: the outer one picks the language being named and the
    ''' inner one picks the language the name is written in, both using the 1–13 numbering listed
    ''' below. For example, (2, 3) returns "Allemand" and (3, 2) returns "Französisch". Any number
    ''' outside 1–13 in either argument returns "?".
    ''' </summary>
    Public Function GetLanguageName(ByVal languageNumber As Byte, ByVal inWhichLanguage As Byte) As String
        '
        '   1   English
        '   2   German
        '   3   French
        '   4   Italian
        '   5   Romanian
        '   6   Spanish
        '   7   Danish
        '   8   Portuguese
        '   9   Swedish
        '   10  Norwegian
        '   11  Dutch
        '   12  Croatian
        '   13  Hungarian
        '

        Select Case languageNumber
            Case 1
                Select Case inWhichLanguage
                    Case 1
                        Return "English"
                    Case 2
                        Return "Englisch"
                    Case 3
                        Return "Anglais"
                    Case 4
                        Return "Ingelese"
                    Case 5
                        Return "Engleza"
                    Case 6
                        Return "Inglés"
                    Case 7
                        Return "Engelsk"
                    Case 8
                        Return "Inglês"
                    Case 9
                        Return "Engelsk"
                    Case 10
                        Return "Engelske"
                    Case 11
                        Return "Engels"
                    Case 12
                        Return "Engleski"
                    Case 13
                        Return "Angol"
                    Case Else
                        Return "?"
                End Select

            Case 2
                Select Case inWhichLanguage
                    Case 1
                        Return "German"
                    Case 2
                        Return "Deutsch"
                    Case 3
                        Return "Allemand"
                    Case 4
                        Return "Tedesco"
                    Case 5
                        Return "Germana"
                    Case 6
                        Return "Alemán"
                    Case 7
                        Return "Tysk"
                    Case 8
                        Return "Alemão"
                    Case 9
                        Return "Tysk"
                    Case 10
                        Return "Tyskeren"
                    Case 11
                        Return "Duits"
                    Case 12
                        ' Chr maps the number through the system's ANSI code page, so the
                        ' character inserted here depends on the machine's code page.
                        Return "Njema" + Chr(232) + "ki"
                    Case 13
                        Return "Német"
                    Case Else
                        Return "?"
                End Select

            Case 3
                Select Case inWhichLanguage
                    Case 1
                        Return "French"
                    Case 2
                        Return "Französisch"
                    Case 3
                        Return "Français"
                    Case 4
                        Return "Francese"
                    Case 5
                        Return "Franceza"
                    Case 6
                        Return "Francés"
                    Case 7
                        Return "Fransk"
                    Case 8
                        Return "Francês"
                    Case 9
                        Return "Fransk"
                    Case 10
                        Return "Franske"
                    Case 11
                        Return "Frans"
                    Case 12
                        Return "Francuski"
                    Case 13
                        Return "Francia"
                    Case Else
                        Return "?"
                End Select

            Case 4
                Select Case inWhichLanguage
                    Case 1
                        Return "Italian"
                    Case 2
                        Return "Italienisch"
                    Case 3
                        Return "Italien"
                    Case 4
                        Return "Italiano"
                    Case 5
                        Return "Italiana"
                    Case 6
                        Return "Italiano"
                    Case 7
                        Return "Italiensk"
                    Case 8
                        Return "Italiano"
                    Case 9
                        Return "Italiensk"
                    Case 10
                        Return "Italiensk"
                    Case 11
                        Return "Italiaans"
                    Case 12
                        Return "Talijanski"
                    Case 13
                        Return "Olasz"
                    Case Else
                        Return "?"
                End Select

            Case 5
                Select Case inWhichLanguage
                    Case 1
                        Return "Romanian"
                    Case 2
                        Return "Rumänisch"
                    Case 3
                        Return "Roumain"
                    Case 4
                        Return "Rumeno"
                    Case 5
                        Return "Romana"
                    Case 6
                        Return "Rumano"
                    Case 7
                        Return "Rumænsk"
                    Case 8
                        Return "Romanian"
                    Case 9
                        Return "Rumænsk"
                    Case 10
                        Return "Rumensk"
                    Case 11
                        Return "Roemeens"
                    Case 12
                        Return "Rumunjski"
                    Case 13
                        Return "Román"
                    Case Else
                        Return "?"
                End Select

            Case 6
                Select Case inWhichLanguage
                    Case 1
                        Return "Spanish"
                    Case 2
                        Return "Spanisch"
                    Case 3
                        Return "Espagnol"
                    Case 4
                        Return "Spagnolo"
                    Case 5
                        Return "Spaniol"
                    Case 6
                        Return "Español"
                    Case 7
                        Return "Spansk"
                    Case 8
                        Return "Espanhol"
                    Case 9
                        Return "Spansk"
                    Case 10
                        Return "Spanske"
                    Case 11
                        Return "Spaans"
                    Case 12
                        Return "Španjolski"
                    Case 13
                        Return "Spanyol"
                    Case Else
                        Return "?"
                End Select

            Case 7
                Select Case inWhichLanguage
                    Case 1
                        Return "Danish"
                    Case 2
                        Return "Dänisch"
                    Case 3
                        Return "Danois"
                    Case 4
                        Return "Danese"
                    Case 5
                        Return "Danez"
                    Case 6
                        Return "Danés"
                    Case 7
                        Return "Dansk"
                    Case 8
                        Return "Dinamarquês"
                    Case 9
                        Return "Dansk"
                    Case 10
                        Return "Danske"
                    Case 11
                        Return "Deens"
                    Case 12
                        Return "Daniel"
                    Case 13
                        Return "Dán"
                    Case Else
                        Return "?"
                End Select

            Case 8
                Select Case inWhichLanguage
                    Case 1
                        Return "Portuguese"
                    Case 2
                        Return "Portugiesisch"
                    Case 3
                        Return "Portugais"
                    Case 4
                        Return "Portoghese"
                    Case 5
                        Return "Portoghese"
                    Case 6
                        Return "Portugués"
                    Case 7
                        Return "Portugisisk"
                    Case 8
                        Return "Portuguese"
                    Case 9
                        Return "Portugisisk"
                    Case 10
                        Return "Portugisisk"
                    Case 11
                        Return "Portugees"
                    Case 12
                        Return "Portugalski"
                    Case 13
                        Return "Portugál"
                    Case Else
                        Return "?"
                End Select

            Case 9
                Select Case inWhichLanguage
                    Case 1
                        Return "Swedish"
                    Case 2
                        Return "Schwedisch"
                    Case 3
                        Return "Suédois"
                    Case 4
                        Return "Svedese"
                    Case 5
                        Return "Suedez"
                    Case 6
                        Return "Sueco"
                    Case 7
                        Return "Svensk"
                    Case 8
                        Return "Sueco"
                    Case 9
                        Return "Svensk"
                    Case 10
                        Return "Svenske"
                    Case 11
                        Return "Zweeds"
                    Case 12
                        Return "Švedski"
                    Case 13
                        Return "Svéd"
                    Case Else
                        Return "?"
                End Select

            Case 10
                Select Case inWhichLanguage
                    Case 1
                        Return "Norwegian"
                    Case 2
                        Return "Norwegisch"
                    Case 3
                        Return "Norvégien"
                    Case 4
                        Return "Norvegese"
                    Case 5
                        Return "Noruego"
                    Case 6
                        Return "Norwegian"
                    Case 7
                        Return "Nordmand"
                    Case 8
                        Return "Norueguês"
                    Case 9
                        Return "Norsk"
                    Case 10
                        Return "Norsk"
                    Case 11
                        Return "Noors"
                    Case 12
                        Return "Norveški"
                    Case 13
                        Return "Norvég"
                    Case Else
                        Return "?"
                End Select

            Case 11
                Select Case inWhichLanguage
                    Case 1
                        Return "Dutch"
                    Case 2
                        Return "Niederländisch"
                    Case 3
                        Return "Hollandais"
                    Case 4
                        Return "Olandese"
                    Case 5
                        Return "Olandez"
                    Case 6
                        Return "Holandés"
                    Case 7
                        Return "Nederlandsk"
                    Case 8
                        Return "Holandês"
                    Case 9
                        Return "Nederländskt"
                    Case 10
                        Return "Nederlandsk"
                    Case 11
                        Return "Nederlands"
                    Case 12
                        Return "Holandez"
                    Case 13
                        Return "Holland"
                    Case Else
                        Return "?"
                End Select

            Case 12
                Select Case inWhichLanguage
                    Case 1
                        Return "Croatian"
                    Case 2
                        Return "Kroatisch"
                    Case 3
                        Return "Croate"
                    Case 4
                        Return "Croato"
                    Case 5
                        Return "Croată"
                    Case 6
                        Return "Croata"
                    Case 7
                        Return "Kroatisk"
                    Case 8
                        Return "Croata"
                    Case 9
                        Return "Kroatiska"
                    Case 10
                        Return "Kroatisk"
                    Case 11
                        Return "Croatian"
                    Case 12
                        Return "Hrvatski"
                    Case 13
                        Return "Horvát"
                    Case Else
                        Return "?"
                End Select

            Case 13
                Select Case inWhichLanguage
                    Case 1
                        Return "Hungarian"
                    Case 2
                        Return "Ungarisch"
                    Case 3
                        Return "Hongrois"
                    Case 4
                        Return "Ungherese"
                    Case 5
                        Return "Maghiară"
                    Case 6
                        Return "Húngaro"
                    Case 7
                        Return "Ungarsk"
                    Case 8
                        Return "Húngaro"
                    Case 9
                        Return "Ungerska"
                    Case 10
                        Return "Ungarsk"
                    Case 11
                        Return "Hongaars"
                    Case 12
                        Return "Mađarski"
                    Case 13
                        Return "Magyar"
                    Case Else
                        Return "?"
                End Select

            Case Else
                Return "?"

        End Select

    End Function

    Public Function GetXMLStringFromMdbTableRecord(ByVal databaseName As String, ByVal recordSource As String) As String
        ' Returns the NOXnt result unchanged; this layer adds no checking.
        Dim r As String = NOXnt.NTGetXMLStringFromMdbTableRecord(databaseName, recordSource)
        Return r
    End Function
    ''' <summary>
    ''' Passes all arguments straight to NOXnt and returns its string as is.
    ''' </summary>
    Public Function ConvertXML2MdbTable(ByVal databaseName As String, ByVal table As String, ByVal newID As Integer) As String
        Return NOXnt.NTConvertXML2MdbTable(databaseName, table, newID)
    End Function
    Public Sub ConvertMdbTable2XML(ByVal databasename As String, ByVal recordSource As String, ByVal xmlFileName As String)
        NOXnt.NTConvertMdbTable2XML(databasename, recordSource, xmlFileName)
    End Sub

    ''' <summary>
    ''' Each "¦" becomes the line-break character from lorvitorChr(10), and one adjoining space is
    ''' absorbed with it. The three replacements run in order: " ¦", then "¦ ", then a bare "¦". So
    ''' "A¦ B" becomes "A" + break + "B", but "A ¦ B" becomes "A" + break + " B", because the first
    ''' replacement has already consumed the marker before the trailing space can be matched.
    ''' </summary>
    Public Function SplitLineText(ByVal lineText As String, ByVal force2Lines As Boolean) As String
        If InStr(lineText, "¦") > 0 Then
            SplitLineText = lineText
            SplitLineText = Replace(SplitLineText, " ¦", lorvitorChr(10))
            SplitLineText = Replace(SplitLineText, "¦ ", lorvitorChr(10))
            SplitLineText = Replace(SplitLineText, "¦", lorvitorChr(10))
            ' When a second line is not required, one trailing break is cut off and the rest is
            ' trimmed, so "Text¦" comes back as plain "Text".
            If Not force2Lines Then
                If Right(SplitLineText, 1) = lorvitorChr(10) Then
                    SplitLineText = Trim(Left(SplitLineText, Len(SplitLineText) - 1))
                End If
            End If
        Else
            ' Without markers, the text is only trimmed; force2Lines appends one break so callers
            ' always receive two lines.
            If force2Lines Then
                SplitLineText = Trim(lineText) & lorvitorChr(10)
            Else
                SplitLineText = Trim(lineText)
            End If
        End If
    End Function

    Public Function TXMGetBattVoltfromValue(ByVal batVal As Short) As Single
        ' Scales a 0–255 reading linearly to 0–3.3 V. For example, 255 gives 3.3 and 128 gives
        ' about 1.656.
        TXMGetBattVoltfromValue = batVal / 255 * 3.3
    End Function
    Public Function TXMGetValuefromBattVolt(ByVal batVolt As Single) As Byte
        ' Inverse of TXMGetBattVoltfromValue. CByte rounds to the nearest whole number, with
        ' halves going to the even neighbour, so 1.65 V gives 127.5 and then 128. A voltage whose
        ' scaled value falls outside 0–255 throws OverflowException; for example, 3.4 V scales to
        ' about 262.7.
        TXMGetValuefromBattVolt = CByte(batVolt / 3.3 * 255)
    End Function

    Public Function Compress(ByVal stringToCompress As String) As Byte()
        Dim buffer As Byte() = StringToBytes(stringToCompress)

        Using ms As New MemoryStream()
            ' leaveOpen is True so the MemoryStream stays usable after the GZip stream closes.
            Using Zip As New System.IO.Compression.GZipStream(ms, System.IO.Compression.CompressionMode.Compress, True)
                Zip.Write(buffer, 0, buffer.Length)
                ' Closing the GZip stream writes its final block and footer into ms; reading ms
                ' before this would return incomplete data.
                Zip.Close()
            End Using

            Return ms.ToArray()
        End Using
    End Function

    Public Function DeCompress(ByVal compressed As Byte()) As Byte()
        ' The array starts with one placeholder byte, and the loop always keeps exactly one spare
        ' slot at the end. Each chunk is copied starting at the current last index, which
        ' overwrites the spare slot, and the ReDim then adds a new spare one.
        Dim buffer As Byte() = New Byte(0) {}

        Using ms As New MemoryStream(compressed)

            Using Zip As New System.IO.Compression.GZipStream(ms, System.IO.Compression.CompressionMode.Decompress)
                Dim br As New BinaryReader(Zip)
                Dim nextStart As Integer
                Dim nextBuffer As Byte()

                ' ReadBytes returns up to 512000 bytes per call and an empty array once the stream
                ' ends, which stops the loop. Example trace: a first chunk of n bytes sets
                ' nextStart to 0, grows the upper bound to n, and fills indexes 0 to n-1. A second
                ' chunk of m bytes then starts at index n.
                Do
                    nextBuffer = br.ReadBytes(512000)
                    If UBound(nextBuffer) > -1 Then
                        nextStart = UBound(buffer)
                        ReDim Preserve buffer(UBound(buffer) + UBound(nextBuffer) + 1)
                        Array.Copy(nextBuffer, 0, buffer, nextStart, nextBuffer.Length)
                    End If
                Loop Until UBound(nextBuffer) = -1

            End Using
            ' Drops the spare trailing slot. If the data decompresses to nothing, the upper bound
            ' goes from 0 to -1, giving an empty array.
            ReDim Preserve buffer(UBound(buffer) - 1)
            Return buffer
        End Using
    End Function

    ''' <summary>
    ''' Rewrites the XML file in place, one line at a time, through "tmp.xml" in the current working
    ''' directory. Each line is trimmed, and blank lines are dropped. "&gt;false&lt;" and
    ''' "&gt;true&lt;" become "&gt;0&lt;" and "&gt;1&lt;". Lines containing " /&gt;" are dropped,
    ''' and so are lines starting with "&lt;ID&gt;". When removeLinesWith0AsParameter is True, any
    ''' line containing "&gt;0&lt;" is dropped; this check runs after the boolean mapping, so former
    ''' false values are removed too.
    ''' </summary>
    Public Sub ReplaceSpacesInXMLfile(ByVal whichXmLfile As String, ByVal removeLinesWith0AsParameter As Boolean)
        Dim xmlLine As String
        ' The temporary file is opened with FileMode.CreateNew below, which fails if the file
        ' already exists, so any leftover copy is deleted first.
        If FAFLStatic.EvreFenFileIO().FileExists("tmp.xml") Then System.IO.File.Delete("tmp.xml")
        Dim fs As FileStream
        fs = New FileStream(whichXmLfile, FileMode.Open, FileAccess.Read, FileShare.Read)
        Dim sr As StreamReader = New StreamReader(fs, System.Text.Encoding.UTF8)
        Dim tmpFileStream As New FileStream("tmp.xml", FileMode.CreateNew, FileAccess.Write, FileShare.Write, 2)
        Dim tmpWriter As New StreamWriter(tmpFileStream, System.Text.Encoding.UTF8)

        Do While sr.Peek > -1
            xmlLine = Trim(sr.ReadLine)
            If Len(xmlLine) > 0 Then
                ' If processing a line throws, the exception is swallowed and that line is simply
                ' left out of the output.
                Try
                    If InStr(xmlLine, ">false<") > 0 Then xmlLine = Replace(xmlLine, ">false<", ">0<")
                    If InStr(xmlLine, ">true<") > 0 Then xmlLine = Replace(xmlLine, ">true<", ">1<")
                    If InStr(xmlLine, " />") = 0 Then
                        If (removeLinesWith0AsParameter = True AndAlso InStr(xmlLine, ">0<") = 0) OrElse removeLinesWith0AsParameter = False Then
                            If Not xmlLine.StartsWith("<ID>") Then
                                If xmlLine.StartsWith("<Name>") Then
                                    ' The value is taken between the fixed tags: "<Name>" is 6
                                    ' characters and "</Name>" is 7, for 13 in total. For example,
                                    ' "<Name>Pump</Name>" has length 17, so Mid(…, 7, 4) gives
                                    ' "Pump". This relies on the closing tag being on the same
                                    ' line.
                                    Dim nameValue As String = Mid(xmlLine, 7, Len(xmlLine) - 13)
                                    If HasSpecialChars(nameValue) Then
                                        ' Names that HasSpecialChars rejects are stored in the
                                        ' "-ENC:" Base64 form, which GetEncodedName later decodes.
                                        tmpWriter.WriteLine("<Name>-ENC:" & FAFLStatic.EvreFenEncoding().EncodeToBase64String2String(nameValue) & "</Name>")
                                    Else
                                        tmpWriter.WriteLine(xmlLine)
                                    End If
                                Else
                                    tmpWriter.WriteLine(xmlLine)
                                End If
                            End If
                        End If
                    End If
                Catch ex As Exception
                End Try
            End If
        Loop
        ' The writer must be flushed and closed before the copy below, or the copied file could
        ' miss buffered content.
        tmpWriter.Flush()
        tmpWriter.Close()
        sr.Close()
        fs.Close()
        tmpFileStream.Close()
        ' The original is deleted and then replaced by a copy of the temporary file, after which
        ' the temporary file is removed.
        System.IO.File.Delete(whichXmLfile)
        System.IO.File.Copy("tmp.xml", whichXmLfile)
        System.IO.File.Delete("tmp.xml")
    End Sub

    ''' <summary>
    ''' usedLangs is a space-separated list of language numbers. For example, "1 3" produces
    ''' "{01…}{03…}", where each number is zero-padded to two digits and followed by
    ''' GetLanguageText's result for that number from allLangs. Each token must convert with CByte;
    ''' two spaces in a row create an empty token, which makes CByte throw.
    ''' </summary>
    Public Function RemoveUnusedLangs(ByVal allLangs As String, ByVal usedLangs As String) As String
        Dim i As Integer
        Dim result As String = ""
        Dim lang() As String = Split(Trim(usedLangs), " ")
        For i = 0 To UBound(lang)
            result &= "{" & Format(Val(lang(i)), "00") & GetLanguageText(allLangs, CByte(lang(i)), True) & "}"
        Next
        Return result
    End Function

    ''' <summary>
    ''' Returns True at the first character that is not allowed. Allowed characters are digits,
    ''' letters, space, 31, 58, 64, 97–127 and 166. Everything else counts as special: codes 0–30,
    ''' 33–47, 59–63, 91–96 and any code above 127 except 166. For example, "Pump 1" gives False and
    ''' "Pump-1" gives True. An empty string gives False. Asc reads through the system code page, so
    ''' characters above 127 depend on it.
    ''' </summary>
    Public Function HasSpecialChars(ByVal whichString As String) As Boolean
        Dim myAsc As Integer
        For i = 1 To Len(whichString)
            myAsc = Asc(Mid(whichString, i, 1))
            If myAsc > 127 And myAsc <> 166 Then Return True
            If myAsc > 32 And myAsc < 48 Then Return True
            If myAsc > 58 And myAsc < 64 Then Return True
            If myAsc > 90 And myAsc < 97 Then Return True
            If myAsc < 31 Then Return True
        Next
        Return False
    End Function

    ''' <summary>
    ''' Nothing becomes "". A value starting with "-ENC:" has that 5-character prefix removed and
    ''' the rest Base64-decoded; any other value is returned unchanged, so plain and encoded names
    ''' can be mixed.
    ''' </summary>
    Public Function GetEncodedName(ByVal encodedName As String) As String
        If Not IsNothing(encodedName) Then
            If encodedName.StartsWith("-ENC:") Then
                Return FAFLStatic.EvreFenEncoding().DecodeFromBase64(Right(encodedName, Len(encodedName) - 5))
            Else
                Return encodedName
            End If
        Else
            Return ""
        End If
    End Function

    Public Function EncodeName(ByVal name As String) As String
        ' An empty name stays empty instead of becoming a bare "-ENC:" prefix. A Nothing name
        ' throws on .Length.
        If name.Length > 0 Then
            Return "-ENC:" & FAFLStatic.EvreFenEncoding().EncodeToBase64String2String(name)
        Else
            Return ""
        End If
    End Function

    ''' <summary>
    ''' The layout is "AD" when auto-acknowledge is on and "AE" when it is off, followed by four
    ''' level/type/time groups in the order high alarm, high warning, low warning, low alarm,
    ''' separated by "-". For example, True, 80/1/5, 70/1/5, 20/2/0 and -10/2/0 build
    ''' "AD80/1/5-70/1/5-20/2/0-ç10/2/0".
    ''' </summary>
    Public Function BuildAreaSettingsForAnalog(ByVal autoAckOk As Boolean, ByVal hiAlarmLevel As Integer, ByVal hiAlarmTyp As Short, ByVal hiAlarmTime As Short, ByVal hiWarnLevel As Integer, ByVal hiWarnTyp As Short, ByVal hiWarnTime As Short, ByVal lowWarnLevel As Integer, ByVal lowWarnTyp As Short, ByVal lowWarnTime As Short, ByVal lowAlarmLevel As Integer, ByVal lowAlarmTyp As Short, ByVal lowAlarmTime As Short) As String
        If autoAckOk Then
            BuildAreaSettingsForAnalog = "AD"
        Else
            BuildAreaSettingsForAnalog = "AE"
        End If

        myLevelText = CStr(hiAlarmLevel)
        ' A minus sign in a level is swapped for "ç" so it cannot be mistaken for the "-" that
        ' separates groups; the rebuild methods swap it back.
        myLevelText = Replace(myLevelText, "-", "ç")
        BuildAreaSettingsForAnalog &= myLevelText & "/" & hiAlarmTyp & "/" & hiAlarmTime & "-"

        myLevelText = CStr(hiWarnLevel)
        myLevelText = Replace(myLevelText, "-", "ç")
        BuildAreaSettingsForAnalog &= myLevelText & "/" & hiWarnTyp & "/" & hiWarnTime & "-"

        myLevelText = CStr(lowWarnLevel)
        myLevelText = Replace(myLevelText, "-", "ç")
        BuildAreaSettingsForAnalog &= myLevelText & "/" & lowWarnTyp & "/" & lowWarnTime & "-"

        myLevelText = CStr(lowAlarmLevel)
        myLevelText = Replace(myLevelText, "-", "ç")
        BuildAreaSettingsForAnalog &= myLevelText & "/" & lowAlarmTyp & "/" & lowAlarmTime
    End Function

    ''' <summary>
    ''' Reverses BuildAreaSettingsForAnalog. GetLocation is asked for groups 1–4 of the
    ''' "-"-separated string, and then for fields 1–3 of each "/"-separated group.
    ''' </summary>
    Public Sub ReBuildAreaSettingsForAnalog(ByVal areaSettings As String, ByRef autoAckOk As Boolean, ByRef hiAlarmLevel As Integer, ByRef hiAlarmTyp As Short, ByRef hiAlarmTime As Short, ByRef hiWarnLevel As Integer, ByRef hiWarnTyp As Short, ByRef hiWarnTime As Short, ByRef lowWarnLevel As Integer, ByRef lowWarnTyp As Short, ByRef lowWarnTime As Short, ByRef lowAlarmLevel As Integer, ByRef lowAlarmTyp As Short, ByRef lowAlarmTime As Short)
        Dim hiAlarmGroup As String = GetLocation(1, areaSettings, "-")
        ' Only an "AD" prefix turns auto-acknowledge on; "AE" or anything else turns it off.
        If Left(hiAlarmGroup, 2) = "AD" Then
            autoAckOk = True
        Else
            autoAckOk = False
        End If
        ' Removes the two prefix letters so the first group parses like the other three.
        hiAlarmGroup = Right(hiAlarmGroup, Len(hiAlarmGroup) - 2)

        Dim hiWarnGroup As String = GetLocation(2, areaSettings, "-")
        Dim lowWarnGroup As String = GetLocation(3, areaSettings, "-")
        Dim lowAlarmGroup As String = GetLocation(4, areaSettings, "-")

        myLevelText = GetLocation(1, hiAlarmGroup, "/")
        ' The "ç" is turned back into "-" before Val, so "ç10" reads as -10. Val stops at the
        ' first non-numeric character and gives 0 for an empty field.
        myLevelText = Replace(myLevelText, "ç", "-")
        hiAlarmLevel = Val(myLevelText)
        ' The type is assigned only when it is below 32000; otherwise the caller's ByRef value is
        ' kept. A type of 32768 or more makes CShort throw OverflowException before the comparison
        ' is made.
        If CShort(Val(GetLocation(2, hiAlarmGroup, "/"))) < 32000 Then hiAlarmTyp = Val(GetLocation(2, hiAlarmGroup, "/"))
        hiAlarmTime = Val(GetLocation(3, hiAlarmGroup, "/"))

        myLevelText = GetLocation(1, hiWarnGroup, "/")
        myLevelText = Replace(myLevelText, "ç", "-")
        hiWarnLevel = Val(myLevelText)
        If CShort(Val(GetLocation(2, hiWarnGroup, "/"))) < 32000 Then hiWarnTyp = Val(GetLocation(2, hiWarnGroup, "/"))
        hiWarnTime = Val(GetLocation(3, hiWarnGroup, "/"))

        myLevelText = GetLocation(1, lowWarnGroup, "/")
        myLevelText = Replace(myLevelText, "ç", "-")
        lowWarnLevel = Val(myLevelText)
        If CShort(Val(GetLocation(2, lowWarnGroup, "/"))) < 32000 Then lowWarnTyp = Val(GetLocation(2, lowWarnGroup, "/"))
        lowWarnTime = Val(GetLocation(3, lowWarnGroup, "/"))

        myLevelText = GetLocation(1, lowAlarmGroup, "/")
        myLevelText = Replace(myLevelText, "ç", "-")
        lowAlarmLevel = Val(myLevelText)
        If CShort(Val(GetLocation(2, lowAlarmGroup, "/"))) < 32000 Then lowAlarmTyp = Val(GetLocation(2, lowAlarmGroup, "/"))
        lowAlarmTime = Val(GetLocation(3, lowAlarmGroup, "/"))

    End Sub

    ''' <summary>
    ''' Same parsing as the Integer overload, but the levels are assigned to Byte. A level below 0
    ''' or above 255, including a "ç"-negative one, throws OverflowException on assignment, and
    ''' fractional values are rounded.
    ''' </summary>
    Public Sub ReBuildAreaSettingsForAnalog(ByVal areaSettings As String, ByRef autoAckOk As Boolean, ByRef hiAlarmLevel As Byte, ByRef hiAlarmTyp As Short, ByRef hiAlarmTime As Short, ByRef hiWarnLevel As Byte, ByRef hiWarnTyp As Short, ByRef hiWarnTime As Short, ByRef lowWarnLevel As Byte, ByRef lowWarnTyp As Short, ByRef lowWarnTime As Short, ByRef lowAlarmLevel As Byte, ByRef lowAlarmTyp As Short, ByRef lowAlarmTime As Short)
        Dim hiAlarmGroup As String = GetLocation(1, areaSettings, "-")
        If Left(hiAlarmGroup, 2) = "AD" Then
            autoAckOk = True
        Else
            autoAckOk = False
        End If
        hiAlarmGroup = Right(hiAlarmGroup, Len(hiAlarmGroup) - 2)

        Dim hiWarnGroup As String = GetLocation(2, areaSettings, "-")
        Dim lowWarnGroup As String = GetLocation(3, areaSettings, "-")
        Dim lowAlarmGroup As String = GetLocation(4, areaSettings, "-")

        myLevelText = GetLocation(1, hiAlarmGroup, "/")
        myLevelText = Replace(myLevelText, "ç", "-")
        hiAlarmLevel = Val(myLevelText)
        If CShort(Val(GetLocation(2, hiAlarmGroup, "/"))) < 32000 Then hiAlarmTyp = Val(GetLocation(2, hiAlarmGroup, "/"))
        hiAlarmTime = Val(GetLocation(3, hiAlarmGroup, "/"))

        myLevelText = GetLocation(1, hiWarnGroup, "/")
        myLevelText = Replace(myLevelText, "ç", "-")
        hiWarnLevel = Val(myLevelText)
        If CShort(Val(GetLocation(2, hiWarnGroup, "/"))) < 32000 Then hiWarnTyp = Val(GetLocation(2, hiWarnGroup, "/"))
        hiWarnTime = Val(GetLocation(3, hiWarnGroup, "/"))

        myLevelText = GetLocation(1, lowWarnGroup, "/")
        myLevelText = Replace(myLevelText, "ç", "-")
        lowWarnLevel = Val(myLevelText)
        If CShort(Val(GetLocation(2, lowWarnGroup, "/"))) < 32000 Then lowWarnTyp = Val(GetLocation(2, lowWarnGroup, "/"))
        lowWarnTime = Val(GetLocation(3, lowWarnGroup, "/"))

        myLevelText = GetLocation(1, lowAlarmGroup, "/")
        myLevelText = Replace(myLevelText, "ç", "-")
        lowAlarmLevel = Val(myLevelText)
        If CShort(Val(GetLocation(2, lowAlarmGroup, "/"))) < 32000 Then lowAlarmTyp = Val(GetLocation(2, lowAlarmGroup, "/"))
        lowAlarmTime = Val(GetLocation(3, lowAlarmGroup, "/"))

    End Sub

    Public Function GetFileString(ByVal fileName As String) As String
        ' The name is cut to 20 characters before the read, so the file read is the truncated
        ' name. The record is that name padded with spaces to 20 characters, followed by Make4 of
        ' the byte count, followed by the file's bytes as a string.
        fileName = Left(fileName, 20)
        Dim fileBytes() As Byte = FAFLStatic.EvreFenFileIO().ReadBytesFromFile(fileName)
        GetFileString = fileName & Space(20 - Len(fileName)) & Make4(UBound(fileBytes) + 1) & BytesToString(fileBytes, 0, UBound(fileBytes) + 1)
    End Function
    Public Function IsNumericValue(ByVal inputValue As String) As Boolean
        Return IsNumeric(inputValue)
    End Function
    Public Function MyVal(ByVal inputValue As String) As Integer
        ' Both "." and "," are removed rather than treated as decimal marks: "1.234" gives 1234,
        ' "12,7" gives 127, and blank input gives 0. Any other non-numeric text makes CInt throw.
        inputValue = Replace(inputValue, ".", "")
        inputValue = Trim(Replace(inputValue, ",", ""))
        If inputValue = "" Then inputValue = "0"
        Return CInt(inputValue)
    End Function
    Public Function TestADO() As Boolean
        Return NOXnt.NTTestADO()
    End Function

    Public Function IsNumber(ByVal was As String) As Boolean
        ' Only the first character is tested, so "5abc" gives True. Char.IsNumber also accepts
        ' Unicode numeric characters outside 0–9.
        Return Char.IsNumber(CChar(was))
    End Function

End Class
