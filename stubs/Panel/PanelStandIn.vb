' Stand-in for the alarm/access panel that PCIFComm talks to. A panel is a device and is not rebuilt:
' this listens on a port of this machine through the library's own IPServer (security level 0, 1 or 2)
' and answers the PCIF commands the example and the tests send (lifesign, login, logout, time, area
' states, set area, users). Each reply is computed from the request and the panel's small state (four
' areas, two users, a clock) and encoded with NOXclass's lorvitorChr/Make2/Make4 in the layout that the
' PCIF_x..._Response parsers read. After each successful login it reports one unsolicited alarm.

Public Class PanelStandIn
    Implements IDisposable

    Private Class User
        Public ID As Integer
        Public Code As Integer
        Public Name As String
        Public Profile As Short
        Public ProfileName As String
        Public Areas As String
    End Class

    Private ReadOnly myUsers As User() = {
        New User With {.ID = 1, .Code = 1234, .Name = "Installer", .Profile = 1, .ProfileName = "Service", .Areas = "1 2 3 4"},
        New User With {.ID = 2, .Code = 5678, .Name = "Operator", .Profile = 2, .ProfileName = "Guard", .Areas = "1 2"}}

    ' Areas 1 to 4; state 0 is disarmed, 1 armed. Arming area 3 is refused while its input 12 is open.
    Private ReadOnly myAreaNames As String() = {"", "Office", "Store", "Lab", "Garage"}
    Private ReadOnly myAreaState As Byte() = {0, 0, 0, 1, 0}
    Private ReadOnly myAreaChangedBy As String() = {"", "", "", "Installer", ""}
    Private ReadOnly myAreaChangedAt As Integer() = {0, 0, 0, 0, 0}
    Private Const OPEN_INPUT_AREA As Short = 3
    Private Const OPEN_INPUT As String = "12"

    Private ReadOnly myNox As New NOXclass
    Private WithEvents myServer As New IPServer
    Private ReadOnly myLoggedIn As New Dictionary(Of Integer, User)
    Private myClockOffset As Integer
    Private ReadOnly myConfigDate As Integer = Now32()

    ''' <summary>Each request received and each reply sent, as text for a console.</summary>
    Public Event Log(ByVal text As String)

    Public Function Start(ByVal port As Integer, Optional ByVal level As SECURITY_LEVEL = SECURITY_LEVEL.LEVEL0_UNENCRYPTED_PLAINTEXT) As Boolean
        Dim params As New IPParams
        params.Init(port, "", level)
        ' Without a TLS certificate Init reports False; levels 0 to 2 do not need one.
        myServer.InitIPServer(params, 10, myNox)
        Return myServer.Accept()
    End Function

    Public Sub [Stop]()
        myServer.StopIPServer()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        [Stop]()
    End Sub

    Private Shared Function Now32() As Integer
        Return CInt(DateTimeOffset.Now.ToUnixTimeSeconds())
    End Function

    Private Sub PacketReceivedBytes(ByVal connectionID As Integer, ByRef packet() As Byte) Handles myServer.IPPacketReceivedBytes
        Received(connectionID, NOXclass.BytesToString(packet))
    End Sub

    Private Sub PacketReceived(ByVal connectionID As Integer, ByVal packet As String) Handles myServer.IPPacketReceived
        Received(connectionID, packet)
    End Sub

    Private Sub ConnectionClosed(ByVal connectionID As Integer) Handles myServer.IPConnectionClosed
        SyncLock myLoggedIn
            myLoggedIn.Remove(connectionID)
        End SyncLock
        RaiseEvent Log("connection " & connectionID & " closed")
    End Sub

    Private Sub ConnectionEstablished(ByVal connectionID As Integer, ByVal address As String) Handles myServer.IPConnectionEstablished
        RaiseEvent Log("connection " & connectionID & " from " & address & ", level " & CInt(myServer.GetSecurityLevel(connectionID)) & ", protocol " & myServer.GetProtocolType(connectionID).ToString())
    End Sub

    Private Sub Received(ByVal connectionID As Integer, ByVal request As String)
        If request.Length = 0 Then Return
        RaiseEvent Log("<- " & connectionID & " command " & NOXclass.lorvitorAsc(Left(request, 1)))
        Dim newLogin As Boolean
        Dim agreed As PROTOCOL_TYPE = myServer.GetProtocolType(connectionID)
        Dim replies As List(Of String)
        SyncLock myLoggedIn
            replies = Answer(connectionID, request, newLogin, agreed)
        End SyncLock
        ' RAW is unframed (one read is one message), so replies go out a little apart.
        Dim delay As Integer = If(myServer.GetProtocolType(connectionID) = PROTOCOL_TYPE.RAW, 50, 0)
        For Each reply As String In replies
            myServer.Send(connectionID, reply, PROTOCOL_TYPE.UNDEFINED, delay)
            RaiseEvent Log("-> " & connectionID & " reply " & NOXclass.lorvitorAsc(Left(reply, 1)) & " result " & NOXclass.lorvitorAsc(Mid(reply, 2, 1)))
        Next
        If newLogin Then
            ' The login reply went out in the old protocol; later messages use the one it agreed.
            If agreed <> myServer.GetProtocolType(connectionID) Then myServer.SetProtocolType(connectionID, agreed)
            ' The alarm follows a moment later, once the client has taken the login reply.
            myServer.Send(connectionID, AlarmReport(), PROTOCOL_TYPE.UNDEFINED, delay + 200)
            RaiseEvent Log("-> " & connectionID & " alarm")
        End If
    End Sub

    ''' <summary>
    ''' The replies to one request. newLogin is set when it was a login that succeeded, and agreed to
    ''' the protocol that login agreed (a Blowfish connection takes the version the client asked for).
    ''' </summary>
    Private Function Answer(ByVal connectionID As Integer, ByVal request As String, ByRef newLogin As Boolean, ByRef agreed As PROTOCOL_TYPE) As List(Of String)
        Dim replies As New List(Of String)
        Dim command As Byte = NOXclass.lorvitorAsc(Left(request, 1))
        Dim user As User = Nothing
        myLoggedIn.TryGetValue(connectionID, user)
        Dim ok As String = myNox.PCIF_Response_OK
        Dim failed As String = myNox.PCIF_Response_Failed

        Select Case command
            Case PCIF_CMD.GET_LIFE_SIGN, PCIF_CMD.LOGIN, PCIF_CMD.LOGOUT, PCIF_CMD.GET_AREA_STATE, PCIF_CMD.SET_AREA_STATE, PCIF_CMD.GET_SET_TIME, PCIF_CMD.GET_USER
                If user Is Nothing AndAlso command <> PCIF_CMD.GET_LIFE_SIGN AndAlso command <> PCIF_CMD.LOGIN Then
                    ' Not logged in: refused (the reply parsers read no body after a failed result).
                    replies.Add(NOXclass.lorvitorChr(command + 1) & failed)
                    Return replies
                End If
            Case Else
                ' Anything else (filler data included) goes unanswered.
                Return replies
        End Select

        Select Case command
            Case PCIF_CMD.GET_LIFE_SIGN
                replies.Add(NOXclass.lorvitorChr(PCIF_CMD.GET_LIFE_SIGN_RESPONSE) & ok)

            Case PCIF_CMD.LOGIN ' login: the 24-character encrypted user code picks the user
                Dim code As Integer, autoGetChanges, slaveID, clientID, protocolVersion As Byte, fromTPA, clientVersion As Short
                Dim loginName As String = "", password As String = "", randomData As Byte
                Dim found As User = Nothing
                Try
                    myNox.PCIF_mxLogin(request, code, autoGetChanges, slaveID, fromTPA, clientID, clientVersion, protocolVersion, loginName, password, randomData)
                    found = Array.Find(myUsers, Function(u) u.Code = code)
                Catch ex As Exception
                End Try
                If found Is Nothing Then
                    replies.Add(NOXclass.lorvitorChr(PCIF_CMD.LOGIN_RESPONSE) & failed & myNox.Make2(0))
                Else
                    myLoggedIn(connectionID) = found
                    newLogin = True
                    If myServer.GetConnectionType(connectionID) = CONNECTION_TYPE.BLOWFISH AndAlso protocolVersion <= PROTOCOL_TYPE.V2 Then agreed = protocolVersion
                    ' Filler data is filtered only inside TLS frames, so it is offered there alone.
                    Dim offerRandom As Integer = If(myServer.GetConnectionType(connectionID) = CONNECTION_TYPE.TLS, randomData, 0)
                    replies.Add(NOXclass.lorvitorChr(PCIF_CMD.LOGIN_RESPONSE) & ok & myNox.Make2(found.Profile) & myNox.Make4(myConfigDate) & myNox.Make2(600) &
                                NOXclass.lorvitorChr(CByte(connectionID Mod 256)) & NOXclass.lorvitorChr(slaveID) & NOXclass.lorvitorChr(0) & NOXclass.lorvitorChr(0) &
                                myNox.Make2(found.ID) & found.Name & NOXclass.CHR3 & CInt(agreed) & NOXclass.CHR3 & found.ID & NOXclass.CHR3 & offerRandom)
                End If

            Case PCIF_CMD.LOGOUT
                myLoggedIn.Remove(connectionID)
                replies.Add(NOXclass.lorvitorChr(PCIF_CMD.LOGOUT_RESPONE) & ok)

            Case PCIF_CMD.GET_AREA_STATE ' area states from..to, one reply per area
                Dim first As Integer = myNox.Dec2(Mid(request, 2, 2)), last As Integer = myNox.Dec2(Mid(request, 4, 2))
                For area As Integer = Math.Max(first, 1) To Math.Min(last, myAreaNames.Length - 1)
                    replies.Add(AreaState(area))
                Next
                If replies.Count = 0 Then replies.Add(NOXclass.lorvitorChr(PCIF_CMD.GET_AREA_STATE_RESPONSE) & failed)

            Case PCIF_CMD.SET_AREA_STATE ' set area: area, new state, temporary time
                Dim area As Short = myNox.Dec2(Mid(request, 2, 2))
                Dim newState As Byte = NOXclass.lorvitorAsc(Mid(request, 4, 1))
                If area < 1 OrElse area >= myAreaNames.Length Then
                    replies.Add(NOXclass.lorvitorChr(PCIF_CMD.SET_AREA_STATE_RESPONSE) & failed)
                ElseIf newState > 1 Then
                    replies.Add(NOXclass.lorvitorChr(PCIF_CMD.SET_AREA_STATE_RESPONSE) & ok & myNox.Make2(area) & myNox.Make2(myNox.Set_Area_Response_AreaStateNotAllowed))
                ElseIf area = OPEN_INPUT_AREA AndAlso newState = 1 AndAlso myAreaState(area) = 0 Then
                    replies.Add(NOXclass.lorvitorChr(PCIF_CMD.SET_AREA_STATE_RESPONSE) & ok & myNox.Make2(area) & myNox.Make2(myNox.Set_Area_Response_OpenInputs) & OPEN_INPUT & "%" & area)
                Else
                    myAreaState(area) = newState
                    myAreaChangedBy(area) = user.Name
                    myAreaChangedAt(area) = Now32() + myClockOffset
                    replies.Add(NOXclass.lorvitorChr(PCIF_CMD.SET_AREA_STATE_RESPONSE) & ok & myNox.Make2(area) & myNox.Make2(myNox.Set_Area_Response_Ok))
                    replies.Add(AreaState(area))
                End If

            Case PCIF_CMD.GET_SET_TIME ' time: 0 reads the clock, 1 sets it
                Dim setGet As Byte = NOXclass.lorvitorAsc(Mid(request, 2, 1))
                If setGet = 1 Then myClockOffset = myNox.Dec4(Mid(request, 3, 4)) - Now32()
                replies.Add(NOXclass.lorvitorChr(PCIF_CMD.GET_SET_TIME_RESPONSE) & ok & NOXclass.lorvitorChr(setGet) & myNox.Make4(Now32() + myClockOffset))

            Case PCIF_CMD.GET_USER ' users: getInfo, then "start" ETX "end" as decimal text; name details only
                Dim getInfo As Byte = NOXclass.lorvitorAsc(Mid(request, 6, 1))
                Dim range As String = Mid(request, 7)
                Dim first As Integer = CInt(Val(myNox.GetLocation(1, range, NOXclass.CHR3)))
                Dim last As Integer = CInt(Val(myNox.GetLocation(2, range, NOXclass.CHR3)))
                If getInfo <> 0 Then
                    replies.Add(NOXclass.lorvitorChr(PCIF_CMD.GET_USER_RESPONSE) & failed)
                Else
                    For Each u As User In myUsers
                        If u.ID >= first AndAlso u.ID <= last Then
                            replies.Add(NOXclass.lorvitorChr(PCIF_CMD.GET_USER_RESPONSE) & ok & myNox.Make2(u.ID) & NOXclass.lorvitorChr(0) & myNox.Make2(u.Profile) &
                                        u.Name & NOXclass.CHR3 & u.ProfileName & NOXclass.CHR3 & u.Areas & NOXclass.CHR3 & u.ID)
                        End If
                    Next
                    ' 31000 in the ID position ends the list; the tail is the number of users sent.
                    replies.Add(NOXclass.lorvitorChr(PCIF_CMD.GET_USER_RESPONSE) & ok & myNox.Make2(31000) & NOXclass.lorvitorChr(getInfo) & replies.Count)
                End If
        End Select
        Return replies
    End Function

    Private Function AreaState(ByVal area As Integer) As String
        Dim state As Byte = myAreaState(area)
        Return NOXclass.lorvitorChr(PCIF_CMD.GET_AREA_STATE_RESPONSE) & myNox.PCIF_Response_OK & myNox.Make2(area) & NOXclass.lorvitorChr(state) & myNox.Make2(0) &
            "0" & NOXclass.CHR3 & myAreaChangedBy(area) & NOXclass.CHR3 & (1 - state) & NOXclass.CHR3 & myAreaChangedAt(area) & NOXclass.CHR3 &
            "0" & NOXclass.CHR3 & If(state = 0, "1", "0")
    End Function

    ''' <summary>
    ''' The unsolicited alarm: input 7 of area 2 (burglary, type 1), at the panel's time.
    ''' </summary>
    Private Function AlarmReport() As String
        Dim time As Integer = Now32() + myClockOffset
        Return NOXclass.lorvitorChr(PCIF_CMD.GET_ALARM_RESPONSE) & myNox.PCIF_Response_OK & myNox.Make2(2) & myNox.Make4(time) & myNox.Make2(7) & myNox.Make2(1) & NOXclass.lorvitorChr(0) &
            NOXclass.CHR3 & "A" & time & NOXclass.CHR3 & "0" & NOXclass.CHR3 & myAreaNames(2) & NOXclass.CHR3 & "0" & NOXclass.CHR3 & "Back door"
    End Function

End Class
