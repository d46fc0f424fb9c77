' NOXclass text work: panel log lines, language texts, conversions, and the system tick counter.
Public Class NOXclassTextTests

    Private ReadOnly nox As New NOXclass

    <Fact>
    Public Sub LogMessageExtractInformationReadsEachHandledLanguage()
        ' language, line, expected "user|area|state"
        Dim lines(,) As String = {
            {"1", "area North changed to armed (3) by bob", "bob|North|armed"},
            {"2", "Bereich Nord geändert in scharf durch bob", "bob|Nord|scharf"},
            {"3", "Sections Nord modifié dans armé par bob", "bob|Nord|armé"},
            {"4", "sezione Nord modificato in inserito da bob", "bob|Nord|inserito"},
            {"5", "partitie Nord schimbata in armat de catre bob", "bob|Nord|armat"},
            {"7", "område Nord ændret til tilkoblet af bob", "bob|Nord|tilkoblet"},
            {"8", "Área Norte alterada para armado por bob", "bob|Norte|armado"},
            {"9", "område Norr ändrad till tillkopplad av bob", "bob|Norr|tillkopplad"},
            {"11", "Gebied Noord verandert in ingeschakeld door bob", "bob|Noord|ingeschakeld"},
            {"1", "acknowledged alarm 12 by bob 12", "bob||"},
            {"1", "arm-errors area 3 no access by bob", "bob|3|"},
            {"1", "alarm in area Lobby (5)", "|Lobby |"},
            {"6", "area North changed to armed by bob", "||"}}
        For i As Integer = 0 To lines.GetUpperBound(0)
            Dim user As String = "", area As String = "", state As String = "", isLogin As Boolean, location As String = ""
            nox.LogMessageExtractInformation(lines(i, 1), CByte(lines(i, 0)), user, area, state, isLogin, location)
            Assert.Equal(lines(i, 2), user & "|" & area & "|" & state)
            Assert.False(isLogin)
        Next
        Dim u As String = "", a As String = "", s As String = "", login As Boolean, loc As String = ""
        nox.LogMessageExtractInformation("login at Panel1 by admin", 1, u, a, s, login, loc)
        Assert.Equal("admin|Panel1|True", u & "|" & loc & "|" & login)
        login = False
        nox.LogMessageExtractInformation("Login bei Tablo durch anna", 2, u, a, s, login, loc)
        Assert.Equal("anna|Tablo|True", u & "|" & loc & "|" & login)
    End Sub

    <Fact>
    Public Sub LanguageTexts()
        Assert.Equal("Englisch", nox.GetLanguageName(1, 2))
        Assert.Equal("German", nox.GetLanguageName(2, 1))
        Assert.Equal("?", nox.GetLanguageName(14, 1))
        Assert.Equal("Offen", nox.InputStateName(2, nox.Input_State_Open))
        Assert.Equal("open", nox.InputStateName(6, nox.Input_State_Open))
        Assert.Equal("?", nox.InputStateName(1, 99))

        Dim texts As String = "{01Door}{02Tür}"
        Assert.Equal("Tür", nox.GetLanguageText(texts, 2, False))
        Assert.Equal("Door", nox.GetLanguageText(texts, 3, True))
        Assert.Equal("", nox.GetLanguageText(texts, 3, False))
        Assert.Equal("Door", nox.GetLanguageText("Door", 2, False))
        ' An unclosed brace answers as a language that is not found.
        Assert.Equal("Door", nox.GetLanguageText("{01Door}{02Tür", 2, True))
        Assert.Equal("", nox.GetLanguageText("{01Door", 1, False))
        texts = nox.ReplaceLanguageText(3, texts, "Porte")
        Assert.Equal("{01Door}{02Tür}{03Porte}", texts)
        Assert.Equal("{01Door}{03Porte}", nox.RemoveUnusedLangs(texts, "1 3"))

        Assert.Equal("Front" & vbLf & "door", nox.SplitLineText("Front ¦door", False))
        Assert.Equal("Door" & vbLf, nox.SplitLineText(" Door ", True))
        Assert.Equal("Front door", nox.MakeMultiLineText2OneLine("Front ¦door"))
        Assert.Equal("Eingang", nox.MakeMultiLineText2OneLine("Ein-¦gang"))

        Assert.Equal("ja|nej|no|?|yes|falsch|true", String.Join("|", nox.GetTrueFalseTextJaNein(2, True), nox.GetTrueFalseTextJaNein(9, False),
            nox.GetTrueFalseTextJaNein(1, False), nox.GetTrueFalseTextJaNeinUnknown(2, 2), nox.GetTrueFalseTextJaNeinUnknown(1, 1),
            nox.GetTrueFalseText(2, False), nox.GetTrueFalseText(6, True)))
        Assert.Equal("Arm|Désarmer|Tilkoble|idle", String.Join("|", nox.MakeBefehlStringAreaState("armed"), nox.MakeBefehlStringAreaState("Désarmé"),
            nox.MakeBefehlStringAreaState("Tilkoblet"), nox.MakeBefehlStringAreaState("idle")))
    End Sub

    Public Class Rec
        Public Name As String
        Public State As Integer
    End Class

    <Fact>
    Public Sub Conversions()
        For Each code As String In {"CPU", "IN4", "CRD", "TPA", "CMO", "PMX", "I16"}
            Assert.Equal(code, nox.UnitTypeNumber2SmallName(nox.UnitTypeText2Number(code), ""))
        Next
        Assert.Equal(255, CInt(nox.UnitTypeText2Number("XXX")))
        Assert.Equal("XYZ", nox.UnitTypeNumber2SmallName(nox.Unit_Type_TIO, "XYZ"))

        ' An encoded area list is marked by a leading "-"; plain lists pass unchanged.
        Dim encoded As String = nox.ConvertAreaListToEncodedString("1 3 9 200")
        Assert.Equal("1 3 9 200", nox.ConvertEncodedAreaListToAreaListString("-" & encoded))
        Assert.Equal("1 3", nox.ConvertEncodedAreaListToAreaListString("1 3"))
        Assert.Equal("A3 7 12", nox.ResortInps("12 A3 7 12"))

        Assert.Equal("23.5|-2.5", nox.THSgetRealTemp(2350) & "|" & nox.THSgetRealTemp(10250))
        Assert.Equal(10.0, nox.GetAn1VoltFromValue(241), 3)
        Assert.Equal(200, CInt(nox.TXMGetValuefromBattVolt(nox.TXMGetBattVoltfromValue(200))))
        Dim settings As String = nox.BuildAreaSettingsForAnalog(True, 80, 1, 5, 70, 1, 6, -10, 2, 7, -20, 2, 8)
        Assert.Equal("AD80/1/5-70/1/6-ç10/2/7-ç20/2/8", settings)
        Dim ack As Boolean, v(3) As Integer
        Dim t(7) As Short
        nox.ReBuildAreaSettingsForAnalog(settings, ack, v(0), t(0), t(1), v(1), t(2), t(3), v(2), t(4), t(5), v(3), t(6), t(7))
        Assert.Equal("True|80 70 -10 -20|1 5 1 6 2 7 2 8", ack & "|" & String.Join(" ", v) & "|" & String.Join(" ", t))

        Assert.Equal("12345|*12345", nox.GetAdrFromText("012345", True) & "|" & nox.GetAdrFromText("012345", False))
        Assert.Equal("012.345|*012.345|C01.123", nox.FormatAddress("12345", False) & "|" & nox.FormatAddress("*12345", True) & "|" & nox.FormatAddress("C01123", False))
        Assert.True(nox.IsIpv4Address("127.0.0.1"))
        Assert.False(nox.IsIpv4Address("256.0.0.1"))
        Assert.False(nox.IsIpv4Address("localhost"))
        Assert.True(nox.IsIpv4AddressEqual("127.000.000.001", "127.0.0.1"))
        Assert.Equal("127.0.0.1", nox.GetRealIP("127.000.000.001"))
        Assert.Equal("localhost", nox.GetRealIP("localhost"))
        Assert.True(nox.IsDate("29.02.2024"))
        Assert.False(nox.IsDate("ab.12.2024"))
        ' Positions are 1-based and the last one is read; only a position past the end sets endflag.
        Dim endflag As Boolean
        Assert.Equal("ABC|False", nox.MakeStringFromArrayChr(New Byte() {65, 66, 67}, 1, 3, endflag) & "|" & endflag)
        Assert.Equal("BC|True", nox.MakeStringFromArrayChr(New Byte() {65, 66, 67}, 2, 4, endflag) & "|" & endflag)

        Dim recs() As Rec = {New Rec With {.Name = "Door", .State = 1}, New Rec With {.Name = "Gate", .State = 0}}
        Assert.Equal("0:[Number]=0" & vbCrLf & "0:[Name]=Door" & vbCrLf & "1:[Number]=1" & vbCrLf & "1:[Name]=Gate" & vbCrLf,
                     nox.GetStringFromStruct(recs, 0, -1, "[name]"))
        Assert.Equal("a" & vbCrLf & "b" & vbCrLf & "c" & vbCrLf, nox.Combine2TextArraysInto1("b" & vbCrLf & "a" & vbLf, "a" & vbLf & "c"))
    End Sub

    <Fact>
    Public Sub SystemTicksCountSeconds()
        Dim first As Integer = nox.SystemTicks
        Thread.Sleep(2500)
        Assert.InRange(nox.SystemTicks - first, 2, 3)
    End Sub

End Class
