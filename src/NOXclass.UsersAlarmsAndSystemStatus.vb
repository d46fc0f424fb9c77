' Builds request strings for the PC information server and decodes its replies about users,
' alarms, inputs, outputs, time and system status. Each request starts with lorvitorChr of a
' PCIF_CMD code, then fixed-width fields from Make2 or Make4, and sometimes Chr(3) and text. Each
' decoder reads the response byte at position 2. Every decoder except PCIF_xUserResponse stops
' there if that byte matches PCIF_Response_Failed; otherwise it reads fixed-width fields at set
' positions and then Chr(3)-separated tail fields through GetLocation. Results come back through
' ByRef parameters. Most decoders clear these first, so a failed reply gives zeros or empty
' strings, but some parameters are never cleared and keep the caller's values.
Imports System.Timers
Imports System.Math
Imports System.Runtime.InteropServices

Partial Public Class NOXclass
    Inherits Object
    Implements System.IDisposable
    Implements EvreFen.INOXClass

#Region " PCInfoServer functions (PCIF):  (REPLY)"
    ''' <summary>
    ''' Decodes a user reply: characters 3-4 go through Dec2Int for the user ID and characters 5-6
    ''' through Dec2 for details, and an ID of zero or 65535 then switches to text fields. This
    ''' decoder never checks for PCIF_Response_Failed, so the ID and details are always overwritten
    ''' and the caller must judge the returned byte.
    ''' </summary>
    Public Function PCIF_xUserResponse(ByVal resultString As String, ByRef userID As Integer, ByRef details As Integer) As Byte
        '01 Resp'     1=Login OK, 2=Error, 3=ActionOK, 4=valid opening to area, 5=LOCKED waiting
        Dim response As Byte = lorvitorAsc(Mid(resultString, 2, 1))
        userID = Dec2Int(Mid(resultString, 3, 2))
        details = Dec2(Mid(resultString, 5, 2))
        If userID = 0 Then
            ' A zero binary ID means the ID follows as text from position 7. Val reads only the
            ' leading number, so "345" followed by Chr(3) gives 345.
            Dim s As String = Mid$(resultString, 7)
            userID = CInt(Val(s))
            ' Only a two-byte ID of 65535 takes the path below; a text ID of 65535 is kept. The
            ' text from position 5 then needs at least one Chr(3), since arr(1) is read.
        ElseIf userID = 65535 Then
            ' Here the text starts at position 5, over the details field, so the details read by
            ' Dec2 are replaced; for example "12" Chr(3) "345" gives details 12 and user ID 345.
            Dim s As String = Mid$(resultString, 5)
            Dim arr() As String = Split(s, Chr(3))
            details = CInt(Val(arr(0)))
            userID = CInt(Val(arr(1)))
        End If
        ' The response byte is returned whichever ID path was taken; the ID and details reach the
        ' caller only through the ByRef parameters.
        Return response
    End Function
#End Region

#Region " PCInfoServer functions (PCIF):  (Answer)"
    ''' <summary>
    ''' Sends the Int16 ID directly in the two-character Make2 field, with the name and info text
    ''' right after it and no separator.
    ''' </summary>
    Public Function PCIF_mxDeleteUserSystemR6(ByVal userID As Int16, ByVal userNameAndInfo As String) As String
        Return lorvitorChr(PCIF_CMD.DELETE_USER) & Make2(userID) & userNameAndInfo
    End Function

    ''' <summary>
    ''' Puts 0 in the two-character ID field and sends the ID as text after the first Chr(3),
    ''' followed by the filter text after a second Chr(3). This matches the decoders here, where a
    ''' zero binary ID means the ID comes as text.
    ''' </summary>
    Public Function PCIF_mxDeleteUser(ByVal userID As Integer, ByVal userNameAndInfo As String, ByVal userNameFilterText As String) As String
        Return lorvitorChr(PCIF_CMD.DELETE_USER) & Make2(0) & userNameAndInfo & Chr(3) & userID & Chr(3) & userNameFilterText
    End Function

    ''' <summary>
    ''' userID is cleared first, so a failed reply returns 0 through it. On success the ID comes
    ''' from characters 3-4, or, if that is zero, as text from position 5 rather than 7 as in
    ''' PCIF_xUserResponse.
    ''' </summary>
    Public Function PCIF_xDeleteUser_Response(ByVal resultString As String, ByRef userID As Integer) As Byte
        userID = 0
        Dim response As Byte = lorvitorAsc(Mid(resultString, 2, 1))
        If response <> lorvitorAsc(PCIF_Response_Failed) Then
            userID = Dec2(Mid(resultString, 3, 2))
            If userID = 0 Then
                userID = CInt(Val(Mid$(resultString, 5)))
            End If
        End If

        Return response
    End Function


    ''' <summary>
    ''' Requests the alarms of an area range; each bound goes in a two-character Make2 field.
    ''' </summary>
    Public Function PCIF_xGetAlarms(ByVal fromAreaID As Integer, ByVal toAreaID As Integer) As String
        Return lorvitorChr(PCIF_CMD.GET_ALARM) & Make2(fromAreaID) & Make2(toAreaID)
    End Function
    ''' <summary>
    ''' Alarm reply layout: area at 3-4, time at 5-8, input at 9-10, alarm type at 11-12, duress
    ''' byte at 13, then Chr(3) at 14 before the text tail. alarmID, updateExistingAlarm and
    ''' specificInputTextForAlarm are not cleared, so they keep the caller's values when the reply
    ''' fails or has no tail.
    ''' </summary>
    Public Function PCIF_xAlarm(ByVal resultString As String, ByRef areaID As Short, ByRef dateTime As Integer, ByRef inputID As Short, ByRef alarmtype As Short, ByRef isDuress As Byte, ByRef alarmID As String, ByRef alarmSeen As Boolean, ByRef additionalInfo As String, ByRef updateExistingAlarm As Boolean, ByRef specificInputTextForAlarm As String) As Byte
        areaID = 0
        dateTime = 0
        inputID = 0
        alarmtype = 0
        isDuress = 0
        additionalInfo = ""
        Dim response As Byte
        '02 resp'  1=Alarm, 2=incorrect check
        response = lorvitorAsc(Mid$(resultString, 2, 1))
        ' A failed reply returns with the zeroed values before alarmSeen is cleared, so alarmSeen
        ' is then left as the caller passed it.
        If response = lorvitorAsc(PCIF_Response_Failed) Then Return response
        areaID = Dec2(Mid(resultString, 3, 2))
        dateTime = Dec4(Mid(resultString, 5, 4))
        inputID = Dec2(Mid(resultString, 9, 2))
        alarmtype = Dec2(Mid(resultString, 11, 2))
        isDuress = lorvitorAsc(Mid(resultString, 13, 1))
        alarmSeen = False
        ' The tail is read only when position 14 holds Chr(3); without it, the tail outputs keep
        ' their prior values and alarmSeen stays False.
        If Asc(Mid(resultString, 14, 1)) = 3 Then
            ' alarmID holds the whole tail as scratch. Fields 2 to 5 are read from it before field
            ' 1 overwrites it. If that overwrite came first, the later reads would see only the
            ' ID.
            alarmID = Right(resultString, Len(resultString) - 14)
            alarmSeen = MyCBool(myCInt(GetLocation(2, alarmID, Chr(3))))
            additionalInfo = GetLocation(3, alarmID, Chr(3))
            updateExistingAlarm = MyCBool(myCInt(GetLocation(4, alarmID, Chr(3))))
            specificInputTextForAlarm = GetLocation(5, alarmID, Chr(3))
            alarmID = GetLocation(1, alarmID, Chr(3))
        End If
        Return response
    End Function
    ''' <summary>
    ''' Acknowledges one alarm in the same shape as the alarm reply: input in two characters, time
    ''' in four, then Chr(3) and the alarm ID text.
    ''' </summary>
    Public Function PCIF_xAckAlarm(ByVal inputNo As Short, ByVal dateTime As Integer, ByVal alarmID As String) As String
        Return lorvitorChr(PCIF_CMD.ACK_ALARM) & Make2(inputNo) & Make4(dateTime) & Chr(3) & alarmID
    End Function
    ''' <summary>
    ''' The unit ID text follows the two area fields directly, with no Chr(3) before it.
    ''' </summary>
    Public Function PCIF_xAckAllAlarms(ByVal startAreaID As Int16, ByVal endAreaID As Int16, ByVal ackAllAlarmsFromWhichUnitIDnumber As String) As String
        Return lorvitorChr(PCIF_CMD.ACK_ALL_ALARMS) & Make2(startAreaID) & Make2(endAreaID) & ackAllAlarmsFromWhichUnitIDnumber
    End Function
    ''' <summary>
    ''' Acknowledgement reply: input at 3-4, alarm time at 5-8, ack result at 9, Chr(3) at 10, then
    ''' alarm ID, user ID and user name as tail fields 1 to 3. alarmID, byUserID and byUsername are
    ''' not cleared and stay unchanged when the marker is missing.
    ''' </summary>
    Public Function PCIF_xAlarmAcknowledged(ByVal resultString As String, ByRef inputID As Short, ByRef alarmDateTime As Int32, ByRef ackAlarmResponse As Byte, ByRef alarmID As String, ByRef byUserID As Integer, ByRef byUsername As String) As Byte
        inputID = 0
        alarmDateTime = 0
        ackAlarmResponse = 0
        Dim response As Byte
        response = lorvitorAsc(Mid$(resultString, 2, 1))
        If response <> lorvitorAsc(PCIF_Response_Failed) Then
            inputID = Dec2(Mid(resultString, 3, 2))
            alarmDateTime = Dec4(Mid(resultString, 5, 4))
            ' The ack result is its own byte at 9, separate from the overall response byte at 2.
            ackAlarmResponse = lorvitorAsc(Mid(resultString, 9, 1))
            If Asc(Mid(resultString, 10, 1)) = 3 Then
                Dim replyData As String = Microsoft.VisualBasic.Right(resultString, Len(resultString) - 10)
                alarmID = GetLocation(1, replyData, Chr(3))
                byUserID = CInt(Val(GetLocation(2, replyData, Chr(3))))
                byUsername = GetLocation(3, replyData, Chr(3))
            End If
        End If
        Return response
    End Function

    ''' <summary>
    ''' onlyOpenStates is sent as a single character after the two-character input bounds.
    ''' </summary>
    Public Function PCIF_xGetInputStates(ByVal startInput As Short, ByVal endInput As Short, ByVal onlyOpenStates As Byte) As String
        Return lorvitorChr(PCIF_CMD.GET_INPUT_STATE) & Make2(startInput) & Make2(endInput) & lorvitorChr(onlyOpenStates)
    End Function
    ''' <summary>
    ''' Input state reply: input at 3-4, state byte at 5, txMpower byte at 6, then tail fields 1 to
    ''' 7. The tail starts at position 7 with no marker byte, unlike the alarm replies. dno and
    ''' inputStateName are not cleared, so a failed reply leaves them as passed.
    ''' </summary>
    Public Function PCIF_xInputStates_Response(ByVal resultString As String, ByRef inputID As Short, ByRef state As Byte, ByRef txMpower As Byte, ByRef areaList As String, ByRef dno As String, ByRef loggedUserName As String, ByRef loggedUserTime As Int32, ByRef timeOfStateChange As String, ByRef inputValue As String, ByRef inputStateName As String) As Byte
        areaList = ""
        inputID = 0
        state = 0
        txMpower = 0
        loggedUserName = ""
        loggedUserTime = 0
        timeOfStateChange = ""
        inputValue = ""
        Dim response As Byte
        '06 Resp'  1=requested inputs'
        response = lorvitorAsc(Mid$(resultString, 2, 1))
        If response <> Asc(PCIF_Response_Failed) Then
            inputID = Dec2(Mid(resultString, 3, 2))
            state = lorvitorAsc(Mid(resultString, 5, 1))
            txMpower = lorvitorAsc(Mid(resultString, 6, 1))
            Dim replyData As String = Right(resultString, Len(resultString) - 6)
            areaList = GetLocation(1, replyData, Chr(3))
            dno = GetLocation(2, replyData, Chr(3))
            loggedUserName = GetLocation(3, replyData, Chr(3))
            ' The logged-in user time arrives as text and goes through myCInt, while the state
            ' change time stays a string.
            loggedUserTime = myCInt(GetLocation(4, replyData, Chr(3)))
            timeOfStateChange = GetLocation(5, replyData, Chr(3))
            inputValue = GetLocation(6, replyData, Chr(3))
            inputStateName = GetLocation(7, replyData, Chr(3))
        End If
        Return response
    End Function

    ''' <summary>
    ''' setGet goes as one character ahead of the four-character time; the reply mirrors this, with
    ''' setGet at 3 and the time at 4-7.
    ''' </summary>
    Public Function PCIF_xTime(ByVal setGet As Byte, ByVal dateTime As Int32) As String
        Return lorvitorChr(PCIF_CMD.GET_SET_TIME) & lorvitorChr(setGet) & Make4(dateTime)
    End Function
    Public Function PCIF_xTime_Response(ByVal resultString As String, ByRef setGet As Byte, ByRef dateTime As Int32) As Byte
        setGet = 0
        dateTime = 0
        Dim response As Byte
        '08 resp'  1=Time
        response = lorvitorAsc(Mid$(resultString, 2, 1))
        If response <> Asc(PCIF_Response_Failed) Then
            setGet = lorvitorAsc(Mid(resultString, 3, 1))
            dateTime = Dec4(Mid(resultString, 4, 4))
        End If
        Return response
    End Function

    Public Function PCIF_xGetOutputStates(ByVal fromOutputID As Short, ByVal toOutputID As Short) As String
        Return lorvitorChr(PCIF_CMD.GET_OUTPUT_STATE) & Make2(fromOutputID) & Make2(toOutputID)
    End Function
    ''' <summary>
    ''' Output reply: ID at 3-4, state at 5, then optional text from 6. timeOfLastStateChange and
    ''' timeOfStateChange are never cleared, so either may keep the caller's value.
    ''' </summary>
    Public Function PCIF_xOutputState(ByVal resultString As String, ByRef outputID As Short, ByRef outputState As Byte, ByRef timeOfLastStateChange As Int32, ByRef timeOfStateChange As Int32) As Byte
        outputID = 0
        outputState = 0

        Dim response As Byte
        '0A resp'  1=State of output,
        response = lorvitorAsc(Mid$(resultString, 2, 1))
        If response <> Asc(PCIF_Response_Failed) Then
            outputID = Dec2(Mid(resultString, 3, 2))
            outputState = lorvitorAsc(Mid(resultString, 5, 1))
            ' Only a reply longer than five characters carries change times.
            If Len(resultString) > 5 Then
                Dim s As String = Mid$(resultString, 6)
                ' With Chr(3) the tail splits into the last and current change times: "100" Chr(3)
                ' "200" gives 100 and 200. Without it, the whole tail is the last change time and
                ' timeOfStateChange is left as it was.
                If InStr(s, Chr(3)) > 0 Then
                    Dim arr() As String = Split(s, Chr(3))
                    timeOfLastStateChange = CInt(Val(arr(0)))
                    timeOfStateChange = CInt(Val(arr(1)))
                Else
                    timeOfLastStateChange = CInt(Val(s))
                End If
            End If
        End If
        Return response
    End Function


    ''' <summary>
    ''' The status request is the command character alone, with no fields.
    ''' </summary>
    Public Function PCIF_xGetSystemStatus() As String
        Return lorvitorChr(PCIF_CMD.GET_SYSTEM_STATUS)
    End Function
    ''' <summary>
    ''' Status reply: fixed-width fields fill positions 3 to 123, and Chr(3)-separated text fields
    ''' start at 124. Each fixed field sits in its own empty Try. A short or malformed reply
    ''' therefore leaves that output at its reset value, and parsing goes on with the next field.
    ''' </summary>
    Public Function PCIF_xGetSystemStatus_Response(ByVal resultString As String, _
                                                    ByRef freeMemKBytes As Integer, _
 ByRef numberOfAlarmTypes As Int16, _
 ByRef numberOfAreas As Int16, _
 ByRef numberOfAreaStates As Int16, _
 ByRef numberOfInpProfs As Int16, _
 ByRef numberOfInputs As Int16, _
 ByRef numberOfMMI As Int16, _
 ByRef numberOfOutputs As Int16, _
 ByRef numberOfPrinters As Int16, _
 ByRef numberOfSpecialdays As Int16, _
 ByRef numberOfTimeProfs As Int16, _
 ByRef numberOfUnits As Int16, _
 ByRef numberOfUserProfs As Int16, _
 ByRef numberOfUsers As Integer, _
 ByRef dateOfLastRestart As Integer, _
 ByRef version As Short, _
 ByRef numberAlarmLog As Short, _
 ByRef numberUserLog As Short, _
 ByRef numberInternalLog As Short, _
 ByRef performanceCounterFormula As Short, _
 ByRef performanceCounterCom As Short, _
 ByRef performanceCounterTotal As Short, _
 ByRef performanceCounterPCif As Short, _
 ByRef configChangedUnits As Boolean, _
 ByRef configChangedUsers As Boolean, _
 ByRef configChangedUserProfs As Boolean, _
 ByRef configChangedTimeprofs As Boolean, _
 ByRef configChangedSpecialdays As Boolean, _
 ByRef configChangedComplete As Boolean, _
 ByRef configVersion As Integer, _
 ByRef customerName As String, _
 ByRef freeDisk As Integer, _
 ByRef freeFlash As Integer, _
 ByRef lastChange As Integer, _
 ByRef CRDused As Byte, _
 ByRef usedLanguages As String, _
 ByRef scrambledCodesUsed As Byte, _
 ByRef performanceCounterSecondsTimer As Short, _
 ByRef busTraffic As String, _
 ByRef CRDwithKey As Short, _
 ByRef numberCounters As Short, _
 ByRef onlyAllowUsersBySims As Byte, _
 ByRef isInSiemensMode As Byte, _
 ByRef areaGroupsConfig As String, _
 ByRef networkSetup As String, _
 ByRef minorVersion As String, _
 ByRef slaveStatus As Integer, _
 ByRef kernelVersion As String, _
 ByRef networkSetupMasterIP As String, _
 ByRef systemLicence As String, _
 ByRef systemLicenseFileDate As String, _
 ByRef systemMacAddress As String, _
 ByRef serialNumberCPU As String, _
 ByRef numberOfAccessRings As Int16, _
 ByRef numberOfTPAs As Int16, _
 ByRef numberOfIOS As Int16, _
 ByRef PCcontrolPanelLightMode As Integer, _
 ByRef PCcontrolPanelHideDuressTime As Integer) As Byte
        ' locSTR keeps this starting value if cutting the tail fails below.
        Dim locSTR As String = ""
        freeMemKBytes = 0
        numberOfAlarmTypes = 0
        numberOfAreas = 0
        numberOfAreaStates = 0
        numberOfInpProfs = 0
        numberOfInputs = 0
        numberOfMMI = 0
        numberOfOutputs = 0
        numberOfPrinters = 0
        numberOfSpecialdays = 0
        numberOfTimeProfs = 0
        numberOfUnits = 0
        numberOfUserProfs = 0
        numberOfUsers = 0
        dateOfLastRestart = 0
        ' numberAlarmLog, numberUserLog, numberInternalLog and CRDused are not cleared here, so on
        ' a failed or short reply they keep the caller's values.
        version = 0
        performanceCounterFormula = 0
        performanceCounterCom = 0
        performanceCounterTotal = 0
        performanceCounterPCif = 0
        configChangedUnits = False
        configChangedUsers = False
        configChangedTimeprofs = False
        configChangedSpecialdays = False
        configChangedUserProfs = False
        configChangedComplete = False
        configVersion = 0
        customerName = ""
        freeDisk = 0
        freeFlash = 0
        lastChange = 0
        usedLanguages = ""
        scrambledCodesUsed = 0
        performanceCounterSecondsTimer = 0
        busTraffic = ""
        CRDwithKey = 0
        numberCounters = 0
        onlyAllowUsersBySims = 0
        isInSiemensMode = 0
        areaGroupsConfig = ""
        networkSetup = ""
        minorVersion = ""
        slaveStatus = 0
        kernelVersion = ""
        ' networkSetupMasterIP starts as "1", not empty. A reply that passes the failure check
        ' overwrites it from tail field 13, so "1" stays only after a failed response.
        networkSetupMasterIP = "1"
        systemLicence = ""
        systemLicenseFileDate = ""
        systemMacAddress = ""
        serialNumberCPU = ""
        numberOfAccessRings = 0
        numberOfTPAs = 0
        numberOfIOS = 0
        PCcontrolPanelLightMode = 0
        PCcontrolPanelHideDuressTime = 0

        '14 Resp'  1=  Response of system status
        Dim response As Byte
        response = lorvitorAsc(Mid$(resultString, 2, 1))
        If response <> Asc(PCIF_Response_Failed) Then
            Try
                ' Free memory is a three-character field at 3-5. The two-character counts that
                ' follow run from 6 to 31 in parameter order, two characters each.
                freeMemKBytes = Dec3(Mid$(resultString, 3, 3))
            Catch ex As Exception
            End Try
            '05 NUMBER_OF_ALARM_TYPES'  1= If you want to check to see that it is 
            '                            the same as your defined number.
            Try
                numberOfAlarmTypes = Dec2(Mid$(resultString, 6, 2))
            Catch ex As Exception
            End Try
            '06 NUMBER_OF_AREAS'  1= If you want to check to see that it is 
            '                            the same as your defined number.
            Try
                numberOfAreas = Dec2(Mid$(resultString, 8, 2))
            Catch ex As Exception
            End Try
            '07 NUMBER_OF_AREA_STATES'  1= If you want to check to see that it is 
            '                            the same as your defined number.
            Try
                numberOfAreaStates = Dec2(Mid$(resultString, 10, 2))
            Catch ex As Exception
            End Try
            '07 NUMBER_OF_PROFILES'  1= If you want to check to see that it is 
            '                            the same as your defined number.
            Try
                numberOfInpProfs = Dec2(Mid$(resultString, 12, 2))
            Catch ex As Exception
            End Try
            '08 NUMBER_OF_INPUTS'  1= If you want to check to see that it is 
            '                            the same as your defined number.
            Try
                numberOfInputs = Dec2(Mid$(resultString, 14, 2))
            Catch ex As Exception
            End Try
            '09 NUMBER_OF_MMI'  1= If you want to check to see that it is 
            '                            the same as your defined number.
            Try
                numberOfMMI = Dec2(Mid$(resultString, 16, 2))
            Catch ex As Exception
            End Try
            Try
                numberOfOutputs = Dec2(Mid$(resultString, 18, 2))
            Catch ex As Exception
            End Try
            Try
                numberOfPrinters = Dec2(Mid$(resultString, 20, 2))
            Catch ex As Exception
            End Try
            Try
                numberOfSpecialdays = Dec2(Mid$(resultString, 22, 2))
            Catch ex As Exception
            End Try
            Try
                numberOfTimeProfs = Dec2(Mid$(resultString, 24, 2))
            Catch ex As Exception
            End Try
            Try
                numberOfUnits = Dec2(Mid$(resultString, 26, 2))
            Catch ex As Exception
            End Try
            Try
                numberOfUserProfs = Dec2(Mid$(resultString, 28, 2))
            Catch ex As Exception
            End Try
            Try
                numberOfUsers = Dec2(Mid$(resultString, 30, 2))
            Catch ex As Exception
            End Try
            Try
                ' The restart time is a four-character field at 32-35. The version and the three
                ' log counts follow at 36-43, and the four performance counters at 44-51.
                dateOfLastRestart = Dec4(Mid$(resultString, 32, 4))
            Catch ex As Exception
            End Try
            Try
                version = Dec2(Mid$(resultString, 36, 2))
            Catch ex As Exception
            End Try
            Try
                numberAlarmLog = Dec2(Mid$(resultString, 38, 2))
            Catch ex As Exception
            End Try
            Try
                numberUserLog = Dec2(Mid$(resultString, 40, 2))
            Catch ex As Exception
            End Try
            Try
                numberInternalLog = Dec2(Mid$(resultString, 42, 2))
            Catch ex As Exception
            End Try
            Try
                performanceCounterFormula = Dec2(Mid$(resultString, 44, 2))
            Catch ex As Exception
            End Try
            Try
                performanceCounterCom = Dec2(Mid$(resultString, 46, 2))
            Catch ex As Exception
            End Try
            Try
                performanceCounterTotal = Dec2(Mid$(resultString, 48, 2))
            Catch ex As Exception
            End Try
            Try
                performanceCounterPCif = Dec2(Mid$(resultString, 50, 2))
            Catch ex As Exception
            End Try
            Try
                ' Positions 52 to 57 each hold one flag character, and any nonzero code reads as
                ' True. A missing character makes Asc throw; the Try catches this and the flag
                ' stays False.
                configChangedUnits = Asc(Mid$(resultString, 52, 1)) <> 0
            Catch ex As Exception
            End Try
            Try
                configChangedUsers = Asc(Mid$(resultString, 53, 1)) <> 0
            Catch ex As Exception
            End Try
            Try
                configChangedUserProfs = Asc(Mid$(resultString, 54, 1)) <> 0
            Catch ex As Exception
            End Try
            Try
                configChangedTimeprofs = Asc(Mid$(resultString, 55, 1)) <> 0
            Catch ex As Exception
            End Try
            Try
                configChangedSpecialdays = Asc(Mid$(resultString, 56, 1)) <> 0
            Catch ex As Exception
            End Try
            Try
                configChangedComplete = Asc(Mid$(resultString, 57, 1)) <> 0
            Catch ex As Exception
            End Try
            Try
                ' The config version at 58-61 comes before the customer name, a 50-character field
                ' at 62-111 whose padding Trim removes.
                configVersion = Dec4(Mid$(resultString, 58, 4))
            Catch ex As Exception
            End Try
            Try
                customerName = Trim(Mid$(resultString, 62, 50))
            Catch ex As Exception
            End Try
            Try
                ' Free disk and free flash take three characters each at 112-117, and the last
                ' change time takes four at 118-121.
                freeDisk = Dec3(Mid$(resultString, 112, 3))
            Catch ex As Exception
            End Try
            Try
                freeFlash = Dec3(Mid$(resultString, 115, 3))
            Catch ex As Exception
            End Try
            Try
                lastChange = Dec4(Mid$(resultString, 118, 4))
            Catch ex As Exception
            End Try
            Try
                ' Positions 122 and 123 are single bytes, after which the text tail begins.
                CRDused = lorvitorAsc(Mid$(resultString, 122, 1))
            Catch ex As Exception
            End Try
            Try
                scrambledCodesUsed = lorvitorAsc(Mid$(resultString, 123, 1))
            Catch ex As Exception
            End Try
            Try
                ' The tail is everything after position 123; a 130-character reply gives a
                ' 7-character locSTR. A reply shorter than 123 characters makes Right throw on the
                ' negative length, and the catch leaves locSTR at its starting value.
                locSTR = Right(resultString, Len(resultString) - 123)
            Catch ex As Exception
            End Try

            ' Tail fields 1 to 22 are read by position outside any Try. Numeric ones go through
            ' myCShort, myCByte or myCInt, and fields 21 and 22 through CInt(Val).
            usedLanguages = GetLocation(1, locSTR, Chr(3))
            performanceCounterSecondsTimer = myCShort(GetLocation(2, locSTR, Chr(3)))
            busTraffic = GetLocation(3, locSTR, Chr(3))
            CRDwithKey = myCShort(GetLocation(4, locSTR, Chr(3)))
            numberCounters = myCShort(GetLocation(5, locSTR, Chr(3)))
            onlyAllowUsersBySims = myCByte(GetLocation(6, locSTR, Chr(3)))
            isInSiemensMode = myCByte(GetLocation(7, locSTR, Chr(3)))
            areaGroupsConfig = GetLocation(8, locSTR, Chr(3))
            networkSetup = GetLocation(9, locSTR, Chr(3))
            minorVersion = GetLocation(10, locSTR, Chr(3))
            slaveStatus = myCInt(GetLocation(11, locSTR, Chr(3)))
            kernelVersion = GetLocation(12, locSTR, Chr(3))
            networkSetupMasterIP = GetLocation(13, locSTR, Chr(3))
            systemLicence = GetLocation(14, locSTR, Chr(3))
            systemLicenseFileDate = GetLocation(15, locSTR, Chr(3))
            systemMacAddress = GetLocation(16, locSTR, Chr(3))
            serialNumberCPU = GetLocation(17, locSTR, Chr(3))
            numberOfAccessRings = myCShort(GetLocation(18, locSTR, Chr(3)))
            numberOfTPAs = myCShort(GetLocation(19, locSTR, Chr(3)))
            numberOfIOS = myCShort(GetLocation(20, locSTR, Chr(3)))
            PCcontrolPanelLightMode = CInt(Val(GetLocation(21, locSTR, Chr(3))))
            PCcontrolPanelHideDuressTime = CInt(Val(GetLocation(22, locSTR, Chr(3))))
            ' A zero user count from positions 30-31 falls back to tail field 44, read as text
            ' through Val.
            If numberOfUsers = 0 Then numberOfUsers = CInt(Val(GetLocation(44, locSTR, Chr(3))))
        End If
        ' The response byte is returned even if some fields could not be parsed, so a success code
        ' does not mean every output was filled.
        Return response
    End Function
#End Region

End Class
