' The library's start: connect to a panel, log in, read its time and area states, print each event, disconnect.
' Usage: Example.exe host port [security level 0-2]
Imports System.Threading

Module Program
    Private ReadOnly replies As New SemaphoreSlim(0)
    Private ReadOnly alarmSeen As New ManualResetEventSlim(False)

    ' Prints an event and counts it as the reply being waited for.
    Private Sub Reply(ByVal text As String, ByVal ParamArray values As Object())
        Console.WriteLine(text, values)
        replies.Release()
    End Sub

    ' Waits for count replies (at most ten seconds each); False when they did not all come.
    Private Function WaitFor(ByVal count As Integer) As Boolean
        For i As Integer = 1 To count
            If Not replies.Wait(10000) Then Return False
        Next
        Return True
    End Function

    Function Main(ByVal args As String()) As Integer
        If args.Length < 2 Then
            Console.WriteLine("usage: Example.exe host port [security level 0-2]")
            Return 2
        End If
        Dim nox As New NOXclass
        Dim pcif As New PCIFComm
        Dim loggedIn As Boolean
        AddHandler pcif.IPConnectionEstablished, Sub(id) Reply("connection {0} established", id)
        AddHandler pcif.IPConnectionFailed, Sub(id, text) Reply("connection {0} failed: {1}", id, text)
        AddHandler pcif.IPConnectionClosed, Sub(id) Reply("connection {0} closed", id)
        AddHandler pcif.PCIfLoginResponse,
            Sub(id, result, profile, configDate, autoLogout, channel, userName, slaveID, language, duress, userID, protocol, randomData)
                loggedIn = (result = NOXclass.lorvitorAsc(nox.PCIF_Response_OK))
                Reply("login response {0}: user {1} '{2}', profile {3}, protocol {4}", result, userID, userName, profile, protocol)
            End Sub
        AddHandler pcif.PCIfTimeResponse, Sub(id, result, setGet, time) Reply("time response {0}: {1:yyyy-MM-dd HH:mm:ss}", result, DateTimeOffset.FromUnixTimeSeconds(time).ToLocalTime())
        AddHandler pcif.PCIfAreaState, Sub(id, result, area, state, tempTime, byUserID, byUserName, allowed, changedAt, inAccessTime, isDisarmed) Reply("area state {0}: area {1} state {2} (changed by '{3}')", result, area, state, byUserName)
        AddHandler pcif.PCIfAlarm,
            Sub(id, result, area, time, input, alarmType, duress, alarmID, seen, info, update, text)
                Console.WriteLine("alarm {0}: area {1} input {2} type {3} '{4}' ({5})", result, area, input, alarmType, text, alarmID)
                alarmSeen.Set()
            End Sub

        pcif.InitPCIFcomm(1, nox)
        Dim params As New IPParams
        params.Init(CInt(args(1)), args(0), CType(If(args.Length > 2, CInt(args(2)), 0), SECURITY_LEVEL))
        Dim connection As Integer = pcif.Connect(params)
        If WaitFor(1) AndAlso pcif.IsConnected(connection) Then
            ' User code 1234, encrypted as the panel expects it (24 characters); protocol V2 asked for.
            pcif.Send(connection, nox.PCIF_xLogin(nox.EncryptString(Format(1234, "00000000")), 0, 0, 0, 1, 100, PROTOCOL_TYPE.V2))
            If WaitFor(1) AndAlso loggedIn Then
                pcif.Send(connection, nox.PCIF_xTime(0, 0))
                WaitFor(1)
                pcif.Send(connection, nox.PCIF_xGetAreaStates(1, 4))
                WaitFor(4)
                alarmSeen.Wait(5000)
            End If
            pcif.Disconnect(connection)
            WaitFor(1)
        End If
        pcif.StopPCIFComm()
        Return If(loggedIn, 0, 1)
    End Function
End Module
