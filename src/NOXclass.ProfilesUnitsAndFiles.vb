' Builds the request strings for the LORVITOR PC interface (PCIF) and decodes the answers that
' come back, one builder and one parser per operation. Each builder starts with the command code
' from lorvitorChr. It then appends either fixed-position fields (Make2, lorvitorChr) or values
' written as decimal text and separated by Chr(3). Most parsers first reset their ByRef outputs
' and take the answer code from character 2. Only when that code is not PCIF_Response_Failed do
' they decode the rest, either by character position (lorvitorAsc, Dec2, Dec4) or by field number
' with GetLocation. The methods share no state, but each builder and its parser must agree on the
' field layout.
Option Strict Off
Option Explicit On

Partial Public Class NOXclass
    Implements INOXClass, IDisposable

#Region "LORVITOR Programming device - PC Interface functions"


#Region "Save logs to file"

    ''' <summary>
    ''' Builds the save-logs request from the command code, saveAll, a Chr(3) separator and the
    ''' second flag. Each Byte joined with &amp; becomes its decimal digits, so a value of 1 is sent
    ''' as the text "1", not as a control character.
    ''' </summary>
    Public Function PCIF_xSaveLogs2File(ByVal saveAll As Byte, ByVal endCMUandRedudantSwitchToBackup As Byte) As String
        PCIF_xSaveLogs2File = lorvitorChr(PCIF_CMD.SAVE_LOG_TO_FILE) & saveAll & Chr(3) & endCMUandRedudantSwitchToBackup
    End Function

    Public Function PCIF_xPCIF_SaveLogs2File_done(ByVal resultString As String, ByRef endCMUpos As Integer) As Byte
        'return answer
        '-> resultString	with the answer string
        'return:
        '	endCMUpos			The read position after unit
        endCMUpos = 0
        ' The answer code becomes the return value. If it equals PCIF_Response_Failed, endCMUpos
        ' stays 0.
        PCIF_xPCIF_SaveLogs2File_done = lorvitorAsc(Mid(resultString, 2, 1))
        If PCIF_xPCIF_SaveLogs2File_done <> Asc(PCIF_Response_Failed) Then
            ' Drops the header character and the answer code, then reads the position from the
            ' first Chr(3)-separated field. For example, "x" & code & "125" & Chr(3) & "..." gives
            ' 125.
            Dim dt$ = Right(resultString, Len(resultString) - 2)
            endCMUpos = myCInt(GetLocation(1, dt, Chr(3)))
        End If
    End Function

#End Region

#Region "Reinit CPA"
    Public Function PCIF_xReInitCPA(ByVal whichUnit As Short, ByVal doResetErrorCounters As Short) As String
        ' There are no separators here: both values are Make2 fields, and only their order
        ' (whichUnit first) tells them apart.
        PCIF_xReInitCPA = lorvitorChr(PCIF_CMD.RE_INIT_CPA) & Make2(whichUnit) & Make2(doResetErrorCounters)
    End Function
#End Region

#Region "Get SVH version -> ServiceLevel"
    Public Function PCIF_xGetServiceLevel() As String
        PCIF_xGetServiceLevel = lorvitorChr(PCIF_CMD.GET_SERVICE_LEVEL)
    End Function

    Public Function PCIF_xServiceLevel(ByVal resultString As String, ByRef serviceLevel As Byte) As Byte
        'return answer
        '-> resultString	with the answer string
        'return:
        '	serviceLevel			Current serviceLevel
        serviceLevel = 0
        PCIF_xServiceLevel = lorvitorAsc(Mid(resultString, 2, 1))
        If PCIF_xServiceLevel <> Asc(PCIF_Response_Failed) Then
            ' The level is the single raw character at position 3 read through lorvitorAsc, so it
            ' fits the Byte range 0 to 255.
            serviceLevel = lorvitorAsc(Mid(resultString, 3, 1))
        End If
    End Function

#End Region

#Region "Change and get output names"
    ''' <summary>
    ''' Asks for a range of output names. Each answer carries its own output number and is decoded
    ''' by PCIF_xResultOutputNames.
    ''' </summary>
    Public Function PCIF_xGetOutputNames(ByVal startOutput As Short, ByVal endOutput As Short) As String
        PCIF_xGetOutputNames = lorvitorChr(PCIF_CMD.GET_OUTPUT_NAME) & Make2(startOutput) & Make2(endOutput)
    End Function

    Public Function PCIF_xResultOutputNames(ByVal resultString As String, ByRef outputNumber As Short, ByRef name As String, ByRef outputID As String) As Byte
        'return answer
        '-> resultString	with the answer string
        'return:
        '	outputNumber		Current output number
        '	name				Current name
        '	outputID			Current output ID
        outputNumber = 0
        name = ""
        outputID = ""
        PCIF_xResultOutputNames = lorvitorAsc(Mid(resultString, 2, 1))
        If PCIF_xResultOutputNames <> Asc(PCIF_Response_Failed) Then
            ' Characters 3 and 4 hold the output number. Everything from character 5 on is the
            ' name, which may be followed by Chr(3) and an output ID.
            outputNumber = Dec2(Mid(resultString, 3, 2))
            name = Right(resultString, Len(resultString) - 4)
            If InStr(name, Chr(3)) > 0 Then
                ' The ID has to be read before name is cut down on the next line, because both
                ' come from the same combined text. For example, "Door" & Chr(3) & "A7" gives
                ' outputID "A7" and name "Door". Without a separator, outputID stays empty.
                outputID = GetLocation(2, name, Chr(3))
                name = GetLocation(1, name, Chr(3))
            End If
        End If
    End Function

    ''' <summary>
    ''' Layout: command code, whichName as one character, whichID as a Make2 field, language as one
    ''' character, then newText, inputIDnumbersToChange and fullName joined by Chr(3). Any Chr(3)
    ''' inside those texts would shift the later fields.
    ''' </summary>
    Public Function PCIF_xChangeName(ByVal whichName As Byte, ByVal whichID As Short, _
                                        ByVal language As Byte, ByVal newText As String, ByVal inputIDnumbersToChange As String, ByVal fullName As String) As String
        PCIF_xChangeName = lorvitorChr(PCIF_CMD.CHANGE_NAME) & lorvitorChr(whichName) & Make2(whichID) & lorvitorChr(language) &
                                     newText & Chr(3) & inputIDnumbersToChange & Chr(3) & fullName
    End Function

    Public Function PCIF_xChangeName_Response(ByVal resultString As String, ByRef whichName As Byte, ByRef whichID As Short, _
                                    ByRef language As Byte, ByRef newText As String, ByRef fullText As String) As Byte
        'return answer
        '-> resultString	with the answer string
        'return:
        '   1=answer 1=whichName 2=whichID 1=language X=newText
        whichName = 0
        whichID = 0
        language = 0
        newText = ""
        ' fullText is not reset above, so on a failed answer it keeps whatever value the caller
        ' passed in.
        PCIF_xChangeName_Response = lorvitorAsc(Mid(resultString, 2, 1))
        If PCIF_xChangeName_Response <> Asc(PCIF_Response_Failed) Then
            whichName = lorvitorAsc(Mid(resultString, 3, 1))
            whichID = Dec2(Mid(resultString, 4, 2))
            language = lorvitorAsc(Mid(resultString, 6, 1))
            ' Skips six characters: header, answer code, whichName, the two whichID characters and
            ' language. The text therefore starts at character 7. fullText (field 2) must be taken
            ' before newText is reduced to field 1, because both read the same string.
            newText = Right(resultString, Len(resultString) - 5 - 1)
            fullText = GetLocation(2, newText, Chr(3))
            newText = GetLocation(1, newText, Chr(3))
        End If
    End Function
#End Region

#Region "change/insert/remove user profile"

    ''' <summary>
    ''' Every value goes out as Chr(3)-separated text, with numbers as decimal digits. The Chr(3)
    ''' right after the command code makes userProfileID field 2, which matches how
    ''' PCIF_xUserProfile numbers its fields. The read side also has fields 15 and 23, which are not
    ''' sent here, so the two field orders are not the same.
    ''' </summary>
    Function PCIF_xChangeUserProfile(ByVal userProfileID As Short, ByVal name As String, ByVal alwaysAccess As Byte, _
                                ByVal timeProfileID As Short, ByVal areaOps As String, ByVal ackAlarms As String, _
                                ByVal disableInpProfs As String, ByVal commands As String, ByVal userCreate As String, _
                                ByVal mmIlist As String, ByVal onlyService As String, ByVal disarmAreasInBlocking As String, _
                                ByVal areaGroups As String, ByVal ackAlarmAreas As String, _
                                ByVal allowedAddAreas As String, ByVal limitedAreasLORVITOR As String, _
                                ByVal limitedAreasPCbed As String, ByVal limitedAreasTpa As String, _
                                ByVal limitedAreasIos As String, ByVal limitedAreasSsh As String, _
                                ByVal limitedTimeprofsLORVITOR As String, _
                                ByVal limitedTimeprofsPCbed As String, ByVal limitedTimeprofsTpa As String, _
                                ByVal limitedTimeprofsIos As String, ByVal limitedTimeprofsSsh As String, _
                                ByVal limitedThsnox As String, _
                                ByVal limitedThspCbed As String, ByVal limitedThstpa As String, _
                                ByVal limitedThsios As String, ByVal limitedThsssh As String, _
                                ByVal limitedCrdnox As String, _
                                ByVal limitedCrdpCbed As String, ByVal limitedCrdtpa As String, _
                                ByVal limitedCrdios As String, ByVal limitedCrdssh As String, ByVal alsoBlocked As Byte, _
                                ByVal autoDisableUser As Boolean, ByVal autoDisableUserTimeDays As Integer) As String
        ' The auto-disable flag passes through CByteBool. PCIF_xUserProfile counts only the exact
        ' text "1" in that field as True.
        PCIF_xChangeUserProfile = lorvitorChr(PCIF_CMD.CHANGE_USER_PROFILE) & Chr(3) & userProfileID & Chr(3) & name & _
               Chr(3) & alwaysAccess & Chr(3) & timeProfileID & Chr(3) & areaOps & Chr(3) & ackAlarms & Chr(3) & _
               disableInpProfs & Chr(3) & commands & Chr(3) & userCreate & Chr(3) & mmIlist & Chr(3) & onlyService & Chr(3) & _
               disarmAreasInBlocking & Chr(3) & areaGroups & Chr(3) & ackAlarmAreas & Chr(3) & allowedAddAreas & Chr(3) & _
               limitedAreasLORVITOR & Chr(3) & limitedAreasPCbed & Chr(3) & limitedAreasTpa & Chr(3) & limitedAreasIos & Chr(3) & limitedAreasSsh & Chr(3) & _
               limitedTimeprofsLORVITOR & Chr(3) & limitedTimeprofsPCbed & Chr(3) & limitedTimeprofsTpa & Chr(3) & limitedTimeprofsIos & Chr(3) & limitedTimeprofsSsh & Chr(3) & _
               limitedThsnox & Chr(3) & limitedThspCbed & Chr(3) & limitedThstpa & Chr(3) & limitedThsios & Chr(3) & limitedThsssh & Chr(3) & _
               limitedCrdnox & Chr(3) & limitedCrdpCbed & Chr(3) & limitedCrdtpa & Chr(3) & limitedCrdios & Chr(3) & limitedCrdssh & Chr(3) & _
               alsoBlocked & Chr(3) & CByteBool(autoDisableUser) & Chr(3) & autoDisableUserTimeDays
    End Function

    Public Function PCIF_xChangeUserProfile_Response(ByVal resultString As String, ByRef userProfileID As Short, ByRef details As Integer) As Byte
        'return answer
        '-> resultString	with the answer string
        'return:
        '1 = answer
        '2 = userProfileID
        '2 = detail

        userProfileID = 0
        details = 0
        ' Unlike most parsers in this class, this one decodes the ID and detail fields without
        ' checking the answer code. Characters 3 to 6 are read even on a failed answer.
        PCIF_xChangeUserProfile_Response = lorvitorAsc(Mid(resultString, 2, 1))
        userProfileID = Dec2(Mid(resultString, 3, 2))
        details = Dec2(Mid(resultString, 5, 2))
    End Function


    ''' <summary>
    ''' Deletes a profile by ID alone. PCIF_xDeleteUserProfile_Response reads the removed ID back
    ''' from characters 3 and 4 of the answer.
    ''' </summary>
    Public Function PCIF_mxDeleteUserProfile(ByVal userProfileID As Short) As String
        'return answer
        '-> userProfileID	        the userProfile to delete
        'return:
        'PCIF_mxDeleteUserProfile = cmd
        PCIF_mxDeleteUserProfile = lorvitorChr(PCIF_CMD.DELETE_USER_PROFILE) & Make2(userProfileID)
    End Function

    Public Function PCIF_xDeleteUserProfile_Response(ByVal resultString As String, ByRef userProfileID As Short) As Byte
        'return answer
        '-> resultString	with the answer string
        'return:
        '   1=answer 2=userProfileRemoved

        userProfileID = 0
        PCIF_xDeleteUserProfile_Response = lorvitorAsc(Mid(resultString, 2, 1))
        If PCIF_xDeleteUserProfile_Response <> lorvitorAsc(PCIF_Response_Failed) Then
            userProfileID = Dec2(Mid(resultString, 3, 2))
        End If
    End Function

    Public Function PCIF_xGetUserProfiles(ByVal startUserProfile As Short, ByVal endUserProfile As Short) As String
        'return answer
        'startUserProfile        First userProfile to list
        'endUserProfile          Last userProfile to list
        'return:
        '   1=cmd 2=startUserProfile 2=endUserProfile

        PCIF_xGetUserProfiles = lorvitorChr(PCIF_CMD.GET_USER_PROFILE) & Make2(startUserProfile) & Make2(endUserProfile)
    End Function


    ''' <summary>
    ''' Decodes the full profile answer by field number with GetLocation. Field 1 is the header and
    ''' answer code in front of the first Chr(3), and fields 2 to 41 follow in parameter order. Only
    ''' the outputs up to userPlusAreas are reset below. The later ones, from
    ''' limitedTimeprofLORVITOR through autoDisableUserTimeDays, keep the caller's values when the
    ''' answer fails.
    ''' </summary>
    Public Function PCIF_xUserProfile(ByVal resultString As String, ByRef userProfileID As Short, ByRef name As String, _
                                        ByRef alwaysAccess As Byte, ByRef timeProfileID As Short, ByRef areaOps As String, _
                                        ByRef ackAlarms As String, ByRef disableInpProfile As String, _
                                        ByRef commands As String, ByRef userCreate As String, _
                                        ByRef mmIlist As String, ByRef onlyService As String, _
                                        ByRef disarmAreasInBlocking As String, ByRef areaGroups As String, _
                                        ByRef userPlusAreasWithGroups As String, ByRef ackAlarmAreas As String, _
                                        ByRef allowedAddAreas As String, ByRef limitedAreasLORVITOR As String, _
                                        ByRef limitedAreasPCbed As String, ByRef limitedAreasTpa As String, _
                                        ByRef limitedAreasIos As String, ByRef limitedAreasSsh As String, _
                                        ByRef userPlusAreas As String, _
                                        ByRef limitedTimeprofLORVITOR As String, ByRef limitedTimeprofPCbed As String, _
                                        ByRef limitedTimeprofTpa As String, ByRef limitedTimeprofIos As String, _
                                        ByRef limitedTimeprofSsh As String, _
                                        ByRef limitedThsnox As String, ByRef limitedThspCbed As String, _
                                        ByRef limitedThstpa As String, ByRef limitedThsios As String, _
                                        ByRef limitedThsssh As String, _
                                        ByRef limitedCrdnox As String, ByRef limitedCrdpCbed As String, _
                                        ByRef limitedCrdtpa As String, ByRef limitedCrdios As String, _
                                        ByRef limitedCrdssh As String, ByRef alsoBlocked As Byte, _
                                        ByRef autoDisableUser As Boolean, ByRef autoDisableUserTimeDays As Integer) As Byte

        'return answer
        '-> resultString	with the answer string
        'return:
        '	userProfileID		Current userProfileID
        '	name				Current name
        '	alwaysAccess		Current behavior
        '	timeProfileID		Current access time
        '	areaOps				Current Area operations
        userProfileID = 0
        name = ""
        alwaysAccess = 0
        timeProfileID = 0
        areaOps = ""
        ackAlarms = ""
        disableInpProfile = ""
        commands = ""
        userCreate = ""
        mmIlist = ""
        onlyService = ""
        disarmAreasInBlocking = ""
        areaGroups = ""
        userPlusAreasWithGroups = ""
        ackAlarmAreas = ""
        allowedAddAreas = ""
        limitedAreasLORVITOR = ""
        limitedAreasPCbed = ""
        limitedAreasTpa = ""
        limitedAreasIos = ""
        limitedAreasSsh = ""
        userPlusAreas = ""

        PCIF_xUserProfile = lorvitorAsc(Mid(resultString, 2, 1))
        If PCIF_xUserProfile <> lorvitorAsc(PCIF_Response_Failed) Then
            ' Val reads leading digits and gives 0 for an empty or non-numeric field. CShort and
            ' CByte then raise OverflowException if the number is out of range, for example 300
            ' for alwaysAccess.
            userProfileID = CShort(Val(GetLocation(2, resultString, Chr(3))))
            name = GetLocation(3, resultString, Chr(3))
            alwaysAccess = CByte(Val(GetLocation(4, resultString, Chr(3))))
            timeProfileID = CShort(Val(GetLocation(5, resultString, Chr(3))))
            areaOps = GetLocation(6, resultString, Chr(3))
            ackAlarms = GetLocation(7, resultString, Chr(3))
            disableInpProfile = GetLocation(8, resultString, Chr(3))
            commands = GetLocation(9, resultString, Chr(3))
            userCreate = GetLocation(10, resultString, Chr(3))
            mmIlist = GetLocation(11, resultString, Chr(3))
            onlyService = GetLocation(12, resultString, Chr(3))
            disarmAreasInBlocking = GetLocation(13, resultString, Chr(3))
            areaGroups = GetLocation(14, resultString, Chr(3))
            userPlusAreasWithGroups = GetLocation(15, resultString, Chr(3))
            ackAlarmAreas = GetLocation(16, resultString, Chr(3))
            allowedAddAreas = GetLocation(17, resultString, Chr(3))
            limitedAreasLORVITOR = GetLocation(18, resultString, Chr(3))
            limitedAreasPCbed = GetLocation(19, resultString, Chr(3))
            limitedAreasTpa = GetLocation(20, resultString, Chr(3))
            limitedAreasIos = GetLocation(21, resultString, Chr(3))
            limitedAreasSsh = GetLocation(22, resultString, Chr(3))
            userPlusAreas = GetLocation(23, resultString, Chr(3))
            limitedTimeprofLORVITOR = GetLocation(24, resultString, Chr(3))
            limitedTimeprofPCbed = GetLocation(25, resultString, Chr(3))
            limitedTimeprofTpa = GetLocation(26, resultString, Chr(3))
            limitedTimeprofIos = GetLocation(27, resultString, Chr(3))
            limitedTimeprofSsh = GetLocation(28, resultString, Chr(3))
            limitedThsnox = GetLocation(29, resultString, Chr(3))
            limitedThspCbed = GetLocation(30, resultString, Chr(3))
            limitedThstpa = GetLocation(31, resultString, Chr(3))
            limitedThsios = GetLocation(32, resultString, Chr(3))
            limitedThsssh = GetLocation(33, resultString, Chr(3))
            limitedCrdnox = GetLocation(34, resultString, Chr(3))
            limitedCrdpCbed = GetLocation(35, resultString, Chr(3))
            limitedCrdtpa = GetLocation(36, resultString, Chr(3))
            limitedCrdios = GetLocation(37, resultString, Chr(3))
            limitedCrdssh = GetLocation(38, resultString, Chr(3))
            alsoBlocked = CByte(Val(GetLocation(39, resultString, Chr(3))))
            ' Only the exact text "1" turns auto-disable on. "0", "true" or an empty field all
            ' give False.
            If GetLocation(40, resultString, Chr(3)) = "1" Then
                autoDisableUser = True
            Else
                autoDisableUser = False
            End If
            ' Field 41 holds the number of days as decimal text. Val ignores anything after the
            ' digits, so "30d" gives 30.
            autoDisableUserTimeDays = CInt(Val(GetLocation(41, resultString, Chr(3))))
        End If
    End Function
#End Region

#Region "Get unit info for a specific unit address"

    ''' <summary>
    ''' The unit address is sent as raw text up to the first Chr(3), followed by the ID range as
    ''' decimal text. An address that contained Chr(3) would shift the range fields.
    ''' </summary>
    Public Function PCIF_xGetUnitInfo(ByVal unitAddress As String, ByVal fromUnitID As Integer, ByVal toUnitID As Integer) As String
        PCIF_xGetUnitInfo = lorvitorChr(PCIF_CMD.GET_UNIT_INFO) & unitAddress & Chr(3) & fromUnitID & Chr(3) & toUnitID
    End Function

    Public Function PCIF_xUnitInfoResponse(ByVal resultString As String, ByRef unitAddress As String, ByRef unitType As String, _
                                           ByRef unitPower As Byte, ByRef unitOnline As Byte, ByRef unitID As Short, ByRef unitName As String, _
                                           ByRef lastPower As String, ByRef errorRate As String, ByRef FUEalarmTime As Integer) As Byte
        'return answer
        '-> resultString	with the answer string
        'return:
        '   unitAddress         Serial number of unit
        '   unitType            Type which board
        '   unitPower           0=No power 1=Ok power
        '   unitOnline          0=No response 1=Unit online 2=EEP changed 3=HW changed 4=Area does not match 5=Internal com error 6=Unit visible on bus
        '   unitID              Address as P, C or K + nn
        '   unitName            Special name for easy recognition
        '	Last power answer
        '	Error rate
        unitAddress = ""
        unitType = ""
        unitPower = 0
        unitOnline = 0
        lastPower = ""
        errorRate = ""
        FUEalarmTime = 0

        ' Fixed layout: characters 3 to 14 are the address (12 characters, padding trimmed), 15 to
        ' 17 the type, 18 power, 19 the online state. Optional Chr(3)-separated fields start at
        ' character 20.
        PCIF_xUnitInfoResponse = lorvitorAsc(Mid(resultString, 2, 1))
        If PCIF_xUnitInfoResponse <> Asc(PCIF_Response_Failed) Then
            unitAddress = Trim(Mid(resultString, 3, 12))
            unitType = Mid(resultString, 15, 3)
            unitPower = lorvitorAsc(Mid(resultString, 18, 1))
            unitOnline = lorvitorAsc(Mid(resultString, 19, 1))
            ' unitID and unitName are not reset at the top of the method, so when t is empty they
            ' keep the values the caller passed in.
            Dim t$ = Right(resultString, Len(resultString) - 19)
            If t <> "" Then ' if no more after online, then it is an old PCIF sender.
                unitID = CShort(Val(GetLocation(1, t, Chr(3))))
                unitName = GetLocation(2, t, Chr(3))
                lastPower = GetLocation(3, t, Chr(3))
                errorRate = GetLocation(4, t, Chr(3))
                ' Val returns a Double. Under Option Strict Off it is converted to Integer by
                ' rounding to the nearest even number, so "12.5" gives 12 and "13.5" gives 14.
                FUEalarmTime = Val(GetLocation(5, t, Chr(3)))
            End If
        End If

    End Function

#End Region

#Region "List warnings"

    Public Function PCIF_xGetWarnings() As String
        'return:
        '   1=cmd

        PCIF_xGetWarnings = lorvitorChr(PCIF_CMD.GET_WARNING)
    End Function

    Public Function PCIF_xWarning(ByVal resultString As String, ByRef warningID As Short, _
        ByRef dateTime As Integer, ByRef warningType As Byte, ByRef id As Short, ByRef userName As String) As Byte
        'return answer
        '-> resultString	with the answer string
        'return:
        '   1 = Answer
        '   2 = Warning ID
        '   4 = Date and time
        '   1 = Warning type (0=max errors reached, 1=EEP saved, 2=EEP loaded, 3=Readx5, 4=System mode, 5=Cmd error, 6=new test user)
        '   2 = User id
        '   X = User name

        warningID = 0
        dateTime = 0
        warningType = 0
        id = 0
        userName = ""
        ' Layout: characters 3 and 4 are the warning ID, 5 to 8 a four-character time value read
        ' with Dec4, 9 the type, and 10 and 11 the user id. The user name runs from character 12
        ' to the end (Len minus 11 characters).
        PCIF_xWarning = lorvitorAsc(Mid(resultString, 2, 1))
        If PCIF_xWarning <> Asc(PCIF_Response_Failed) Then
            warningID = Dec2(Mid(resultString, 3, 2))
            dateTime = Dec4(Mid(resultString, 5, 4))
            warningType = lorvitorAsc(Mid(resultString, 9, 1))
            id = Dec2(Mid(resultString, 10, 2))
            userName = Right(resultString, Len(resultString) - 11)
        End If
    End Function
#End Region

#Region "Change input in area"

    Function PCIF_xChangeInputInArea(ByVal inputID As Short, ByVal areaID As Short, ByVal dnumber As String) As String
        'inputID        Input to change
        'areaID         Area to change
        'return:
        '   1=cmd 2=inputID 2=areaID
        PCIF_xChangeInputInArea = lorvitorChr(PCIF_CMD.CHANGE_INPUT_IN_AREA) & Make2(inputID) & Make2(areaID) & dnumber
    End Function

    Public Function PCIF_xChangeInputInAreaResponse(ByVal resultString As String, ByRef inputID As Short, ByRef areaID As Short) As Byte
        'return answer
        '-> resultString        answer message
        inputID = 0
        areaID = 0

        PCIF_xChangeInputInAreaResponse = lorvitorAsc(Mid(resultString, 2, 1))
        If PCIF_xChangeInputInAreaResponse <> Asc(PCIF_Response_Failed) Then
            ' Characters 3 to 6 echo the input and area that were changed. Both stay 0 when the
            ' answer fails.
            inputID = Dec2(Mid(resultString, 3, 2))
            areaID = Dec2(Mid(resultString, 5, 2))
        End If
    End Function

#End Region

    ''' <summary>
    ''' Asks for sensor values over a unit range. Each answer is decoded by PCIF_xSensorValues.
    ''' </summary>
    Public Function PCIF_xGetSensorValues(ByVal fromUnitID As Short, ByVal toUnitID As Short) As String
        PCIF_xGetSensorValues = lorvitorChr(PCIF_CMD.GET_THS_VALUE) & Make2(fromUnitID) & Make2(toUnitID)
    End Function

    Public Function PCIF_xSensorValues(ByVal resultString As String,
            ByRef unitID As Short, ByRef temperature As Short, ByRef humidity As Byte,
            ByRef an1TemperatureWarningUpperLevel As Integer, ByRef an1TemperatureWarningLowerLevel As Integer,
            ByRef an1TemperatureAlarmUpperLevel As Integer, ByRef an1TemperatureAlarmLowerLevel As Integer,
            ByRef humidityWarningUpperLevel As Short, ByRef humidityWarningLowerLevel As Short,
            ByRef humidityAlarmUpperLevel As Short, ByRef humidityAlarmLowerLevel As Short,
            ByRef unitName As String, ByRef unitIDnumber As Integer, ByRef an1Value As Byte, ByRef an1Realvalue As Single, ByRef an1Einheitenname As String, ByRef an1AnzeigeFormat As String) As Byte
        ' The layout depends on the number in characters 3 and 4: 10000 or more marks an AN1
        ' record, anything lower a temperature and humidity record. unitName, an1Value,
        ' an1Realvalue, an1Einheitenname and an1AnzeigeFormat are not reset here, so they keep the
        ' caller's values on failure or when their branch is not taken.
        unitID = 0
        temperature = 0
        humidity = 0
        an1TemperatureWarningUpperLevel = 0
        an1TemperatureWarningLowerLevel = 0
        an1TemperatureAlarmUpperLevel = 0
        an1TemperatureAlarmLowerLevel = 0
        humidityWarningUpperLevel = 0
        humidityWarningLowerLevel = 0
        humidityAlarmUpperLevel = 0
        humidityAlarmLowerLevel = 0
        unitIDnumber = 0

        PCIF_xSensorValues = lorvitorAsc(Mid(resultString, 2, 1))
        If PCIF_xSensorValues <> Asc(PCIF_Response_Failed) Then
            unitID = Dec2(Mid(resultString, 3, 2))
            ' Removing the offset leaves the plain unit number, so 10012 becomes 12.
            If unitID >= 10000 Then 'AN1 data
                unitID = unitID - 10000
                ' AN1 layout: character 5 is the value byte, then four Dec4 levels start at 6, 10,
                ' 14 and 18, and the name part starts at 22. temperature, humidity and the
                ' humidity levels stay 0 in this branch.
                an1Value = lorvitorAsc(Mid(resultString, 5, 1))
                'Temperature
                an1TemperatureWarningUpperLevel = Dec4(Mid(resultString, 6, 4))
                an1TemperatureWarningLowerLevel = Dec4(Mid(resultString, 10, 4))
                an1TemperatureAlarmUpperLevel = Dec4(Mid(resultString, 14, 4))
                an1TemperatureAlarmLowerLevel = Dec4(Mid(resultString, 18, 4))

                unitName = Right(resultString, Len(resultString) - 21)
                ' A leading tab marks an extended name part in which field 1 is empty. Fields 2 to
                ' 6 go to unitIDnumber, unitName, an1Einheitenname, an1Realvalue and
                ' an1AnzeigeFormat in the order 2, 4, 5, 6 and 3. unitName is overwritten last
                ' because the earlier lookups still read from it.
                If unitName.StartsWith(vbTab) Then
                    unitIDnumber = myCInt(GetLocation(2, unitName, vbTab))
                    an1Einheitenname = GetLocation(4, unitName, vbTab)
                    ' Val always treats '.' as the decimal point, whatever the PC's culture, so
                    ' "21.5" gives 21.5.
                    an1Realvalue = Val(GetLocation(5, unitName, vbTab))
                    an1AnzeigeFormat = GetLocation(6, unitName, vbTab)
                    unitName = GetLocation(3, unitName, vbTab)
                End If
            Else
                ' Non-AN1 layout: characters 5 and 6 are the temperature, 7 the humidity, 8 to 23
                ' four Dec4 temperature levels, and 24 to 31 four Dec2 humidity levels. The name
                ' part starts at character 32.
                temperature = Dec2(Mid(resultString, 5, 2))
                humidity = lorvitorAsc(Mid(resultString, 7, 1))
                'Temperature
                an1TemperatureWarningUpperLevel = Dec4(Mid(resultString, 8, 4))
                an1TemperatureWarningLowerLevel = Dec4(Mid(resultString, 12, 4))
                an1TemperatureAlarmUpperLevel = Dec4(Mid(resultString, 16, 4))
                an1TemperatureAlarmLowerLevel = Dec4(Mid(resultString, 20, 4))
                'Humidity
                humidityWarningUpperLevel = Dec2(Mid(resultString, 24, 2))
                humidityWarningLowerLevel = Dec2(Mid(resultString, 26, 2))
                humidityAlarmUpperLevel = Dec2(Mid(resultString, 28, 2))
                humidityAlarmLowerLevel = Dec2(Mid(resultString, 30, 2))

                unitName = Right(resultString, Len(resultString) - 31)
                ' In this form only the ID number and the name are taken from the tab-separated
                ' tail. Fields 4 to 6 are not read.
                If unitName.StartsWith(vbTab) Then
                    unitIDnumber = myCInt(GetLocation(2, unitName, vbTab))
                    unitName = GetLocation(3, unitName, vbTab)
                End If
            End If
        End If
    End Function

#Region "Get and Set file on local PC"
    Public Function PCIF_xGetFile(ByVal filename As String) As String
        PCIF_xGetFile = lorvitorChr(PCIF_CMD.GET_FILE) & filename
    End Function

    ''' <summary>
    ''' The answer is header, answer code, fileName, Chr(3) and then the file contents.
    ''' </summary>
    Public Function PCIF_xFile(ByVal resultString As String, ByRef fileName As String, ByRef file As String) As Byte
        Dim l&
        fileName = ""
        file = ""
        PCIF_xFile = lorvitorAsc(Mid(resultString, 2, 1))
        'Return result: byte $ fileName & ChrETX & file
        If PCIF_xFile <> Asc(PCIF_Response_Failed) Then
            fileName = Right(resultString, Len(resultString) - 2)
            ' The split happens at the first Chr(3) only, so the contents may contain Chr(3)
            ' themselves. For example, after the first two characters are dropped, "a.txt" &
            ' Chr(3) & "xyz" gives l = 6, file "xyz" and fileName "a.txt".
            l = InStr(fileName, Chr(3))
            ' file has to be taken before fileName is shortened, because both come from the same
            ' string. A successful answer must contain Chr(3): with l = 0 the Left call gets a
            ' length of -1 and raises ArgumentException.
            file = Right(fileName, Len(fileName) - l)
            fileName = Left(fileName, l - 1)
        End If
    End Function

#End Region

    Function PCIF_xGetTime() As String
        PCIF_xGetTime = lorvitorChr(PCIF_CMD.GET_TIME)
    End Function

    Public Function PCIF_xCurrentTime(ByVal resultString As String, ByRef currentTime As Integer) As Byte
        currentTime = 0
        PCIF_xCurrentTime = lorvitorAsc(Mid(resultString, 2, 1))
        If PCIF_xCurrentTime <> Asc(PCIF_Response_Failed) Then
            ' The time is the four characters 3 to 6 decoded with Dec4. It stays 0 when the answer
            ' fails.
            currentTime = Dec4(Mid(resultString, 3, 4))
        End If
    End Function

#Region "TPA input set"

    Public Function PCIF_xSetVirtualTPAinput(ByVal TPAunitNo As Short, ByVal virtualTPAinputNo As Short, ByVal impulseLen As Short) As String
        ' Three Make2 fields in a fixed order with no separators: unit, virtual input, impulse
        ' length.
        PCIF_xSetVirtualTPAinput = lorvitorChr(PCIF_CMD.SET_VIRTUAL_TPA_INPUT) & _
            Make2(TPAunitNo) & _
            Make2(virtualTPAinputNo) & _
            Make2(impulseLen)
    End Function

    Public Function PCIF_xSetVirtualTPAinput_response(ByVal resultString As String) As Byte
        ' Only the answer code is returned; the rest of the answer is not read.
        PCIF_xSetVirtualTPAinput_response = lorvitorAsc(Mid(resultString, 2, 1))
    End Function

#End Region

#Region "Change input profile names"
    Public Function PCIF_xGetInputProfileNames(ByVal startInputProfile As Integer, ByVal endInputProfile As Integer) As String
        Dim result$ = lorvitorChr(PCIF_CMD.GET_INPUT_PROFILE_NAME) & Make2(startInputProfile) & Make2(endInputProfile)
        PCIF_xGetInputProfileNames = result$
    End Function

    Public Function PCIF_xInputProfileNames_Response(ByVal resultString As String, ByRef inputProfileID As Short, ByRef name As String, ByRef inputStateNameClosed As String, ByRef inputStateNameOpen As String, ByRef inputStateNameOpen2 As String, ByRef inputStateNameSabClosed As String, ByRef inputStateNameSabOpen As String) As Byte
        'return answer
        ' -> resultString        answer message from LORVITOR (PCIF)
        inputProfileID = 0
        name = ""

        ' Only name is decoded when the answer has no Chr(3). The five state-name outputs are not
        ' reset, so they then keep the caller's values.
        PCIF_xInputProfileNames_Response = lorvitorAsc(Mid(resultString, 2, 1))
        If PCIF_xInputProfileNames_Response <> Asc(PCIF_Response_Failed) Then
            inputProfileID = Dec2(Mid(resultString, 3, 2))
            name = Right(resultString, Len(resultString) - 4)
            If InStr(name, Chr(3)) > 0 Then
                ' Indexes 0 to 5 are read. An answer with any Chr(3) must therefore carry at least
                ' six fields, or s(5) raises IndexOutOfRangeException. Any extra fields are
                ' ignored.
                Dim s$() = Split(name, Chr(3))
                name = s(0)
                inputStateNameClosed = s(1)
                inputStateNameOpen = s(2)
                inputStateNameOpen2 = s(3)
                inputStateNameSabClosed = s(4)
                inputStateNameSabOpen = s(5)
            End If
        End If
    End Function
#End Region

#Region "Simulate input state change"

    Public Function PCIF_xSimulateInputStateChange(ByVal inputID As Short, ByVal newState As Byte, ByVal simTemperature As Integer, ByVal simHumidity As Integer, ByVal simAn1Value As Integer) As String
        ' The prefix is binary (Make2 inputID directly followed by the lorvitorChr state
        ' character). The three simulated values follow as Chr(3)-separated decimal text.
        PCIF_xSimulateInputStateChange = lorvitorChr(PCIF_CMD.SIMULATE_INPUT_STATE_CHANGE) & Make2(inputID) & lorvitorChr(newState) & Chr(3) & simTemperature & Chr(3) & simHumidity & Chr(3) & simAn1Value
    End Function

    Public Function PCIF_xSimulateInputStateChange_Response(ByVal resultString As String, ByRef moreResult As Byte, ByRef inputID As Short) As Byte
        'return answer
        ' -> resultString        answer message from LORVITOR (PCIF)
        moreResult = 0

        ' Character 3 is an extra result byte and characters 4 and 5 are the input ID. inputID is
        ' not reset first, so on failure it keeps the caller's value.
        PCIF_xSimulateInputStateChange_Response = lorvitorAsc(Mid(resultString, 2, 1))
        If PCIF_xSimulateInputStateChange_Response <> Asc(PCIF_Response_Failed) Then
            moreResult = lorvitorAsc(Mid(resultString, 3, 1))
            inputID = Dec2(Mid(resultString, 4, 2))
        End If
    End Function

#End Region

#Region "Get CPA units"

    Public Function PCIF_xGetCRDunitList() As String
        PCIF_xGetCRDunitList = lorvitorChr(PCIF_CMD.GET_CRD_UNIT_LIST)
    End Function

    Public Function PCIF_xGetCRDunitList_Response(ByVal resultString As String, ByRef unitList As String) As Byte
        'return answer
        '-> resultString	with the answer string
        'return:
        '	unitList			List of units

        unitList = ""
        PCIF_xGetCRDunitList_Response = lorvitorAsc(Mid(resultString, 2, 1))
        If PCIF_xGetCRDunitList_Response <> Asc(PCIF_Response_Failed) Then
            ' Everything after the answer code is returned as one string and is not split here. An
            ' answer of exactly two characters gives an empty list.
            unitList = Right(resultString, Len(resultString) - 2)
        End If
    End Function

#End Region
#Region "Get special day list"

    Public Function PCIF_xGetSpecialDayList() As String
        PCIF_xGetSpecialDayList = lorvitorChr(PCIF_CMD.GET_SPECIAL_DAY_LIST)
    End Function

    Public Function PCIF_xGetSpecialDayList_Response(ByVal resultString As String, ByRef specialDayList As String) As Byte
        'return answer
        '-> resultString	with the answer string
        'return:
        '	specialDayList		List of special days

        specialDayList = ""
        PCIF_xGetSpecialDayList_Response = lorvitorAsc(Mid(resultString, 2, 1))
        If PCIF_xGetSpecialDayList_Response <> Asc(PCIF_Response_Failed) Then
            ' Same layout as the CRD unit list: all text after character 2, returned without
            ' parsing.
            specialDayList = Right(resultString, Len(resultString) - 2)
        End If
    End Function

#End Region

#Region "Get TimeProfile list"

    Public Function PCIF_xGetTimeprofileList() As String
        PCIF_xGetTimeprofileList = lorvitorChr(PCIF_CMD.GET_TIME_PROFILE_LIST)
    End Function

    Public Function PCIF_xGetTimeprofileList_Response(ByVal resultString As String, ByRef timeprofileList As String) As Byte
        'return answer
        '-> resultString	with the answer string
        'return:
        '	timeprofileList		List of time profiles

        timeprofileList = ""
        PCIF_xGetTimeprofileList_Response = lorvitorAsc(Mid(resultString, 2, 1))
        If PCIF_xGetTimeprofileList_Response <> Asc(PCIF_Response_Failed) Then
            ' Same layout again: the time profile list is the raw text after the answer code.
            timeprofileList = Right(resultString, Len(resultString) - 2)
        End If
    End Function

#End Region

#Region "Get Timeprofile details list"

    Public Function PCIF_xGetTimeprofileAccessTimeList(ByVal timeprofileID As Short) As String
        ' The profile ID is a single Make2 field after the command code.
        PCIF_xGetTimeprofileAccessTimeList = lorvitorChr(PCIF_CMD.GET_TIME_PROFILE_ACCESS_TIME_LIST) & Make2(timeprofileID)
    End Function

    Public Function PCIF_xGetTimeprofileAccessTimeList_Response(ByVal resultString As String, ByRef accessTimeList As String, ByRef specialDayList As String) As Byte
        'return answer
        '-> resultString	with the answer string
        'return:
        '	accessTimeList		List of access times
        '	specialDayList		List of special days

        Dim l%
        accessTimeList = ""
        specialDayList = ""
        PCIF_xGetTimeprofileAccessTimeList_Response = lorvitorAsc(Mid(resultString, 2, 1))
        If PCIF_xGetTimeprofileAccessTimeList_Response <> Asc(PCIF_Response_Failed) Then
            Dim t$ = Right(resultString, Len(resultString) - 2)
            ' The separator is built with lorvitorChr, like the command codes. If it is missing,
            ' both lists stay empty even though the answer code reported success.
            l = InStr(t, lorvitorChr(9))
            If l > 0 Then
                ' Only the first separator splits the text, so the special-day part may contain
                ' more of them. For example, t = "A" & separator & "B" gives l = 2, accessTimeList
                ' "A" and specialDayList "B".
                accessTimeList = Left(t, l - 1)
                specialDayList = Right(t, Len(t) - l)
            End If
        End If
    End Function

#End Region

#Region "Add access time to time profile"

    Public Function PCIF_xAddAccessTimeToTimeprofile(ByVal timeprofileID As Short, ByVal weekday As Byte, ByVal startTime As Short, ByVal endTime As Short) As String
        Dim add As Byte
        add = 0
        ' The command carries a flag byte between the profile ID and the weekday, and this builder
        ' always sends 0 there. The weekday follows as one character, then start and end time as
        ' Make2 fields in that order.
        PCIF_xAddAccessTimeToTimeprofile = lorvitorChr(PCIF_CMD.CHANGE_ACCESS_TIME_IN_TIME_PROFILE) & Make2(timeprofileID) & lorvitorChr(add) & lorvitorChr(weekday) & Make2(startTime) & Make2(endTime)
    End Function
#End Region

#End Region
End Class
