' Builds request strings for a panel control protocol and parses the matching reply strings for
' system status, areas, inputs, outputs, users, area states, alarm types and PSU storage. Each
' PCIF_x request function joins a command character from PCIF_CMD with fixed-width number fields
' from Make2 or Make3, single characters from lorvitorChr, or plain text. Each response function
' reads the result code from the second character of the reply and compares it with
' PCIF_Response_Failed. On success it reads fixed-position numbers with Dec2 or Dec4 and splits
' any variable tail on CHR3 with GetLocation. Results return through ByRef parameters, and most
' parsers reset them first so a failed reply leaves known values.
Imports System.Data.SqlClient
Imports System.Runtime.InteropServices


Partial Public Class NOXclass



    ''' <summary>
    ''' Parses the extended system status reply. Only the text after the first 123 characters is
    ''' split on CHR3, and the fields read start at index 23 of that remainder. Index 44 is never
    ''' read. Any exception, including a reply shorter than 123 characters, is swallowed by the
    ''' outer Try, so outputs already assigned keep their values and later ones stay as the caller
    ''' passed them. The result byte is returned in every case.
    ''' </summary>
    Public Function PCIF_xGetSystemStatus_Response2(ByVal resultString As String, ByRef defaultDuress As String, ByRef randomCodeLength As Byte _
                                                    , ByRef logAlarmFromDate As Integer, ByRef logAlarmToDate As Integer, ByRef logUserFromDate As Integer, ByRef logUserToDate As Integer _
                                                    , ByRef logInternalFromDate As Integer, ByRef logInternalToDate As Integer, ByRef amountEntriesAlarmLog As Integer, ByRef amountEntriesUserLog As Integer _
                                                    , ByRef amountEntriesInternalLog As Integer, ByRef noUserlogInclArchive As Integer, ByRef hasSsh As Byte _
                                                    , ByRef hasIphone As Byte, ByRef connectedToSlave As Boolean, ByRef runningMainBackup As Byte, ByRef numberOfThSs As Int16 _
                                                    , ByRef PCcontrolPanelAreaSorting As String, ByRef currentCPUload As Byte, ByRef slaveRunningMode As Byte, ByRef serviceLevelConfirm As Boolean _
                                                    , ByRef configInformation As String, ByRef CPUcoreTemperature As Integer, ByRef CPUmoduleTemperature As Integer, ByRef termSendBufferCount As Integer _
                                                    , ByRef systemMacAddress2 As String, ByRef hasUserCheck As Boolean, ByRef TBSserverIP As String, ByRef hasPMX As Boolean _
                                                    , ByRef variables As String, ByRef areaTypes As String) As Byte
        ' Holds the reply tail that every field index below refers to.
        Dim areaSortingComplete As String = ""
        defaultDuress = ""
        ' The result code is always the second character of a reply.
        Dim resultByte As Byte = lorvitorAsc(Mid(resultString, 2, 1))
        If resultByte <> Asc(PCIF_Response_Failed) Then
            Try
                ' For example, a 200-character reply leaves a 77-character tail here.
                areaSortingComplete = Right(resultString, Len(resultString) - 123)
                defaultDuress = GetLocation(23, areaSortingComplete, CHR3)
                ' Numeric fields go through Val, so an empty or non-numeric field becomes 0
                ' instead of throwing.
                randomCodeLength = Val(GetLocation(24, areaSortingComplete, CHR3))
                logAlarmFromDate = Val(GetLocation(25, areaSortingComplete, CHR3))
                logAlarmToDate = Val(GetLocation(26, areaSortingComplete, CHR3))
                logUserFromDate = Val(GetLocation(27, areaSortingComplete, CHR3))
                logUserToDate = Val(GetLocation(28, areaSortingComplete, CHR3))
                logInternalFromDate = Val(GetLocation(29, areaSortingComplete, CHR3))
                logInternalToDate = Val(GetLocation(30, areaSortingComplete, CHR3))
                amountEntriesAlarmLog = Val(GetLocation(31, areaSortingComplete, CHR3))
                amountEntriesUserLog = Val(GetLocation(32, areaSortingComplete, CHR3))
                amountEntriesInternalLog = Val(GetLocation(33, areaSortingComplete, CHR3))
                noUserlogInclArchive = Val(GetLocation(34, areaSortingComplete, CHR3))
                hasSsh = Val(GetLocation(35, areaSortingComplete, CHR3))
                hasIphone = Val(GetLocation(36, areaSortingComplete, CHR3))
                ' Val returns a number, so any non-zero text makes these Boolean outputs True.
                connectedToSlave = Val(GetLocation(37, areaSortingComplete, CHR3))
                runningMainBackup = Val(GetLocation(38, areaSortingComplete, CHR3))
                numberOfThSs = Val(GetLocation(39, areaSortingComplete, CHR3))
                PCcontrolPanelAreaSorting = GetLocation(40, areaSortingComplete, CHR3)
                currentCPUload = Val(GetLocation(41, areaSortingComplete, CHR3))
                slaveRunningMode = Val(GetLocation(42, areaSortingComplete, CHR3))
                serviceLevelConfirm = Val(GetLocation(43, areaSortingComplete, CHR3))
                configInformation = GetLocation(45, areaSortingComplete, CHR3)
                CPUcoreTemperature = Val(GetLocation(46, areaSortingComplete, CHR3))
                CPUmoduleTemperature = Val(GetLocation(47, areaSortingComplete, CHR3))
                termSendBufferCount = Val(GetLocation(48, areaSortingComplete, CHR3))
                systemMacAddress2 = GetLocation(49, areaSortingComplete, CHR3)
                hasUserCheck = Val(GetLocation(50, areaSortingComplete, CHR3))
                TBSserverIP = GetLocation(51, areaSortingComplete, CHR3)
                hasPMX = Val(GetLocation(52, areaSortingComplete, CHR3))
                variables = GetLocation(53, areaSortingComplete, CHR3)
                ' areaTypes is base64 text and is decoded only when field 54 exists. A decoding
                ' failure is caught here so it cannot discard the fields already parsed. An empty
                ' field leaves areaTypes unchanged.
                Try
                    If GetLocation(54, areaSortingComplete, CHR3) <> "" Then
                        areaTypes = FAFLStatic.EvreFenEncoding.DecodeFromBase64(GetLocation(54, areaSortingComplete, CHR3))
                    Else
                        '' no areatypes
                    End If
                Catch ex3 As Exception
                End Try
            Catch ex As Exception
            End Try

        End If

        Return resultByte
    End Function

    ''' <summary>
    ''' Request: command character, two-character area ID, then the new state as one character.
    ''' </summary>
    Public Function PCIF_xTestArea(ByVal areaID As Short, ByVal newState As Byte) As String
        ' testing an area means -> re-activation of all inputs in an area and the status  is moved to 0 (not activated)
        Return lorvitorChr(PCIF_CMD.TEST_AREA) & Make2(areaID) & lorvitorChr(newState)
    End Function
    ''' <summary>
    ''' The fixed header ends at character 6: area ID at 3–4 and set-area response at 5–6.
    ''' Everything after it is the open-input text.
    ''' </summary>
    Public Function PCIF_xTestArea_Response(ByVal resultString As String, ByRef areaID As Short, ByRef setAreaResponse As Integer, ByRef openInputList As String, ByRef areaList As String) As Byte
        areaID = 0
        setAreaResponse = 0
        Dim resultByte As Byte = lorvitorAsc(Mid(resultString, 2, 1))
        If resultByte <> lorvitorAsc(PCIF_Response_Failed) Then
            areaID = Dec2(Mid(resultString, 3, 2))
            setAreaResponse = Dec2(Mid(resultString, 5, 2))
            openInputList = Right(resultString, Len(resultString) - 6)

            ' When the tail contains "%", the part before it is the input list and the part after
            ' it is the area list. For example, "12,13%4" gives openInputList "12,13" and areaList
            ' "4". Without "%", areaList is left as passed in.
            If InStr(openInputList, "%") > 0 Then
                areaList = Lorvitor.GetLocation(2, openInputList, "%")
                openInputList = Lorvitor.GetLocation(1, openInputList, "%")
            End If
        End If
        Return resultByte
    End Function


    ''' <summary>
    ''' The start and end area IDs are sent as two two-character fields, giving an area range.
    ''' </summary>
    Public Function PCIF_xResetDetector(ByVal startAreaID As Short, ByVal endAreaID As Short) As String
        Return lorvitorChr(PCIF_CMD.RESET_DETECTOR) & Make2(startAreaID) & Make2(endAreaID)
    End Function
    ''' <summary>
    ''' Only the two-character area ID at characters 3–4 is read, and only when the reply is not a
    ''' failure.
    ''' </summary>
    Public Function PCIF_xResetDetector_Response(ByVal resultString As String, ByRef areaID As Short) As Byte
        areaID = 0
        Dim resultByte As Byte = lorvitorAsc(Mid(resultString, 2, 1))
        If resultByte <> lorvitorAsc(PCIF_Response_Failed) Then
            areaID = Dec2(Mid(resultString, 3, 2))
        End If

        Return resultByte
    End Function

    ''' <summary>
    ''' Request layout: command, two-character input ID, "1" to disable or "0" to enable, "1" or "0"
    ''' for force, then the unit ID text appended as given. For example, disabled=True and
    ''' force=False produce "…" &amp; id &amp; "10" &amp; unit.
    ''' </summary>
    Public Function PCIF_xDisableInput(ByVal inputID As Short, ByVal disabled As Boolean, ByVal force As Boolean, ByVal disableAllInputsFromWhichUnitIDnumber As String) As String
        Dim forceByte As String
        If force Then
            forceByte = "1"
        Else
            forceByte = "0"
        End If
        ' The two branches differ only in the disable flag character.
        If Not disabled Then
            Return lorvitorChr(PCIF_CMD.DISABLE_INPUT) & Make2(inputID) & "0" & forceByte & disableAllInputsFromWhichUnitIDnumber
        Else
            Return lorvitorChr(PCIF_CMD.DISABLE_INPUT) & Make2(inputID) & "1" & forceByte & disableAllInputsFromWhichUnitIDnumber
        End If
    End Function
    ''' <summary>
    ''' No failure check is made here, so the input ID is decoded from characters 3–4 of every
    ''' reply.
    ''' </summary>
    Public Function PCIF_xDisableInput_Response(ByVal resultString As String, ByRef inputID As Short, ByRef detailedInfo As Byte) As Byte
        Dim resultByte As Byte = lorvitorAsc(Mid(resultString, 2, 1))
        inputID = Dec2(Mid(resultString, 3, 2))
        ' The detail byte at character 5 is read only when the reply is longer than 4 characters.
        ' Otherwise detailedInfo keeps the caller's value.
        If Len(resultString) > 4 Then
            detailedInfo = lorvitorAsc(Mid(resultString, 5, 1))
        End If
        Return resultByte
    End Function

    ''' <summary>
    ''' The unit number uses a two-character field and the new address uses a three-character field
    ''' from Make3.
    ''' </summary>
    Public Function PCIF_xChangeAddress(ByVal unitNo As Short, ByVal newAddress As Integer) As String
        Return lorvitorChr(PCIF_CMD.CHANGE_UNIT_ADDRESS) & Make2(unitNo) & Make3(newAddress)
    End Function
    ''' <summary>
    ''' Only the result code is returned.
    ''' </summary>
    Public Function PCIF_xChangeAddress_Response(ByVal resultString As String) As Byte
        Dim resultByte As Byte = lorvitorAsc(Mid(resultString, 2, 1))
        Return resultByte
    End Function

    Public Function PCIF_xSetServiceLevel(ByVal whichServiceLevel As Byte) As String
        Return lorvitorChr(PCIF_CMD.SET_SERVICE_LEVEL) & lorvitorChr(whichServiceLevel)
    End Function
    ''' <summary>
    ''' Character 3 is read as the new service level even when the result code signals failure.
    ''' </summary>
    Public Function PCIF_xSetServiceLevel_Response(ByVal resultString As String, ByRef newServiceLevel As Byte) As Byte
        newServiceLevel = 0
        Dim resultByte As Byte = lorvitorAsc(Mid(resultString, 2, 1))
        newServiceLevel = lorvitorAsc(Mid(resultString, 3, 1))
        Return resultByte
    End Function

    ''' <summary>
    ''' The request is the command character alone.
    ''' </summary>
    Public Function PCIF_xSetOutputTestsOff() As String

        Return lorvitorChr(PCIF_CMD.SET_OUTPUT_TEST_OFF)

    End Function
    Public Function PCIF_xSetOutputTestsOff_Response(ByVal resultString As String) As Byte

        Dim resultByte As Byte = lorvitorAsc(Mid(resultString, 2, 1))

        Return resultByte

    End Function

    ''' <summary>
    ''' After the output ID, the new state and the flag that keeps output testing running are each
    ''' sent as one character.
    ''' </summary>
    Public Function PCIF_xSetOutput(ByVal outputID As Short, ByVal newState As Byte, ByVal doNotTurnOffOutputTest As Byte) As String
        Return lorvitorChr(PCIF_CMD.SET_OUTPUT) & Make2(outputID) & lorvitorChr(newState) & lorvitorChr(doNotTurnOffOutputTest)
    End Function
    ''' <summary>
    ''' No failure check is made, so the output ID is decoded from characters 3–4 of every reply.
    ''' </summary>
    Public Function PCIF_xSetOutput_Response(ByVal resultString As String, ByRef outputID As Short) As Byte
        Dim resultByte As Byte = lorvitorAsc(Mid(resultString, 2, 1))
        outputID = Dec2(Mid(resultString, 3, 2))
        Return resultByte
    End Function

    ''' <summary>
    ''' The two fixed ID fields are sent as zero. The real user range follows as decimal text:
    ''' startUserID, CHR3, endUserID. This is text, so it is not limited by Make2 width.
    ''' </summary>
    Public Function PCIF_xGetUsers(ByVal startUserID As Integer, ByVal endUserID As Integer, ByVal getInfo As Byte) As String
        Return lorvitorChr(PCIF_CMD.GET_USER) & Make2(0) & Make2(0) & lorvitorChr(getInfo) & startUserID & CHR3 & endUserID
    End Function

    ''' <summary>
    ''' Decodes one user reply. The two-character value at 3–4 selects the layout. 31001 means every
    ''' field is CHR3-separated across the whole reply. 31000 means no user was found. Any other
    ''' value is a real user ID, and the getInfo character at position 5 then chooses between name
    ''' details (0), full code details (1) and the not-found form (9). Every output is cleared
    ''' first, so fields missing from the chosen layout come back empty or zero.
    ''' </summary>
    Public Function PCIF_xUsers(ByVal resultString As String, ByRef userID As Integer, ByRef getInfo As Byte, ByRef userCode As String, ByRef autoCode As String, ByRef userProfile As Short _
                                , ByRef language As Byte, ByRef validityStart As Integer, ByRef validityEnd As Integer, ByRef userName As String, ByRef userProfileName As String _
                                , ByRef useDuress As Byte, ByRef scrambledCode As Byte, ByRef plusAreasWithGroups As String, ByRef codeOnce As Byte, ByRef info As String _
                                , ByRef rawCode As String, ByRef userProfileAreaOps As String, ByRef userProfileAreaGroups As String, ByRef plusAreas As String, ByRef autoCodeRaw As String _
                                , ByRef loginName As String, ByRef password As String, ByRef configuration As Byte) As Byte
        userID = 0
        userCode = ""
        autoCode = ""
        userProfile = 0
        language = 0
        validityStart = 0
        validityEnd = 0
        userName = ""
        userProfileName = ""
        useDuress = 0
        getInfo = 0
        scrambledCode = 0
        plusAreasWithGroups = ""
        plusAreas = ""
        codeOnce = 0
        info = ""
        rawCode = ""
        userProfileAreaOps = ""
        userProfileAreaGroups = ""
        loginName = ""
        password = ""
        configuration = 0
        autoCodeRaw = ""

        Dim resultByte As Byte = lorvitorAsc(Mid(resultString, 2, 1))
        If resultByte <> Asc(PCIF_Response_Failed) Then
            userID = Dec2(Mid(resultString, 3, 2))
            Select Case userID
                ' In this form the user ID travels as text in field 2 rather than in the
                ' two-character header.
                Case 31001 'APAC version id
                    userID = myCInt(GetLocation(2, resultString, CHR3))
                    getInfo = myCByte(GetLocation(3, resultString, CHR3))
                    userCode = GetLocation(4, resultString, CHR3)
                    autoCode = GetLocation(5, resultString, CHR3)
                    userProfile = myCShort(GetLocation(6, resultString, CHR3))
                    language = myCByte(GetLocation(7, resultString, CHR3))
                    validityStart = myCInt(GetLocation(8, resultString, CHR3))
                    validityEnd = myCInt(GetLocation(9, resultString, CHR3))
                    useDuress = myCByte(GetLocation(10, resultString, CHR3))
                    scrambledCode = myCByte(GetLocation(11, resultString, CHR3))
                    userName = GetLocation(12, resultString, CHR3)
                    userProfileName = GetLocation(13, resultString, CHR3)
                    plusAreasWithGroups = GetLocation(14, resultString, CHR3)
                    codeOnce = myCByte(GetLocation(15, resultString, CHR3))
                    info = GetLocation(16, resultString, CHR3)
                    rawCode = GetLocation(17, resultString, CHR3)
                    userProfileAreaOps = GetLocation(18, resultString, CHR3)
                    userProfileAreaGroups = GetLocation(19, resultString, CHR3)
                    plusAreas = GetLocation(20, resultString, CHR3)
                    autoCodeRaw = GetLocation(21, resultString, CHR3)
                    loginName = GetLocation(22, resultString, CHR3)
                    password = GetLocation(23, resultString, CHR3)
                    configuration = Val(GetLocation(24, resultString, CHR3))
                    Return resultByte
                ' For the no-user marker, the text after character 5 is returned in userName.
                ' userID stays 31000, so callers can recognise this case.
                Case 31000 'no user found
                    getInfo = lorvitorAsc(Mid(resultString, 5, 1))
                    userName = Right(resultString, Len(resultString) - 5)
                    Return resultByte
            End Select

            ' The layouts below apply only when the header held an ordinary user ID.
            getInfo = lorvitorAsc(Mid(resultString, 5, 1))
            Select Case getInfo
                ' Profile is at characters 6–7, and from character 8 on comes a CHR3 list: name,
                ' profile name, plus-areas. Field 4 supplies the ID only when the header ID was 0.
                Case 0 'name details
                    userProfile = Dec2(Mid(resultString, 6, 2))
                    userName = Right(resultString, Len(resultString) - 7)
                    userProfileName = GetLocation(2, userName, CHR3)
                    plusAreasWithGroups = GetLocation(3, userName, CHR3)
                    If userID = 0 Then
                        userID = Val(GetLocation(4, userName, CHR3))
                    End If
                    ' userName holds the whole tail until every other field has been taken from
                    ' it, so it must be overwritten last.
                    userName = GetLocation(1, userName, CHR3)
                ' Fixed-width block: user code at 6–29 and auto code at 30–53, each 24 characters
                ' and trimmed. Profile is at 54–55, language at 56, validity start at 57–60 and
                ' end at 61–64, duress at 65 and scrambled flag at 66. The CHR3 list starts at
                ' character 67.
                Case 1 'user code details
                    userCode = Trim(Mid(resultString, 6, 24))
                    autoCode = Trim(Mid(resultString, 30, 24))
                    userProfile = Dec2(Mid(resultString, 54, 2))
                    language = lorvitorAsc(Mid(resultString, 56, 1))
                    validityStart = Dec4(Mid(resultString, 57, 4))
                    validityEnd = Dec4(Mid(resultString, 61, 4))
                    useDuress = lorvitorAsc(Mid(resultString, 65, 1))
                    scrambledCode = lorvitorAsc(Mid(resultString, 66, 1))
                    userName = Right(resultString, Len(resultString) - 66)
                    userProfileName = GetLocation(2, userName, CHR3)
                    plusAreasWithGroups = GetLocation(3, userName, CHR3)
                    codeOnce = myCByte(GetLocation(4, userName, CHR3))
                    info = GetLocation(5, userName, CHR3)
                    rawCode = GetLocation(6, userName, CHR3)
                    userProfileAreaOps = GetLocation(7, userName, CHR3)
                    userProfileAreaGroups = GetLocation(8, userName, CHR3)
                    plusAreas = GetLocation(9, userName, CHR3)
                    autoCodeRaw = GetLocation(10, userName, CHR3)
                    loginName = GetLocation(11, userName, CHR3)
                    password = GetLocation(12, userName, CHR3)
                    ' As in layout 0, the tail supplies the user ID only when the header carried
                    ' 0.
                    If userID = 0 Then
                        userID = Val(GetLocation(13, userName, CHR3))
                    End If
                    configuration = Val(GetLocation(14, userName, CHR3))
                    userName = GetLocation(1, userName, CHR3)
                ' Field 4 of the whole reply gives the user ID, and the name is deliberately left
                ' empty. Any getInfo value other than 0, 1 or 9 leaves only userID and getInfo
                ' set.
                Case 9 'user name + configuration / user does not exist
                    userID = Val(GetLocation(4, resultString, CHR3))
                    userName = ""
            End Select
        End If

        Return resultByte

    End Function

    ''' <summary>
    ''' The area range and an input-type selector character make up the request.
    ''' </summary>
    Public Function PCIF_xGetInputsFromArea(ByVal startAreaID As Short, ByVal endAreaID As Short, ByVal inputType As Byte) As String
        Return lorvitorChr(PCIF_CMD.GET_INPUT_IN_AREA) & Make2(startAreaID) & Make2(endAreaID) & lorvitorChr(inputType)

    End Function
    ''' <summary>
    ''' Area ID is at 3–4, input ID at 5–6 and state at 7. inputStateName is read from character 8
    ''' only when present, otherwise it keeps the caller's value because it is not reset.
    ''' </summary>
    Public Function PCIF_xInputsInArea(ByVal resultString As String, ByRef areaID As Short, ByRef inputID As Short, ByRef state As Byte _
                                       , ByRef inputStateName As String) As Byte
        inputID = 0
        areaID = 0
        state = 0
        Dim resultByte As Byte = lorvitorAsc(Mid(resultString, 2, 1))
        If resultByte <> Asc(PCIF_Response_Failed) Then
            areaID = Dec2(Mid(resultString, 3, 2))
            inputID = Dec2(Mid(resultString, 5, 2))
            state = lorvitorAsc(Mid(resultString, 7, 1))
            If Len(resultString) > 7 Then
                inputStateName = Mid(resultString, 8)
            End If
        End If
        Return resultByte
    End Function

    ''' <summary>
    ''' The request sends a range of input numbers as two two-character fields.
    ''' </summary>
    Public Function PCIF_xGetInputNames(ByVal startInput As Short, ByVal endInput As Short) As String
        Return lorvitorChr(PCIF_CMD.GET_INPUT_NAME) & Make2(startInput) & Make2(endInput)
    End Function
    ''' <summary>
    ''' Decodes one input-name reply. dno is not cleared at the start, so it keeps the caller's
    ''' value on failure or on the 31000/31001 path.
    ''' </summary>
    Public Function PCIF_xResultInputNames(ByVal resultString As String, ByRef inputID As Short, ByRef inputProfile As Short, ByRef dno As String, ByRef inArea As Short, ByRef name As String _
                                           , ByRef fullName As String, ByRef inputUnitType As String, ByRef inUnit As Short, ByRef inputProfileName As String) As Byte
        inputID = 0
        name = ""
        fullName = ""
        inputProfile = 0
        inArea = 0
        inputUnitType = ""
        inUnit = 0
        inputProfileName = ""

        Dim resultByte As Byte = lorvitorAsc(Mid(resultString, 2, 1))
        If resultByte <> Asc(PCIF_Response_Failed) Then
            inputID = Dec2(Mid(resultString, 3, 2))
            ' For these header values, everything after character 15 is returned unsplit in
            ' fullName, and the other outputs stay at their reset values.
            If inputID = 31000 Or inputID = 31001 Then 'APAC version id
                fullName = Right(resultString, Len(resultString) - 15)
            Else
                inputProfile = Dec2(Mid(resultString, 5, 2))
                ' A seven-character code from characters 7–13, trimmed.
                dno = Trim(Mid(resultString, 7, 7))
                ' A plain seven-character code without "B" prefix or dash is split 4+3. For
                ' example, "1234567" becomes "1234-567", while "B123456" or "12-3456" stay
                ' unchanged.
                If Left(dno, 1) <> "B" AndAlso InStr(dno, "-") = 0 AndAlso Len(dno) = 7 Then
                    dno = Left(dno, 4) & "-" & Right(dno, 3)
                End If
                inArea = Dec2(Mid(resultString, 14, 2))
                name = Right(resultString, Len(resultString) - 15)
                fullName = GetLocation(2, name, CHR3)
                inputUnitType = GetLocation(3, name, CHR3)
                ' The unit number is optional, and a failed conversion leaves inUnit at 0.
                Try
                    inUnit = myCShort(GetLocation(4, name, CHR3))
                Catch ex As Exception
                End Try
                inputProfileName = GetLocation(5, name, CHR3)
                ' A non-empty field 6 replaces the fixed-position code, including any dash
                ' formatting applied above.
                Try
                    Dim tmpDno As String = GetLocation(6, name, CHR3)
                    If Len(tmpDno) > 0 Then
                        dno = tmpDno
                    End If
                Catch ex As Exception
                End Try
                ' name holds the whole tail until this line, so it is reduced to field 1 only
                ' after the other fields are read.
                name = GetLocation(1, name, CHR3)
            End If
        End If

        Return resultByte
    End Function

    ''' <summary>
    ''' A range of areas is requested with two two-character IDs.
    ''' </summary>
    Public Function PCIF_xGetAreas(ByVal startArea As Short, ByVal endArea As Short) As String
        Return lorvitorChr(PCIF_CMD.GET_AREA) & Make2(startArea) & Make2(endArea)
    End Function
    ''' <summary>
    ''' Area ID is at 3–4 and state at 5. After character 5 comes a CHR3 list whose field 1 is the
    ''' short name. Fields 6–10 are optional numbers, each in its own Try so a missing or bad field
    ''' leaves only that output at 0.
    ''' </summary>
    Public Function PCIF_xAreas_Response(ByVal resultString As String, ByRef areaID As Short, ByRef areaState As Byte, ByRef areaName As String, ByRef fullAreaName As String, ByRef allowedAreaStates As String _
                                        , ByRef inputsInArea As String, ByRef slaveAreas As String, ByRef timeProfile As Short, ByRef detResetTime As Short, ByRef areaType As Short _
                                        , ByRef lastAreaStateChange As Integer, ByRef inAccessTime As Byte, ByRef sortingID As Integer) As Byte
        areaID = 0
        areaState = 0
        areaName = ""
        fullAreaName = ""
        allowedAreaStates = ""
        inputsInArea = ""
        slaveAreas = ""
        timeProfile = 0
        detResetTime = 0
        areaType = 0
        lastAreaStateChange = 0
        inAccessTime = 0
        sortingID = 0

        Dim resultByte As Byte = lorvitorAsc(Mid(resultString, 2, 1))
        If resultByte <> lorvitorAsc(PCIF_Response_Failed) Then
            areaID = Dec2(Mid(resultString, 3, 2))
            areaState = lorvitorAsc(Mid(resultString, 5, 1))
            areaName = Right(resultString, Len(resultString) - 5)
            fullAreaName = GetLocation(2, areaName, CHR3)
            allowedAreaStates = GetLocation(3, areaName, CHR3)
            inputsInArea = GetLocation(4, areaName, CHR3)
            slaveAreas = GetLocation(5, areaName, CHR3)
            Try
                timeProfile = myCShort(GetLocation(6, areaName, CHR3))
            Catch ex As Exception
            End Try
            Try
                detResetTime = myCShort(GetLocation(7, areaName, CHR3))
            Catch ex As Exception
            End Try
            Try
                areaType = myCShort(GetLocation(8, areaName, CHR3))
            Catch ex As Exception
            End Try
            Try
                lastAreaStateChange = myCInt(GetLocation(9, areaName, CHR3))
            Catch ex As Exception
            End Try
            Try
                inAccessTime = myCByte(GetLocation(10, areaName, CHR3))
            Catch ex As Exception
            End Try
            ' With no sorting field, areas sort by their own ID. For example, area 5 without field
            ' 11 gets sortingID 5.
            Dim sortingIDTemp As String = GetLocation(11, areaName, CHR3)
            If sortingIDTemp = "" Then
                sortingID = areaID
            Else
                sortingID = myCInt(sortingIDTemp)
            End If
            ' areaName must be trimmed to field 1 last, because the fields above are read from the
            ' full tail it holds.
            areaName = GetLocation(1, areaName, CHR3)
        End If

        Return resultByte
    End Function


    ''' <summary>
    ''' The state range is passed as Integer but sent through two-character Make2 fields.
    ''' </summary>
    Public Function PCIF_xGetAreaStateNames(ByVal startAreaState As Integer, ByVal endAreaState As Integer) As String
        Return lorvitorChr(PCIF_CMD.GET_AREA_STATE_NAME) & Make2(startAreaState) & Make2(endAreaState)

    End Function

    ''' <summary>
    ''' State ID is at 3–4. After character 4 come name, allowed-state list, colour and full name,
    ''' separated by CHR3.
    ''' </summary>
    Public Function PCIF_xAreaStateName_Response(ByVal resultString As String, ByRef areaStateID As Short, ByRef areaStateName As String, ByRef allowedAreaStatesList As String, ByRef areaStateColor As String, ByRef fullName As String) As Byte
        areaStateID = 0
        areaStateName = ""
        allowedAreaStatesList = ""
        areaStateColor = ""
        fullName = ""
        Dim resultByte As Byte = lorvitorAsc(Mid(resultString, 2, 1))
        If resultByte <> lorvitorAsc(PCIF_Response_Failed) Then
            areaStateID = Dec2(Mid(resultString, 3, 2))
            areaStateName = Right(resultString, Len(resultString) - 4)
            allowedAreaStatesList = GetLocation(2, areaStateName, CHR3)
            areaStateColor = GetLocation(3, areaStateName, CHR3)
            fullName = GetLocation(4, areaStateName, CHR3)
            areaStateName = GetLocation(1, areaStateName, CHR3)
        End If

        Return resultByte
    End Function

    ''' <summary>
    ''' A range of alarm types is requested with two two-character IDs.
    ''' </summary>
    Public Function PCIF_xGetAlarmTypeNames(ByVal startAlarmType As Integer, ByVal endAlarmType As Integer) As String
        Return lorvitorChr(PCIF_CMD.GET_ALARM_TYPE_NAME) & Make2(startAlarmType) & Make2(endAlarmType)
    End Function

    ''' <summary>
    ''' fullName is not reset. When the tail after character 4 has no CHR3, name is the whole tail
    ''' and fullName keeps the caller's value.
    ''' </summary>
    Public Function PCIF_xAlarmTypeNames_Response(ByVal resultString As String, ByRef alarmTypeID As Short, ByRef name As String, ByRef fullName As String) As Byte
        alarmTypeID = 0
        name = ""
        Dim resultByte As Byte = lorvitorAsc(Mid(resultString, 2, 1))
        If resultByte <> Asc(PCIF_Response_Failed) Then
            alarmTypeID = Dec2(Mid(resultString, 3, 2))
            name = Right(resultString, Len(resultString) - 4)
            If InStr(name, CHR3) > 0 Then
                fullName = GetLocation(2, name, CHR3)
                name = GetLocation(1, name, CHR3)
            End If
        End If

        Return resultByte
    End Function

    ''' <summary>
    ''' The short request carries only the command and the two-character area ID.
    ''' </summary>
    Public Function PCIF_xGetAllowedAreaStates(ByVal areaID As Integer) As String
        Return lorvitorChr(PCIF_CMD.GET_ALLOWED_AREA_STATE) & Make2(areaID)
    End Function

    ''' <summary>
    ''' The trailing Chr(1) selects the extended reply that PCIF_xAllowedAreaStatesFull parses.
    ''' </summary>
    Public Function PCIF_xGetAllowedAreaStatesFull(ByVal areaID As Integer) As String
        Return lorvitorChr(PCIF_CMD.GET_ALLOWED_AREA_STATE) & Make2(areaID) & Chr(1)
    End Function

    ''' <summary>
    ''' Area ID is at 3–4 and the detector-reset flag at 5. Everything after character 5 is returned
    ''' as the state list.
    ''' </summary>
    Public Function PCIF_xAllowedAreaStates(ByVal resultString As String, ByRef areaID As Short, ByRef areaStateList As String, ByRef hasDetectorReset As Byte) As Byte
        areaStateList = ""
        hasDetectorReset = 0
        areaID = 0
        Dim resultByte As Byte = lorvitorAsc(Mid(resultString, 2, 1))
        If resultByte <> Asc(PCIF_Response_Failed) Then
            areaID = Dec2(Mid(resultString, 3, 2))
            hasDetectorReset = lorvitorAsc(Mid(resultString, 5, 1))
            areaStateList = Right(resultString, Len(resultString) - 5)
        End If

        Return resultByte
    End Function
    ''' <summary>
    ''' The extended reply is shifted one character against the short form: area ID at 4–5 and flag
    ''' at 6, while character 3 is not read. The input totals, active and deactivated counts follow
    ''' at 7–8, 9–10 and 11–12, and the state list starts at character 13.
    ''' </summary>
    Public Function PCIF_xAllowedAreaStatesFull(ByVal resultString As String, ByRef areaID As Short, ByRef areaStateList As String, ByRef hasDetectorReset As Byte _
                                                , ByRef numberOfInputsInArea As Short, ByRef numberOfActiveInputsInArea As Short, ByRef numberOfDeactivatedInputsInArea As Short) As Byte
        areaStateList = ""
        hasDetectorReset = 0
        areaID = 0
        numberOfInputsInArea = 0
        numberOfActiveInputsInArea = 0
        numberOfDeactivatedInputsInArea = 0

        Dim resultByte As Byte = lorvitorAsc(Mid(resultString, 2, 1))
        If resultByte <> Asc(PCIF_Response_Failed) Then
            areaID = Dec2(Mid(resultString, 4, 2))
            hasDetectorReset = lorvitorAsc(Mid(resultString, 6, 1))
            numberOfInputsInArea = Dec2(Mid(resultString, 7, 2))
            numberOfActiveInputsInArea = Dec2(Mid(resultString, 9, 2))
            numberOfDeactivatedInputsInArea = Dec2(Mid(resultString, 11, 2))
            areaStateList = Right(resultString, Len(resultString) - 12)
        End If
        Return resultByte
    End Function

    ''' <summary>
    ''' The PSU unit number and database selector are encoded, and the device ID text is appended as
    ''' given.
    ''' </summary>
    Public Function PCIF_xGetPSUDatabase(ByVal PSUunitNo As Short, ByVal whichDB As Byte, ByVal pmxDeviceID As String) As String
        Return lorvitorChr(PCIF_CMD.GET_PSU_DATABASE) & Make2(PSUunitNo) & lorvitorChr(whichDB) & pmxDeviceID
    End Function

    ''' <summary>
    ''' The request is the command character alone.
    ''' </summary>
    Public Function PCIF_xSavePSU2File() As String
        Return lorvitorChr(PCIF_CMD.SAVE_PSU_TO_FILE)
    End Function
    ''' <summary>
    ''' Only the result code is returned, and a success reply yields no further data.
    ''' </summary>
    Public Function PCIF_xPCIF_SavePSU2File_done(ByVal resultString As String) As Byte
        Dim resultByte As Byte = lorvitorAsc(Mid(resultString, 2, 1))
        If resultByte <> Asc(PCIF_Response_Failed) Then
        End If
        Return resultByte
    End Function


End Class
