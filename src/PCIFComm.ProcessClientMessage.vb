Option Strict Off
Option Explicit On

Imports System.io
Imports System.Net.Sockets
Imports System.Net
Imports Microsoft.VisualBasic

Partial Public Class PCIFComm

    ''' <summary>
    ''' Handles one received message. The first byte picks the type, the matching myLORVITOR PCIF_x
    ''' routine parses it into the ByRef locals, and the matching event is raised with
    ''' whichConnection and the parser's ReturnCode. RaiseEvent runs the handlers synchronously
    ''' inside this Try, so an exception thrown by a handler is caught and logged here just like a
    ''' parse error.
    ''' </summary>
    Private Sub PCifProcessClientMessage(ByVal whichConnection As Integer, ByVal message() As Byte)
        ' The Try covers conversion, parsing, myIPClient calls and all event handlers. An
        ' exception at any point ends work on this message. Events raised before that point are
        ' not undone. For example, if a PCIfPS5Bstatus1 handler throws, PCIfPS5Bstatus2,
        ' PCIfPS5Bstatus3 and IPCommandReceived are not raised.
        Try
            ' A zero-length array skips everything, including IPCommandReceived, and produces no
            ' log entry. A Nothing array throws a NullReferenceException on .Length, which the
            ' Catch below logs.
            If message.Length > 0 Then
                ' The type is a Byte from 0 to 255, read from the raw array rather than from the
                ' converted string. Option Strict Off lets it be compared with the PCIF_CMD
                ' members in the Case clauses without explicit conversion.
                Dim typeOfMessage As Byte = message(0)
                ' The whole array is converted once, leading type byte included. Every parser in
                ' this method gets this same string rather than the bytes.
                Dim messageString As String = NOXclass.BytesToString(message)
                ' ReturnCode is declared once for all cases and starts at 0. The life-sign case
                ' and Case Else never assign it. In the system-status case it ends up holding only
                ' the second parser's result.
                Dim ReturnCode As Byte

                ' Select Case tests its clauses from top to bottom and runs only the first match.
                ' If two PCIF_CMD members had the same value, the later Case could never be
                ' reached.
                Select Case typeOfMessage

                    Case PCIF_CMD.GET_ACCESS_CONTROL_RING_RESPONSE

                        ' Each Case is its own block, so names such as areaID, inputID or unitNo
                        ' can be declared again in later cases, sometimes with another type. Their
                        ' scope ends at the next Case.
                        Dim ringID As Short
                        ' String outputs start as "" rather than Nothing. Any string the parser
                        ' leaves unset reaches the handler as "". Numeric outputs default to 0 and
                        ' Booleans to False in the same way.
                        Dim ringName As String = ""
                        Dim numberUsersInRing As Integer
                        Dim userList As String = ""

                        ' ringID is a Short and numberUsersInRing an Integer. The ring members
                        ' come back as one string, userList, with no splitting here.
                        ReturnCode = myLORVITOR.PCIF_xAccessControlRing(messageString, ringID, ringName, numberUsersInRing, userList)
                        ' This case passes its locals in the same order to the parser and to the
                        ' event, as most cases do. A new field must therefore be inserted at the
                        ' same position in the parser call, the RaiseEvent and the event's
                        ' declaration.
                        RaiseEvent PCIfAccessControlRing(whichConnection, ReturnCode, ringID, ringName, numberUsersInRing, userList)

                    Case PCIF_CMD.ADD_SPECIAL_DAY_TO_TIME_PROFILE_RESPONSE
                        Dim specialdayID As Short
                        Dim timeprofileID As Short

                        ' specialdayID comes before timeprofileID in the call and in the event,
                        ' matching the Dim order.
                        ReturnCode = myLORVITOR.PCIF_xAddSpecialdayToTimeprofile_Response(messageString, specialdayID, timeprofileID)
                        'Ereignis vorbereiten
                        RaiseEvent PCIFAddSpecialdayToTimeprofileResponse(whichConnection, ReturnCode, specialdayID, timeprofileID)

                    Case PCIF_CMD.ADD_TO_IRIS_QUEUE_RESPONSE
                        Dim IRISunitNo As Short
                        Dim queueCount As Short

                        ' Both outputs are Shorts. The event raised next repeats this order after
                        ' ReturnCode.
                        ReturnCode = myLORVITOR.PCIF_xAddToIRISqueue_Response(messageString, IRISunitNo, queueCount)
                        RaiseEvent PCIfAddToIRISqueueResponse(whichConnection, ReturnCode, IRISunitNo, queueCount)
                    Case PCIF_CMD.GET_ALARM_RESPONSE
                        Dim alarmID As String = ""
                        Dim additionalInfo As String = ""
                        Dim specificInputTextForAlarm As String = ""
                        Dim areaID As Short
                        ' dateTime is an Integer, not a Date. It is forwarded unchanged, and any
                        ' conversion to a calendar time is left to the handler.
                        Dim dateTime As Integer
                        Dim inputID As Short
                        Dim alarmtype As Short
                        Dim isDuress As Byte
                        ' alarmSeen and updateExistingAlarm are Booleans, while isDuress is a
                        ' Byte. A handler tests isDuress as a number and the other two directly.
                        Dim alarmSeen As Boolean
                        Dim updateExistingAlarm As Boolean
                        ' The call order differs from the Dim order: alarmID comes after
                        ' isDuress, followed by alarmSeen, additionalInfo, updateExistingAlarm
                        ' and specificInputTextForAlarm. The event repeats the call's order.
                        ReturnCode = myLORVITOR.PCIF_xAlarm(messageString, areaID, dateTime, inputID, alarmtype, isDuress, alarmID, alarmSeen, additionalInfo, updateExistingAlarm, specificInputTextForAlarm)
                        ' The event carries ten parsed values after ReturnCode, the same ten the
                        ' parser filled, in the same order.
                        RaiseEvent PCIfAlarm(whichConnection, ReturnCode, areaID, dateTime, inputID, alarmtype, isDuress, alarmID, alarmSeen, additionalInfo, updateExistingAlarm, specificInputTextForAlarm)
                    Case PCIF_CMD.ACK_ALARM_RESPONSE
                        Dim inputID As Short
                        Dim alarmID As String = ""
                        Dim alarmDateTime As Integer
                        Dim ackAlarmResponse As Byte
                        Dim byUserID As Integer
                        Dim byUsername As String = ""
                        ' The call order is inputID, alarmDateTime, ackAlarmResponse, alarmID,
                        ' byUserID, byUsername, which differs from the Dim order where alarmID is
                        ' second. The event below uses the call's order.
                        ReturnCode = myLORVITOR.PCIF_xAlarmAcknowledged(messageString, inputID, alarmDateTime, ackAlarmResponse, alarmID, byUserID, byUsername)
                        RaiseEvent PCIfAlarmAcknowledged(whichConnection, ReturnCode, inputID, alarmDateTime, ackAlarmResponse, alarmID, byUserID, byUsername)
                    Case PCIF_CMD.GET_ALARM_TYPE_NAME_RESPONSE
                        Dim alarmTypeID As Short
                        Dim name As String = ""
                        Dim fullName As String = ""
                        ' The output order is alarmTypeID, then the short name, then fullName, and
                        ' the event keeps it.
                        ReturnCode = myLORVITOR.PCIF_xAlarmTypeNames_Response(messageString, alarmTypeID, name, fullName)
                        RaiseEvent PCifAlarmTypeNamesResponse(whichConnection, ReturnCode, alarmTypeID, name, fullName)

                    Case PCIF_CMD.GET_ALLOWED_AREA_STATE_RESPONSE
                        Dim areaID As Short
                        Dim areaStateList As String = ""
                        Dim hasDetectorReset As Byte
                        Dim numberOfInputsInArea As Short
                        Dim numberOfActiveInputsInArea As Short
                        Dim numberOfDeactivatedInputsInArea As Short
                        ' Type 71 has two layouts. When the third character equals the
                        ' lorvitorChr(&HFF) marker, the full parser runs and also fills
                        ' numberOfInputsInArea, numberOfActiveInputsInArea and
                        ' numberOfDeactivatedInputsInArea. If the message is shorter than three
                        ' characters, Mid returns an empty string and the short parser is used.
                        If Mid(messageString, 3, 1) = NOXclass.lorvitorChr(&HFF) Then
                            ReturnCode = myLORVITOR.PCIF_xAllowedAreaStatesFull(messageString, areaID, areaStateList, hasDetectorReset, numberOfInputsInArea, numberOfActiveInputsInArea, numberOfDeactivatedInputsInArea)
                        Else
                            ' In this branch numberOfInputsInArea, numberOfActiveInputsInArea and
                            ' numberOfDeactivatedInputsInArea stay 0. The same event is still
                            ' raised, so a handler cannot tell this form from a full message whose
                            ' extra values are 0.
                            ReturnCode = myLORVITOR.PCIF_xAllowedAreaStates(messageString, areaID, areaStateList, hasDetectorReset)
                        End If
                        ' Both branches above end here, so this single event is raised for either
                        ' layout with the same six values after ReturnCode.
                        RaiseEvent PCIfAllowedAreaStates(whichConnection, ReturnCode, areaID, areaStateList, hasDetectorReset, numberOfInputsInArea, numberOfActiveInputsInArea, numberOfDeactivatedInputsInArea)
                    Case PCIF_CMD.GET_AREA_RESPONSE
                        Dim areaID As Short
                        Dim areaState As Byte
                        Dim areaName As String = ""
                        Dim fullAreaName As String = ""
                        Dim allowedAreaStates As String = ""
                        Dim inputsInArea As String = ""
                        Dim slaveAreas As String = ""
                        Dim timeProfile As Short
                        Dim detResetTime As Short
                        Dim areaType As Short
                        Dim timeOfLastAreaStateChange As Integer
                        Dim inAccessTime As Byte
                        Dim sortingID As Integer
                        ' Thirteen outputs are filled here, in exactly the Dim order, from areaID
                        ' to sortingID. timeOfLastAreaStateChange is an Integer and sortingID the
                        ' only other Integer. allowedAreaStates, inputsInArea and slaveAreas each
                        ' arrive as one string.
                        ReturnCode = myLORVITOR.PCIF_xAreas_Response(messageString, areaID, areaState, areaName, fullAreaName, allowedAreaStates, inputsInArea, slaveAreas, timeProfile, detResetTime, areaType, timeOfLastAreaStateChange, inAccessTime, sortingID)
                        ' The event argument list mirrors the parser call one for one. Changing
                        ' the position of a field in one place without the other would shift every
                        ' later value to the wrong event parameter.
                        RaiseEvent PCIfAreas(whichConnection, ReturnCode, areaID, areaState, areaName, fullAreaName, allowedAreaStates, inputsInArea, slaveAreas, timeProfile, detResetTime, areaType, timeOfLastAreaStateChange, inAccessTime, sortingID)

                    Case PCIF_CMD.GET_AREA_STATE_RESPONSE
                        Dim areaID As Short
                        Dim newState As Byte
                        Dim tempTime As Short
                        Dim byUserID As Integer
                        Dim byUserName As String = ""
                        Dim allowedTargetAreaStates As String = ""
                        Dim timeOfLastAreaStateChange As Integer
                        Dim isDisarmedState As Byte
                        Dim inAccessTime As Byte
                        ' inAccessTime is passed before isDisarmedState, the reverse of their Dim
                        ' order. The event uses the same order as the call.
                        ReturnCode = myLORVITOR.PCIF_xAreaState_Response(messageString, areaID, newState, tempTime, byUserID, byUserName, allowedTargetAreaStates, timeOfLastAreaStateChange, inAccessTime, isDisarmedState)
                        ' byUserName follows byUserID here, and allowedTargetAreaStates arrives as
                        ' a single string, as in the allowed-states case.
                        RaiseEvent PCIfAreaState(whichConnection, ReturnCode, areaID, newState, tempTime, byUserID, byUserName, allowedTargetAreaStates, timeOfLastAreaStateChange, inAccessTime, isDisarmedState)

                    Case PCIF_CMD.GET_AREA_STATE_NAME_RESPONSE
                        Dim areaStateID As Short
                        Dim areaStateName As String = ""
                        Dim allowedAreaStatesList As String = ""
                        Dim areaStateColor As String = ""
                        Dim fullName As String = ""
                        ' areaStateColor arrives as a String, not a number. allowedAreaStatesList
                        ' is one string forwarded unchanged.
                        ReturnCode = myLORVITOR.PCIF_xAreaStateName_Response(messageString, areaStateID, areaStateName, allowedAreaStatesList, areaStateColor, fullName)
                        RaiseEvent PCIfAreaStateNameResponse(whichConnection, ReturnCode, areaStateID, areaStateName, allowedAreaStatesList, areaStateColor, fullName)
                    Case PCIF_CMD.GET_AUTO_CRD_CODE_RESPONSE
                        Dim cardCode As String = ""
                        Dim rawCode As String = ""
                        Dim unitNo As Short
                        Dim siteCode As Integer
                        ' unitNo is declared third but filled first, and siteCode, an Integer, is
                        ' last. The event uses the call's order.
                        ReturnCode = myLORVITOR.PCIF_xAutoCRDcode(messageString, unitNo, cardCode, rawCode, siteCode)
                        RaiseEvent PCIfAutoCRDCode(whichConnection, ReturnCode, unitNo, cardCode, rawCode, siteCode)

                    Case PCIF_CMD.GET_BUS_INFO_RESPONSE
                        Dim unitAddress As String = ""
                        Dim unitType As String = ""
                        Dim busNo As Byte
                        Dim unitVersion As Short
                        Dim configOk As Byte
                        Dim unitNumber As Short
                        ' busNo, a Byte, comes first in the call although it is declared third.
                        ' unitVersion is a Short, configOk a Byte, and unitNumber comes last.
                        ReturnCode = myLORVITOR.PCIF_xBusInfo(messageString, busNo, unitAddress, unitType, unitVersion, configOk, unitNumber)
                        RaiseEvent PCIfBusInfo(whichConnection, ReturnCode, busNo, unitAddress, unitType, unitVersion, configOk, unitNumber)

                    Case PCIF_CMD.CHANGE_ACCESS_CONTROL_RING_RESPONSE
                        ' This response carries no payload beyond its status, so the handler
                        ' receives only the connection and ReturnCode.
                        ReturnCode = myLORVITOR.PCIF_xChangeAccessControlRing_Response(messageString)
                        RaiseEvent PCIfChangeAccessControlRingResponse(whichConnection, ReturnCode)
                    Case PCIF_CMD.CHANGE_ACCESS_TIME_IN_TIME_PROFILE_RESPONSE
                        Dim timeProfileID As Short
                        ' The only parsed value is timeProfileID, a Short.
                        ReturnCode = myLORVITOR.PCIF_xChangeAccessTimeInTimeprofile_Response(messageString, timeProfileID)
                        RaiseEvent PCIfChangeAccessTimeInTimeprofileResponse(whichConnection, ReturnCode, timeProfileID)

                    Case PCIF_CMD.CHANGE_UNIT_ADDRESS_RESPONSE
                        ' Status only, with no locals, like the other change responses that pass
                        ' just the message string.
                        ReturnCode = myLORVITOR.PCIF_xChangeAddress_Response(messageString)
                        RaiseEvent PCIfChangeAddressResponse(whichConnection, ReturnCode)

                    Case PCIF_CMD.CHANGE_CONFIG_RESPONSE
                        Dim configType As Byte
                        ' configType is the only output, a Byte.
                        ReturnCode = myLORVITOR.PCIF_xChangeConfig_Response(messageString, configType)
                        RaiseEvent PCIfChangeConfigResponse(whichConnection, ReturnCode, configType)

                    Case PCIF_CMD.CHANGE_CONFIG_RECORD_RESPONSE
                        ' Status only. The handler learns the result solely from ReturnCode.
                        ReturnCode = myLORVITOR.PCIF_xChangeConfigRecord_Response(messageString)
                        RaiseEvent PCIfChangeConfigRecordResponse(whichConnection, ReturnCode)

                    Case PCIF_CMD.CHANGE_INPUT_IN_AREA_RESPONSE
                        Dim inputID As Short
                        Dim areaID As Short
                        ' inputID comes before areaID, matching the Dim order. Both are Shorts.
                        ReturnCode = myLORVITOR.PCIF_xChangeInputInAreaResponse(messageString, inputID, areaID)
                        RaiseEvent PCIfChangeInputInAreaResponse(whichConnection, ReturnCode, inputID, areaID)

                    Case PCIF_CMD.CHANGE_NAME_RESPONSE
                        Dim whichName As Byte
                        Dim whichID As Short
                        Dim language As Byte
                        Dim newText As String = ""
                        Dim fullText As String = ""
                        ' whichName and language are Bytes and whichID a Short. newText and
                        ' fullText follow, in the Dim order, in both the call and the event.
                        ReturnCode = myLORVITOR.PCIF_xChangeName_Response(messageString, whichName, whichID, language, newText, fullText)
                        RaiseEvent PCIfChangeNameResponse(whichConnection, ReturnCode, whichName, whichID, language, newText, fullText)

                    Case PCIF_CMD.CHECK_IF_AREA_GROUP_IN_USE_RESPONSE
                        Dim areaGroupNumber As Integer
                        Dim stillInUse As Boolean
                        ' areaGroupNumber is an Integer here, wider than the Short IDs used
                        ' elsewhere. stillInUse is a Boolean.
                        ReturnCode = myLORVITOR.PCIF_xCheckIfAreaGroupInUse_Response(messageString, areaGroupNumber, stillInUse)
                        RaiseEvent PCIfCheckIfAreaGroupInUseResponse(whichConnection, ReturnCode, areaGroupNumber, stillInUse)
                    Case PCIF_CMD.CHANGE_SPECIAL_DAY_RESPONSE
                        Dim specialDayID As Short
                        ' The only output is specialDayID, a Short.
                        ReturnCode = myLORVITOR.PCIF_xChangeSpecialday_Response(messageString, specialDayID)
                        RaiseEvent PCIFChangeSpecialdayResponse(whichConnection, ReturnCode, specialDayID)

                    Case PCIF_CMD.CHANGE_TIME_PROFILE_RESPONSE
                        Dim details As Short
                        Dim timeProfileID As Short
                        ' The parser fills timeProfileID first and details second. The event keeps
                        ' that order.
                        ReturnCode = myLORVITOR.PCIF_xChange_TimeProfile_Response(messageString, timeProfileID, details)
                        ' details is a Short in this case, while the user and user-profile change
                        ' cases below declare their details as an Integer.
                        RaiseEvent PCIfChangeTimeProfileResponse(whichConnection, ReturnCode, timeProfileID, details)

                    Case PCIF_CMD.CHANGE_USER_RESPONSE
                        Dim details As Integer
                        Dim userID As Integer
                        ' Type 23 is parsed by PCIF_xUserResponse but reported as
                        ' PCIfChangeUserResponseEvent. userID comes before details in both.
                        ReturnCode = myLORVITOR.PCIF_xUserResponse(messageString, userID, details)
                        RaiseEvent PCIfChangeUserResponse(whichConnection, ReturnCode, userID, details)

                    Case PCIF_CMD.CHANGE_USER_PROFILE_RESPONSE
                        Dim details As Integer
                        Dim userProfileID As Short
                        ' userProfileID is passed before details, the reverse of their Dim order.
                        ' The event keeps the call's order.
                        ReturnCode = myLORVITOR.PCIF_xChangeUserProfile_Response(messageString, userProfileID, details)
                        RaiseEvent PCIfChangeUserProfileResponse(whichConnection, ReturnCode, userProfileID, details)

                    Case PCIF_CMD.GET_CRD_UNIT_LIST_RESPONSE
                        Dim unitList As String = ""
                        ' The CRD unit list arrives as a single string and is forwarded unsplit.
                        ReturnCode = myLORVITOR.PCIF_xGetCRDunitList_Response(messageString, unitList)
                        RaiseEvent PCIFGetCRDunitListResponse(whichConnection, ReturnCode, unitList)

                    Case PCIF_CMD.GET_COUNTER_RESPONSE
                        Dim counterID As Short
                        Dim counterName As String = ""
                        Dim currentValue As Integer
                        Dim loginUserList As String = ""
                        ' currentValue is an Integer, and loginUserList is one string after it in
                        ' both the call and the event.
                        ReturnCode = myLORVITOR.PCIF_xCounterStatus(messageString, counterID, counterName, currentValue, loginUserList)
                        RaiseEvent PCIfCounterStatus(whichConnection, ReturnCode, counterID, counterName, currentValue, loginUserList)

                    Case PCIF_CMD.COUNTER_OR_RING_VALUE_CHANGED
                        'inform about counter or ring value
                        Dim ringChanged As Boolean
                        Dim ringID As Short
                        Dim usersInRing As Integer
                        Dim ringUserList As String = ""
                        Dim counterChanged As Boolean
                        Dim counterID As Short
                        Dim counterNewValue As Integer
                        Dim counterUserList As String = ""
                        Dim userNameAdded As String = ""
                        Dim userNameRemoved As String = ""
                        ' Ten outputs are filled in Dim order: the ring group (flag, ID, count,
                        ' list), then the counter group (flag, ID, value, list), then the two user
                        ' names.
                        ReturnCode = myLORVITOR.PCIF_xCounterOrRingValueChanged(messageString, ringChanged, ringID, usersInRing, ringUserList, counterChanged, counterID, counterNewValue, counterUserList, userNameAdded, userNameRemoved)
                        ' The event is raised with both groups whatever ringChanged and
                        ' counterChanged hold. The code does not filter on those flags, so any
                        ' filtering is left to the handler.
                        RaiseEvent PCIfCounterOrRingValueChanged(whichConnection, ReturnCode, ringChanged, ringID, usersInRing, ringUserList, counterChanged, counterID, counterNewValue, counterUserList, userNameAdded, userNameRemoved)

                    Case PCIF_CMD.GET_IF_DEACTIVATION_ALLOWED_RESPONSE
                        Dim inputID As Short
                        Dim testForDeactivation As Short
                        Dim allowed As Boolean
                        ' testForDeactivation is a Short and allowed a Boolean. inputID is first,
                        ' as declared.
                        ReturnCode = myLORVITOR.PCIF_xDeactivationAllowed_Response(messageString, inputID, testForDeactivation, allowed)
                        RaiseEvent PCIFDeactivationAllowedResponse(whichConnection, ReturnCode, inputID, testForDeactivation, allowed)

                    Case PCIF_CMD.DELETE_SPECIAL_DAY_FROM_TIME_PROFILE_RESPONSE
                        Dim specialDayId As Short
                        Dim timeProfileID As Short
                        ' The Dim order and the call order are the same here: special day, then
                        ' time profile, as in the add response above.
                        ReturnCode = myLORVITOR.PCIF_xDeleteSpecialdayFromTimeprofile_Response(messageString, specialDayId, timeProfileID)
                        RaiseEvent PCIFDeleteSpecialdayFromTimeprofileResponse(whichConnection, ReturnCode, specialDayId, timeProfileID)

                    Case PCIF_CMD.DELETE_TIME_PROFILE_RESPONSE
                        Dim timeProfileID As Short
                        ' The only output is the timeProfileID, a Short.
                        ReturnCode = myLORVITOR.PCIF_xDeleteTimeProfile_Response(messageString, timeProfileID)
                        RaiseEvent PCIFDeleteTimeProfileResponse(whichConnection, ReturnCode, timeProfileID)

                    Case PCIF_CMD.DELETE_USER_RESPONSE
                        Dim userID As Integer
                        ' userID is an Integer here, as in every user case in this method.
                        ReturnCode = myLORVITOR.PCIF_xDeleteUser_Response(messageString, userID)
                        RaiseEvent PCIfDeleteUserResponse(whichConnection, ReturnCode, userID)

                    Case PCIF_CMD.DELETE_USER_PROFILE_RESPONSE
                        Dim userProfileID As Short
                        ' userProfileID is a Short, matching the change-profile response.
                        ReturnCode = myLORVITOR.PCIF_xDeleteUserProfile_Response(messageString, userProfileID)
                        RaiseEvent PCIfDeleteUserProfileResponse(whichConnection, ReturnCode, userProfileID)

                    Case PCIF_CMD.DISABLE_INPUT_RESPONSE
                        Dim inputID As Short
                        Dim detailedInfo As Byte
                        ' detailedInfo is a Byte that follows inputID in both the call and the
                        ' event.
                        ReturnCode = myLORVITOR.PCIF_xDisableInput_Response(messageString, inputID, detailedInfo)
                        RaiseEvent PCIfDisableInputResponse(whichConnection, ReturnCode, inputID, detailedInfo)

                    Case PCIF_CMD.DISABLE_OUTPUT_RESPONSE
                        Dim outputID As Short
                        ' outputID is a Short here. The output-name case below declares an
                        ' outputID of type String.
                        ReturnCode = myLORVITOR.PCIF_xDisableOutput_Response(messageString, outputID)
                        RaiseEvent PCIfDisableOutputResponse(whichConnection, ReturnCode, outputID)

                    Case PCIF_CMD.GET_FILE_RESPONSE
                        Dim fileName As String = ""
                        Dim file As String = ""
                        ' The file body arrives as a String produced by the parser, not as a byte
                        ' array. fileName comes first.
                        ReturnCode = myLORVITOR.PCIF_xFile(messageString, fileName, file)
                        RaiseEvent PCIfFile(whichConnection, ReturnCode, fileName, file)

                    Case PCIF_CMD.GET_AREA_USER_HAS_ACCESS_TO_RESPONSE
                        Dim userName As String = ""
                        Dim areaList As String = ""
                        ' userName is first and the area list second, both strings forwarded
                        ' unsplit.
                        ReturnCode = myLORVITOR.PCIF_xGetAreasUserHasAccessTo_Response(messageString, userName, areaList)
                        RaiseEvent PCIfGetAreasUserHasAccessToResponse(whichConnection, ReturnCode, userName, areaList)

                    Case PCIF_CMD.GET_FORMULA_OPERATOR_STATE_RESPONSE
                        Dim totalResult As Byte
                        Dim formulaResultString As String = ""
                        ' totalResult is a Byte, and the per-formula results come back as one
                        ' string.
                        ReturnCode = myLORVITOR.PCIF_xGetFormulaOperatorStates_Response(messageString, totalResult, formulaResultString)
                        RaiseEvent PCIfGetFormulaOperatorStatesResponse(whichConnection, ReturnCode, totalResult, formulaResultString)

                    Case PCIF_CMD.GET_LIFE_SIGN_RESPONSE
                        ' No parser runs for this type, and the event carries only the connection.
                        ' ReturnCode is not set, and the rest of the message text is ignored.
                        RaiseEvent PCIfGetLifeSignResponse(whichConnection)

                    Case PCIF_CMD.GET_LOG_ALL_RESPONSE
                        Dim whichLog As Byte

                        Dim logs As String = ""
                        ' whichLog is a Byte, and all entries come back in one logs string.
                        ReturnCode = myLORVITOR.PCIF_xLogMessagesAll(messageString, whichLog, logs)
                        RaiseEvent PCIFGetLogAllResponse(whichConnection, ReturnCode, whichLog, logs)

                    Case PCIF_CMD.GET_LOG_COUNT_RESPONSE
                        Dim whichLog As Byte
                        Dim logEntryCount As Integer
                        ' logEntryCount is an Integer, filled after whichLog.
                        ReturnCode = myLORVITOR.PCIF_xGetLogCount_Response(messageString, whichLog, logEntryCount)
                        RaiseEvent PCIFGetLogCountResponse(whichConnection, ReturnCode, whichLog, logEntryCount)

                    Case PCIF_CMD.GET_DEBUG_OPTION_RESPONSE
                        Dim options As String = ""
                        ' The options arrive as one string.
                        ReturnCode = myLORVITOR.PCIF_xGetDebugOptionsResponse(messageString, options)
                        RaiseEvent PCIFGetDebugOptionsResponse(whichConnection, ReturnCode, options)

                    Case PCIF_CMD.GET_SPECIAL_DAY_RESPONSE
                        Dim specialdayID As Short
                        Dim year As Short
                        Dim dayStart As Short
                        Dim dayEnd As Short
                        Dim accessTimes As String = ""
                        Dim name As String = ""
                        ' year, dayStart and dayEnd are Shorts. accessTimes and name are strings
                        ' that come last, in Dim order.
                        ReturnCode = myLORVITOR.PCIF_xGetSpecialday_Response(messageString, specialdayID, year, dayStart, dayEnd, accessTimes, name)
                        RaiseEvent PCIFGetSpecialDayResponse(whichConnection, ReturnCode, specialdayID, year, dayStart, dayEnd, accessTimes, name)

                    Case PCIF_CMD.GET_SPECIAL_DAY_LIST_RESPONSE
                        Dim specialDayList As String = ""
                        ' The special-day list arrives as one string.
                        ReturnCode = myLORVITOR.PCIF_xGetSpecialDayList_Response(messageString, specialDayList)
                        RaiseEvent PCIFGetSpecialDayListResponse(whichConnection, ReturnCode, specialDayList)

                    Case PCIF_CMD.GET_STRUCTURE_RESPONSE
                        Dim whichStructure As Byte
                        Dim onlyChanged As Byte
                        Dim isCompressed As Byte
                        Dim structureData As String = ""
                        ' isCompressed is forwarded as a Byte flag. structureData is passed on
                        ' exactly as the parser returned it, and this method does not decompress
                        ' it.
                        ReturnCode = myLORVITOR.PCIF_xGetStructure_Response(messageString, whichStructure, onlyChanged, isCompressed, structureData)
                        RaiseEvent PCIfGetStructureResponse(whichConnection, ReturnCode, whichStructure, onlyChanged, isCompressed, structureData)

                    Case PCIF_CMD.GET_STRUCT_VAR_RESPONSE
                        Dim whichStructure As String = ""
                        Dim whichVar As String = ""
                        Dim number As Integer
                        Dim varValue As String = ""
                        ' whichStructure is a String in this case, whereas the structure response
                        ' above declares it as a Byte. number is an Integer.
                        ReturnCode = myLORVITOR.PCIF_xGetStructVar_Response(messageString, whichStructure, whichVar, number, varValue)
                        RaiseEvent PCIfGetStructVarResponse(whichConnection, ReturnCode, whichStructure, whichVar, number, varValue)

                    Case PCIF_CMD.GET_TIME_PROFILE_ACCESS_TIME_LIST_RESPONSE
                        Dim accessTimeList As String = ""
                        Dim specialDayList As String = ""
                        ' Two list strings are filled, access times first and special days second.
                        ReturnCode = myLORVITOR.PCIF_xGetTimeprofileAccessTimeList_Response(messageString, accessTimeList, specialDayList)
                        RaiseEvent PCIfGetTimeprofileAccessTimeListResponse(whichConnection, ReturnCode, accessTimeList, specialDayList)

                    Case PCIF_CMD.GET_TIME_PROFILE_LIST_RESPONSE
                        Dim timeProfileList As String = ""
                        ' The time-profile list arrives as one string.
                        ReturnCode = myLORVITOR.PCIF_xGetTimeprofileList_Response(messageString, timeProfileList)
                        RaiseEvent PCIfGetTimeprofileListResponse(whichConnection, ReturnCode, timeProfileList)

                    Case PCIF_CMD.GET_TIME_PROFILE_USAGE_RESPONSE
                        Dim areaList As String = ""
                        Dim userProfileList As String = ""
                        Dim userProfileAreas As String = ""

                        ' Three list strings are filled in Dim order: areas, user profiles, then
                        ' user-profile areas.
                        ReturnCode = myLORVITOR.PCIF_xGetTimeProfileUsage_Response(messageString, areaList, userProfileList, userProfileAreas)
                        RaiseEvent PCIFGetTimeProfileUsageResponse(whichConnection, ReturnCode, areaList, userProfileList, userProfileAreas)

                    Case PCIF_CMD.GET_USER_INFO_RESPONSE
                        Dim userList As String = ""
                        Dim accessToArea As Short
                        ' accessToArea, a Short, is passed before userList although it is declared
                        ' after it. The event keeps the call's order.
                        ReturnCode = myLORVITOR.PCIF_xGetUserInfo_Response(messageString, accessToArea, userList)
                        RaiseEvent PCIFGetUserInfoResponse(whichConnection, ReturnCode, accessToArea, userList)

                    Case PCIF_CMD.GET_USER_LIST_WITH_ACCESS_TO_AREA_RESPONSE
                        Dim areaID As Short
                        Dim userNameList As String = ""
                        Dim timeStamp As Integer
                        ' timeStamp is an Integer that comes after the user-name list in both the
                        ' call and the event.
                        ReturnCode = myLORVITOR.PCIF_xGetUserListWithAccessToArea_Response(messageString, areaID, userNameList, timeStamp)
                        RaiseEvent PCIfGetUserListWithAccessToAreaResponse(whichConnection, ReturnCode, areaID, userNameList, timeStamp)

                    Case PCIF_CMD.GET_XML_FIELD_RESPONSE
                        Dim XMLfileName As String = ""
                        Dim fieldName As String = ""
                        Dim recordValue As String = ""
                        Dim recordNumber As Integer
                        ' recordNumber sits between XMLfileName and fieldName in both the call and
                        ' the event.
                        ReturnCode = myLORVITOR.PCIF_xGetXMLfield_Response(messageString, XMLfileName, recordNumber, fieldName, recordValue)
                        RaiseEvent PCIfGetXMLfieldResponse(whichConnection, ReturnCode, XMLfileName, recordNumber, fieldName, recordValue)

                    Case PCIF_CMD.GET_INPUT_IN_AREA_RESPONSE
                        Dim areaID As Short
                        Dim inputID As Short
                        Dim state As Byte
                        Dim inputStateName As String = ""
                        ' areaID comes first, then inputID, the Byte state and the state-name
                        ' string.
                        ReturnCode = myLORVITOR.PCIF_xInputsInArea(messageString, areaID, inputID, state, inputStateName)
                        RaiseEvent PCIfInputsInArea(whichConnection, ReturnCode, areaID, inputID, state, inputStateName)

                    Case PCIF_CMD.GET_INPUT_NAME_RESPONSE
                        Dim inputID As Short
                        Dim inputProfile As Short
                        Dim inArea As Short
                        Dim name As String = ""
                        Dim dno As String = ""
                        Dim fullName As String = ""
                        Dim inputUnitType As String = ""
                        Dim inUnit As Short
                        Dim inputProfileName As String = ""
                        ' dno is filled before inArea, not in Dim order. The event matches
                        ' the call.
                        ReturnCode = myLORVITOR.PCIF_xResultInputNames(messageString, inputID, inputProfile, dno, inArea, name, fullName, inputUnitType, inUnit, inputProfileName)
                        ' inputProfileName is last. inUnit, a Short, sits just before it, after
                        ' the unit-type string.
                        RaiseEvent PCIfInputName(whichConnection, ReturnCode, inputID, inputProfile, dno, inArea, name, fullName, inputUnitType, inUnit, inputProfileName)

                    Case PCIF_CMD.GET_INPUT_STATE_RESPONSE
                        Dim inputID As Short
                        Dim state As Byte
                        Dim txMpower As Byte
                        Dim areaList As String = ""
                        Dim dno As String = ""
                        Dim loggedUserName As String = ""
                        ' timeOfLastInputStateChange is a String here, unlike the Integer
                        ' timeOfLastAreaStateChange in the area cases, and is forwarded as text.
                        Dim timeOfLastInputStateChange As String = ""
                        Dim inputValue As String = ""
                        Dim inputStateName As String = ""
                        Dim loggedUserTime As Integer
                        ' loggedUserTime comes right after loggedUserName, ahead of
                        ' timeOfLastInputStateChange. The event matches the call.
                        ReturnCode = myLORVITOR.PCIF_xInputStates_Response(messageString, inputID, state, txMpower, areaList, dno, loggedUserName, loggedUserTime, timeOfLastInputStateChange, inputValue, inputStateName)
                        RaiseEvent PCIfInputState(whichConnection, ReturnCode, inputID, state, txMpower, areaList, dno, loggedUserName, loggedUserTime, timeOfLastInputStateChange, inputValue, inputStateName)

                    Case PCIF_CMD.GET_INPUT_PROFILE_NAME_RESPONSE
                        Dim inputProfileID As Short
                        Dim name As String = ""
                        Dim inputStateNameClosed As String = ""
                        Dim inputStateNameOpen As String = ""
                        Dim inputStateNameOpen2 As String = ""
                        Dim inputStateNameSabClosed As String = ""
                        Dim inputStateNameSabOpen As String = ""
                        ' Seven outputs in Dim order: the profile ID, its name, then five
                        ' state-name strings.
                        ReturnCode = myLORVITOR.PCIF_xInputProfileNames_Response(messageString, inputProfileID, name, inputStateNameClosed, inputStateNameOpen, inputStateNameOpen2, inputStateNameSabClosed, inputStateNameSabOpen)
                        RaiseEvent PCIFInputProfileNamesResponse(whichConnection, ReturnCode, inputProfileID, name, inputStateNameClosed, inputStateNameOpen, inputStateNameOpen2, inputStateNameSabClosed, inputStateNameSabOpen)

                    Case PCIF_CMD.LOGIN_RESPONSE
                        ' This log entry is raised before parsing, so it appears even when the
                        ' parse fails or throws.
                        RaiseEvent IPLogMessage(whichConnection, " Received Login Response ")
                        Dim userProfileID As Short
                        Dim configDate As Integer
                        Dim autoLogoutTime As Short
                        Dim whichChannel As Byte
                        Dim slaveID As Byte
                        Dim language As Byte
                        Dim youAreInDuress As Byte
                        Dim loginUserID As Integer
                        Dim protocolVersion As Short
                        Dim supportsRandomData As Integer
                        Dim loginUserName As String = ""
                        ' loginUserName is declared last but passed fifth, after whichChannel.
                        ' protocolVersion is a Short and supportsRandomData an Integer, and both
                        ' are also used below to set up the connection.
                        ReturnCode = myLORVITOR.PCIF_xLogin_Response(messageString, userProfileID, configDate, autoLogoutTime, whichChannel, loginUserName, slaveID, language, youAreInDuress, loginUserID, protocolVersion, supportsRandomData)
                        ' ReturnCode is a byte, so it is turned into a character with lorvitorChr
                        ' before the comparison with PCIF_Response_OK. Connection setup runs only
                        ' on this OK result. A rejected login still raises PCIfLoginResponseEvent
                        ' but leaves the protocol type and random data as they were.
                        If NOXclass.lorvitorChr(ReturnCode) = myLORVITOR.PCIF_Response_OK Then
                            RaiseEvent IPLogMessage(whichConnection, " Received Login Response OK ")
                            ' Only BLOWFISH connections take the protocol type given in
                            ' protocolVersion. For any other connection type the value is only passed
                            ' on to the event.
                            If myIPClient.GetConnectionType(whichConnection) = CONNECTION_TYPE.BLOWFISH Then
                                myIPClient.SetProtocolType(whichConnection, protocolVersion)
                            End If
                            ' Runs for every connection type after an OK login, using the count
                            ' the panel reported in supportsRandomData.
                            myIPClient.EnableRandomData(whichConnection, supportsRandomData)
                        End If
                        ' This event is raised for accepted and rejected logins alike, after the
                        ' setup above. On an OK result, handlers therefore run with the protocol
                        ' type and random data already applied to the connection.
                        RaiseEvent PCIfLoginResponse(whichConnection, ReturnCode, userProfileID, configDate, autoLogoutTime, whichChannel, loginUserName, slaveID, language, youAreInDuress, loginUserID, protocolVersion, supportsRandomData)

                    Case PCIF_CMD.GET_LOG_RESPONSE
                        Dim logEntryNumber As Integer
                        Dim whichLog As Byte
                        Dim dateTime As Integer
                        Dim logText As String = ""
                        Dim rawLogText As String = ""
                        Dim byUserName As String = ""
                        ' whichLog is passed before logEntryNumber, the reverse of their Dim
                        ' order. logText and rawLogText are separate strings.
                        ReturnCode = myLORVITOR.PCIF_xLogMessage(messageString, whichLog, logEntryNumber, dateTime, logText, rawLogText, byUserName)
                        RaiseEvent PCIfLogMessage(whichConnection, ReturnCode, whichLog, logEntryNumber, dateTime, logText, rawLogText, byUserName)

                    Case PCIF_CMD.LOGOUT_RESPONE
                        ' Status only. Unlike the login case, no myIPClient call is made here.
                        ReturnCode = myLORVITOR.PCIF_xLogout_Response(messageString)
                        RaiseEvent PCIfLogoutResponse(whichConnection, ReturnCode)

                    Case PCIF_CMD.GET_MD5_RESPONSE
                        Dim fileName As String = ""
                        Dim md5 As String = ""
                        ' The MD5 value arrives as a String next to its fileName.
                        ReturnCode = myLORVITOR.PCIF_xMD5(messageString, fileName, md5)
                        RaiseEvent PCIfMD5(whichConnection, ReturnCode, fileName, md5)

                    Case PCIF_CMD.GET_OUTPUT_NAME_RESPONSE
                        Dim outputNumber As Short
                        Dim outputName As String = ""
                        Dim outputID As String = ""

                        ' outputNumber is the Short here, and outputID is a String that follows
                        ' outputName.
                        ReturnCode = myLORVITOR.PCIF_xResultOutputNames(messageString, outputNumber, outputName, outputID)
                        RaiseEvent PCIfOutputName(whichConnection, ReturnCode, outputNumber, outputName, outputID)

                    Case PCIF_CMD.GET_OUTPUT_STATE_RESPONSE
                        Dim outputID As Short
                        Dim outputState As Byte
                        Dim timeOfLastStateChange As Integer
                        Dim timeOfStateChange As Integer
                        ' Both time fields are Integers, filled after the Short outputID and the
                        ' Byte outputState.
                        ReturnCode = myLORVITOR.PCIF_xOutputState(messageString, outputID, outputState, timeOfLastStateChange, timeOfStateChange)
                        RaiseEvent PCIfOutputState(whichConnection, ReturnCode, outputID, outputState, timeOfLastStateChange, timeOfStateChange)

                    Case PCIF_CMD.GET_PS5B_STATUS_RESPONSE

                        ' These readings from akkuSpannung to akkuLaufzeit and batteryType are all
                        ' declared as strings. The parser delivers them as text, and any numeric
                        ' conversion is left to the handler.
                        Dim akkuSpannung As String = ""
                        Dim akkuEndLadeSpannung As String = ""
                        Dim ps5Temp As String = ""
                        Dim ps5Strom1mA As String = ""
                        Dim ps5Strom2mA As String = ""
                        Dim ps5Strom3mA As String = ""
                        Dim gesamtStromMa As String = ""
                        Dim akkuStrom As String = ""
                        Dim akkuTemperatur As String = ""

                        Dim sensor1 As String = ""
                        Dim sensor2 As String = ""

                        Dim chargeUsoll As String = ""
                        Dim accuTestImA As String = ""

                        Dim accuTestDropU As String = ""
                        Dim accuTestTime As String = ""

                        Dim akkuLaufzeit As String = ""
                        Dim batteryType As String = ""

                        ' From here to belastungstestAktiv every value is a Boolean. All of them
                        ' travel in the second PS5B event.
                        Dim errNoInU As Boolean
                        Dim errWrongInU As Boolean
                        Dim errOut1F As Boolean
                        Dim errOut2F As Boolean
                        Dim errOut3F As Boolean
                        Dim errHighOutI As Boolean
                        Dim errHighPcbTemp As Boolean
                        Dim errFaultyChargeU As Boolean
                        Dim errFaultyS1 As Boolean
                        Dim errNoAccu As Boolean
                        Dim errFaultyAccuF As Boolean
                        Dim errFaultyAccu As Boolean
                        Dim errFaultyAccuOl As Boolean
                        Dim errEmptyAccu As Boolean
                        Dim errExtTempSensor As Boolean
                        Dim errNoCommAl1 As Boolean
                        Dim errNoCommAl2 As Boolean
                        Dim errOutU As Boolean
                        Dim al1State As Boolean
                        Dim al2State As Boolean
                        Dim errOut1Fet As Boolean
                        Dim errOut2Fet As Boolean
                        Dim errOut3Fet As Boolean
                        Dim errNoCommElSi As Boolean
                        Dim errExtTemp As Boolean
                        Dim belastungstestAktiv As Boolean

                        Dim led1 As Boolean
                        Dim led2 As Boolean
                        Dim led3 As Boolean
                        Dim led4 As Boolean
                        Dim errOut As Boolean
                        ' inputOpenState is a Byte, gesamtStromMa24H an Integer and unitNo a
                        ' Short. unitNo is the first output of the parse although it is declared
                        ' last.
                        Dim inputOpenState As Byte
                        Dim gesamtStromMa24H As Integer
                        Dim unitNo As Short

                        ' A single parse fills every PS5B output. Near the end batteryType comes
                        ' before akkuLaufzeit, and gesamtStromMa24H is last.
                        ReturnCode = myLORVITOR.PCIF_xPS5Bstatus(messageString, unitNo, akkuSpannung, akkuEndLadeSpannung, ps5Temp, ps5Strom1mA, ps5Strom2mA, ps5Strom3mA, gesamtStromMa, akkuStrom, akkuTemperatur, sensor1, sensor2, chargeUsoll, accuTestImA, accuTestDropU, accuTestTime, errNoInU, errWrongInU, errOut1F, errOut2F, errOut3F, errHighOutI, errHighPcbTemp, errFaultyChargeU, errFaultyS1, errNoAccu, errFaultyAccuF, errFaultyAccu, errFaultyAccuOl, errEmptyAccu, errExtTempSensor, errNoCommAl1, errNoCommAl2, errOutU, al1State, al2State, errOut1Fet, errOut2Fet, errOut3Fet, errNoCommElSi, errExtTemp, belastungstestAktiv, led1, led2, led3, led4, errOut, inputOpenState, batteryType, akkuLaufzeit, gesamtStromMa24H)

                        ' The first event carries unitNo and the fifteen string readings, ending
                        ' with accuTestTime.
                        RaiseEvent PCIfPS5Bstatus1(whichConnection, ReturnCode, unitNo, akkuSpannung, akkuEndLadeSpannung, ps5Temp, ps5Strom1mA, ps5Strom2mA, ps5Strom3mA, gesamtStromMa, akkuStrom, akkuTemperatur, sensor1, sensor2, chargeUsoll, accuTestImA, accuTestDropU, accuTestTime)
                        ' The second event carries the twenty-six Booleans, from errNoInU to
                        ' belastungstestAktiv, in the parser's order.
                        RaiseEvent PCIfPS5Bstatus2(whichConnection, ReturnCode, errNoInU, errWrongInU, errOut1F, errOut2F, errOut3F, errHighOutI, errHighPcbTemp, errFaultyChargeU, errFaultyS1, errNoAccu, errFaultyAccuF, errFaultyAccu, errFaultyAccuOl, errEmptyAccu, errExtTempSensor, errNoCommAl1, errNoCommAl2, errOutU, al1State, al2State, errOut1Fet, errOut2Fet, errOut3Fet, errNoCommElSi, errExtTemp, belastungstestAktiv)
                        ' Unlike the first two, this event carries neither whichConnection nor
                        ' ReturnCode. A handler that needs them has to take them from the two
                        ' events raised just before it on the same call.
                        RaiseEvent PCIfPS5Bstatus3(led1, led2, led3, led4, errOut, inputOpenState, batteryType, akkuLaufzeit, gesamtStromMa24H)

                    Case PCIF_CMD.PSU_DATABASE
                        Dim unitNo As Short
                        Dim whichDb As Byte
                        Dim dbData As String = ""
                        ' The two analog values are Singles, so handlers receive floating-point
                        ' numbers. einheit and einheitenFormat follow as strings.
                        Dim an10Vvalue As Single
                        Dim an110Vvalue As Single
                        Dim einheit As String = ""
                        Dim einheitenFormat As String = ""

                        ' The call order equals the Dim order: unit, database selector, data
                        ' string, the two Singles, then the two strings.
                        ReturnCode = myLORVITOR.PCIF_xPSUDatabase(messageString, unitNo, whichDb, dbData, an10Vvalue, an110Vvalue, einheit, einheitenFormat)
                        RaiseEvent PCIfPSUDatabase(whichConnection, ReturnCode, unitNo, whichDb, dbData, an10Vvalue, an110Vvalue, einheit, einheitenFormat)
                    Case PCIF_CMD.GET_PSU_STATUS_RESPONSE

                        Dim unitNo As Short
                        Dim akkuSpannung As String = ""
                        Dim PSUstrom As String = ""
                        Dim PSUtemp As String = ""
                        Dim PSUac As String = ""
                        Dim PSUstrom2 As String = ""
                        Dim PSUstrom3 As String = ""
                        ' Every reading after unitNo is a String, in Dim order.
                        ReturnCode = myLORVITOR.PCIF_xPSUstatus(messageString, unitNo, akkuSpannung, PSUstrom, PSUtemp, PSUac, PSUstrom2, PSUstrom3)
                        RaiseEvent PCIfPSUstatus(whichConnection, ReturnCode, unitNo, akkuSpannung, PSUstrom, PSUtemp, PSUac, PSUstrom2, PSUstrom3)

                    Case PCIF_CMD.GET_NX1_STATUS_RESPONSE

                        Dim akkuVoltage As String = ""
                        Dim akkuCurrentI As String = ""
                        Dim totalCurrentI As String = ""
                        Dim busVoltage As String = ""
                        Dim sensorValue As String = ""
                        Dim gesamtStromMa24H As Integer
                        Dim saboState As Boolean
                        Dim extSaboState As Boolean
                        Dim failAC As Boolean
                        Dim akkuExists As Boolean
                        Dim akkuOverload As Boolean
                        Dim state5V As Boolean
                        Dim currentHigh As Boolean
                        Dim busUstate As Boolean
                        Dim led1State As Boolean
                        Dim led2State As Boolean
                        Dim led3State As Boolean
                        Dim inputStates As String = ""
                        Dim outputStates As String = ""
                        Dim PCBtemp As String = ""
                        Dim akkuLaufzeit As String = ""
                        ' firmwareVersion is a Byte that the parser fills just before
                        ' akkuLaufzeit, not in Dim position.
                        Dim firmwareVersion As Byte
                        Dim unitNo As Short
                        ' unitNo is declared last but filled first. The eleven Booleans from
                        ' saboState to led3State sit between the string readings and the
                        ' inputStates and outputStates strings.
                        ReturnCode = myLORVITOR.PCIF_xNX1status(messageString, unitNo, akkuVoltage, akkuCurrentI, totalCurrentI, busVoltage, sensorValue, saboState, extSaboState, failAC, akkuExists, akkuOverload, state5V, currentHigh, busUstate, led1State, led2State, led3State, inputStates, outputStates, PCBtemp, firmwareVersion, akkuLaufzeit, gesamtStromMa24H)
                        ' The event repeats the parser's output order, with unitNo first and
                        ' gesamtStromMa24H last.
                        RaiseEvent PCIfNX1status(whichConnection, ReturnCode, unitNo, akkuVoltage, akkuCurrentI, totalCurrentI, busVoltage, sensorValue, saboState, extSaboState, failAC, akkuExists, akkuOverload, state5V, currentHigh, busUstate, led1State, led2State, led3State, inputStates, outputStates, PCBtemp, firmwareVersion, akkuLaufzeit, gesamtStromMa24H)


                    Case PCIF_CMD.RE_INIT_UNIT_RESPONSE
                        ' Status only, with no locals.
                        ReturnCode = myLORVITOR.PCIF_xReInitUnit_Response(messageString)
                        RaiseEvent PCIfReInitUnitResponse(whichConnection, ReturnCode)

                    Case PCIF_CMD.RESET_DETECTOR_RESPONSE
                        Dim areaID As Short
                        ' The only output is the areaID, a Short.
                        ReturnCode = myLORVITOR.PCIF_xResetDetector_Response(messageString, areaID)
                        RaiseEvent PCIfResetDetectorResponse(whichConnection, ReturnCode, areaID)

                    Case PCIF_CMD.SAVE_LOG_TO_FILE_RESPONSE
                        Dim endCMUpos As Integer
                        ' endCMUpos is an Integer, the only value besides the status.
                        ReturnCode = myLORVITOR.PCIF_xPCIF_SaveLogs2File_done(messageString, endCMUpos)
                        RaiseEvent PCIfSaveLogs2FileResponse(whichConnection, ReturnCode, endCMUpos)

                    Case PCIF_CMD.SAVE_PSU_TO_FILE_RESPONSE
                        ' Status only, like the other save response.
                        ReturnCode = myLORVITOR.PCIF_xPCIF_SavePSU2File_done(messageString)
                        RaiseEvent PCIfSavePSUs2FileResponse(whichConnection, ReturnCode)

                    Case PCIF_CMD.SEARCH_USER_RESPONSE
                        Dim userID As Integer
                        Dim userName As String = ""
                        ' userID, an Integer, comes before userName in both the call and the
                        ' event.
                        ReturnCode = myLORVITOR.PCIF_xSearchUser_Reponse(messageString, userID, userName)
                        RaiseEvent PCIFSearchUserReponse(whichConnection, ReturnCode, userID, userName)

                    Case PCIF_CMD.SEND_CONFIG_FILE_RESPONSE
                        ' Status only.
                        ReturnCode = myLORVITOR.PCIF_xSendConfigFile_Response(messageString)
                        RaiseEvent PCIfSendConfigFileResponse(whichConnection, ReturnCode)

                    Case PCIF_CMD.GET_SENSOR_VALUE_RESPONSE
                        Dim unitNo As Short
                        Dim sensorValue1 As Byte
                        Dim sensorValue2 As Byte
                        Dim sensorStrom As Byte

                        ' The three sensor readings are Bytes, following unitNo.
                        ReturnCode = myLORVITOR.PCIF_xSensorValue(messageString, unitNo, sensorValue1, sensorValue2, sensorStrom)
                        RaiseEvent PCIfSensorValue(whichConnection, ReturnCode, unitNo, sensorValue1, sensorValue2, sensorStrom)

                    Case PCIF_CMD.GET_THS_VALUE_RESPONSE
                        Dim unitID As Short
                        Dim temperature As Short
                        Dim humidity As Byte
                        ' The four temperature levels are Integers, while the four humidity levels
                        ' declared below are Shorts. temperature itself is a Short and humidity a
                        ' Byte.
                        Dim temperatureWarningUpperLevel As Integer
                        Dim temperatureWarningLowerLevel As Integer
                        Dim temperatureAlarmUpperLevel As Integer
                        Dim temperatureAlarmLowerLevel As Integer
                        Dim humidityWarningUpperLevel As Short
                        Dim humidityWarningLowerLevel As Short
                        Dim humidityAlarmUpperLevel As Short
                        Dim humidityAlarmLowerLevel As Short
                        Dim unitIDnumber As Integer
                        Dim an1Value As Byte
                        ' an1Value is the Byte form and an1Realvalue a Single. Both are forwarded
                        ' side by side.
                        Dim an1Realvalue As Single
                        Dim unitName As String = ""
                        Dim einheitenname As String = ""
                        Dim anzeigeFormat As String = ""

                        ' unitName is filled after humidityAlarmLowerLevel and before
                        ' unitIDnumber, not in Dim order. The event uses the call's order.
                        ReturnCode = myLORVITOR.PCIF_xSensorValues(messageString,
                                                        unitID,
                                                        temperature,
                                                        humidity,
                                                        temperatureWarningUpperLevel,
                                                        temperatureWarningLowerLevel,
                                                        temperatureAlarmUpperLevel,
                                                        temperatureAlarmLowerLevel,
                                                        humidityWarningUpperLevel,
                                                        humidityWarningLowerLevel,
                                                        humidityAlarmUpperLevel,
                                                        humidityAlarmLowerLevel,
                                                        unitName,
                                                        unitIDnumber,
                                                        an1Value,
                                                        an1Realvalue,
                                                        einheitenname,
                                                        anzeigeFormat)
                        ' Seventeen values follow ReturnCode, in exactly the parser's order, from
                        ' unitID to anzeigeFormat.
                        RaiseEvent PCIfSensorValues(whichConnection,
                                                         ReturnCode,
                                                         unitID,
                                                         temperature,
                                                         humidity,
                                                         temperatureWarningUpperLevel,
                                                         temperatureWarningLowerLevel,
                                                         temperatureAlarmUpperLevel,
                                                         temperatureAlarmLowerLevel,
                                                         humidityWarningUpperLevel,
                                                         humidityWarningLowerLevel,
                                                         humidityAlarmUpperLevel,
                                                         humidityAlarmLowerLevel,
                                                         unitName,
                                                         unitIDnumber,
                                                         an1Value,
                                                         an1Realvalue,
                                                         einheitenname,
                                                         anzeigeFormat)

                    Case PCIF_CMD.SET_SERVICE_LEVEL_RESPONSE
                        Dim newServiceLevel As Byte
                        ' newServiceLevel is a Byte, the same type as serviceLevel in the get
                        ' response below.
                        ReturnCode = myLORVITOR.PCIF_xSetServiceLevel_Response(messageString, newServiceLevel)
                        RaiseEvent PCIfSetServiceLevelResponse(whichConnection, ReturnCode, newServiceLevel)

                    Case PCIF_CMD.SET_OUTPUT_TEST_OFF_RESPONSE
                        ' Status only.
                        ReturnCode = myLORVITOR.PCIF_xSetOutputTestsOff_Response(messageString)
                        RaiseEvent PCIFSetOutputTestsOffResponse(whichConnection, ReturnCode)

                    Case PCIF_CMD.GET_SERVICE_LEVEL_RESPONSE
                        Dim serviceLevel As Byte
                        ' serviceLevel is a Byte, forwarded on its own.
                        ReturnCode = myLORVITOR.PCIF_xServiceLevel(messageString, serviceLevel)
                        RaiseEvent PCIFServiceLevel(whichConnection, ReturnCode, serviceLevel)

                    Case PCIF_CMD.SET_AREA_STATE_RESPONSE
                        Dim areaID As Short
                        Dim setAreaResponse As Integer
                        Dim openInputList As String = ""
                        Dim areaList As String = ""
                        ' setAreaResponse is an Integer here, while the other area responses use
                        ' Byte status fields. openInputList and areaList are strings.
                        ReturnCode = myLORVITOR.PCIF_xSetArea_Response(messageString, areaID, setAreaResponse, openInputList, areaList)
                        RaiseEvent PCIfSetAreaResponse(whichConnection, ReturnCode, areaID, setAreaResponse, openInputList, areaList)

                    Case PCIF_CMD.SET_OUTPUT_RESPONSE
                        Dim outputID As Short
                        ' The only output is outputID, a Short.
                        ReturnCode = myLORVITOR.PCIF_xSetOutput_Response(messageString, outputID)
                        RaiseEvent PCIfSetOutputResponse(whichConnection, ReturnCode, outputID)

                    Case PCIF_CMD.SET_XML_FIELD_RESPONSE
                        Dim XMLfileName As String = ""
                        Dim fieldName As String = ""
                        Dim newValue As String = ""
                        Dim recordNumber As Integer
                        ' recordNumber is passed second, between XMLfileName and fieldName, as in
                        ' the get-field response.
                        ReturnCode = myLORVITOR.PCIF_xSetXMLfield_Response(messageString, XMLfileName, recordNumber, fieldName, newValue)

                        RaiseEvent PCIfSetXMLfieldResponse(whichConnection, ReturnCode, XMLfileName, recordNumber, fieldName, newValue)
                    Case PCIF_CMD.SIMULATE_INPUT_STATE_CHANGE_RESPONSE
                        Dim moreResult As Byte
                        Dim inputID As Short
                        ' moreResult, a Byte, is passed before inputID although it is declared
                        ' first. The event keeps that order.
                        ReturnCode = myLORVITOR.PCIF_xSimulateInputStateChange_Response(messageString, moreResult, inputID)
                        RaiseEvent PCIfSimulateInputStateChangeResponse(whichConnection, ReturnCode, moreResult, inputID)

                    Case PCIF_CMD.GET_SYSTEM_STATUS_RESPONSE

                        ' The values down to PCcontrolPanelHideDuressTime are filled by the first
                        ' of two parses of the same message text.
                        Dim freeMemKBytes As Integer
                        Dim noOfAlarmTypes As Short
                        Dim noOfAreas As Short
                        Dim noOfAreaStates As Short
                        Dim noOfInpProfs As Short
                        Dim noOfInputs As Short
                        Dim noOfMmi As Short
                        Dim noOfOutputs As Short
                        Dim noOfPrinters As Short
                        Dim noOfSpecialdays As Short
                        Dim noOfTimeProfs As Short
                        Dim noOfUnits As Short
                        Dim noOfUserProfs As Short
                        Dim noOfUsers As Integer
                        Dim dateOfLastRestart As Integer
                        Dim version As Short
                        Dim noAlarmlog As Short
                        Dim noUserlog As Short
                        Dim noInternallog As Short
                        Dim perfCounterFormula As Short
                        Dim perfCounterCom As Short
                        Dim perfCounterTotal As Short
                        Dim perfCounterPCif As Short
                        Dim configChangedUnits As Boolean
                        Dim configChangedUsers As Boolean
                        Dim configChangedUserProfs As Boolean
                        Dim configChangedTimeprofs As Boolean
                        Dim configChangedSpecialdays As Boolean
                        Dim configChangedComplete As Boolean
                        Dim configVersion As Integer
                        Dim customerName As String = ""
                        Dim freeDisk As Integer
                        Dim freeFlash As Integer
                        Dim lastChange As Integer
                        Dim CRDused As Byte
                        Dim usedLanguages As String = ""
                        Dim scrambledCodesUsed As Byte
                        Dim performanceCounterSecondsTimer As Short
                        Dim busTraffic As String = ""
                        Dim CRDwithKey As Short
                        Dim numberCounters As Short
                        Dim onlyAllowUsersBySims As Byte
                        Dim isInSiemensMode As Byte
                        Dim areaGroupsConfig As String = ""
                        Dim networkSetup As String = ""
                        Dim minorVersion As String = ""
                        Dim slaveStatus As Integer
                        Dim kernelVersion As String = ""
                        Dim networkSetupMasterIP As String = ""
                        Dim systemLicence As String = ""
                        Dim systemLicenseFileDate As String = ""
                        Dim systemMacAddress As String = ""
                        Dim serialNumberCPU As String = ""
                        Dim systemMacAddress2 As String = ""
                        Dim numberOfAccessRings As Short
                        Dim numberOfTPAs As Short
                        Dim numberOfIOS As Short
                        Dim PCcontrolPanelLightMode As Integer
                        Dim PCcontrolPanelHideDuressTime As Integer
                        ' The Byte this first parse returns is not kept. ReturnCode in all four
                        ' events comes from the second parse.
                        myLORVITOR.PCIF_xGetSystemStatus_Response(messageString, freeMemKBytes, noOfAlarmTypes, noOfAreas, noOfAreaStates, noOfInpProfs, noOfInputs, noOfMmi, noOfOutputs, noOfPrinters, noOfSpecialdays, noOfTimeProfs, noOfUnits, noOfUserProfs, noOfUsers, dateOfLastRestart, version, noAlarmlog, noUserlog, noInternallog, perfCounterFormula, perfCounterCom, perfCounterTotal, perfCounterPCif, configChangedUnits, configChangedUsers, configChangedUserProfs, configChangedTimeprofs, configChangedSpecialdays, configChangedComplete, configVersion, customerName, freeDisk, freeFlash, lastChange, CRDused, usedLanguages, scrambledCodesUsed, performanceCounterSecondsTimer, busTraffic, CRDwithKey, numberCounters, onlyAllowUsersBySims, isInSiemensMode, areaGroupsConfig, networkSetup, minorVersion, slaveStatus, kernelVersion, networkSetupMasterIP, systemLicence, systemLicenseFileDate, systemMacAddress, serialNumberCPU, numberOfAccessRings, numberOfTPAs, numberOfIOS, PCcontrolPanelLightMode, PCcontrolPanelHideDuressTime)

                        ' This second group of values is declared after the first parse has run
                        ' and is filled by the second parser.
                        Dim defaultDuress As String = ""
                        Dim randomCodeLength As Byte
                        Dim logAlarmFromDate As Integer
                        Dim logAlarmToDate As Integer
                        Dim logUserFromDate As Integer
                        Dim logUserToDate As Integer
                        Dim logInternalFromDate As Integer
                        Dim logInternalToDate As Integer
                        Dim amountEntriesAlarmLog As Integer
                        Dim amountEntriesUserLog As Integer
                        Dim amountEntriesInternalLog As Integer
                        Dim noUserlogInclArchive As Integer
                        Dim hasSsh As Byte
                        Dim hasIphone As Byte
                        Dim connectedToSlave As Boolean
                        Dim runningMainBackup As Byte
                        Dim numberOfTHSs As Short
                        Dim PCcontrolPanelAreaSorting As String = ""
                        Dim currentCPUload As Byte
                        Dim slaveRunningMode As Byte
                        Dim serviceLevelConfirm As Boolean
                        Dim configInformation As String = ""
                        Dim temperatureCPUcore As Integer
                        Dim temperatureCPUmodule As Integer
                        Dim termSendBufferCount As Integer
                        Dim hasUserCheck As Boolean
                        Dim TBSserverIP As String = ""
                        Dim hasPMX As Boolean
                        Dim variables As String = ""
                        Dim areaTypes As String = ""
                        ' systemMacAddress2 is declared with the first group but is only passed to
                        ' this second parse. It is reported in the fourth event.
                        ReturnCode = myLORVITOR.PCIF_xGetSystemStatus_Response2(messageString, defaultDuress, randomCodeLength, logAlarmFromDate, logAlarmToDate, logUserFromDate, logUserToDate, logInternalFromDate, logInternalToDate, amountEntriesAlarmLog, amountEntriesUserLog, amountEntriesInternalLog, noUserlogInclArchive, hasSsh, hasIphone, connectedToSlave, runningMainBackup, numberOfTHSs, PCcontrolPanelAreaSorting, currentCPUload, slaveRunningMode, serviceLevelConfirm, configInformation, temperatureCPUcore, temperatureCPUmodule, termSendBufferCount, systemMacAddress2, hasUserCheck, TBSserverIP, hasPMX, variables, areaTypes)

                        ' Ereignis vorbereiten
                        RaiseEvent PCIfSystemStatusResponse1(whichConnection, ReturnCode, freeMemKBytes, noOfAlarmTypes, noOfAreas, noOfAreaStates, noOfInpProfs, noOfInputs, noOfMmi, noOfOutputs, noOfPrinters, noOfSpecialdays, noOfTimeProfs, noOfUnits, noOfUserProfs, noOfUsers, dateOfLastRestart, version, noAlarmlog, noUserlog, noInternallog, perfCounterFormula, perfCounterCom, perfCounterTotal, perfCounterPCif, configChangedUnits, configChangedUsers, configChangedUserProfs, configChangedTimeprofs, configChangedSpecialdays)
                        ' The values of both parses are split over four events, raised in order 1
                        ' to 4. PCcontrolPanelLightMode and PCcontrolPanelHideDuressTime come from
                        ' the first parse but travel in the third event.
                        RaiseEvent PCIfSystemStatusResponse2(whichConnection, ReturnCode, configChangedComplete, configVersion, customerName, freeDisk, freeFlash, lastChange, CRDused, usedLanguages, scrambledCodesUsed, performanceCounterSecondsTimer, busTraffic, CRDwithKey, numberCounters, onlyAllowUsersBySims, isInSiemensMode, areaGroupsConfig, networkSetup, minorVersion, slaveStatus, kernelVersion, networkSetupMasterIP, systemLicence, systemLicenseFileDate, systemMacAddress, serialNumberCPU, numberOfAccessRings, numberOfTPAs, numberOfIOS)
                        ' The third event carries the two control-panel values from the first
                        ' parse, then the second parse's values up to termSendBufferCount.
                        RaiseEvent PCIfSystemStatusResponse3(whichConnection, ReturnCode, PCcontrolPanelLightMode, PCcontrolPanelHideDuressTime, defaultDuress, randomCodeLength, logAlarmFromDate, logAlarmToDate, logUserFromDate, logUserToDate, logInternalFromDate, logInternalToDate, amountEntriesAlarmLog, amountEntriesUserLog, amountEntriesInternalLog, noUserlogInclArchive, hasSsh, hasIphone, connectedToSlave, runningMainBackup, numberOfTHSs, PCcontrolPanelAreaSorting, currentCPUload, slaveRunningMode, serviceLevelConfirm, configInformation, temperatureCPUcore, temperatureCPUmodule, termSendBufferCount)
                        ' The fourth event carries the values the second parse filled after
                        ' termSendBufferCount, starting with systemMacAddress2.
                        RaiseEvent PCIfSystemStatusResponse4(whichConnection, ReturnCode, systemMacAddress2, hasUserCheck, TBSserverIP, hasPMX, variables, areaTypes)

                    Case PCIF_CMD.TERMINAL_MESSAGE
                        Dim printString As String = ""
                        ' printString is the only output, forwarded as one string.
                        ReturnCode = myLORVITOR.PCIF_xTerminalMessage(messageString, printString)
                        RaiseEvent PCIfTerminalMessage(whichConnection, ReturnCode, printString)

                    Case PCIF_CMD.TEST_AREA_RESPONSE
                        Dim areaID As Short
                        Dim setAreaResponse As Integer
                        Dim openInputList As String = ""
                        Dim areaList As String = ""
                        ' The outputs have the same types and order as in the set-area response:
                        ' areaID, an Integer setAreaResponse, then two list strings.
                        ReturnCode = myLORVITOR.PCIF_xTestArea_Response(messageString, areaID, setAreaResponse, openInputList, areaList)
                        RaiseEvent PCIfTestAreaResponse(whichConnection, ReturnCode, areaID, setAreaResponse, openInputList, areaList)

                    Case PCIF_CMD.GET_SET_TIME_RESPONSE
                        Dim setGet As Byte
                        Dim systemTime As Integer
                        ' setGet is a Byte and systemTime an Integer. The same event is raised
                        ' whatever setGet holds.
                        ReturnCode = myLORVITOR.PCIF_xTime_Response(messageString, setGet, systemTime)
                        RaiseEvent PCIfTimeResponse(whichConnection, ReturnCode, setGet, systemTime)

                    Case PCIF_CMD.GET_UNIT_INFO_RESPONSE
                        Dim unitAddress As String = ""
                        Dim FUEalarmTime As Integer
                        Dim unitPower As Byte
                        Dim unitOnline As Byte
                        Dim unitID As Short
                        Dim unitType As String = ""
                        Dim unitName As String = ""
                        Dim lastPower As String = ""
                        Dim errorRate As String = ""
                        ' unitType is filled second although it is declared sixth, and
                        ' FUEalarmTime is filled last although it is declared second. The event
                        ' keeps the call's order.
                        ReturnCode = myLORVITOR.PCIF_xUnitInfoResponse(messageString, unitAddress, unitType, unitPower, unitOnline, unitID, unitName, lastPower, errorRate, FUEalarmTime)
                        RaiseEvent PCIfUnitInfoResponse(whichConnection, ReturnCode, unitAddress, unitType, unitPower, unitOnline, unitID, unitName, lastPower, errorRate, FUEalarmTime)

                    Case PCIF_CMD.GET_USER_PROFILE_RESPONSE
                        Dim userProfileID As Short
                        Dim name As String = ""
                        Dim alwaysAccess As Byte
                        Dim timeProfileID As Short
                        Dim areaOps As String = ""
                        Dim ackAlarms As String = ""
                        Dim disableInputProfiles As String = ""
                        Dim commands As String = ""
                        Dim userCreate As String = ""
                        Dim MMIlist As String = ""
                        Dim onlyService As String = ""
                        Dim disarmAreasInBlocktime As String = ""
                        Dim areaGroups As String = ""
                        Dim plusAreasWithGroups As String = ""
                        Dim ackAlarmAreas As String = ""
                        Dim allowAddAreas As String = ""
                        Dim limitAreasLORVITOR As String = ""
                        Dim limitAreasPCbed As String = ""
                        Dim limitAreasTPA As String = ""
                        Dim limitAreasIOS As String = ""
                        Dim limitAreasSSH As String = ""
                        Dim userPlusAreas As String = ""
                        Dim limitTimeProfilesLORVITOR As String = ""
                        Dim limitTimeProfilesPCbed As String = ""
                        Dim limitTimeProfilesTPA As String = ""
                        Dim limitTimeProfilesIOS As String = ""
                        Dim limitTimeProfilesSSH As String = ""
                        Dim limitTHSnox As String = ""
                        Dim limitTHSpcBed As String = ""
                        Dim limitTHStpa As String = ""
                        Dim limitTHSios As String = ""
                        Dim limitTHSssh As String = ""
                        Dim limitCRDnox As String = ""
                        Dim limitCRDpcBed As String = ""
                        Dim limitCRDtpa As String = ""
                        Dim limitCRDios As String = ""
                        Dim limitCRDssh As String = ""
                        ' The explicit 0 equals the Byte default. It only makes the starting value
                        ' visible.
                        Dim alsoBlocked As Byte = 0
                        Dim autoDisableUser As Boolean
                        Dim autoDisableUserTimeDays As Integer
                        ' Forty outputs are filled in exactly the Dim order: scalar settings
                        ' first, then the area lists, then the limit lists in blocks for areas,
                        ' time profiles, THS and CRD, then the three trailing values.
                        ReturnCode = myLORVITOR.PCIF_xUserProfile(messageString,
                                                       userProfileID,
                                                       name,
                                                       alwaysAccess,
                                                       timeProfileID,
                                                       areaOps,
                                                       ackAlarms,
                                                       disableInputProfiles,
                                                       commands,
                                                       userCreate,
                                                       MMIlist,
                                                       onlyService,
                                                       disarmAreasInBlocktime,
                                                       areaGroups,
                                                       plusAreasWithGroups,
                                                       ackAlarmAreas,
                                                       allowAddAreas,
                                                       limitAreasLORVITOR,
                                                       limitAreasPCbed,
                                                       limitAreasTPA,
                                                       limitAreasIOS,
                                                       limitAreasSSH,
                                                       userPlusAreas,
                                                       limitTimeProfilesLORVITOR,
                                                       limitTimeProfilesPCbed,
                                                       limitTimeProfilesTPA,
                                                       limitTimeProfilesIOS,
                                                       limitTimeProfilesSSH,
                                                       limitTHSnox,
                                                       limitTHSpcBed,
                                                       limitTHStpa,
                                                       limitTHSios,
                                                       limitTHSssh,
                                                       limitCRDnox,
                                                       limitCRDpcBed,
                                                       limitCRDtpa,
                                                       limitCRDios,
                                                       limitCRDssh,
                                                       alsoBlocked,
                                                       autoDisableUser,
                                                       autoDisableUserTimeDays)
                        ' The event lists the forty values in the same order as the parser call. A
                        ' field added to one must be added at the same position in the other.
                        RaiseEvent PCIfUserProfile(whichConnection,
                                                        ReturnCode,
                                                        userProfileID,
                                                        name,
                                                        alwaysAccess,
                                                        timeProfileID,
                                                        areaOps,
                                                        ackAlarms,
                                                        disableInputProfiles,
                                                        commands,
                                                        userCreate,
                                                        MMIlist,
                                                        onlyService,
                                                        disarmAreasInBlocktime,
                                                        areaGroups,
                                                        plusAreasWithGroups,
                                                        ackAlarmAreas,
                                                        allowAddAreas,
                                                        limitAreasLORVITOR,
                                                        limitAreasPCbed,
                                                        limitAreasTPA,
                                                        limitAreasIOS,
                                                        limitAreasSSH,
                                                        userPlusAreas,
                                                        limitTimeProfilesLORVITOR,
                                                        limitTimeProfilesPCbed,
                                                        limitTimeProfilesTPA,
                                                        limitTimeProfilesIOS,
                                                        limitTimeProfilesSSH,
                                                        limitTHSnox,
                                                        limitTHSpcBed,
                                                        limitTHStpa,
                                                        limitTHSios,
                                                        limitTHSssh,
                                                        limitCRDnox,
                                                        limitCRDpcBed,
                                                        limitCRDtpa,
                                                        limitCRDios,
                                                        limitCRDssh,
                                                        alsoBlocked,
                                                        autoDisableUser,
                                                        autoDisableUserTimeDays)
                    ' userID is parsed first, and its value decides below which event is
                    ' raised.
                    Case PCIF_CMD.GET_USER_RESPONSE
                        ' userID is an Integer, so the marker values 31000 and 31001 tested below
                        ' fit without overflow.
                        Dim userID As Integer
                        Dim getInfo As Byte
                        Dim userCode As String = ""
                        Dim autoCode As String = ""
                        Dim userProfile As Short
                        Dim language As Byte
                        Dim validityStart As Integer
                        Dim validityEnd As Integer
                        Dim userName As String = ""
                        Dim userProfileName As String = ""
                        Dim useDuress As Byte
                        Dim scrambledCode As Byte
                        Dim plusAreasWithGroups As String = ""
                        Dim codeOnce As Byte
                        Dim info As String = ""
                        Dim rawCode As String = ""
                        Dim userProfileAreaOps As String = ""
                        Dim userProfileAreaGroups As String = ""
                        Dim plusAreas As String = ""
                        Dim autoCodeRaw As String = ""
                        Dim loginName As String = ""
                        Dim password As String = ""
                        Dim configuration As Byte
                        ' All twenty-three outputs are filled before the userID is examined. For
                        ' the marker IDs, most of them are dropped.
                        ReturnCode = myLORVITOR.PCIF_xUsers(messageString,
                                                 userID,
                                                 getInfo,
                                                 userCode,
                                                 autoCode,
                                                 userProfile,
                                                 language,
                                                 validityStart,
                                                 validityEnd,
                                                 userName,
                                                 userProfileName,
                                                 useDuress,
                                                 scrambledCode,
                                                 plusAreasWithGroups,
                                                 codeOnce,
                                                 info,
                                                 rawCode,
                                                 userProfileAreaOps,
                                                 userProfileAreaGroups,
                                                 plusAreas,
                                                 autoCodeRaw,
                                                 loginName,
                                                 password, configuration)
                        ' The userID values 31000 and 31001 raise PCIfUsersCompleteEvent with
                        ' only getInfo and userName. Every other value raises the full per-user
                        ' event.
                        Select Case userID
                            Case 31000
                                ' For 31000 the handler receives the parsed getInfo and userName.
                                ' The other parsed user fields are not forwarded.
                                RaiseEvent PCIfUsersComplete(whichConnection, ReturnCode, getInfo, userName)
                            ' This code passes a fixed 100 in the getInfo position, where 31000
                            ' passes the parsed getInfo.
                            Case 31001
                                RaiseEvent PCIfUsersComplete(whichConnection, ReturnCode, 100, userName)
                            ' Any userID other than 31000 or 31001, including 0 left by a parse
                            ' that did not set it, goes to the full per-user event.
                            Case Else
                                ' Only this event also carries the raw messageString, placed
                                ' between password and configuration.
                                RaiseEvent PCIfUsers(whichConnection, ReturnCode, userID, getInfo, userCode, autoCode, userProfile, language, validityStart, validityEnd, userName, userProfileName, useDuress, scrambledCode, plusAreasWithGroups, codeOnce, info, rawCode, userProfileAreaOps, userProfileAreaGroups, plusAreas, autoCodeRaw, loginName, password, messageString, configuration)

                        End Select

                    Case PCIF_CMD.GET_WARNING_RESPONSE
                        Dim warningID As Short
                        Dim dateTime As Integer
                        Dim warningType As Byte
                        Dim id As Short
                        Dim userName As String = ""
                        ' warningType is a Byte, id a Short and dateTime an Integer. userName is
                        ' last.
                        ReturnCode = myLORVITOR.PCIF_xWarning(messageString, warningID, dateTime, warningType, id, userName)
                        RaiseEvent PCIfWarning(whichConnection, ReturnCode, warningID, dateTime, warningType, id, userName)

                    Case PCIF_CMD.WRITE_FILE_RESPONSE
                        Dim fileName As String = ""
                        Dim options As Byte
                        Dim writtenBytes As Integer

                        ' options is a Byte and writtenBytes an Integer, filled after fileName.
                        ReturnCode = myLORVITOR.PCIF_xWriteFile_Response(messageString, fileName, options, writtenBytes)

                        RaiseEvent PCIfWriteFileResponse(whichConnection, ReturnCode, fileName, options, writtenBytes)

                    Case PCIF_CMD.UPDATE_AREA_GROUP_RESPONSE
                        ' Status only.
                        ReturnCode = myLORVITOR.PCIF_xUpdateAreaGroups_Response(messageString)
                        RaiseEvent PCIfUpdateAreaGroupsResponse(whichConnection, ReturnCode)

                    Case PCIF_CMD.UPDATE_VARIABLES_RESPONSE
                        ' Status only.
                        ReturnCode = myLORVITOR.PCIF_xUpdateVariables_Response(messageString)
                        RaiseEvent PCIfUpdateVariablesResponse(whichConnection, ReturnCode)

                    Case PCIF_CMD.LSN_RESPONSE
                        Dim gatewayAddress As Integer
                        Dim cmd As Byte
                        Dim para As String = ""
                        ' cmd is a plain Byte here, whereas the PMX case below declares its cmd
                        ' with the PMX_CMD type.
                        ReturnCode = myLORVITOR.PCIF_xLSNResponse(messageString, gatewayAddress, cmd, para)
                        RaiseEvent PCIFLSNResponse(whichConnection, ReturnCode, gatewayAddress, cmd, para)

                    Case PCIF_CMD.XML_FILE_CHANGED
                        Dim XMLfileName As String = ""
                        ' The only output is the changed XML file's name.
                        ReturnCode = myLORVITOR.PCIF_xXMLfileChanged(messageString, XMLfileName)
                        RaiseEvent PCifXMLfileChanged(whichConnection, ReturnCode, XMLfileName)

                    Case PCIF_CMD.PMX_RESPONSE
                        Dim accessPointID As Byte = 0
                        ' cmd is declared with the PMX_CMD type, so the parser fills a value of
                        ' that type. accessPointID starts at an explicit 0.
                        Dim cmd As PMX_CMD
                        Dim para As String = ""
                        ReturnCode = myLORVITOR.PCIF_xPMXResponse(messageString, accessPointID, cmd, para)
                        RaiseEvent PCIFPMXResponse(whichConnection, ReturnCode, accessPointID, cmd, para)

                    Case PCIF_CMD.CUSTOM_COMMAND_RESPONSE
                        Dim payloadData As String = ""
                        ' The payload comes back as one string and is forwarded unchanged.
                        ReturnCode = myLORVITOR.PCIF_xCustomCommandResponse(messageString, payloadData)
                        RaiseEvent PCIFCustomCommandResponse(whichConnection, ReturnCode, payloadData)

                    Case PCIF_CMD.GET_CMO_STATUS
                        Dim unitNumber As Short
                        ' In a Dim with several names and one As clause, every name gets that
                        ' type, so all six here are Bytes, as are the six on the next line.
                        Dim inputStateHousing, inputStateP2, inputStateP6, inputStateP7, stateReader1, stateReader2 As Byte
                        Dim stateReader1Sabo, stateReader2Sabo, outputStateOC, outputStateRelays, pairingStateReader1, pairingStateReader2 As Byte
                        ' unitNumber is the only Short output here; all the others are Byte.
                        ReturnCode = myLORVITOR.PCIF_xGetCMOstatusResponse(messageString,
                                                                 unitNumber, inputStateHousing,
                                                                 inputStateP2,
                                                                 inputStateP6,
                                                                 inputStateP7,
                                                                 stateReader1,
                                                                 stateReader2,
                                                                 stateReader1Sabo,
                                                                 stateReader2Sabo,
                                                                 outputStateOC,
                                                                 outputStateRelays,
                                                                 pairingStateReader1,
                                                                 pairingStateReader2)
                        ' The event repeats the parser's order: unitNumber, four input states, the
                        ' reader states and their sabo states, the two output states, then the two
                        ' pairing states.
                        RaiseEvent PCifGetCMOstatusResponse(whichConnection, ReturnCode, unitNumber,
                                                                 inputStateHousing,
                                                                 inputStateP2,
                                                                 inputStateP6,
                                                                 inputStateP7,
                                                                 stateReader1,
                                                                 stateReader2,
                                                                 stateReader1Sabo,
                                                                 stateReader2Sabo,
                                                                 outputStateOC,
                                                                 outputStateRelays,
                                                                 pairingStateReader1,
                                                                 pairingStateReader2)


                    ' No event is raised for an unknown type. Processing still falls through to
                    ' IPCommandReceived after the Select.
                    Case Else
                        ' The log line shows the numeric code of the first character of
                        ' messageString. It is written only when myIsDebugging is set, through
                        ' SendLogMessage rather than by raising IPLogMessage directly.
                        If myIsDebugging Then SendLogMessage(whichConnection, "PCIf Unknown Message: " & NOXclass.lorvitorAsc(Left(messageString, 1)))
                End Select
                ' This runs after the type-specific events for every non-empty message, including
                ' unknown types and messages whose parser returned a failure code. It is skipped
                ' whenever anything above threw.
                RaiseEvent IPCommandReceived(whichConnection, typeOfMessage)

            End If
        Catch ex As Exception
            ' ex.ToString includes the exception type, message and stack trace. If an IPLogMessage
            ' handler throws here, that exception leaves this method, because nothing catches it.
            RaiseEvent IPLogMessage(whichConnection, "Error in ProcessClientMessage:" & ex.ToString)
        End Try

    End Sub

End Class
