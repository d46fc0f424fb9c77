' Builds request strings and parses reply strings for commands covering time profiles, special
' days, structure and XML variables, counters, access-control rings, files, logs and several unit
' operations. Each builder starts with the command code passed through lorvitorChr. After it come
' either fixed numeric fields from Make2 or Make4, or text fields joined with Chr(3). Each
' matching parser takes the result byte from character 2 of the reply, and most reset their ByRef
' outputs and decode the rest only when that byte differs from PCIF_Response_Failed. Fixed fields
' are read by position with Dec2 or Dec4 and delimited ones are split with GetLocation, so each
' builder and its parser must agree on field order and widths.
Option Explicit On
Imports System.Security.Cryptography
Partial Public Class NOXclass

    ''' <summary>
    ''' Reports the result byte and, unless it equals PCIF_Response_Failed, decodes characters 3-4
    ''' with Dec2 into timeProfileID. Because the ID is reset to 0 first, a failed reply always
    ''' yields 0 instead of the caller's old value.
    ''' </summary>
    Public Function PCIF_xAddAccessTimeToTimeprofile_Response(ByVal resultString As String, ByRef timeProfileID As Short) As Byte
        Dim resultByte As Byte
        timeProfileID = 0
        resultByte = lorvitorAsc(Mid(resultString, 2, 1))
        If resultByte <> Asc(PCIF_Response_Failed) Then
            timeProfileID = Dec2(Mid(resultString, 3, 2))
        End If
        PCIF_xAddAccessTimeToTimeprofile_Response = resultByte
    End Function

    ''' <summary>
    ''' Field order is profile ID (Make2), slot index and weekday as one lorvitorChr character each,
    ''' then start and end times (Make2). The delete builder below reuses this exact layout, so a
    ''' change here must be made in both.
    ''' </summary>
    Public Function PCIF_xChangeAccessTimeInTimeprofile(ByVal timeprofileID As Short, ByVal whichAccessTime As Byte, ByVal weekday As Byte, ByVal startTime As Short, ByVal endTime As Short) As String
        Return lorvitorChr(PCIF_CMD.CHANGE_ACCESS_TIME_IN_TIME_PROFILE) & Make2(timeprofileID) & lorvitorChr(whichAccessTime) & lorvitorChr(weekday) & Make2(startTime) & Make2(endTime)
    End Function

    ''' <summary>
    ''' Decodes the same way as the add reply: result byte at character 2, and the profile ID from
    ''' characters 3-4 only on success.
    ''' </summary>
    Public Function PCIF_xChangeAccessTimeInTimeprofile_Response(ByVal resultString As String, ByRef timeProfileID As Short) As Byte
        Dim resultByte As Byte
        timeProfileID = 0
        resultByte = lorvitorAsc(Mid(resultString, 2, 1))
        If resultByte <> Asc(PCIF_Response_Failed) Then
            timeProfileID = Dec2(Mid(resultString, 3, 2))
        End If
        PCIF_xChangeAccessTimeInTimeprofile_Response = resultByte
    End Function

    Public Function PCIF_xDeleteAccessTimeFromTimeprofile(ByVal timeprofileID As Short, ByVal weekday As Byte, ByVal whichAccessTime As Byte) As String
        ' Deleting is sent as CHANGE_ACCESS_TIME_IN_TIME_PROFILE for the chosen slot with start
        ' and end both 0. The parameters arrive weekday first, but the wire order stays slot then
        ' weekday, matching PCIF_xChangeAccessTimeInTimeprofile.
        Return lorvitorChr(PCIF_CMD.CHANGE_ACCESS_TIME_IN_TIME_PROFILE) & Make2(timeprofileID) & lorvitorChr(whichAccessTime) & lorvitorChr(weekday) & Make2(0) & Make2(0)
    End Function

    ''' <summary>
    ''' Same two-character profile-ID decode as the other access-time replies. The ID stays 0 when
    ''' the result byte equals PCIF_Response_Failed.
    ''' </summary>
    Public Function PCIF_xDeleteAccessTimeFromTimeprofile_Response(ByVal resultString As String, ByRef timeProfileID As Short) As Byte
        Dim resultByte As Byte
        timeProfileID = 0
        resultByte = lorvitorAsc(Mid(resultString, 2, 1))
        If resultByte <> Asc(PCIF_Response_Failed) Then
            timeProfileID = Dec2(Mid(resultString, 3, 2))
        End If
        PCIF_xDeleteAccessTimeFromTimeprofile_Response = resultByte
    End Function

    Public Function PCIF_xDeleteSpecialday(ByVal specialdayID As Short) As String
        ' Removal goes through CHANGE_SPECIAL_DAY: the ID followed by four zero Make2 fields, with
        ' no tab-separated text part at the end.
        Return lorvitorChr(PCIF_CMD.CHANGE_SPECIAL_DAY) & Make2(specialdayID) & Make2(0) & Make2(0) & Make2(0) & Make2(0)
    End Function

    ''' <summary>
    ''' Returns the result byte and, on anything but PCIF_Response_Failed, the special-day ID from
    ''' characters 3-4.
    ''' </summary>
    Public Function PCIF_xDeleteSpecialday_Response(ByVal resultString As String, ByRef specialdayID As Short) As Byte
        Dim resultByte As Byte
        specialdayID = 0
        resultByte = lorvitorAsc(Mid(resultString, 2, 1))
        If resultByte <> Asc(PCIF_Response_Failed) Then
            specialdayID = Dec2(Mid(resultString, 3, 2))
        End If
        PCIF_xDeleteSpecialday_Response = resultByte
    End Function

    Public Function PCIF_xChangeSpecialday(ByVal specialdayID As Short, ByVal year As Short, ByVal dayStart As Short, ByVal dayEnd As Short, ByVal accessTimes As String, ByVal name As String) As String
        ' accessTimes is inserted raw and ends at the tab, and name takes everything after it.
        ' PCIF_xGetSpecialday_Response splits its reply at the first tab, so accessTimes must not
        ' contain one of its own.
        Return lorvitorChr(PCIF_CMD.CHANGE_SPECIAL_DAY) & Make2(specialdayID) & Make2(year) & Make2(dayStart) & Make2(dayEnd) & accessTimes & vbTab & name
    End Function

    ''' <summary>
    ''' Decodes the changed special day's ID from characters 3-4, leaving 0 on failure.
    ''' </summary>
    Public Function PCIF_xChangeSpecialday_Response(ByVal resultString As String, ByRef specialdayID As Short) As Byte
        Dim resultByte As Byte
        specialdayID = 0
        resultByte = lorvitorAsc(Mid(resultString, 2, 1))
        If resultByte <> Asc(PCIF_Response_Failed) Then
            specialdayID = Dec2(Mid(resultString, 3, 2))
        End If
        PCIF_xChangeSpecialday_Response = resultByte
    End Function

    Public Function PCIF_xAddSpecialday(ByVal year As Short, ByVal dayStart As Short, ByVal dayEnd As Short, ByVal accessTimes As String, ByVal name As String) As String
        ' Uses the same CHANGE_SPECIAL_DAY command as a change but with ID 0. The ID that comes
        ' back in PCIF_xAddSpecialday_Response is the one later change, delete or link calls need.
        Return lorvitorChr(PCIF_CMD.CHANGE_SPECIAL_DAY) & Make2(0) & Make2(year) & Make2(dayStart) & Make2(dayEnd) & accessTimes & vbTab & name
    End Function

    ''' <summary>
    ''' On success characters 3-4 carry the special-day ID. The caller should keep that ID for later
    ''' change, delete or link requests.
    ''' </summary>
    Public Function PCIF_xAddSpecialday_Response(ByVal resultString As String, ByRef specialdayID As Short) As Byte
        Dim resultByte As Byte
        specialdayID = 0
        resultByte = lorvitorAsc(Mid(resultString, 2, 1))
        If resultByte <> Asc(PCIF_Response_Failed) Then
            specialdayID = Dec2(Mid(resultString, 3, 2))
        End If
        PCIF_xAddSpecialday_Response = resultByte
    End Function

    Public Function PCIF_xAddSpecialdayToTimeprofile(ByVal specialDayID As Short, ByVal timeProfile As Short) As String
        ' Sends the special-day ID first and the profile ID second, both through Make2. The reply
        ' echoes them in the same order.
        Return lorvitorChr(PCIF_CMD.ADD_SPECIAL_DAY_TO_TIME_PROFILE) & Make2(specialDayID) & Make2(timeProfile)
    End Function

    ''' <summary>
    ''' Reads two fixed fields on success, the special-day ID at characters 3-4 and the profile ID
    ''' at 5-6. Both stay 0 on failure.
    ''' </summary>
    Public Function PCIF_xAddSpecialdayToTimeprofile_Response(ByVal resultString As String, ByRef specialdayID As Short, ByRef timeprofileID As Short) As Byte
        Dim resultByte As Byte
        specialdayID = 0
        timeprofileID = 0
        resultByte = lorvitorAsc(Mid(resultString, 2, 1))
        If resultByte <> Asc(PCIF_Response_Failed) Then
            specialdayID = Dec2(Mid(resultString, 3, 2))
            timeprofileID = Dec2(Mid(resultString, 5, 2))
        End If
        PCIF_xAddSpecialdayToTimeprofile_Response = resultByte
    End Function

    Public Function PCIF_xDeleteSpecialdayFromTimeprofile(ByVal specialDayID As Short, ByVal timeProfile As Short) As String
        ' Same two-field layout as the add-link request, with a different command code.
        Return lorvitorChr(PCIF_CMD.DELETE_SPECIAL_DAY_FROM_TIME_PROFILE) & Make2(specialDayID) & Make2(timeProfile)
    End Function

    ''' <summary>
    ''' Decodes identically to the add-link reply: special-day ID at 3-4 and profile ID at 5-6.
    ''' </summary>
    Public Function PCIF_xDeleteSpecialdayFromTimeprofile_Response(ByVal resultString As String, ByRef specialdayID As Short, ByRef timeprofileID As Short) As Byte
        Dim resultByte As Byte
        specialdayID = 0
        timeprofileID = 0
        resultByte = lorvitorAsc(Mid(resultString, 2, 1))
        If resultByte <> Asc(PCIF_Response_Failed) Then
            specialdayID = Dec2(Mid(resultString, 3, 2))
            timeprofileID = Dec2(Mid(resultString, 5, 2))
        End If
        PCIF_xDeleteSpecialdayFromTimeprofile_Response = resultByte
    End Function

    Public Function PCIF_xGetSpecialday(ByVal specialdayID As Short) As String
        Return lorvitorChr(PCIF_CMD.GET_SPECIAL_DAY) & Make2(specialdayID)
    End Function

    ''' <summary>
    ''' Characters 3-10 hold four Dec2 fields (ID, year, start, end), and the remainder is
    ''' accessTimes, a tab, then name. name is not reset here, so on failure or without a tab it
    ''' keeps whatever the caller passed in.
    ''' </summary>
    Public Function PCIF_xGetSpecialday_Response(ByVal resultString As String, ByRef specialdayID As Short, ByRef year As Short, ByRef dayStart As Short, ByRef dayEnd As Short, ByRef accessTimes As String, ByRef name As String) As Byte
        Dim resultByte As Byte
        specialdayID = 0
        year = 0
        dayStart = 0
        dayEnd = 0
        accessTimes = ""
        resultByte = lorvitorAsc(Mid(resultString, 2, 1))
        If resultByte <> Asc(PCIF_Response_Failed) Then
            specialdayID = Dec2(Mid(resultString, 3, 2))
            year = Dec2(Mid(resultString, 5, 2))
            dayStart = Dec2(Mid(resultString, 7, 2))
            dayEnd = Dec2(Mid(resultString, 9, 2))
            'Extract accessTimes and name
            Dim replyData As String
            ' Drops the first ten characters: the two leading ones plus the four two-character
            ' fields. For a 20-character reply this keeps characters 11-20 as replyData.
            replyData = Right(resultString, Len(resultString) - 10)
            Dim n As Integer
            ' Locates the first tab. If the tab is at n = 4 in a 10-character replyData,
            ' accessTimes takes characters 1-3 and name the last 6.
            n = InStr(replyData, lorvitorChr(9))
            ' Without a tab, accessTimes stays empty and name is left untouched.
            If n > 0 Then
                accessTimes = Left(replyData, n - 1)
                name = Right(replyData, Len(replyData) - n)
            End If
        End If
        PCIF_xGetSpecialday_Response = resultByte
    End Function

    Public Function PCIF_xGetStructVar(ByVal whichStructure As String, ByVal whichVar As String, ByVal number As Integer) As String
        ' number is appended as decimal text, so 12 becomes "12". Structure and variable names
        ' must not contain Chr(3), which separates the fields.
        Return lorvitorChr(PCIF_CMD.GET_STRUCT_VAR) & whichStructure & Chr(3) & whichVar & Chr(3) & number
    End Function

    ''' <summary>
    ''' In this reply the value is the third field and the number the fourth. The set reply below
    ''' swaps those two positions. Val turns non-numeric text into 0.
    ''' </summary>
    Public Function PCIF_xGetStructVar_Response(ByVal resultString As String, ByRef whichStructure As String, ByRef whichVar As String, ByRef number As Integer, ByRef varValue As String) As Byte
        Dim resultByte As Byte
        Dim replyData As String
        whichStructure = ""
        whichVar = ""
        varValue = ""
        number = 0
        resultByte = lorvitorAsc(Mid(resultString, 2, 1))
        If resultByte <> Asc(PCIF_Response_Failed) Then
            replyData = Right(resultString, Len(resultString) - 2)
            whichStructure = GetLocation(1, replyData, Chr(3))
            whichVar = GetLocation(2, replyData, Chr(3))
            varValue = GetLocation(3, replyData, Chr(3))
            ' Val returns a Double, which is narrowed to Integer on assignment.
            number = Val(GetLocation(4, replyData, Chr(3)))
        End If
        PCIF_xGetStructVar_Response = resultByte
    End Function

    Public Function PCIF_xSetStructVar(ByVal whichStructure As String, ByVal whichVar As String, ByVal number As Integer, ByVal newValue As String, ByVal saveToXML As Byte) As String
        ' saveToXML is concatenated as decimal text (1 becomes "1") after the number, the value
        ' and their Chr(3) separators.
        Return lorvitorChr(PCIF_CMD.SET_STRUCT_VAR) & whichStructure & Chr(3) & whichVar & Chr(3) & number & Chr(3) & newValue & Chr(3) & saveToXML
    End Function

    ''' <summary>
    ''' Fields are structure, variable, number, value, with the number third, unlike the get reply.
    ''' varValue is assigned only on success and is not cleared beforehand.
    ''' </summary>
    Public Function PCIF_xSetStructVar_Response(ByVal resultString As String, ByRef whichStructure As String, ByRef whichVar As String, ByRef number As Integer, ByRef varValue As String) As Byte
        Dim resultByte As Byte
        Dim replyData As String = ""
        whichStructure = ""
        whichVar = ""
        number = 0
        resultByte = lorvitorAsc(Mid(resultString, 2, 1))
        If resultByte <> Asc(PCIF_Response_Failed) Then
            replyData = Right(resultString, Len(resultString) - 2)
            whichStructure = GetLocation(1, replyData, Chr(3))
            whichVar = GetLocation(2, replyData, Chr(3))
            number = Val(GetLocation(3, replyData, Chr(3)))
            varValue = GetLocation(4, replyData, Chr(3))
        End If
        PCIF_xSetStructVar_Response = resultByte
    End Function

    ''' <summary>
    ''' Every field, including the first one right after the command code, is preceded by Chr(3).
    ''' timeProfileID is sent as decimal text here, whereas PCIF_mxDeleteTimeProfile sends it
    ''' through Make2.
    ''' </summary>
    Public Function PCIF_mxChangeTimeProfile(ByVal timeProfileID As Short, ByVal name As String, ByVal specialdaysList As String, ByVal accessTimesSunday As String, ByVal accessTimesMonday As String, ByVal accessTimesTuesday As String, ByVal accessTimesWednesday As String, ByVal accessTimesThursday As String, ByVal accessTimesFriday As String, ByVal accessTimesSaturday As String, ByVal changelistBegin As String, ByVal changelistEnd As String) As String
        Return lorvitorChr(PCIF_CMD.CHANGE_TIME_PROFILE) & Chr(3) & timeProfileID & Chr(3) & name & Chr(3) & specialdaysList & Chr(3) & accessTimesSunday & Chr(3) & accessTimesMonday & Chr(3) & accessTimesTuesday & Chr(3) & accessTimesWednesday & Chr(3) & accessTimesThursday & Chr(3) & accessTimesFriday & Chr(3) & accessTimesSaturday & Chr(3) & changelistBegin & Chr(3) & changelistEnd
    End Function

    ''' <summary>
    ''' Has no failure test: characters 3-4 and 5-6 are always decoded into timeProfileID and
    ''' details, whatever the result byte.
    ''' </summary>
    Public Function PCIF_xChange_TimeProfile_Response(ByVal resultString As String, ByRef timeProfileID As Short, ByRef details As Short) As Byte
        Dim resultByte As Byte
        resultByte = lorvitorAsc(Mid(resultString, 2, 1))
        timeProfileID = Dec2(Mid(resultString, 3, 2))
        details = Dec2(Mid(resultString, 5, 2))
        PCIF_xChange_TimeProfile_Response = resultByte
    End Function

    Public Function PCIF_mxDeleteTimeProfile(ByVal timeprofileID As Short) As String
        ' Sends the profile ID as a Make2 field directly after the command, with no separator.
        Return lorvitorChr(PCIF_CMD.DELETE_TIME_PROFILE) & Make2(timeprofileID)
    End Function

    ''' <summary>
    ''' Decodes the profile ID from characters 3-4 on success. The failure code is compared through
    ''' lorvitorAsc here, while most parsers in this class use Asc.
    ''' </summary>
    Public Function PCIF_xDeleteTimeProfile_Response(ByVal resultString As String, ByRef timeprofileID As Short) As Byte
        Dim resultByte As Byte
        timeprofileID = 0
        resultByte = lorvitorAsc(Mid(resultString, 2, 1))
        If resultByte <> lorvitorAsc(PCIF_Response_Failed) Then
            timeprofileID = Dec2(Mid(resultString, 3, 2))
        End If
        PCIF_xDeleteTimeProfile_Response = resultByte
    End Function

    Public Function PCIF_xGetCounters(ByVal fromCounterID As Short, ByVal toCounterID As Short) As String
        ' Requests counters from fromCounterID through toCounterID as two Make2 fields. Each
        ' counter's data is decoded by PCIF_xCounterStatus.
        Return lorvitorChr(PCIF_CMD.GET_COUNTER) & Make2(fromCounterID) & Make2(toCounterID)
    End Function

    ''' <summary>
    ''' Splits the text after the two leading characters into four Chr(3) fields: ID, name, current
    ''' value, user list. myCShort and myCInt convert the numeric ones. counterName is not reset
    ''' beforehand.
    ''' </summary>
    Public Function PCIF_xCounterStatus(ByVal resultString As String, ByRef counterID As Short, ByRef counterName As String, ByRef currentValue As Integer, ByRef loginUserList As String) As Byte
        Dim resultByte As Byte
        Dim replyData As String
        counterID = 0
        currentValue = 0
        loginUserList = ""
        resultByte = lorvitorAsc(Mid(resultString, 2, 1))
        If resultByte <> Asc(PCIF_Response_Failed) Then
            replyData = Right(resultString, Len(resultString) - 2)
            counterID = myCShort(GetLocation(1, replyData, Chr(3)))
            counterName = GetLocation(2, replyData, Chr(3))
            currentValue = myCInt(GetLocation(3, replyData, Chr(3)))
            loginUserList = GetLocation(4, replyData, Chr(3))
        End If
        PCIF_xCounterStatus = resultByte
    End Function

    Public Function PCIF_xSetCounter(ByVal counterID As Short, ByVal addUserToCounter As String, ByVal removeUserFromCounter As String) As String
        ' Starts with a Chr(3) after the command. The ID is decimal text, and the add and remove
        ' user lists are passed through unchanged.
        Return lorvitorChr(PCIF_CMD.SET_COUNTER) & Chr(3) & counterID & Chr(3) & addUserToCounter & Chr(3) & removeUserFromCounter
    End Function

    ''' <summary>
    ''' Only the result byte is returned. No field of the reply is decoded.
    ''' </summary>
    Public Function PCIF_xSetCounter_Response(ByVal resultString As String) As Byte
        Dim resultByte As Byte
        resultByte = lorvitorAsc(Mid(resultString, 2, 1))
        PCIF_xSetCounter_Response = resultByte
    End Function

    Public Function PCIF_xWriteFile(ByVal fileName As String, ByVal options As Byte, ByVal fileBytes As String) As String
        ' Pads the name to a fixed 80-character field, so "log.txt" (7 characters) gets 73 spaces.
        ' Names longer than 80 make Space raise an error. options follows as decimal text, then
        ' the raw file bytes.
        Return lorvitorChr(PCIF_CMD.WRITE_FILE) & fileName & Space(80 - Len(fileName)) & options & fileBytes
    End Function

    ''' <summary>
    ''' Splits the whole reply, not a trimmed copy. Field 1 therefore holds the two leading
    ''' characters and is skipped, and the name, options and byte count are fields 2-4.
    ''' </summary>
    Public Function PCIF_xWriteFile_Response(ByVal resultString As String, ByRef fileName As String, ByRef options As Byte, ByRef writtenBytes As Integer) As Byte
        Dim resultByte As Byte
        fileName = ""
        writtenBytes = 0
        options = 0
        resultByte = lorvitorAsc(Mid(resultString, 2, 1))
        If resultByte <> lorvitorAsc(PCIF_Response_Failed) Then
            fileName = GetLocation(2, resultString, Chr(3))
            options = myCByte(GetLocation(3, resultString, Chr(3)))
            writtenBytes = myCInt(GetLocation(4, resultString, Chr(3)))
        End If
        PCIF_xWriteFile_Response = resultByte
    End Function

    Public Function PCIF_xGetLogCount(ByVal whichLog As Byte, ByVal startDateTime As Integer, ByVal endDateTime As Integer, ByVal filterText As String) As String
        ' The time range is sent as two Make4 fields, then Chr(3) and the filter text. whichLog is
        ' a single lorvitorChr character.
        Return lorvitorChr(PCIF_CMD.GET_LOG_COUNT) & lorvitorChr(whichLog) & Make4(startDateTime) & Make4(endDateTime) & Chr(3) & filterText
    End Function

    ''' <summary>
    ''' On success, character 3 is the log selector and characters 4-7 are decoded by Dec4 into the
    ''' entry count.
    ''' </summary>
    Public Function PCIF_xGetLogCount_Response(ByVal resultString As String, ByRef whichLog As Byte, ByRef logEntryCount As Integer) As Byte
        Dim resultByte As Byte
        whichLog = 0
        logEntryCount = 0
        resultByte = lorvitorAsc(Mid(resultString, 2, 1))
        If resultByte <> lorvitorAsc(PCIF_Response_Failed) Then
            whichLog = lorvitorAsc(Mid(resultString, 3, 1))
            logEntryCount = Dec4(Mid(resultString, 4, 4))
        End If
        PCIF_xGetLogCount_Response = resultByte
    End Function

    Public Function PCIF_xAddToIRISqueue(ByVal unitNoIRIS As Short, ByVal messageSIA As String) As String
        ' The unit number is sent as decimal text, and the message after a second Chr(3).
        Return lorvitorChr(PCIF_CMD.ADD_TO_IRIS_QUEUE) & Chr(3) & unitNoIRIS & Chr(3) & messageSIA
    End Function

    ''' <summary>
    ''' Has no failure test: the unit number (characters 3-4) and the queue count (5-6) are always
    ''' decoded.
    ''' </summary>
    Public Function PCIF_xAddToIRISqueue_Response(ByVal resultString As String, ByRef iriSunitNo As Short, ByRef queueCount As Short) As Byte
        Dim resultByte As Byte
        resultByte = lorvitorAsc(Mid(resultString, 2, 1))
        iriSunitNo = Dec2(Mid(resultString, 3, 2))
        queueCount = Dec2(Mid(resultString, 5, 2))
        PCIF_xAddToIRISqueue_Response = resultByte
    End Function

    Public Function PCIF_xGetIfDeactivationAllowed(ByVal inputID As Short, ByVal testForDeactivation As Boolean) As String
        ' The flag is converted by BoolTo01 and sent after the input ID, with every field preceded
        ' by Chr(3).
        Return lorvitorChr(PCIF_CMD.GET_IF_DEACTIVATION_ALLOWED) & Chr(3) & inputID & Chr(3) & BoolTo01(testForDeactivation)
    End Function

    ''' <summary>
    ''' The input ID is read from characters 3-4 without checking the result byte. The two flags
    ''' come from Chr(3) fields after it.
    ''' </summary>
    Public Function PCIF_xDeactivationAllowed_Response(ByVal resultString As String, ByRef inputID As Short, ByRef testForDeactivation As Boolean, ByRef allowed As Boolean) As Byte
        Dim resultByte As Byte
        resultByte = lorvitorAsc(Mid(resultString, 2, 1))
        inputID = Dec2(Mid(resultString, 3, 2))
        Dim replyData As String
        ' Skips five characters: the two leading ones, the two ID characters and one more before
        ' the delimited flags.
        replyData = Right(resultString, Len(resultString) - 5)
        ' The field text is converted to Boolean implicitly when it is assigned.
        testForDeactivation = GetLocation(1, replyData, Chr(3))
        allowed = GetLocation(2, replyData, Chr(3))
        PCIF_xDeactivationAllowed_Response = resultByte
    End Function

    Public Function PCIF_xGetMD5(ByVal filename As String) As String
        ' The file name follows the command directly, with no separator or length field.
        Return lorvitorChr(PCIF_CMD.GET_MD5) & filename
    End Function

    ''' <summary>
    ''' The text after the two leading characters has the form name, Chr(3), checksum. The reply
    ''' must contain a Chr(3): with n = 0, Left receives -1 and raises an error.
    ''' </summary>
    Public Function PCIF_xMD5(ByVal resultString As String, ByRef fileName As String, ByRef md5 As String) As Byte
        Dim resultByte As Byte
        Dim n, LL As Long
        fileName = ""
        md5 = ""
        resultByte = lorvitorAsc(Mid(resultString, 2, 1))
        If resultByte <> Asc(PCIF_Response_Failed) Then
            ' For "a.txt" & Chr(3) & "abc", LL is 9 and n is 6. md5 takes the last 3 characters,
            ' then fileName is cut to its first 5.
            fileName = Right(resultString, Len(resultString) - 2)
            n = InStr(fileName, Chr(3))
            LL = Len(fileName)
            ' md5 must be taken before fileName is shortened on the next line, because both are
            ' cut from the same string.
            md5 = Right(fileName, LL - n)
            fileName = Left(fileName, n - 1)
        End If
        PCIF_xMD5 = resultByte
    End Function

    Public Function PCIF_xSearchUser(ByVal username As String, ByVal userCode As String, ByVal cardCode As String, ByVal info As String) As String
        ' Four Chr(3)-separated search fields follow the command directly. None of them may
        ' contain Chr(3).
        Return lorvitorChr(PCIF_CMD.SEARCH_USER) & username & Chr(3) & userCode & Chr(3) & cardCode & Chr(3) & info
    End Function

    ''' <summary>
    ''' Returns the first match as user ID (field 1) and name (field 2) from the text after the two
    ''' leading characters.
    ''' </summary>
    Public Function PCIF_xSearchUser_Reponse(ByVal resultString As String, ByRef userID As Integer, ByRef username As String) As Byte
        Dim resultByte As Byte
        Dim replyData As String
        userID = 0
        username = ""
        resultByte = lorvitorAsc(Mid(resultString, 2, 1))
        If resultByte <> Asc(PCIF_Response_Failed) Then
            replyData = Right(resultString, Len(resultString) - 2)
            userID = myCInt(GetLocation(1, replyData, Chr(3)))
            username = GetLocation(2, replyData, Chr(3))
        End If
        PCIF_xSearchUser_Reponse = resultByte
    End Function

    Public Function PCIF_xGetXMLfield(ByVal fileNameXML As String, ByVal recordNumber As Integer, ByVal fieldName As String) As String
        ' The record number is decimal text, placed between the file name and the field name.
        Return lorvitorChr(PCIF_CMD.GET_XML_FIELD) & fileNameXML & Chr(3) & recordNumber & Chr(3) & fieldName
    End Function

    ''' <summary>
    ''' The four fields echo file, record, field name and stored value, and all are cleared on
    ''' failure.
    ''' </summary>
    Public Function PCIF_xGetXMLfield_Response(ByVal resultString As String, ByRef xmLfileName As String, ByRef recordNumber As Integer, ByRef fieldName As String, ByRef recordValue As String) As Byte
        Dim resultByte As Byte
        Dim replyData As String
        xmLfileName = ""
        recordNumber = 0
        fieldName = ""
        recordValue = ""
        resultByte = lorvitorAsc(Mid(resultString, 2, 1))
        If resultByte <> lorvitorAsc(PCIF_Response_Failed) Then
            replyData = Right(resultString, Len(resultString) - 2)
            xmLfileName = GetLocation(1, replyData, Chr(3))
            recordNumber = myCInt(GetLocation(2, replyData, Chr(3)))
            fieldName = GetLocation(3, replyData, Chr(3))
            recordValue = GetLocation(4, replyData, Chr(3))
        End If
        PCIF_xGetXMLfield_Response = resultByte
    End Function

    Public Function PCIF_xSetXMLfield(ByVal fileNameXML As String, ByVal recordNumber As Integer, ByVal fieldName As String, ByVal newValue As String) As String
        ' Same layout as the get request, with the new value as a fourth Chr(3) field.
        Return lorvitorChr(PCIF_CMD.SET_XML_FIELD) & fileNameXML & Chr(3) & recordNumber & Chr(3) & fieldName & Chr(3) & newValue
    End Function

    ''' <summary>
    ''' Decodes the echoed file, record, field name and value in the same order as the get reply.
    ''' </summary>
    Public Function PCIF_xSetXMLfield_Response(ByVal resultString As String, ByRef xmLfileName As String, ByRef recordNumber As Integer, ByRef fieldName As String, ByRef newValue As String) As Byte
        Dim resultByte As Byte
        Dim replyData As String
        xmLfileName = ""
        recordNumber = 0
        fieldName = ""
        newValue = ""
        resultByte = lorvitorAsc(Mid(resultString, 2, 1))
        If resultByte <> lorvitorAsc(PCIF_Response_Failed) Then
            replyData = Right(resultString, Len(resultString) - 2)
            xmLfileName = GetLocation(1, replyData, Chr(3))
            recordNumber = myCInt(GetLocation(2, replyData, Chr(3)))
            fieldName = GetLocation(3, replyData, Chr(3))
            newValue = GetLocation(4, replyData, Chr(3))
        End If
        PCIF_xSetXMLfield_Response = resultByte
    End Function

    Public Function PCIF_xGetUserInfo(ByVal accessToArea As Short) As String
        ' The area ID is sent as a single Make2 field.
        Return lorvitorChr(PCIF_CMD.GET_USER_INFO) & Make2(accessToArea)
    End Function

    ''' <summary>
    ''' On success, characters 3-4 are the area ID and everything from character 5 onward is
    ''' returned undivided as userList.
    ''' </summary>
    Public Function PCIF_xGetUserInfo_Response(ByVal resultString As String, ByRef accessToArea As Short, ByRef userList As String) As Byte
        Dim resultByte As Byte
        userList = ""
        accessToArea = 0
        resultByte = lorvitorAsc(Mid(resultString, 2, 1))
        If resultByte <> Asc(PCIF_Response_Failed) Then
            accessToArea = Dec2(Mid(resultString, 3, 2))
            userList = Right(resultString, Len(resultString) - 4)
        End If
        PCIF_xGetUserInfo_Response = resultByte
    End Function

    Public Function PCIF_xGetAccessControlRing(ByVal fromRingID As Short, ByVal toRingID As Short) As String
        ' Asks for rings fromRingID through toRingID, as with counters. Each ring arrives in a
        ' reply parsed by PCIF_xAccessControlRing.
        Return lorvitorChr(PCIF_CMD.GET_ACCESS_CONTROL_RING) & Make2(fromRingID) & Make2(toRingID)
    End Function

    ''' <summary>
    ''' Four Chr(3) fields after the two leading characters: ring ID, name, user count and user
    ''' list, all reset on failure.
    ''' </summary>
    Public Function PCIF_xAccessControlRing(ByVal resultString As String, ByRef ringID As Short, ByRef ringName As String, ByRef numberUsersInRing As Integer, ByRef userList As String) As Byte
        Dim resultByte As Byte
        Dim replyData As String
        ringID = 0
        ringName = ""
        numberUsersInRing = 0
        userList = ""
        resultByte = lorvitorAsc(Mid(resultString, 2, 1))
        If resultByte <> Asc(PCIF_Response_Failed) Then
            replyData = Right(resultString, Len(resultString) - 2)
            ringID = myCShort(GetLocation(1, replyData, Chr(3)))
            ringName = GetLocation(2, replyData, Chr(3))
            numberUsersInRing = myCInt(GetLocation(3, replyData, Chr(3)))
            userList = GetLocation(4, replyData, Chr(3))
        End If
        PCIF_xAccessControlRing = resultByte
    End Function

    Public Function PCIF_xChangeAccessControlRing(ByVal ringID As Short, ByVal addUserToRing As String, ByVal removeUserFromRing As String) As String
        ' Same shape as PCIF_xSetCounter: a leading Chr(3), the ring ID as text, and the add and
        ' remove lists.
        Return lorvitorChr(PCIF_CMD.CHANGE_ACCESS_CONTROL_RING) & Chr(3) & ringID & Chr(3) & addUserToRing & Chr(3) & removeUserFromRing
    End Function

    ''' <summary>
    ''' Only the result byte is decoded. The rest of the reply is ignored.
    ''' </summary>
    Public Function PCIF_xChangeAccessControlRing_Response(ByVal resultString As String) As Byte
        Dim resultByte As Byte
        resultByte = lorvitorAsc(Mid(resultString, 2, 1))
        PCIF_xChangeAccessControlRing_Response = resultByte
    End Function

    ''' <summary>
    ''' Has no failure test: everything after the two leading characters is returned as the message.
    ''' </summary>
    Public Function PCIF_xTerminalMessage(ByVal resultString As String, ByRef message As String) As Byte
        Dim resultByte As Byte
        resultByte = lorvitorAsc(Mid(resultString, 2, 1))
        message = Right(resultString, Len(resultString) - 2)
        PCIF_xTerminalMessage = resultByte
    End Function

    Public Function PCIF_xGetTimeProfileUsage(ByVal timeProfile As Short) As String
        ' The profile number follows a Chr(3) as decimal text.
        Return lorvitorChr(PCIF_CMD.GET_TIME_PROFILE_USAGE) & Chr(3) & timeProfile
    End Function

    ''' <summary>
    ''' Splits the whole reply, so field 1 starts with the two leading characters. Removing them on
    ''' the next line leaves only the area list.
    ''' </summary>
    Public Function PCIF_xGetTimeProfileUsage_Response(ByVal resultString As String, ByRef areaList As String, ByRef userProfileList As String, ByRef userProfileAreas As String) As Byte
        Dim resultByte As Byte
        resultByte = lorvitorAsc(Mid(resultString, 2, 1))
        areaList = GetLocation(1, resultString, Chr(3))
        areaList = Right(areaList, Len(areaList) - 2)
        userProfileList = GetLocation(2, resultString, Chr(3))
        userProfileAreas = GetLocation(3, resultString, Chr(3))
        PCIF_xGetTimeProfileUsage_Response = resultByte
    End Function

    Public Function PCIF_xGetUserListWithAccessToArea(ByVal areaID As Short, ByVal timeStamp As Integer) As String
        Return lorvitorChr(PCIF_CMD.GET_USER_LIST_WITH_ACCESS_TO_AREA) & Chr(3) & areaID & Chr(3) & timeStamp
    End Function

    ''' <summary>
    ''' Reuses userNameList as scratch space. Fields 1 and 3 must be read before the final line
    ''' overwrites it with field 2, or the area ID and timestamp would be parsed from the wrong
    ''' text.
    ''' </summary>
    Public Function PCIF_xGetUserListWithAccessToArea_Response(ByVal resultString As String, ByRef areaID As Short, ByRef userNameList As String, ByRef timeStamp As Integer) As Byte
        Dim resultByte As Byte
        resultByte = lorvitorAsc(Mid(resultString, 2, 1))
        userNameList = Right(resultString, Len(resultString) - 2)
        areaID = Val(GetLocation(1, userNameList, Chr(3)))
        timeStamp = Val(GetLocation(3, userNameList, Chr(3)))
        userNameList = GetLocation(2, userNameList, Chr(3))
        PCIF_xGetUserListWithAccessToArea_Response = resultByte
    End Function

    Public Function PCIF_xGetAreasUserHasAccessTo(ByVal username As String) As String
        Return lorvitorChr(PCIF_CMD.GET_AREA_USER_HAS_ACCESS_TO) & Chr(3) & username
    End Function

    ''' <summary>
    ''' As above, username first holds the whole trimmed reply. areaList (field 2) has to be
    ''' extracted before username is cut down to field 1.
    ''' </summary>
    Public Function PCIF_xGetAreasUserHasAccessTo_Response(ByVal resultString As String, ByRef username As String, ByRef areaList As String) As Byte
        Dim resultByte As Byte
        resultByte = lorvitorAsc(Mid(resultString, 2, 1))
        username = Right(resultString, Len(resultString) - 2)
        areaList = GetLocation(2, username, Chr(3))
        username = GetLocation(1, username, Chr(3))
        PCIF_xGetAreasUserHasAccessTo_Response = resultByte
    End Function

    Public Function PCIF_xCheckIfAreaGroupInUse(ByVal areaGroupNumber As Integer) As String
        Return lorvitorChr(PCIF_CMD.CHECK_IF_AREA_GROUP_IN_USE) & Chr(3) & areaGroupNumber
    End Function

    ''' <summary>
    ''' The area-group number comes from field 1 through Val. Field 2 is converted to Boolean
    ''' implicitly. Neither depends on the result byte.
    ''' </summary>
    Public Function PCIF_xCheckIfAreaGroupInUse_Response(ByVal resultString As String, ByRef areaGroupNumber As Integer, ByRef stillInUse As Boolean) As Byte
        Dim resultByte As Byte
        Dim replyData As String
        resultByte = lorvitorAsc(Mid(resultString, 2, 1))
        replyData = Right(resultString, Len(resultString) - 2)
        areaGroupNumber = Val(GetLocation(1, replyData, Chr(3)))
        stillInUse = GetLocation(2, replyData, Chr(3))
        PCIF_xCheckIfAreaGroupInUse_Response = resultByte
    End Function

    ''' <summary>
    ''' The flag is sent as the text digit "0" or "1" after the Make2 output ID, not as a
    ''' lorvitorChr code.
    ''' </summary>
    Public Function PCIF_xDisableOutput(ByVal outputID As Short, ByVal disabled As Boolean) As String
        If Not disabled Then
            Return lorvitorChr(PCIF_CMD.DISABLE_OUTPUT) & Make2(outputID) & "0"
        Else
            Return lorvitorChr(PCIF_CMD.DISABLE_OUTPUT) & Make2(outputID) & "1"
        End If
    End Function

    ''' <summary>
    ''' Decodes the output ID from characters 3-4 regardless of the result byte.
    ''' </summary>
    Public Function PCIF_xDisableOutput_Response(ByVal resultString As String, ByRef outputID As Short) As Byte
        Dim resultByte As Byte
        resultByte = lorvitorAsc(Mid(resultString, 2, 1))
        outputID = Dec2(Mid(resultString, 3, 2))
        PCIF_xDisableOutput_Response = resultByte
    End Function

    Public Function PCIF_xPS5command(ByVal unitNo As Short, ByVal commandID As Byte) As String
        ' Plain Chr is used here. Values above 127 map through the current ANSI code page. The
        ' reply reads the byte back with lorvitorAsc.
        Return lorvitorChr(PCIF_CMD.PS5_COMMAND) & Make2(unitNo) & Chr(commandID)
    End Function

    ''' <summary>
    ''' Reads the unit number from characters 3-4 and the command byte from the single character 5.
    ''' </summary>
    Public Function PCIF_xPS5command_Response(ByVal resultString As String, ByRef unitNo As Short, ByRef commandID As Byte) As Byte
        Dim resultByte As Byte
        resultByte = lorvitorAsc(Mid(resultString, 2, 1))
        unitNo = Dec2(Mid(resultString, 3, 2))
        commandID = lorvitorAsc(Mid(resultString, 5, 1))
        PCIF_xPS5command_Response = resultByte
    End Function

    Public Function PCIF_xUpdateAreaGroups(ByVal areaGroupsInformation As String) As String
        ' The area-group data is appended unchanged after the command code.
        Return lorvitorChr(PCIF_CMD.UPDATE_AREA_GROUP) & areaGroupsInformation
    End Function

    ''' <summary>
    ''' Only the result byte is returned.
    ''' </summary>
    Public Function PCIF_xUpdateAreaGroups_Response(ByVal resultString As String) As Byte
        Dim resultByte As Byte
        resultByte = lorvitorAsc(Mid(resultString, 2, 1))
        PCIF_xUpdateAreaGroups_Response = resultByte
    End Function

    Public Function PCIF_xUpdateVariables(ByVal variableInformation As String) As String
        ' Only this command encodes its payload, as base64 text through EvreFenEncoding. The
        ' others concatenate raw text.
        Return lorvitorChr(PCIF_CMD.UPDATE_VARIABLES) & FAFLStatic.EvreFenEncoding().EncodeToBase64String2String(variableInformation)
    End Function

End Class
