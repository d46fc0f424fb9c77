Imports System.Globalization
Imports System.Linq.Expressions
Imports System.Reflection

''' <summary>
''' PCIFComm: the example's flow against the panel stand-in, a failed connection and a refused
''' login, and every reply code, sent by a test-side IPServer, reaching its event with the parsed values.
''' Events are recorded as "Name|arg|arg|..." (connection ID first where the event has one).
''' </summary>
Public Class PCIFCommTests
    Implements IDisposable

    Private ReadOnly E As String = NOXclass.CHR3
    Private ReadOnly T As String = vbTab
    Private ReadOnly nox As New NOXclass
    Private ReadOnly pc As New PCIFComm
    Private ReadOnly events As New List(Of String)
    Private panel As Panel.PanelStandIn
    Private server As IPServer
    Private serverConn As Integer = -1
    ' The connection of pc to the test-side server.
    Private CONN As Integer

    Public Sub New()
        ' One recorder for every event of PCIFComm, whatever its delegate.
        Dim record As MethodInfo = GetType(PCIFCommTests).GetMethod("Record", BindingFlags.NonPublic Or BindingFlags.Instance)
        For Each ev As EventInfo In GetType(PCIFComm).GetEvents()
            Dim ps = ev.EventHandlerType.GetMethod("Invoke").GetParameters().Select(Function(p) Expression.Parameter(p.ParameterType, p.Name)).ToArray()
            Dim args = Expression.NewArrayInit(GetType(Object), ps.Select(Function(p) CType(Expression.Convert(p, GetType(Object)), Expression)))
            Dim body = Expression.Call(Expression.Constant(Me), record, Expression.Constant(ev.Name), args)
            ev.AddEventHandler(pc, Expression.Lambda(ev.EventHandlerType, body, ps).Compile())
        Next
        pc.InitPCIFcomm(4, nox)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        pc.Dispose()
        If panel IsNot Nothing Then panel.Stop()
        If server IsNot Nothing Then server.StopIPServer()
    End Sub

    Private Sub Record(ByVal name As String, ByVal args As Object())
        SyncLock events
            events.Add(Ev(name, args))
        End SyncLock
    End Sub

    Private Shared Function Ev(ByVal name As String, ByVal ParamArray args As Object()) As String
        Return name & String.Concat(args.Select(Function(a) "|" & Convert.ToString(a, CultureInfo.InvariantCulture)))
    End Function

    Private Function C(ByVal ParamArray bytes As Integer()) As String
        Return String.Concat(bytes.Select(Function(b) NOXclass.lorvitorChr(CByte(b))))
    End Function

    ''' <summary>Connects pc to a test-side IPServer (level 0, RAW) that sends it the replies.</summary>
    Private Sub ConnectToReplyServer()
        server = New IPServer
        AddHandler server.IPConnectionEstablished, Sub(id, address) serverConn = id
        Dim params As New IPParams
        params.Init(FreePort(), "127.0.0.1", SECURITY_LEVEL.LEVEL0_UNENCRYPTED_PLAINTEXT)
        server.InitIPServer(params, 1, nox)
        Assert.True(server.Accept())
        CONN = pc.Connect(params)
        WaitFor(Ev("IPConnectionEstablished", CONN))
        Assert.True(SpinWait.SpinUntil(Function() serverConn >= 0, 5000))
    End Sub

    ''' <summary>
    ''' Sends one reply (code, result, body) from the test-side server to pc and returns the events it
    ''' raised. They must end with IPCommandReceived and log no error.
    ''' </summary>
    Private Function Fire(ByVal code As Integer, ByVal body As String, Optional ByVal result As Integer = 0) As String()
        Return FireFrame(C(code, result) & body)
    End Function

    Private Function FireFrame(ByVal frame As String) As String()
        SyncLock events
            events.Clear()
        End SyncLock
        server.Send(serverConn, frame)
        Dim received As String = Ev("IPCommandReceived", CONN, NOXclass.lorvitorAsc(Left(frame, 1)))
        Assert.Equal(received, WaitFor(received))
        SyncLock events
            Assert.DoesNotContain(events, Function(x) x.Contains("Error in ProcessClientMessage"))
            Return events.Where(Function(x) x.StartsWith("PCI", StringComparison.OrdinalIgnoreCase)).ToArray()
        End SyncLock
    End Function

    Private Function M2(ByVal v As Integer) As String
        Return nox.Make2(v)
    End Function

    Private Function M4(ByVal v As Integer) As String
        Return nox.Make4(v)
    End Function

    ' Joins fields with ETX (CHR3), or another separator.
    Private Function J(ByVal ParamArray fields As Object()) As String
        Return String.Join(E, fields)
    End Function

#Region "Network: the example's flow, a failed connection, a refused login"

    ''' <summary>Waits (at most five seconds) for an event starting with prefix and returns it.</summary>
    Private Function WaitFor(ByVal prefix As String) As String
        Dim until As Date = Now.AddSeconds(5)
        Do
            SyncLock events
                Dim found As String = events.FirstOrDefault(Function(x) x.StartsWith(prefix))
                If found IsNot Nothing Then
                    events.Remove(found)
                    Return found
                End If
            End SyncLock
            Threading.Thread.Sleep(20)
        Loop While Now < until
        Assert.True(False, "no event " & prefix)
        Return Nothing
    End Function

    Private Function ConnectToPanel(ByVal level As SECURITY_LEVEL) As Integer
        Dim port As Integer = FreePort()
        panel = New Panel.PanelStandIn
        Assert.True(panel.Start(port, level))
        Dim params As New IPParams
        params.Init(port, "127.0.0.1", level)
        Dim id As Integer = pc.Connect(params)
        Assert.True(id >= 0)
        WaitFor(Ev("IPConnectionEstablished", id))
        Return id
    End Function

    Private Function Login(ByVal code As Integer) As String
        Return nox.PCIF_xLogin(nox.EncryptString(Format(code, "00000000")), 0, 0, 0, 1, 100, PROTOCOL_TYPE.V2)
    End Function

    <Fact>
    Public Sub ExampleFlowAgainstPanelStandIn()
        For Each level As SECURITY_LEVEL In {SECURITY_LEVEL.LEVEL0_UNENCRYPTED_PLAINTEXT, SECURITY_LEVEL.LEVEL2_STATIC_KEY_USERCODE}
            Dim id As Integer = ConnectToPanel(level)
            Assert.True(pc.Send(id, Login(1234)))
            Dim reply As String() = WaitFor("PCIfLoginResponse|" & id & "|").Split("|"c)
            Assert.Equal({"0", "1", "Installer", "1"}, {reply(2), reply(3), reply(7), reply(11)})
            ' At level 2 the client asked for V2 and the login switched both sides to it.
            Assert.Equal(If(level = SECURITY_LEVEL.LEVEL2_STATIC_KEY_USERCODE, PROTOCOL_TYPE.V2, PROTOCOL_TYPE.RAW), pc.GetProtocolType(id))
            Assert.Matches("^PCIfAlarm\|\d+\|0\|2\|\d+\|7\|1\|0\|A\d+\|False\|Store\|False\|Back door$", WaitFor("PCIfAlarm|" & id & "|"))

            pc.Send(id, nox.PCIF_xTime(0, 0))
            Dim time As Integer = CInt(WaitFor("PCIfTimeResponse|" & id & "|0|0|").Split("|"c)(4))
            Assert.InRange(time, CInt(DateTimeOffset.Now.ToUnixTimeSeconds()) - 60, CInt(DateTimeOffset.Now.ToUnixTimeSeconds()) + 60)

            pc.Send(id, nox.PCIF_xGetAreaStates(1, 4))
            For Each area As Integer In {1, 2, 3, 4}
                Assert.StartsWith(Ev("PCIfAreaState", id, 0, area, If(area = 3, 1, 0)), WaitFor(Ev("PCIfAreaState", id, 0, area)))
            Next

            pc.Disconnect(id)
            WaitFor(Ev("IPConnectionClosed", id))
            panel.Stop()
        Next
    End Sub

    <Fact>
    Public Sub FailedConnectionAndRefusedLogin()
        ' Nothing listens on the port: the connection fails.
        Dim params As New IPParams
        params.Init(FreePort(), "127.0.0.1", SECURITY_LEVEL.LEVEL0_UNENCRYPTED_PLAINTEXT)
        Dim failed As Integer = pc.Connect(params)
        WaitFor(Ev("IPConnectionFailed", failed))

        ' The panel refuses an unknown user code, and then refuses area requests.
        Dim id As Integer = ConnectToPanel(SECURITY_LEVEL.LEVEL0_UNENCRYPTED_PLAINTEXT)
        pc.Send(id, Login(9999))
        Assert.Equal(Ev("PCIfLoginResponse", id, 2, 0, 0, 0, 0, "", 0, 0, 0, 0, 0, 0), WaitFor("PCIfLoginResponse|"))
        Assert.Equal(PROTOCOL_TYPE.RAW, pc.GetProtocolType(id))
        pc.Send(id, nox.PCIF_xGetAreaStates(1, 4))
        Assert.Equal(Ev("PCIfAreaState", id, 2, 0, 0, 0, 0, "", "", 0, 0, 0), WaitFor("PCIfAreaState|"))
    End Sub

#End Region

#Region "Every reply code from a test-side IPServer, by group"

    <Fact>
    Public Sub SessionReplies()
        ConnectToReplyServer()
        Assert.Equal({Ev("PCIfGetLifeSignResponse", CONN)}, Fire(2, ""))
        Assert.Equal({Ev("PCIfLoginResponse", CONN, 0, 3, 1000, 600, 5, "Anna", 1, 2, 0, 9, 1, 0)},
                     Fire(4, M2(3) & M4(1000) & M2(600) & C(5, 1, 2, 0) & M2(9) & J("Anna", 1, 9, 0)))
        Assert.Equal({Ev("PCIfLogoutResponse", CONN, 0)}, Fire(6, ""))
        Assert.Equal({Ev("PCIfTimeResponse", CONN, 0, 1, 123456789)}, Fire(34, C(1) & M4(123456789)))
        Assert.Equal({Ev("PCIfTimeResponse", CONN, 2, 0, 0)}, Fire(34, C(1) & M4(123456789), 2))
        Assert.Equal({Ev("PCIfSetServiceLevelResponse", CONN, 0, 3)}, Fire(48, C(3)))
        Assert.Equal({Ev("PCIFServiceLevel", CONN, 0, 2)}, Fire(80, C(2)))
        Assert.Equal({Ev("PCIFGetDebugOptionsResponse", CONN, 0, "opt1;opt2")}, Fire(227, "opt1;opt2"))
        Assert.Equal({Ev("PCIFCustomCommandResponse", CONN, 1, "data")}, FireFrame(C(255) & "1data"))
        Assert.Equal({Ev("PCIfMD5", CONN, 0, "file.txt", "abc123")}, Fire(153, J("file.txt", "abc123")))
        Assert.Equal({Ev("PCIfTerminalMessage", CONN, 0, "Hello")}, Fire(166, "Hello"))
        ' An unknown code raises only IPCommandReceived.
        Assert.Empty(Fire(250, "x"))

        ' After a disconnect, bytes and messages for the connection are reported as not sent.
        Dim message As New IPMessage(New IPMessageParams(PROTOCOL_TYPE.RAW, False, 0)) With {.Session = CType(server.IPSessions.Item(CStr(serverConn)), IPSession)}
        pc.Disconnect(CONN)
        WaitFor(Ev("IPConnectionClosed", CONN))
        Assert.False(pc.SendBytes(CONN, New Byte() {1}))
        Assert.Equal(IIPProtocol.IPPROTOCOL_STATUS_CODE.SESSION_INVALID, pc.SendMessage(message))
    End Sub

    <Fact>
    Public Sub LogAndAlarmReplies()
        ConnectToReplyServer()
        Assert.Equal({Ev("PCIfLogMessage", CONN, 0, 1, 42, 5000, "Text", "Raw", "Bob")}, Fire(16, C(1) & M2(42) & M4(5000) & String.Join(T, "Text", "Raw", "Bob")))
        Assert.Equal({Ev("PCIFGetLogAllResponse", CONN, 0, 2, "l1;l2")}, Fire(151, C(2) & "l1;l2"))
        Assert.Equal({Ev("PCIFGetLogCountResponse", CONN, 0, 1, 77)}, Fire(145, C(1) & M4(77)))
        Assert.Equal({Ev("PCIfSaveLogs2FileResponse", CONN, 0, 12)}, Fire(76, J(12, "x")))
        Assert.Equal({Ev("PCIfAlarm", CONN, 0, 2, 1000, 7, 1, 0, "A1", True, "info", False, "Back door")},
                     Fire(27, M2(2) & M4(1000) & M2(7) & M2(1) & C(0) & E & J("A1", 1, "info", 0, "Back door")))
        Assert.Equal({Ev("PCIfAlarmAcknowledged", CONN, 0, 7, 1000, 1, "A1", 3, "Bob")}, Fire(30, M2(7) & M4(1000) & C(1) & E & J("A1", 3, "Bob")))
        Assert.Equal({Ev("PCIfAlarmTypeNamesResponse", CONN, 0, 4, "Fire", "Fire alarm")}, Fire(69, M2(4) & J("Fire", "Fire alarm")))
        Assert.Equal({Ev("PCIfWarning", CONN, 0, 3, 2000, 5, 8, "Eve")}, Fire(94, M2(3) & M4(2000) & C(5) & M2(8) & "Eve"))
    End Sub

    <Fact>
    Public Sub AreaReplies()
        ConnectToReplyServer()
        Assert.Equal({Ev("PCIfAreaState", CONN, 0, 1, 1, 30, 5, "Bob", "0", 900, 1, 0)}, Fire(18, M2(1) & C(1) & M2(30) & J(5, "Bob", 0, 900, 1, 0)))
        Assert.Equal({Ev("PCIfSetAreaResponse", CONN, 0, 3, 16, "12 13", "3")}, Fire(20, M2(3) & M2(16) & "12 13%3"))
        Assert.Equal({Ev("PCIfAreas", CONN, 0, 2, 1, "Store", "Main store", "0 1", "7 8", "4", 5, 60, 2, 1234, 1, 2)},
                     Fire(65, M2(2) & C(1) & J("Store", "Main store", "0 1", "7 8", 4, 5, 60, 2, 1234, 1, "")))
        Assert.Equal({Ev("PCIfAreaStateNameResponse", CONN, 0, 1, "armed", "0", "red", "Armed fully")}, Fire(67, M2(1) & J("armed", 0, "red", "Armed fully")))
        Assert.Equal({Ev("PCIfAllowedAreaStates", CONN, 0, 2, "0 1", 1, 0, 0, 0)}, Fire(71, M2(2) & C(1) & "0 1"))
        Assert.Equal({Ev("PCIfAllowedAreaStates", CONN, 0, 2, "0 1", 1, 10, 8, 2)}, Fire(71, C(255) & M2(2) & C(1) & M2(10) & M2(8) & M2(2) & "0 1"))
        Assert.Equal({Ev("PCIfTestAreaResponse", CONN, 0, 1, 16, "5", "1")}, Fire(40, M2(1) & M2(16) & "5%1"))
        Assert.Equal({Ev("PCIFDeactivationAllowedResponse", CONN, 0, 9, True, False)}, Fire(149, M2(9) & C(0) & J(1, 0)))
        Assert.Equal({Ev("PCIfGetAreasUserHasAccessToResponse", CONN, 0, "Bob", "1 2")}, Fire(172, J("Bob", "1 2")))
        Assert.Equal({Ev("PCIfCheckIfAreaGroupInUseResponse", CONN, 0, 4, True)}, Fire(174, J(4, "True")))
        Assert.Equal({Ev("PCIfUpdateAreaGroupsResponse", CONN, 0)}, Fire(180, ""))
        Assert.Equal({Ev("PCIfGetFormulaOperatorStatesResponse", CONN, 0, 1, "on")}, Fire(201, C(1) & "on"))
        Assert.Equal({Ev("PCIfChangeInputInAreaResponse", CONN, 0, 12, 3)}, Fire(96, M2(12) & M2(3)))
        Assert.Equal({Ev("PCIfInputsInArea", CONN, 0, 3, 12, 1, "open")}, Fire(61, M2(3) & M2(12) & C(1) & "open"))
    End Sub

    <Fact>
    Public Sub InputOutputAndSensorReplies()
        ConnectToReplyServer()
        Assert.Equal({Ev("PCIfInputState", CONN, 0, 12, 1, 50, "1 3", "1234-567", "Bob", 77, "88", "4.5", "open")},
                     Fire(32, M2(12) & C(1, 50) & J("1 3", "1234-567", "Bob", 77, 88, "4.5", "open")))
        Assert.Equal({Ev("PCIfInputName", CONN, 0, 12, 2, "1234-567", 3, "Door", "Front door", "PIR", 4, "Standard")},
                     Fire(63, M2(12) & M2(2) & "1234567" & M2(3) & J("Door", "Front door", "PIR", 4, "Standard", "")))
        Assert.Equal({Ev("PCIFInputProfileNamesResponse", CONN, 0, 2, "Std", "closed", "open", "open2", "sabc", "sabo")},
                     Fire(107, M2(2) & J("Std", "closed", "open", "open2", "sabc", "sabo")))
        Assert.Equal({Ev("PCIfDisableInputResponse", CONN, 0, 12, 1)}, Fire(44, M2(12) & C(1)))
        Assert.Equal({Ev("PCIfSimulateInputStateChangeResponse", CONN, 0, 1, 12)}, Fire(109, C(1) & M2(12)))
        Assert.Equal({Ev("PCIfResetDetectorResponse", CONN, 0, 3)}, Fire(42, M2(3)))
        Assert.Equal({Ev("PCIfOutputState", CONN, 0, 5, 1, 100, 200)}, Fire(36, M2(5) & C(1) & J(100, 200)))
        Assert.Equal({Ev("PCIfOutputName", CONN, 0, 5, "Siren", "O5")}, Fire(82, M2(5) & J("Siren", "O5")))
        Assert.Equal({Ev("PCIfSetOutputResponse", CONN, 0, 5)}, Fire(54, M2(5)))
        Assert.Equal({Ev("PCIfDisableOutputResponse", CONN, 0, 5)}, Fire(176, M2(5)))
        Assert.Equal({Ev("PCIFSetOutputTestsOffResponse", CONN, 0)}, Fire(52, ""))
        Assert.Equal({Ev("PCIfSensorValue", CONN, 0, 4, 10, 20, 30)}, Fire(220, M2(4) & C(10, 20, 30)))
        Assert.Equal({Ev("PCIfSensorValues", CONN, 0, 6, 21, 40, 30, 5, 35, 0, 70, 20, 80, 10, "Hall sensor", 66, 0, 0, "", "")},
                     Fire(98, M2(6) & M2(21) & C(40) & M4(30) & M4(5) & M4(35) & M4(0) & M2(70) & M2(20) & M2(80) & M2(10) & String.Join(T, "", 66, "Hall sensor")))
        ' Unit numbers from 10000 on carry AN1 analog data.
        Assert.Equal({Ev("PCIfSensorValues", CONN, 0, 6, 0, 0, 1, 2, 3, 4, 0, 0, 0, 0, "Tank", 66, 9, 21.5, "C", "0.0")},
                     Fire(98, M2(10006) & C(9) & M4(1) & M4(2) & M4(3) & M4(4) & String.Join(T, "", 66, "Tank", "C", "21.5", "0.0")))
    End Sub

    <Fact>
    Public Sub UserProfileRingCounterAndCardReplies()
        ConnectToReplyServer()
        Dim nameDetails As String = C(56, 0) & M2(1) & C(0) & M2(2) & J("Anna", "Guard", "1 2", 1)
        Assert.Equal({Ev("PCIfUsers", CONN, 0, 1, 0, "", "", 2, 0, 0, 0, "Anna", "Guard", 0, 0, "1 2", 0, "", "", "", "", "", "", "", "", nameDetails, 0)}, FireFrame(nameDetails))
        Assert.Equal({Ev("PCIfUsersComplete", CONN, 0, 0, "2")}, Fire(56, M2(31000) & C(0) & "2"))
        ' 31001 marks the APAC form, a whole user record in ETX fields.
        Dim apac As String = C(56, 0) & M2(31001) & E & J(5, 1, "code", "auto", 3, 1, 100, 200, 0, 0, "Zoe", "Prof", "1 2", 0, "info", "raw", "ops", "grp", "plus", "araw", "zoe", "pw", 7)
        Assert.Equal({Ev("PCIfUsers", CONN, 0, 5, 1, "code", "auto", 3, 1, 100, 200, "Zoe", "Prof", 0, 0, "1 2", 0, "info", "raw", "ops", "grp", "plus", "araw", "zoe", "pw", apac, 7)}, FireFrame(apac))
        Assert.Equal({Ev("PCIfChangeUserResponse", CONN, 0, 5, 0)}, Fire(23, M2(5) & M2(0)))
        Assert.Equal({Ev("PCIfDeleteUserResponse", CONN, 0, 5)}, Fire(25, M2(5)))
        Assert.Equal({Ev("PCIfChangeUserProfileResponse", CONN, 0, 2, 1)}, Fire(86, M2(2) & M2(1)))
        Assert.Equal({Ev("PCIfDeleteUserProfileResponse", CONN, 0, 2)}, Fire(88, M2(2)))
        Dim texts As Object() = Enumerable.Range(6, 33).Select(Function(i) CObj("f" & i)).ToArray()
        Assert.Equal({Ev("PCIfUserProfile", {CObj(CONN), 0, 2, "Guard", 1, 4}.Concat(texts).Concat({CObj(1), True, 30}).ToArray())},
                     Fire(90, E & J({CObj(2), "Guard", 1, 4}.Concat(texts).Concat({CObj(1), 1, 30}).ToArray())))
        Assert.Equal({Ev("PCIFSearchUserReponse", CONN, 0, 5, "Anna")}, Fire(155, J(5, "Anna")))
        Assert.Equal({Ev("PCIFGetUserInfoResponse", CONN, 0, 2, "Anna,Bob")}, Fire(161, M2(2) & "Anna,Bob"))
        Assert.Equal({Ev("PCIfGetUserListWithAccessToAreaResponse", CONN, 0, 2, "Anna Bob", 900)}, Fire(170, J(2, "Anna Bob", 900)))
        Assert.Equal({Ev("PCIfAccessControlRing", CONN, 0, 4, "Ring A", 2, "Anna Bob")}, Fire(163, J(4, "Ring A", 2, "Anna Bob")))
        Assert.Equal({Ev("PCIfChangeAccessControlRingResponse", CONN, 0)}, Fire(165, ""))
        Assert.Equal({Ev("PCIfCounterStatus", CONN, 0, 3, "Visitors", 12, "Anna")}, Fire(137, J(3, "Visitors", 12, "Anna")))
        Assert.Equal({Ev("PCIfCounterOrRingValueChanged", CONN, 0, True, 4, 2, "Anna Bob", False, 3, 12, "Cy", "Anna", "Bob")},
                     Fire(221, E & J(1, 4, 2, "Anna Bob", 0, 3, 12, "Cy", "Anna", "Bob")))
        Assert.Equal({Ev("PCIfAutoCRDCode", CONN, 0, 2, "CARD1", "RAW1", 77)}, Fire(195, M2(2) & J("CARD1", "RAW1", 77)))
        Assert.Equal({Ev("PCIFGetCRDunitListResponse", CONN, 0, "1 2 3")}, Fire(111, "1 2 3"))
        Assert.Equal({Ev("PCIfChangeNameResponse", CONN, 0, 1, 12, 0, "Door", "Front door")}, Fire(84, C(1) & M2(12) & C(0) & J("Door", "Front door")))
    End Sub

    <Fact>
    Public Sub TimeProfileAndSpecialDayReplies()
        ConnectToReplyServer()
        Assert.Equal({Ev("PCIfChangeAccessTimeInTimeprofileResponse", CONN, 0, 4)}, Fire(119, M2(4)))
        Assert.Equal({Ev("PCIFChangeSpecialdayResponse", CONN, 0, 6)}, Fire(121, M2(6)))
        Assert.Equal({Ev("PCIFAddSpecialdayToTimeprofileResponse", CONN, 0, 6, 4)}, Fire(123, M2(6) & M2(4)))
        Assert.Equal({Ev("PCIFDeleteSpecialdayFromTimeprofileResponse", CONN, 0, 6, 4)}, Fire(125, M2(6) & M2(4)))
        Assert.Equal({Ev("PCIFGetSpecialDayResponse", CONN, 0, 6, 2024, 100, 101, "08:00-17:00", "Holiday")},
                     Fire(127, M2(6) & M2(2024) & M2(100) & M2(101) & "08:00-17:00" & T & "Holiday"))
        Assert.Equal({Ev("PCIFGetSpecialDayListResponse", CONN, 0, "1,2")}, Fire(113, "1,2"))
        Assert.Equal({Ev("PCIfGetTimeprofileListResponse", CONN, 0, "1,2")}, Fire(115, "1,2"))
        Assert.Equal({Ev("PCIfGetTimeprofileAccessTimeListResponse", CONN, 0, "08-17", "6")}, Fire(117, "08-17" & T & "6"))
        Assert.Equal({Ev("PCIfChangeTimeProfileResponse", CONN, 0, 4, 1)}, Fire(133, M2(4) & M2(1)))
        Assert.Equal({Ev("PCIFDeleteTimeProfileResponse", CONN, 0, 4)}, Fire(135, M2(4)))
        Assert.Equal({Ev("PCIFGetTimeProfileUsageResponse", CONN, 0, "1 2", "3", "1")}, Fire(168, J("1 2", 3, 1)))
    End Sub

    <Fact>
    Public Sub SystemStatusStructureXmlConfigAndFileReplies()
        ConnectToReplyServer()
        ' Fixed part (positions 3 to 123), then one ETX list read by both system status parsers.
        Dim fixedPart As String = nox.Make3(70000) & String.Concat(Enumerable.Range(11, 13).Select(Function(i) M2(i))) & M4(5000) &
            String.Concat(Enumerable.Range(24, 8).Select(Function(i) M2(i))) & C(1, 0, 1, 0, 1, 0) & M4(6000) & "ACME".PadRight(50) &
            nox.Make3(800) & nox.Make3(900) & M4(7000) & C(1, 0)
        Dim list As String = J("de en", 5, "bus", 1, 8, 0, 0, "groups", "net", "b", 2, "k1", "127.0.0.1", "lic", "2024", "mac1", "cpu1", 3, 4, 5, 1, 30,
                               "duress", 6, 101, 102, 103, 104, 105, 106, 107, 108, 109, 110, 1, 0, 1, 0, 7, "sort", 50, 2, 1, "", "cfg", 40, 41, 42,
                               "mac2", 1, "tbs", 0, "vars", Convert.ToBase64String(Encoding.ASCII.GetBytes("types")))
        Assert.Equal({Ev("PCIfSystemStatusResponse1", {CObj(CONN), 0, 70000}.Concat(Enumerable.Range(11, 13).Cast(Of Object)).Concat({CObj(5000)}).Concat(Enumerable.Range(24, 8).Cast(Of Object)).Concat({CObj(True), False, True, False, True}).ToArray()),
                      Ev("PCIfSystemStatusResponse2", CONN, 0, False, 6000, "ACME", 800, 900, 7000, 1, "de en", 0, 5, "bus", 1, 8, 0, 0, "groups", "net", "b", 2, "k1", "127.0.0.1", "lic", "2024", "mac1", "cpu1", 3, 4, 5),
                      Ev("PCIfSystemStatusResponse3", CONN, 0, 1, 30, "duress", 6, 101, 102, 103, 104, 105, 106, 107, 108, 109, 110, 1, 0, True, 0, 7, "sort", 50, 2, True, "cfg", 40, 41, 42),
                      Ev("PCIfSystemStatusResponse4", CONN, 0, "mac2", True, "tbs", False, "vars", "types")},
                     Fire(38, fixedPart & list))
        Assert.Equal({Ev("PCIfGetStructureResponse", CONN, 0, 2, 1, 0, "<s/>")}, Fire(8, C(2, 1, 0) & "<s/>"))
        Assert.Equal({Ev("PCIfGetStructVarResponse", CONN, 0, "Areas", "Name", 3, "Office")}, Fire(129, J("Areas", "Name", "Office", 3)))
        Assert.Equal({Ev("PCIfGetXMLfieldResponse", CONN, 0, "users.xml", 4, "name", "Anna")}, Fire(157, J("users.xml", 4, "name", "Anna")))
        Assert.Equal({Ev("PCIfSetXMLfieldResponse", CONN, 0, "users.xml", 4, "name", "Anna")}, Fire(159, J("users.xml", 4, "name", "Anna")))
        Assert.Equal({Ev("PCifXMLfileChanged", CONN, 0, "users.xml")}, Fire(234, "users.xml"))
        Assert.Equal({Ev("PCIfChangeConfigResponse", CONN, 0, 4)}, Fire(203, C(4)))
        Assert.Equal({Ev("PCIfChangeConfigRecordResponse", CONN, 0)}, Fire(209, ""))
        Assert.Equal({Ev("PCIfSendConfigFileResponse", CONN, 0)}, Fire(205, ""))
        Assert.Equal({Ev("PCIfFile", CONN, 0, "a.txt", "xyz")}, Fire(100, J("a.txt", "xyz")))
        Assert.Equal({Ev("PCIfWriteFileResponse", CONN, 0, "a.txt", 1, 300)}, Fire(143, E & J("a.txt", 1, 300)))
        Assert.Equal({Ev("PCIfUpdateVariablesResponse", CONN, 0)}, Fire(182, ""))
    End Sub

    <Fact>
    Public Sub UnitAndHardwareReplies()
        ConnectToReplyServer()
        Assert.Equal({Ev("PCIfChangeAddressResponse", CONN, 0)}, Fire(46, ""))
        Assert.Equal({Ev("PCIfUnitInfoResponse", CONN, 0, "0101", "NX1", 1, 1, 4, "Hall", "12.5", "0", 30)},
                     Fire(92, "0101".PadRight(12) & "NX1" & C(1, 1) & J(4, "Hall", "12.5", 0, 30)))
        Assert.Equal({Ev("PCIfBusInfo", CONN, 0, 1, "0202", "PS5", 12, 1, 9)}, Fire(199, C(1) & "0202".PadRight(12) & "PS5".PadRight(5) & M2(12) & C(1) & M2(9)))
        Assert.Equal({Ev("PCIfPSUstatus", CONN, 0, 4, "13.5", "0.4", "30", "1", "0.1", "0.2")}, Fire(214, M2(4) & J("13.5", "0.4", 30, 1, "0.1", "0.2")))
        Assert.Equal({Ev("PCIfPSUDatabase", CONN, 0, 4, 2, "data", 0, 0, "", "")}, Fire(215, M2(4) & C(2) & "data"))
        ' Saving the PSUs reports the panel's result, a failure included.
        Assert.Equal({Ev("PCIfSavePSUs2FileResponse", CONN, 2)}, Fire(74, "", 2))
        Dim texts As Object() = Enumerable.Range(1, 15).Select(Function(i) CObj("s" & i)).ToArray()
        Dim flags As Object() = Enumerable.Range(16, 31).Select(Function(i) CObj(i Mod 2 = 0)).ToArray()
        Assert.Equal({Ev("PCIfPS5Bstatus1", {CObj(CONN), 0, 4}.Concat(texts).ToArray()),
                      Ev("PCIfPS5Bstatus2", {CObj(CONN), 0}.Concat(flags.Take(26)).ToArray()),
                      Ev("PCIfPS5Bstatus3", flags.Skip(26).Concat({CObj(2), "AGM", "10h", 500}).ToArray())},
                     Fire(218, M2(4) & J(texts.Concat(flags.Select(Function(f) CObj(If(CBool(f), 1, 0)))).Concat({CObj(2), "AGM", "10h", 500}).ToArray())))
        Dim nx1 As Object() = {"n1", "n2", "n3", "n4", "n5", 1, 0, 1, 0, 1, 0, 1, 0, 1, 0, 1, "in", "out", "35", 3, "8h", 400}
        Assert.Equal({Ev("PCIfNX1status", {CObj(CONN), 0, 4}.Concat(nx1.Select(Function(v, i) If(i >= 5 AndAlso i <= 15, CObj(CInt(v) = 1), v))).ToArray())},
                     Fire(224, M2(4) & J(nx1)))
        Assert.Equal({Ev("PCIFLSNResponse", CONN, 0, 300, 2, "para")}, Fire(231, nox.Make3(300) & C(2) & "para"))
        Assert.Equal({Ev("PCIFPMXResponse", CONN, 1, 5, PMX_CMD.GET_SENSOR_VALUES, "val")}, FireFrame(C(233) & "1" & String.Join(Chr(2), 5, 7, "val")))
        Assert.Equal({Ev("PCifGetCMOstatusResponse", {CObj(CONN), 0, 9}.Concat(Enumerable.Range(1, 12).Select(Function(i) CObj(i))).ToArray())},
                     Fire(235, String.Join(T, Enumerable.Range(0, 13).Select(Function(i) If(i = 0, 9, i)))))
        Assert.Equal({Ev("PCIfReInitUnitResponse", CONN, 0)}, Fire(211, ""))
        Assert.Equal({Ev("PCIfAddToIRISqueueResponse", CONN, 0, 2, 5)}, Fire(147, M2(2) & M2(5)))
    End Sub

#End Region

End Class
