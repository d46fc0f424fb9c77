' PCIF command builders and reply parsers of NOXclass, one Fact per group: each builder's frame is
' read back by the matching parser (a panel reply echoes the request with its result code after the
' command character, or is built here field by field), plus the rules the parsers rest on.
Public Class NOXclassPcifTests

    Private ReadOnly nox As New NOXclass
    Private Const E As String = NOXclass.CHR3
    Private Const T As String = NOXclass.CHR9

    Private Shared Function C(b As Byte) As String
        Return NOXclass.lorvitorChr(b)
    End Function
    ' The byte at a 1-based position of a frame.
    Private Shared Function A(s As String, pos As Integer) As Byte
        Return NOXclass.lorvitorAsc(Mid(s, pos, 1))
    End Function
    ' A panel reply: reply type, result code, payload.
    Private Shared Function Reply(type As Byte, result As Byte, payload As String) As String
        Return C(type) & C(result) & payload
    End Function
    ' The panel's reply echoing a request frame, with the result code after the command.
    Private Shared Function Echo(frame As String, Optional result As Byte = 0) As String
        Return Left(frame, 1) & C(result) & Mid(frame, 2)
    End Function
    Private Shared Function J(ParamArray v() As Object) As String
        Return String.Join("|", v)
    End Function
    ' Fields joined by the PCIF field separator.
    Private Shared Function F3(ParamArray v() As Object) As String
        Return String.Join(E, v)
    End Function

    <Fact>
    Public Sub SessionLoginLogoutLifesignTimeServiceLevelDebugAndCustomCommand()
        ' Login: the client's frame, with a 24-character encrypted code, read by the panel-side parser.
        Dim code As String = nox.EncryptString("00123456")
        Assert.Equal(24, code.Length)
        Dim userCode As Integer, autoGet, slave, client, proto, rnd As Byte, tpa, ver As Short
        Dim name As String = "", pw As String = ""
        nox.PCIF_mxLogin(nox.PCIF_xLogin(code, 1, 2, 300, 4, 517, 6, "admin", "secret"), userCode, autoGet, slave, tpa, client, ver, proto, name, pw, rnd)
        Assert.Equal("123456|1|2|300|4|517|6|admin|secret|1", J(userCode, autoGet, slave, tpa, client, ver, proto, name, pw, rnd))

        ' The login reply: a zero user ID in the fixed part is taken from the third tail field.
        Dim profile, logout, pver As Short, cfgDate, uid, rnd2 As Integer, channel, slave2, lang, duress As Byte, uname As String = ""
        Dim r As String = Reply(4, 0, nox.Make2(7) & nox.Make4(1700000000) & nox.Make2(600) & C(1) & C(3) & C(2) & C(0) & nox.Make2(0) & F3("Anna", 5, 70000, 1))
        Assert.Equal(0, CInt(nox.PCIF_xLogin_Response(r, profile, cfgDate, logout, channel, uname, slave2, lang, duress, uid, pver, rnd2)))
        Assert.Equal("7|1700000000|600|1|Anna|3|2|0|70000|5|1", J(profile, cfgDate, logout, channel, uname, slave2, lang, duress, uid, pver, rnd2))

        Assert.Equal(C(1), nox.PCIF_xGetLifesign())
        Assert.Equal(0, CInt(nox.PCIF_xGetLifeSign_Response(Reply(2, 0, ""))))
        Assert.Equal(C(5), nox.PCIF_xLogout())
        Assert.Equal(5, CInt(nox.PCIF_xLogout_Response(Reply(6, 5, ""))))

        Dim setGet As Byte, dt As Integer
        nox.PCIF_xTime_Response(Echo(nox.PCIF_xTime(1, 1234567890)), setGet, dt)
        Assert.Equal("1|1234567890", J(setGet, dt))
        Assert.Equal(C(101), nox.PCIF_xGetTime())
        nox.PCIF_xCurrentTime(Reply(102, 0, nox.Make4(1700000001)), dt)
        Assert.Equal(1700000001, dt)

        Dim level As Byte
        nox.PCIF_xSetServiceLevel_Response(Echo(nox.PCIF_xSetServiceLevel(3)), level)
        Assert.Equal(3, CInt(level))
        Assert.Equal(C(79), nox.PCIF_xGetServiceLevel())
        nox.PCIF_xServiceLevel(Reply(80, 0, C(2)), level)
        Assert.Equal(2, CInt(level))

        Dim opts As String = ""
        nox.PCIF_xGetDebugOptionsResponse(Echo(nox.PCIF_xSetDebugOptions("ip=1;pcif=0")), opts)
        Assert.Equal("ip=1;pcif=0", opts)
        Assert.Equal(C(226) & "1", nox.PCIF_xGetDebugOptions(True))

        ' The custom command reply carries its result as a digit.
        Dim data As String = ""
        Assert.Equal(1, CInt(nox.PCIF_xCustomCommandResponse(C(255) & "1" & Mid(nox.PCIF_xCustomCommandRequest("ping 7"), 2), data)))
        Assert.Equal("ping 7", data)
    End Sub

    <Fact>
    Public Sub LogsAndAlarms()
        Dim f As String = nox.PCIF_xGetLog(1, 100, 200, "door", True, False)
        Assert.Equal("15|1|100|200|door|1|0", J(A(f, 1), A(f, 2), nox.Dec4(Mid(f, 3, 4)), nox.Dec4(Mid(f, 7, 4)), nox.GetLocation(2, f, E), nox.GetLocation(3, f, E), nox.GetLocation(4, f, E)))
        Dim wl As Byte, entry, ldt As Integer, txt As String = "", raw As String = "", by As String = ""
        nox.PCIF_xLogMessage(Reply(16, 0, C(1) & nox.Make2(42) & nox.Make4(1600000000) & "Door open" & T & "raw 12" & T & "bob"), wl, entry, ldt, txt, raw, by)
        Assert.Equal("1|42|1600000000|Door open|raw 12|bob", J(wl, entry, ldt, txt, raw, by))

        f = nox.PCIF_xGetLogCount(2, 100, 200, "x")
        Assert.Equal("144|2|100|200|x", J(A(f, 1), A(f, 2), nox.Dec4(Mid(f, 3, 4)), nox.Dec4(Mid(f, 7, 4)), nox.GetLocation(2, f, E)))
        nox.PCIF_xGetLogCount_Response(Reply(145, 0, C(2) & nox.Make4(1234)), wl, entry)
        Assert.Equal("2|1234", J(wl, entry))

        ' getFast and the archive flag go as decimal text.
        f = nox.PCIF_xGetLogAll(1, 100, 200, "", False, True, 12, 0, "1 2", "bob")
        Assert.Equal("|0|1|12|0|1 2|bob", J(nox.GetLocation(2, f, E), nox.GetLocation(3, f, E), nox.GetLocation(4, f, E), nox.GetLocation(5, f, E), nox.GetLocation(6, f, E), nox.GetLocation(7, f, E), nox.GetLocation(8, f, E)))
        nox.PCIF_xLogMessagesAll(Reply(151, 0, C(3) & "a" & vbCrLf & "b"), wl, txt)
        Assert.Equal("3|a" & vbCrLf & "b", J(wl, txt))

        f = nox.PCIF_xGetAlarms(1, 20)
        Assert.Equal("26|1|20", J(A(f, 1), nox.Dec2(Mid(f, 2, 2)), nox.Dec2(Mid(f, 4, 2))))
        Dim area, inp, atype As Short, adt As Integer, isDuress As Byte, aid As String = "", seen, upd As Boolean, info As String = "", spec As String = ""
        nox.PCIF_xAlarm(Reply(27, 0, nox.Make2(5) & nox.Make4(1650000000) & nox.Make2(12) & nox.Make2(3) & C(1) & E & F3("A-77", 1, "glass", 0, "Window 3")), area, adt, inp, atype, isDuress, aid, seen, info, upd, spec)
        Assert.Equal("5|1650000000|12|3|1|A-77|True|glass|False|Window 3", J(area, adt, inp, atype, isDuress, aid, seen, info, upd, spec))

        f = nox.PCIF_xAckAlarm(12, 1650000000, "A-77")
        Assert.Equal("28|12|1650000000|A-77", J(A(f, 1), nox.Dec2(Mid(f, 2, 2)), nox.Dec4(Mid(f, 4, 4)), nox.GetLocation(2, f, E)))
        Dim ack As Byte, byId As Integer
        nox.PCIF_xAlarmAcknowledged(Reply(29, 0, nox.Make2(12) & nox.Make4(1650000000) & C(1) & E & F3("A-77", 9, "bob")), inp, adt, ack, aid, byId, by)
        Assert.Equal("12|1650000000|1|A-77|9|bob", J(inp, adt, ack, aid, byId, by))
        f = nox.PCIF_xAckAllAlarms(1, 5, "U7")
        Assert.Equal("29|1|5|U7", J(A(f, 1), nox.Dec2(Mid(f, 2, 2)), nox.Dec2(Mid(f, 4, 2)), Mid(f, 6)))
    End Sub

    <Fact>
    Public Sub Areas()
        ' SetArea's frame, echoed with the panel's tail, read by the area state parser.
        Dim area, temp As Short, st, inAcc, disarmed As Byte, byId, tsc As Integer, byName As String = "", allowed As String = ""
        nox.PCIF_xAreaState_Response(Echo(nox.PCIF_xSetArea(7, 1, 30)) & F3(9, "bob", "0 1", 1650000000, 1, 0), area, st, temp, byId, byName, allowed, tsc, inAcc, disarmed)
        Assert.Equal("7|1|30|9|bob|0 1|1650000000|1|0", J(area, st, temp, byId, byName, allowed, tsc, inAcc, disarmed))
        Dim f As String = nox.PCIF_xGetAreaStates(1, 10)
        Assert.Equal("17|1|10", J(A(f, 1), nox.Dec2(Mid(f, 2, 2)), nox.Dec2(Mid(f, 4, 2))))

        Dim resp As Integer, open As String = "", list As String = ""
        nox.PCIF_xSetArea_Response(Reply(20, 0, nox.Make2(7) & nox.Make2(80) & "12 13%4 5"), area, resp, open, list)
        Assert.Equal("7|80|12 13|4 5", J(area, resp, open, list))
        f = nox.PCIF_xTestArea(7, 0)
        Assert.Equal("39|7|0", J(A(f, 1), nox.Dec2(Mid(f, 2, 2)), A(f, 4)))
        nox.PCIF_xTestArea_Response(Reply(40, 0, nox.Make2(7) & nox.Make2(16) & "12%4"), area, resp, open, list)
        Assert.Equal("7|16|12|4", J(area, resp, open, list))
        nox.PCIF_xResetDetector_Response(Echo(nox.PCIF_xResetDetector(3, 4)), area)
        Assert.Equal(3, CInt(area))

        ' Field 5 is empty and field 11 missing: the later fields keep their places and the area
        ' sorts by its own ID.
        Dim v(12) As Object
        nox.PCIF_xAreas_Response(Reply(65, 0, nox.Make2(12) & C(1) & F3("Hall", "Main hall", "0 1", "1 2", "", 3, 60, 1, 1650000000, 1)), v(0), v(1), v(2), v(3), v(4), v(5), v(6), v(7), v(8), v(9), v(10), v(11), v(12))
        Assert.Equal("12|1|Hall|Main hall|0 1|1 2||3|60|1|1650000000|1|12", J(v))
        Assert.Equal(C(64) & nox.Make2(1) & nox.Make2(9), nox.PCIF_xGetAreas(1, 9))

        Dim sn As String = "", sl As String = "", col As String = "", full As String = ""
        nox.PCIF_xAreaStateName_Response(Reply(67, 0, nox.Make2(2) & F3("armed", "0 1", "red", "fully armed")), area, sn, sl, col, full)
        Assert.Equal("2|armed|0 1|red|fully armed", J(area, sn, sl, col, full))
        nox.PCIF_xAlarmTypeNames_Response(Reply(69, 0, nox.Make2(3) & F3("fire", "Fire alarm")), area, sn, full)
        Assert.Equal("3|fire|Fire alarm", J(area, sn, full))
        Dim det As Byte, n1, n2, n3 As Short
        nox.PCIF_xAllowedAreaStates(Reply(71, 0, nox.Make2(7) & C(1) & "0 1 2"), area, sl, det)
        Assert.Equal("7|0 1 2|1", J(area, sl, det))
        Assert.Equal(nox.PCIF_xGetAllowedAreaStates(7) & Chr(1), nox.PCIF_xGetAllowedAreaStatesFull(7))
        nox.PCIF_xAllowedAreaStatesFull(Reply(71, 0, C(1) & nox.Make2(7) & C(1) & nox.Make2(10) & nox.Make2(8) & nox.Make2(2) & "0 1 2"), area, sl, det, n1, n2, n3)
        Assert.Equal("7|0 1 2|1|10|8|2", J(area, sl, det, n1, n2, n3))
    End Sub

    <Fact>
    Public Sub InputsAndOutputs()
        Dim f As String = nox.PCIF_xGetInputStates(1, 100, 1)
        Assert.Equal("31|1|100|1", J(A(f, 1), nox.Dec2(Mid(f, 2, 2)), nox.Dec2(Mid(f, 4, 2)), A(f, 6)))
        Dim v(9) As Object
        nox.PCIF_xInputStates_Response(Reply(32, 0, nox.Make2(12) & C(1) & C(80) & F3("1 2", "1234-567", "bob", 1650000000, "12:00", "21.5", "open")), v(0), v(1), v(2), v(3), v(4), v(5), v(6), v(7), v(8), v(9))
        Assert.Equal("12|1|80|1 2|1234-567|bob|1650000000|12:00|21.5|open", J(v))

        Dim area, inp As Short, st As Byte, sname As String = ""
        Assert.Equal(C(60) & nox.Make2(1) & nox.Make2(2) & C(0), nox.PCIF_xGetInputsFromArea(1, 2, 0))
        nox.PCIF_xInputsInArea(Reply(61, 0, nox.Make2(3) & nox.Make2(12) & C(1) & "open"), area, inp, st, sname)
        Assert.Equal("3|12|1|open", J(area, inp, st, sname))

        ' A seven-digit number gets its hyphen when tail field 6 is empty.
        Dim w(8) As Object
        nox.PCIF_xResultInputNames(Reply(63, 0, nox.Make2(12) & nox.Make2(4) & "1234567" & nox.Make2(3) & F3("Door", "Front door", "IN4", 5, "Magnet", "")), w(0), w(1), w(2), w(3), w(4), w(5), w(6), w(7), w(8))
        Assert.Equal("12|4|1234-567|3|Door|Front door|IN4|5|Magnet", J(w))
        Assert.Equal(C(62) & nox.Make2(1) & nox.Make2(9), nox.PCIF_xGetInputNames(1, 9))

        Assert.Equal(C(43) & nox.Make2(12) & "10U7", nox.PCIF_xDisableInput(12, True, False, "U7"))
        Dim detail, more As Byte
        nox.PCIF_xDisableInput_Response(Reply(44, 0, nox.Make2(12) & C(3)), inp, detail)
        Assert.Equal("12|3", J(inp, detail))
        f = nox.PCIF_xSimulateInputStateChange(12, 1, 215, 40, 0)
        Assert.Equal("108|12|1|215|40|0", J(A(f, 1), nox.Dec2(Mid(f, 2, 2)), A(f, 4), nox.GetLocation(2, f, E), nox.GetLocation(3, f, E), nox.GetLocation(4, f, E)))
        nox.PCIF_xSimulateInputStateChange_Response(Reply(109, 0, C(1) & nox.Make2(12)), more, inp)
        Assert.Equal("1|12", J(more, inp))
        nox.PCIF_xChangeInputInAreaResponse(Echo(nox.PCIF_xChangeInputInArea(12, 3, "D1")), inp, area)
        Assert.Equal("12|3", J(inp, area))
        Dim s(5) As String
        nox.PCIF_xInputProfileNames_Response(Reply(107, 0, nox.Make2(4) & F3("Door", "closed", "open", "open2", "sab closed", "sab open")), inp, s(0), s(1), s(2), s(3), s(4), s(5))
        Assert.Equal("4|Door|closed|open|open2|sab closed|sab open", J(inp, s(0), s(1), s(2), s(3), s(4), s(5)))

        f = nox.PCIF_xGetOutputStates(1, 8)
        Assert.Equal("35|1|8", J(A(f, 1), nox.Dec2(Mid(f, 2, 2)), nox.Dec2(Mid(f, 4, 2))))
        Dim outp As Short, ost As Byte, lastChange, changed As Integer
        nox.PCIF_xOutputState(Reply(36, 0, nox.Make2(4) & C(1) & F3(100, 200)), outp, ost, lastChange, changed)
        Assert.Equal("4|1|100|200", J(outp, ost, lastChange, changed))
        nox.PCIF_xSetOutput_Response(Echo(nox.PCIF_xSetOutput(4, 1, 0)), outp)
        Assert.Equal(4, CInt(outp))
        nox.PCIF_xDisableOutput_Response(Echo(nox.PCIF_xDisableOutput(5, True)), outp)
        Assert.Equal(5, CInt(outp))
        nox.PCIF_xResultOutputNames(Reply(82, 0, nox.Make2(4) & F3("Siren", "O-4")), outp, s(0), s(1))
        Assert.Equal("4|Siren|O-4", J(outp, s(0), s(1)))

        ' ChangeName: the reply echoes the name kind, ID and language; text and full text follow.
        Dim which, nlang As Byte, nid As Short
        f = nox.PCIF_xChangeName(1, 12, 2, "Tür", "12 13", "Haustür")
        Assert.Equal("83|1|12|2|Tür|12 13|Haustür", J(A(f, 1), A(f, 2), nox.Dec2(Mid(f, 3, 2)), A(f, 5), Mid(nox.GetLocation(1, f, E), 6), nox.GetLocation(2, f, E), nox.GetLocation(3, f, E)))
        nox.PCIF_xChangeName_Response(Reply(84, 0, C(1) & nox.Make2(12) & C(2) & F3("Tür", "Haustür")), which, nid, nlang, s(0), s(1))
        Assert.Equal("1|12|2|Tür|Haustür", J(which, nid, nlang, s(0), s(1)))
    End Sub

    <Fact>
    Public Sub UsersProfilesAccessRingsCountersAndCardCodes()
        ' The user range goes as text after two zero slots.
        Dim f As String = nox.PCIF_xGetUsers(5, 70000, 1)
        Assert.Equal("55|0|0|1|5|70000", J(A(f, 1), nox.Dec2(Mid(f, 2, 2)), nox.Dec2(Mid(f, 4, 2)), A(f, 6), Mid(nox.GetLocation(1, f, E), 7), nox.GetLocation(2, f, E)))
        ' Code details: fixed-width part, then the tail; a zero ID slot takes the ID from tail field 13.
        Dim v(22) As Object
        nox.PCIF_xUsers(Reply(56, 0, nox.Make2(0) & C(1) & "1234".PadRight(24) & "5678".PadRight(24) & nox.Make2(3) & C(2) & nox.Make4(1600000000) & nox.Make4(1700000000) & C(1) & C(0) &
                        F3("Anna", "Staff", "1 2", 0, "info", "AB12", "ops", "grp", 3, "raw", "anna", "pw", 70000, 1)), v(0), v(1), v(2), v(3), v(4), v(5), v(6), v(7), v(8), v(9), v(10), v(11), v(12), v(13), v(14), v(15), v(16), v(17), v(18), v(19), v(20), v(21), v(22))
        Assert.Equal("70000|1|1234|5678|3|2|1600000000|1700000000|Anna|Staff|1|0|1 2|0|info|AB12|ops|grp|3|raw|anna|pw|1", J(v))
        ' A failed reply after it resets every output.
        nox.PCIF_xUsers(Reply(56, 2, ""), v(0), v(1), v(2), v(3), v(4), v(5), v(6), v(7), v(8), v(9), v(10), v(11), v(12), v(13), v(14), v(15), v(16), v(17), v(18), v(19), v(20), v(21), v(22))
        Assert.Equal("0|0|||0|0|0|0|||0|0||0|||||||||0", J(v))
        ' Name details (getInfo 0).
        nox.PCIF_xUsers(Reply(56, 0, nox.Make2(5) & C(0) & nox.Make2(3) & F3("Anna", "Staff", "1 2")), v(0), v(1), v(2), v(3), v(4), v(5), v(6), v(7), v(8), v(9), v(10), v(11), v(12), v(13), v(14), v(15), v(16), v(17), v(18), v(19), v(20), v(21), v(22))
        Assert.Equal("5|0|Anna|Staff|1 2|3", J(v(0), v(1), v(8), v(9), v(12), v(4)))

        Dim uid, details As Integer
        Assert.Equal(3, CInt(nox.PCIF_xUserResponse(Reply(23, 3, nox.Make2(0) & nox.Make2(1) & "70000"), uid, details)))
        Assert.Equal("70000|1", J(uid, details))
        f = nox.PCIF_mxDeleteUser(70000, "Anna", "A*")
        Assert.Equal("24|0|Anna|70000|A*", J(A(f, 1), nox.Dec2(Mid(f, 2, 2)), Mid(nox.GetLocation(1, f, E), 4), nox.GetLocation(2, f, E), nox.GetLocation(3, f, E)))
        nox.PCIF_xDeleteUser_Response(Reply(25, 0, nox.Make2(0) & "70000"), uid)
        Assert.Equal(70000, uid)
        f = nox.PCIF_mxChangeUser(70000, "1234", "", 3, 2, 0, 0, "Anna", 1, 0, "1 2", 0, "info", "AB12", 1, "", "anna", "pw", 1, "")
        Assert.Equal("70000|1234|3|Anna|1 2|anna|pw|1", J(nox.GetLocation(2, f, E), nox.GetLocation(3, f, E), nox.GetLocation(5, f, E), nox.GetLocation(11, f, E), nox.GetLocation(12, f, E), nox.GetLocation(18, f, E), nox.GetLocation(19, f, E), nox.GetLocation(20, f, E)))

        ' User profiles.
        f = nox.PCIF_xChangeUserProfile(3, "Staff", 1, 2, "ops", "ack", "dis", "cmd", "uc", "mmi", "svc", "dib", "grp", "aaa", "add",
                                        "l1", "l2", "l3", "l4", "l5", "t1", "t2", "t3", "t4", "t5", "h1", "h2", "h3", "h4", "h5", "c1", "c2", "c3", "c4", "c5", 1, True, 30)
        Assert.Equal("85|3|Staff|ops|c5|1|1|30", J(A(f, 1), nox.GetLocation(2, f, E), nox.GetLocation(3, f, E), nox.GetLocation(6, f, E), nox.GetLocation(36, f, E), nox.GetLocation(37, f, E), nox.GetLocation(38, f, E), nox.GetLocation(39, f, E)))
        Dim pid As Short
        nox.PCIF_xChangeUserProfile_Response(Reply(86, 0, nox.Make2(3) & nox.Make2(0)), pid, details)
        Assert.Equal("3|0", J(pid, details))
        nox.PCIF_xDeleteUserProfile_Response(Echo(nox.PCIF_mxDeleteUserProfile(3)), pid)
        Assert.Equal(3, CInt(pid))
        Assert.Equal(C(89) & nox.Make2(1) & nox.Make2(9), nox.PCIF_xGetUserProfiles(1, 9))
        ' The profile reply counts its fields over the whole reply and has two more than the change request.
        Dim p(39) As Object
        Dim fields As String = "3|Staff|1|2|ops|ack|dis|cmd|uc|mmi|svc|dib|grp|upg|aaa|add|l1|l2|l3|l4|l5|upa|t1|t2|t3|t4|t5|h1|h2|h3|h4|h5|c1|c2|c3|c4|c5|1|1|30"
        nox.PCIF_xUserProfile(Reply(90, 0, E & fields.Replace("|", E)), p(0), p(1), p(2), p(3), p(4), p(5), p(6), p(7), p(8), p(9), p(10), p(11), p(12), p(13), p(14), p(15), p(16), p(17), p(18), p(19), p(20), p(21), p(22), p(23), p(24), p(25), p(26), p(27), p(28), p(29), p(30), p(31), p(32), p(33), p(34), p(35), p(36), p(37), p(38), p(39))
        Assert.Equal(fields.Replace("|1|1|30", "|1|True|30"), J(p))

        ' Access rings and counters.
        Assert.Equal(C(162) & nox.Make2(1) & nox.Make2(4), nox.PCIF_xGetAccessControlRing(1, 4))
        Dim rid As Short, rname As String = "", users As Integer, ulist As String = ""
        nox.PCIF_xAccessControlRing(Reply(163, 0, F3(2, "Ring B", 3, "a b c")), rid, rname, users, ulist)
        Assert.Equal("2|Ring B|3|a b c", J(rid, rname, users, ulist))
        Assert.Equal(C(164) & F3("", 2, "anna", "bob"), nox.PCIF_xChangeAccessControlRing(2, "anna", "bob"))
        nox.PCIF_xCounterStatus(Reply(137, 0, F3(1, "Car park", 17, "anna bob")), rid, rname, users, ulist)
        Assert.Equal("1|Car park|17|anna bob", J(rid, rname, users, ulist))
        Assert.Equal(C(138) & F3("", 1, "anna", ""), nox.PCIF_xSetCounter(1, "anna", ""))
        Dim q(9) As Object
        nox.PCIF_xCounterOrRingValueChanged(Reply(0, 0, F3("", 1, 2, 3, "a b c", 0, 4, 17, "x y", "anna", "")), q(0), q(1), q(2), q(3), q(4), q(5), q(6), q(7), q(8), q(9))
        Assert.Equal("True|2|3|a b c|False|4|17|x y|anna|", J(q))

        ' Card codes and user lookups.
        Assert.Equal(C(194) & nox.Make2(3), nox.PCIF_xGetAutoCRDcodes(3))
        Dim unit As Short, card As String = "", rawCode As String = "", site As Integer
        nox.PCIF_xAutoCRDcode(Reply(195, 0, nox.Make2(3) & F3(12345, "AB12", 77)), unit, card, rawCode, site)
        Assert.Equal("3|12345|AB12|77", J(unit, card, rawCode, site))
        nox.PCIF_xGetCRDunitList_Response(Reply(111, 0, "3 4"), ulist)
        Assert.Equal("3 4", ulist)
        Assert.Equal(C(154) & F3("anna", "", 12345, ""), nox.PCIF_xSearchUser("anna", "", "12345", ""))
        nox.PCIF_xSearchUser_Reponse(Reply(155, 0, F3(70000, "Anna")), uid, rname)
        Assert.Equal("70000|Anna", J(uid, rname))
        nox.PCIF_xGetUserInfo_Response(Reply(161, 0, nox.Make2(5) & "anna bob"), unit, ulist)
        Assert.Equal("5|anna bob", J(unit, ulist))
        nox.PCIF_xGetUserListWithAccessToArea_Response(Reply(170, 0, F3(5, "anna bob", 1650000000)), unit, ulist, users)
        Assert.Equal("5|anna bob|1650000000", J(unit, ulist, users))
        nox.PCIF_xGetAreasUserHasAccessTo_Response(Reply(172, 0, F3("anna", "1 2")), rname, ulist)
        Assert.Equal("anna|1 2", J(rname, ulist))
    End Sub

    <Fact>
    Public Sub TimeProfilesAndSpecialDays()
        Dim f As String = nox.PCIF_xAddAccessTimeToTimeprofile(2, 1, 800, 1700)
        Assert.Equal("118|2|0|1|800|1700", J(A(f, 1), nox.Dec2(Mid(f, 2, 2)), A(f, 4), A(f, 5), nox.Dec2(Mid(f, 6, 2)), nox.Dec2(Mid(f, 8, 2))))
        Dim tp, sd As Short
        nox.PCIF_xAddAccessTimeToTimeprofile_Response(Echo(f), tp)
        Assert.Equal(2, CInt(tp))
        nox.PCIF_xChangeAccessTimeInTimeprofile_Response(Echo(nox.PCIF_xChangeAccessTimeInTimeprofile(3, 2, 1, 800, 1700)), tp)
        Assert.Equal(3, CInt(tp))
        ' Deleting sends the slot before the weekday, and zero times.
        f = nox.PCIF_xDeleteAccessTimeFromTimeprofile(4, 1, 2)
        Assert.Equal("118|4|2|1|0|0", J(A(f, 1), nox.Dec2(Mid(f, 2, 2)), A(f, 4), A(f, 5), nox.Dec2(Mid(f, 6, 2)), nox.Dec2(Mid(f, 8, 2))))
        nox.PCIF_xDeleteAccessTimeFromTimeprofile_Response(Echo(f), tp)
        Assert.Equal(4, CInt(tp))

        ' A special day's change frame read back by the get-special-day parser.
        Dim year, ds, de As Short, times As String = "", name As String = ""
        nox.PCIF_xGetSpecialday_Response(Echo(nox.PCIF_xChangeSpecialday(4, 2024, 100, 102, "0800-1700", "Easter")), sd, year, ds, de, times, name)
        Assert.Equal("4|2024|100|102|0800-1700|Easter", J(sd, year, ds, de, times, name))
        Assert.Equal(0, CInt(nox.Dec2(Mid(nox.PCIF_xAddSpecialday(2024, 1, 1, "", "New year"), 2, 2))))
        nox.PCIF_xAddSpecialday_Response(Reply(121, 0, nox.Make2(9)), sd)
        Assert.Equal(9, CInt(sd))
        nox.PCIF_xDeleteSpecialday_Response(Echo(nox.PCIF_xDeleteSpecialday(4)), sd)
        Assert.Equal(4, CInt(sd))
        Assert.Equal(C(126) & nox.Make2(4), nox.PCIF_xGetSpecialday(4))
        nox.PCIF_xAddSpecialdayToTimeprofile_Response(Echo(nox.PCIF_xAddSpecialdayToTimeprofile(4, 2)), sd, tp)
        Assert.Equal("4|2", J(sd, tp))
        nox.PCIF_xDeleteSpecialdayFromTimeprofile_Response(Echo(nox.PCIF_xDeleteSpecialdayFromTimeprofile(5, 3)), sd, tp)
        Assert.Equal("5|3", J(sd, tp))

        f = nox.PCIF_mxChangeTimeProfile(2, "Office", "4", "", "0800-1700", "", "", "", "", "", "", "")
        Assert.Equal("132|2|Office|4|0800-1700", J(A(f, 1), nox.GetLocation(2, f, E), nox.GetLocation(3, f, E), nox.GetLocation(4, f, E), nox.GetLocation(6, f, E)))
        Dim details As Short
        nox.PCIF_xChange_TimeProfile_Response(Reply(133, 0, nox.Make2(2) & nox.Make2(1)), tp, details)
        Assert.Equal("2|1", J(tp, details))
        nox.PCIF_xDeleteTimeProfile_Response(Echo(nox.PCIF_mxDeleteTimeProfile(2)), tp)
        Assert.Equal(2, CInt(tp))
        nox.PCIF_xGetTimeprofileAccessTimeList_Response(Reply(117, 0, "0800-1700" & T & "4 5"), times, name)
        Assert.Equal("0800-1700|4 5", J(times, name))
        nox.PCIF_xGetTimeprofileList_Response(Reply(115, 0, "1 2"), times)
        nox.PCIF_xGetSpecialDayList_Response(Reply(113, 0, "4 5"), name)
        Assert.Equal("1 2|4 5", J(times, name))
        Dim areas As String = "", profs As String = "", profAreas As String = ""
        Assert.Equal(C(167) & E & "2", nox.PCIF_xGetTimeProfileUsage(2))
        nox.PCIF_xGetTimeProfileUsage_Response(Reply(168, 0, F3("1 2", 3, "4 5")), areas, profs, profAreas)
        Assert.Equal("1 2|3|4 5", J(areas, profs, profAreas))
    End Sub

    <Fact>
    Public Sub SystemStatusStructuresStructVarsXmlFieldsConfigFilesAndMd5()
        Assert.Equal(C(37), nox.PCIF_xGetSystemStatus())
        ' Fixed part from 3 to 123, then the tail; a zero user count slot takes tail field 44.
        Dim tail(43) As String
        tail(0) = "1 2" : tail(12) = "127.0.0.1" : tail(43) = "70000"
        Dim r As String = Reply(38, 0, nox.Make3(2048) & nox.Make2(1) & nox.Make2(20) & StrDup(20, C(0)) & nox.Make2(0) & nox.Make4(1650000000) &
                                StrDup(16, C(0)) & C(0) & C(1) & StrDup(4, C(0)) & nox.Make4(7) & "Acme".PadRight(50) &
                                nox.Make3(0) & nox.Make3(0) & nox.Make4(1650000001) & C(1) & C(0) & Join(tail, E))
        Dim v(57) As Object
        nox.PCIF_xGetSystemStatus_Response(r, v(0), v(1), v(2), v(3), v(4), v(5), v(6), v(7), v(8), v(9), v(10), v(11), v(12), v(13), v(14), v(15), v(16), v(17), v(18), v(19), v(20), v(21), v(22), v(23), v(24), v(25), v(26), v(27), v(28), v(29), v(30), v(31), v(32), v(33), v(34), v(35), v(36), v(37), v(38), v(39), v(40), v(41), v(42), v(43), v(44), v(45), v(46), v(47), v(48), v(49), v(50), v(51), v(52), v(53), v(54), v(55), v(56), v(57))
        Assert.Equal("2048|1|20|70000|1650000000|False|True|7|Acme|1650000001|1|1 2|0|127.0.0.1", J(v(0), v(1), v(2), v(13), v(14), v(23), v(24), v(29), v(30), v(33), v(34), v(35), v(37), v(48)))

        Assert.Equal(C(7) & C(1) & nox.Make2(300) & C(4) & C(1), nox.PCIF_xGetStructure(1, 300, 4, 1))
        Dim which, onlyChanged, compressed As Byte, sdata As String = ""
        nox.PCIF_xGetStructure_Response(Reply(8, 0, C(4) & C(1) & C(0) & "data"), which, onlyChanged, compressed, sdata)
        Assert.Equal("4|1|0|data", J(which, onlyChanged, compressed, sdata))

        Dim st As String = "", var As String = "", value As String = "", num As Integer
        nox.PCIF_xSetStructVar_Response(Echo(nox.PCIF_xSetStructVar("AREA", "Name", 3, "Hall", 1)), st, var, num, value)
        Assert.Equal("AREA|Name|3|Hall", J(st, var, num, value))
        Assert.Equal(C(128) & F3("AREA", "Name", 3), nox.PCIF_xGetStructVar("AREA", "Name", 3))
        nox.PCIF_xGetStructVar_Response(Reply(129, 0, F3("AREA", "Name", "Hall", 3)), st, var, num, value)
        Assert.Equal("AREA|Name|3|Hall", J(st, var, num, value))

        nox.PCIF_xSetXMLfield_Response(Echo(nox.PCIF_xSetXMLfield("users.xml", 3, "Name", "Anna")), st, num, var, value)
        Assert.Equal("users.xml|3|Name|Anna", J(st, num, var, value))
        nox.PCIF_xGetXMLfield_Response(Echo(nox.PCIF_xGetXMLfield("users.xml", 4, "Code")) & E & "1234", st, num, var, value)
        Assert.Equal("users.xml|4|Code|1234", J(st, num, var, value))
        nox.PCIF_xXMLfileChanged(Reply(234, 0, "users.xml"), st)
        Assert.Equal("users.xml", st)

        Assert.Equal(C(202) & C(1) & nox.Make2(3) & C(2) & "I1&I2", nox.PCIF_xChangeConfig_OutputOnFormula(3, 2, "I1&I2"))
        Assert.Equal(C(202) & C(2) & nox.Make2(3) & C(2) & "I3", nox.PCIF_xChangeConfig_OutputBlinkFormula(3, 2, "I3"))
        nox.PCIF_xChangeConfig_Response(Reply(203, 0, C(2)), which)
        Assert.Equal(2, CInt(which))
        Assert.Equal(C(208) & F3("areas.xml", 3, "<x/>"), nox.PCIF_xChangeConfigRecord("areas.xml", 3, "<x/>"))
        Assert.Equal(0, CInt(nox.PCIF_xSendConfigFile_Response(Reply(6, 0, ""))))
        ' UpdateVariables sends its payload as Base64 of the text's bytes.
        Assert.Equal("a=1;b=2", New LorvitorEncoding().DecodeFromBase64(Mid(nox.PCIF_xUpdateVariables("a=1;b=2"), 2)))
        nox.PCIF_xGetFormulaOperatorStates_Response(Reply(201, 0, C(1) & "I1=1"), which, value)
        Assert.Equal("1|I1=1", J(which, value))

        Dim fname As String = "", file As String = "", written As Integer
        Assert.Equal(C(99) & "a.txt", nox.PCIF_xGetFile("a.txt"))
        nox.PCIF_xFile(Reply(100, 0, F3("a.txt", "xyz")), fname, file)
        Assert.Equal("a.txt|xyz", J(fname, file))
        Assert.Equal(C(142) & "a.txt".PadRight(80) & "1" & "data", nox.PCIF_xWriteFile("a.txt", 1, "data"))
        nox.PCIF_xWriteFile_Response(Reply(143, 0, F3("", "a.txt", 1, 4)), fname, which, written)
        Assert.Equal("a.txt|1|4", J(fname, which, written))
        Assert.Equal(C(152) & "a.txt", nox.PCIF_xGetMD5("a.txt"))
        nox.PCIF_xMD5(Reply(153, 0, F3("a.txt", "D41D8CD98F00B204E9800998ECF8427E")), fname, file)
        Assert.Equal("a.txt|D41D8CD98F00B204E9800998ECF8427E", J(fname, file))
    End Sub

    <Fact>
    Public Sub UnitsAndHardware()
        ' Address, unit info and bus.
        Dim f As String = nox.PCIF_xChangeAddress(3, 123456)
        Assert.Equal("45|3|123456", J(A(f, 1), nox.Dec2(Mid(f, 2, 2)), nox.Dec3(Mid(f, 4, 3))))
        Assert.Equal(C(91) & F3(123456, 1, 9), nox.PCIF_xGetUnitInfo("123456", 1, 9))
        Dim adr As String = "", utype As String = "", pwr, online As Byte, uid As Short, uname As String = "", lastPwr As String = "", errRate As String = "", fue As Integer
        nox.PCIF_xUnitInfoResponse(Reply(92, 0, "123456".PadRight(12) & "IN4" & C(1) & C(1) & F3(5, "Hall IO", "12:00", "0.1", 30)), adr, utype, pwr, online, uid, uname, lastPwr, errRate, fue)
        Assert.Equal("123456|IN4|1|1|5|Hall IO|12:00|0.1|30", J(adr, utype, pwr, online, uid, uname, lastPwr, errRate, fue))
        Assert.Equal(C(198) & C(2), nox.PCIF_xGetBusInfo(2))
        Dim bus, cfgOk As Byte, uver, unum As Short
        nox.PCIF_xBusInfo(Reply(199, 0, C(2) & "123456".PadRight(12) & "IN4".PadRight(5) & nox.Make2(17) & C(1) & nox.Make2(5)), bus, adr, utype, uver, cfgOk, unum)
        Assert.Equal("2|123456|IN4|17|1|5", J(bus, adr, utype, uver, cfgOk, unum))
        Assert.Equal(C(77) & nox.Make2(3) & nox.Make2(1), nox.PCIF_xReInitCPA(3, 1))
        Assert.Equal(C(210) & nox.Make2(3), nox.PCIF_xReInitUnit(3))

        ' Sensors: the climate layout with its tab tail, and the single sensor value.
        Assert.Equal(C(97) & nox.Make2(1) & nox.Make2(9), nox.PCIF_xGetSensorValues(1, 9))
        Dim v(16) As Object
        nox.PCIF_xSensorValues(Reply(98, 0, nox.Make2(5) & nox.Make2(2150) & C(45) & nox.Make4(3000) & nox.Make4(1000) & nox.Make4(3500) & nox.Make4(500) &
                               nox.Make2(70) & nox.Make2(20) & nox.Make2(80) & nox.Make2(10) & T & "70005" & T & "Server room"), v(0), v(1), v(2), v(3), v(4), v(5), v(6), v(7), v(8), v(9), v(10), v(11), v(12), v(13), v(14), v(15), v(16))
        Assert.Equal("5|2150|45|3000|1000|3500|500|70|20|80|10|Server room|70005", J(v(0), v(1), v(2), v(3), v(4), v(5), v(6), v(7), v(8), v(9), v(10), v(11), v(12)))
        Dim s1, s2, s3 As Byte
        nox.PCIF_xSensorValue(Reply(220, 0, nox.Make2(5) & C(1) & C(2) & C(3)), uid, s1, s2, s3)
        Assert.Equal("5|1|2|3", J(uid, s1, s2, s3))

        ' PSU status and database.
        Assert.Equal(C(213) & nox.Make2(3), nox.PCIF_xGetPSUstatus(3))
        Dim p(5) As String
        nox.PCIF_xPSUstatus(Reply(214, 0, nox.Make2(3) & F3("13.5", "1.2", 30, 230, "0.5", "0.7")), uid, p(0), p(1), p(2), p(3), p(4), p(5))
        Assert.Equal("3|13.5|1.2|30|230|0.5|0.7", J(uid, p(0), p(1), p(2), p(3), p(4), p(5)))
        Assert.Equal(C(72) & nox.Make2(3) & C(9) & "PMX1", nox.PCIF_xGetPSUDatabase(3, 9, "PMX1"))
        Dim db As Byte, dbData As String = "", an0, an10 As Single
        nox.PCIF_xPSUDatabase(Reply(73, 0, nox.Make2(3) & C(9) & New String("x"c, 2381) & T & "0.5" & T & "10.5" & T & "V" & T & "0.0"), uid, db, dbData, an0, an10, p(0), p(1))
        Assert.Equal("3|9|2381|0.5|10.5|V|0.0", J(uid, db, dbData.Length, an0, an10, p(0), p(1)))

        ' PS5 and NX1.
        nox.PCIF_xPS5command_Response(Echo(nox.PCIF_xPS5command(3, 200)), uid, s1)
        Assert.Equal("3|200", J(uid, s1))
        Assert.Equal(C(217) & nox.Make2(3), nox.PCIF_xGetPS5Bstatus(3))
        Dim w(50) As Object
        Dim ps5 As String = "13.6|13.8|30|100|200|300|600|50|25|1|2|13.7|500|0.2|60|1|" & String.Concat(Enumerable.Repeat("0|", 30)) & "1|AGM|12h|14400"
        nox.PCIF_xPS5Bstatus(Reply(218, 0, nox.Make2(3) & ps5.Replace("|", E)), w(0), w(1), w(2), w(3), w(4), w(5), w(6), w(7), w(8), w(9), w(10), w(11), w(12), w(13), w(14), w(15), w(16), w(17), w(18), w(19), w(20), w(21), w(22), w(23), w(24), w(25), w(26), w(27), w(28), w(29), w(30), w(31), w(32), w(33), w(34), w(35), w(36), w(37), w(38), w(39), w(40), w(41), w(42), w(43), w(44), w(45), w(46), w(47), w(48), w(49), w(50))
        Assert.Equal("3|13.6|AGM|12h|14400|True|False|1", J(w(0), w(1), w(48), w(49), w(50), w(16), w(17), w(47)))
        Assert.Equal(C(223) & nox.Make2(3), nox.PCIF_xGetNX1status(3))
        Dim x(22) As Object
        nox.PCIF_xNX1status(Reply(224, 0, nox.Make2(3) & F3("13.6", "0.1", "0.5", "27.5", 21, 1, 0, 0, 1, 0, 1, 0, 1, 1, 0, 0, "0110", 10, 35, 4, "12h", 7200)), x(0), x(1), x(2), x(3), x(4), x(5), x(6), x(7), x(8), x(9), x(10), x(11), x(12), x(13), x(14), x(15), x(16), x(17), x(18), x(19), x(20), x(21), x(22))
        Assert.Equal("3|13.6|27.5|True|False|0110|10|35|4|12h|7200", J(x(0), x(1), x(4), x(6), x(7), x(17), x(18), x(19), x(20), x(21), x(22)))

        ' TPA, IRIS, LSN, PMX and CMO.
        Assert.Equal(C(103) & nox.Make2(3) & nox.Make2(2) & nox.Make2(10), nox.PCIF_xSetVirtualTPAinput(3, 2, 10))
        Assert.Equal(C(216) & nox.Make2(3) & nox.Make2(0) & "70000", nox.PCIF_xSetTPAactive(3, 70000))
        Assert.Equal(0, CInt(nox.PCIF_xSetVirtualTPAinput_response(Reply(104, 0, ""))))
        Assert.Equal(C(146) & F3("", 5, "E|1234"), nox.PCIF_xAddToIRISqueue(5, "E|1234"))
        Dim queue As Short
        nox.PCIF_xAddToIRISqueue_Response(Reply(147, 0, nox.Make2(5) & nox.Make2(3)), uid, queue)
        Assert.Equal("5|3", J(uid, queue))
        Dim gw As Integer, cmd, ap As Byte, para As String = "", pcmd As PMX_CMD
        nox.PCIF_xLSNResponse(Echo(nox.PCIF_xLSNCmd(123456, 7, "p=1")), gw, cmd, para)
        Assert.Equal("123456|7|p=1", J(gw, cmd, para))
        Assert.Equal(0, CInt(nox.PCIF_xPMXResponse(C(233) & "0" & Mid(nox.PCIF_xPMXCmd(4, PMX_CMD.SET_TX_POWER, "14"), 2), ap, pcmd, para)))
        Assert.Equal("4|SET_TX_POWER|14", J(ap, pcmd, para))
        Assert.Equal(C(235) & "3" & vbTab & "1", nox.PCIF_xGetCMOstatusRequest(3, 1))
        Dim y(12) As Object
        nox.PCIF_xGetCMOstatusResponse(Reply(235, 0, Join({"3", "1", "0", "1", "0", "2", "2", "0", "0", "1", "3", "1", "1"}, vbTab)), y(0), y(1), y(2), y(3), y(4), y(5), y(6), y(7), y(8), y(9), y(10), y(11), y(12))
        Assert.Equal("3|1|0|1|0|2|2|0|0|1|3|1|1", J(y))
        Dim alarmId As Short
        nox.PCIF_xPMGS_AlarmAcknowledged(Reply(0, 0, nox.Make2(6) & C(1)), alarmId, s1)
        Assert.Equal("6|1", J(alarmId, s1))
    End Sub

    <Fact>
    Public Sub GetLocationCountsFieldsByPosition()
        Assert.Equal("b", nox.GetLocation(2, "a/b/c", "/"))
        Assert.Equal("", nox.GetLocation(2, "a//c", "/"))
        Assert.Equal("c", nox.GetLocation(3, "a//c", "/"))
        Assert.Equal("", nox.GetLocation(3, "a/b/", "/"))
        Assert.Equal("", nox.GetLocation(4, "a/b/c", "/"))
        Assert.Equal("abc", nox.GetLocation(1, "abc", "/"))
        Assert.Equal("", nox.GetLocation(2, "abc", "/"))
        Assert.Equal("", nox.GetLocation(1, "", "/"))
        Assert.Equal("", nox.GetLocation(1, Nothing, "/"))
        Assert.Equal("x", nox.GetLocation(2, E & "x", E))
    End Sub

    <Fact>
    Public Sub MakeAndDecAreInverses()
        ' Every byte value, in both places, survives the trip through the characters.
        For value As Integer = 0 To 65535 Step 257
            Assert.Equal(value, nox.Dec2Int(nox.Make2(value)))
        Next
        Assert.Equal(32767S, nox.Dec2(nox.Make2(32767)))
        For Each value As Integer In {0, 255, 256, 65536, 16777215}
            Assert.Equal(3, nox.Make3(value).Length)
            Assert.Equal(value, nox.Dec3(nox.Make3(value)))
        Next
        For Each value As Integer In {0, 1, 16777216, 1234567890, Integer.MaxValue}
            Assert.Equal(4, nox.Make4(value).Length)
            Assert.Equal(value, nox.Dec4(nox.Make4(value)))
        Next
        Assert.Equal(4294967295L, nox.Dec4Lng(nox.Make4(4294967295L)))
        ' Dec4 reads a first byte of 128 or more as Integer.MaxValue.
        Assert.Equal(Integer.MaxValue, nox.Dec4(nox.Make4(-1)))
    End Sub

    <Fact>
    Public Sub FailedRepliesLeaveTheOutputsReset()
        Const failed As Byte = 2
        Dim v(12) As Object
        Assert.Equal(2, CInt(nox.PCIF_xAreas_Response(Reply(65, failed, nox.Make2(12) & C(1) & "Hall"), v(0), v(1), v(2), v(3), v(4), v(5), v(6), v(7), v(8), v(9), v(10), v(11), v(12))))
        Assert.Equal("0|0||||||0|0|0|0|0|0", J(v))
        Dim wl As Byte, entry, ldt As Integer, txt As String = "x", raw As String = "x", by As String = "x"
        nox.PCIF_xLogMessage(Reply(16, failed, C(1) & nox.Make2(42) & nox.Make4(1) & "Door"), wl, entry, ldt, txt, raw, by)
        Assert.Equal("0|0|0|||", J(wl, entry, ldt, txt, raw, by))
        Dim uid As Integer = 5
        nox.PCIF_xDeleteUser_Response(Reply(25, failed, nox.Make2(5)), uid)
        Assert.Equal(0, uid)
        ' A failed login still reads the profile slot, but nothing after it.
        Dim profile, logout, pver As Short, cfgDate, rnd As Integer, channel, slave, lang, duress As Byte, uname As String = "x"
        nox.PCIF_xLogin_Response(Reply(4, failed, nox.Make2(7) & nox.Make4(1700000000) & nox.Make2(600)), profile, cfgDate, logout, channel, uname, slave, lang, duress, uid, pver, rnd)
        Assert.Equal("7|0|0||0", J(profile, cfgDate, logout, uname, pver))
        Dim y(12) As Object
        Assert.Equal(2, CInt(nox.PCIF_xGetCMOstatusResponse(Reply(235, failed, "3" & vbTab & "1"), y(0), y(1), y(2), y(3), y(4), y(5), y(6), y(7), y(8), y(9), y(10), y(11), y(12))))
        Assert.Equal("0|0|0|0|0|0|0|0|0|0|0|0|0", J(y))
    End Sub

End Class
