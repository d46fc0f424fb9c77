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
        ' Any exception ends processing of this message, whether it comes from a parser, from
        ' myIPClient during login or from a handler. Events already raised for the message stay
        ' raised, and IPCommandReceived is not raised.
        Try
            ' An empty array raises nothing at all, not even IPCommandReceived. The read of
            ' message(0) below depends on this check.
            If message.Length > 0 Then
                ' The type is read from the raw byte. The unknown-type log further down reads it
                ' again from the first character of messageString.
                Dim typeOfMessage As Byte = message(0)
                ' Every parser gets the whole message as a string, type included. Character
                ' positions such as the Mid check for type 71 count from that first character.
                Dim messageString As String = NOXclass.BytesToString(message)
                ' Declared once for all cases. Each parser sets it, and it goes out as the second
                ' event argument so handlers can check it before trusting the other values.
                Dim ReturnCode As Byte

                ' Each case pairs one parser with one event, and the event arguments mostly follow
                ' the parser's output order rather than the Dim order. If a parser gains or
                ' reorders outputs, the Dim list, the call and the RaiseEvent must all change
                ' together.
                Select Case typeOfMessage

                    Case 163

                        ' Locals are declared per case. Strings start as "" so a field the parser
                        ' leaves alone reaches the handler as an empty string, not Nothing.
                        ' Numeric fields left alone arrive as 0.
                        Dim userID As Short
                        Dim username As String = ""
                        Dim profileID As Integer
                        Dim profileName As String = ""

                        ReturnCode = myLORVITOR.PCIF_xAccessControlRing(messageString, userID, username, profileID, profileName)
                        RaiseEvent PCIfAccessControlRing(whichConnection, ReturnCode, userID, username, profileID, profileName)

                    Case 123
                        Dim errD As Short
                        Dim spID As Short

                        ReturnCode = myLORVITOR.PCIF_xAddSpecialdayToTimeprofile_Response(messageString, errD, spID)
                        'Ereignis vorbereiten
                        RaiseEvent PCIFAddSpecialdayToTimeprofileResponse(whichConnection, ReturnCode, errD, spID)

                    Case 147
                        Dim pNo As Short
                        Dim userInfo As Short

                        ReturnCode = myLORVITOR.PCIF_xAddToIRISqueue_Response(messageString, pNo, userInfo)
                        RaiseEvent PCIfAddToIRISqueueResponse(whichConnection, ReturnCode, pNo, userInfo)
                    Case 27
                        Dim alarmPoint As String = ""
                        Dim unitID As String = ""
                        Dim userInfo As String = ""
                        Dim status As Short
                        Dim alarmcode As Integer
                        Dim alarmnumber As Short
                        Dim commentType As Short
                        Dim errorcode As Byte
                        Dim alarmFlag1 As Boolean
                        Dim alarmFlag2 As Boolean
                        ' The call order differs from the Dim order: alarmPoint comes after
                        ' errorcode, followed by alarmFlag1, unitID, alarmFlag2 and userInfo. The
                        ' event repeats the call's order.
                        ReturnCode = myLORVITOR.PCIF_xAlarm(messageString, status, alarmcode, alarmnumber, commentType, errorcode, alarmPoint, alarmFlag1, unitID, alarmFlag2, userInfo)
                        RaiseEvent PCIfAlarm(whichConnection, ReturnCode, status, alarmcode, alarmnumber, commentType, errorcode, alarmPoint, alarmFlag1, unitID, alarmFlag2, userInfo)
                    Case 30
                        Dim unitID As Short
                        Dim commentstring As String = ""
                        Dim alarmcode As Integer
                        Dim ackState As Byte
                        Dim alarmnumber As Integer
                        Dim alarmPoint As String = ""
                        ReturnCode = myLORVITOR.PCIF_xAlarmAcknowledged(messageString, unitID, alarmcode, ackState, commentstring, alarmnumber, alarmPoint)
                        RaiseEvent PCIfAlarmAcknowledged(whichConnection, ReturnCode, unitID, alarmcode, ackState, commentstring, alarmnumber, alarmPoint)
                    Case 69
                        Dim unitID As Short
                        Dim name As String = ""
                        Dim comment As String = ""
                        ReturnCode = myLORVITOR.PCIF_xAlarmTypeNames_Response(messageString, unitID, name, comment)
                        RaiseEvent PCifAlarmTypeNamesResponse(whichConnection, ReturnCode, unitID, name, comment)

                    Case 71
                        Dim areaNo As Short
                        Dim sensor As String = ""
                        Dim states As Byte
                        Dim numAreas As Short
                        Dim areaNo2 As Short
                        Dim states2 As Short
                        ' Type 71 has two layouts. When the third character equals the
                        ' lorvitorChr(&HFF) marker, the full parser runs and also fills numAreas,
                        ' areaNo2 and states2. If the message is shorter than three characters,
                        ' Mid returns an empty string and the short parser is used.
                        If Mid(messageString, 3, 1) = NOXclass.lorvitorChr(&HFF) Then
                            ReturnCode = myLORVITOR.PCIF_xAllowedAreaStatesFull(messageString, areaNo, sensor, states, numAreas, areaNo2, states2)
                        Else
                            ' In this branch numAreas, areaNo2 and states2 stay 0. The same event
                            ' is still raised, so a handler cannot tell this form from a full
                            ' message whose extra values are 0.
                            ReturnCode = myLORVITOR.PCIF_xAllowedAreaStates(messageString, areaNo, sensor, states)
                        End If
                        RaiseEvent PCIfAllowedAreaStates(whichConnection, ReturnCode, areaNo, sensor, states, numAreas, areaNo2, states2)
                    Case 65
                        Dim unitNo As Short
                        Dim areaNo As Byte
                        Dim areaName As String = ""
                        Dim areacomment As String = ""
                        Dim areaList As String = ""
                        Dim formular As String = ""
                        Dim userinfo As String = ""
                        Dim areaGroupNo As Short
                        Dim sectionNo As Short
                        Dim areaNo2 As Short
                        Dim numberAll As Integer
                        Dim areaNos As Byte
                        Dim areaNos2 As Integer
                        ReturnCode = myLORVITOR.PCIF_xAreas_Response(messageString, unitNo, areaNo, areaName, areacomment, areaList, formular, userinfo, areaGroupNo, sectionNo, areaNo2, numberAll, areaNos, areaNos2)
                        RaiseEvent PCIfAreas(whichConnection, ReturnCode, unitNo, areaNo, areaName, areacomment, areaList, formular, userinfo, areaGroupNo, sectionNo, areaNo2, numberAll, areaNos, areaNos2)

                    Case 18
                        Dim unitNo As Short
                        Dim areaNo As Byte
                        Dim statescount As Short
                        Dim newstates As Integer
                        Dim state As String = ""
                        Dim userinfo As String = ""
                        Dim numberAll As Integer
                        Dim areaNo2 As Byte
                        Dim newstates2 As Byte
                        ' newstates2 is passed before areaNo2, the reverse of their Dim order. The
                        ' event uses the same order as the call.
                        ReturnCode = myLORVITOR.PCIF_xAreaState_Response(messageString, unitNo, areaNo, statescount, newstates, state, userinfo, numberAll, newstates2, areaNo2)
                        RaiseEvent PCIfAreaState(whichConnection, ReturnCode, unitNo, areaNo, statescount, newstates, state, userinfo, numberAll, newstates2, areaNo2)

                    Case 67
                        Dim unitNo As Short
                        Dim areaName As String = ""
                        Dim areaNo As String = ""
                        Dim areastate As String = ""
                        Dim userinfo As String = ""
                        ReturnCode = myLORVITOR.PCIF_xAreaStateName_Response(messageString, unitNo, areaName, areaNo, areastate, userinfo)
                        RaiseEvent PCIfAreaStateNameResponse(whichConnection, ReturnCode, unitNo, areaName, areaNo, areastate, userinfo)
                    Case 195
                        Dim CRDcode As String = ""
                        Dim userinfo As String = ""
                        Dim crdType As Short
                        Dim crdNumber As Integer
                        ReturnCode = myLORVITOR.PCIF_xAutoCRDcode(messageString, crdType, CRDcode, userinfo, crdNumber)
                        RaiseEvent PCIfAutoCRDCode(whichConnection, ReturnCode, crdType, CRDcode, userinfo, crdNumber)

                    Case 199
                        Dim xbusversion As String = ""
                        Dim usbversion As String = ""
                        Dim clientCount As Byte
                        Dim flags As Short
                        Dim usbCount As Byte
                        Dim usbFlags As Short
                        ReturnCode = myLORVITOR.PCIF_xBusInfo(messageString, clientCount, xbusversion, usbversion, flags, usbCount, usbFlags)
                        RaiseEvent PCIfBusInfo(whichConnection, ReturnCode, clientCount, xbusversion, usbversion, flags, usbCount, usbFlags)

                    Case 165
                        ReturnCode = myLORVITOR.PCIF_xChangeAccessControlRing_Response(messageString)
                        RaiseEvent PCIfChangeAccessControlRingResponse(whichConnection, ReturnCode)
                    Case 119
                        Dim errDataNo As Short
                        ReturnCode = myLORVITOR.PCIF_xChangeAccessTimeInTimeprofile_Response(messageString, errDataNo)
                        RaiseEvent PCIfChangeAccessTimeInTimeprofileResponse(whichConnection, ReturnCode, errDataNo)

                    Case 46
                        ReturnCode = myLORVITOR.PCIF_xChangeAddress_Response(messageString)
                        RaiseEvent PCIfChangeAddressResponse(whichConnection, ReturnCode)

                    Case 203
                        Dim errDataNo As Byte
                        ReturnCode = myLORVITOR.PCIF_xChangeConfig_Response(messageString, errDataNo)
                        RaiseEvent PCIfChangeConfigResponse(whichConnection, ReturnCode, errDataNo)

                    Case 209
                        ReturnCode = myLORVITOR.PCIF_xChangeConfigRecord_Response(messageString)
                        RaiseEvent PCIfChangeConfigRecordResponse(whichConnection, ReturnCode)

                    Case 96
                        Dim errDataNo As Short
                        Dim areaNo As Short
                        ReturnCode = myLORVITOR.PCIF_xChangeInputInAreaResponse(messageString, errDataNo, areaNo)
                        RaiseEvent PCIfChangeInputInAreaResponse(whichConnection, ReturnCode, errDataNo, areaNo)

                    Case 84
                        Dim errDataNo As Byte
                        Dim errDataNo2 As Short
                        Dim nameType As Byte
                        Dim name As String = ""
                        Dim userInfo As String = ""
                        ReturnCode = myLORVITOR.PCIF_xChangeName_Response(messageString, errDataNo, errDataNo2, nameType, name, userInfo)
                        RaiseEvent PCIfChangeNameResponse(whichConnection, ReturnCode, errDataNo, errDataNo2, nameType, name, userInfo)

                    Case 174
                        Dim errDataNo As Integer
                        Dim groupInUse As Boolean
                        ReturnCode = myLORVITOR.PCIF_xCheckIfAreaGroupInUse_Response(messageString, errDataNo, groupInUse)
                        RaiseEvent PCIfCheckIfAreaGroupInUseResponse(whichConnection, ReturnCode, errDataNo, groupInUse)
                    Case 121
                        Dim errDataNo As Short
                        ReturnCode = myLORVITOR.PCIF_xChangeSpecialday_Response(messageString, errDataNo)
                        RaiseEvent PCIFChangeSpecialdayResponse(whichConnection, ReturnCode, errDataNo)

                    Case 133
                        Dim errDataNo As Short
                        Dim errDataNo2 As Short
                        ' The parser fills errDataNo2 first and errDataNo second. The event keeps
                        ' that order.
                        ReturnCode = myLORVITOR.PCIF_xChange_TimeProfile_Response(messageString, errDataNo2, errDataNo)
                        RaiseEvent PCIfChangeTimeProfileResponse(whichConnection, ReturnCode, errDataNo2, errDataNo)

                    Case 23
                        Dim errDataNo As Integer
                        Dim pid As Integer
                        ' Type 23 is parsed by PCIF_xUserResponse but reported as
                        ' PCIfChangeUserResponseEvent. pid comes before errDataNo in both.
                        ReturnCode = myLORVITOR.PCIF_xUserResponse(messageString, pid, errDataNo)
                        RaiseEvent PCIfChangeUserResponse(whichConnection, ReturnCode, pid, errDataNo)

                    Case 86
                        Dim errDataNo As Integer
                        Dim pid As Short
                        ReturnCode = myLORVITOR.PCIF_xChangeUserProfile_Response(messageString, pid, errDataNo)
                        RaiseEvent PCIfChangeUserProfileResponse(whichConnection, ReturnCode, pid, errDataNo)

                    Case 111
                        Dim crdUnit As String = ""
                        ReturnCode = myLORVITOR.PCIF_xGetCRDunitList_Response(messageString, crdUnit)
                        RaiseEvent PCIFGetCRDunitListResponse(whichConnection, ReturnCode, crdUnit)

                    Case 137
                        Dim counterID As Short
                        Dim comment As String = ""
                        Dim ackState As Integer
                        Dim userinfo As String = ""
                        ReturnCode = myLORVITOR.PCIF_xCounterStatus(messageString, counterID, comment, ackState, userinfo)
                        RaiseEvent PCIfCounterStatus(whichConnection, ReturnCode, counterID, comment, ackState, userinfo)

                    Case 221
                        'inform about counter or ring value
                        Dim isRing As Boolean
                        Dim counterNo As Short
                        Dim newCounter As Integer
                        Dim comment As String = ""
                        Dim ownCounter As Boolean
                        Dim unitID As Short
                        Dim ringCounter As Integer
                        Dim pText As String = ""
                        Dim userinfo As String = ""
                        Dim profileName As String = ""
                        ReturnCode = myLORVITOR.PCIF_xCounterOrRingValueChanged(messageString, isRing, counterNo, newCounter, comment, ownCounter, unitID, ringCounter, pText, userinfo, profileName)
                        RaiseEvent PCIfCounterOrRingValueChanged(whichConnection, ReturnCode, isRing, counterNo, newCounter, comment, ownCounter, unitID, ringCounter, pText, userinfo, profileName)

                    Case 149
                        Dim areaNo As Short
                        Dim status As Short
                        Dim givesWarning As Boolean
                        ReturnCode = myLORVITOR.PCIF_xDeactivationAllowed_Response(messageString, areaNo, status, givesWarning)
                        RaiseEvent PCIFDeactivationAllowedResponse(whichConnection, ReturnCode, areaNo, status, givesWarning)

                    Case 125
                        Dim errDataNo As Short
                        Dim spID As Short
                        ReturnCode = myLORVITOR.PCIF_xDeleteSpecialdayFromTimeprofile_Response(messageString, errDataNo, spID)
                        RaiseEvent PCIFDeleteSpecialdayFromTimeprofileResponse(whichConnection, ReturnCode, errDataNo, spID)

                    Case 135
                        Dim errDataNo As Short
                        ReturnCode = myLORVITOR.PCIF_xDeleteTimeProfile_Response(messageString, errDataNo)
                        RaiseEvent PCIFDeleteTimeProfileResponse(whichConnection, ReturnCode, errDataNo)

                    Case 25
                        Dim errDataNo As Integer
                        ReturnCode = myLORVITOR.PCIF_xDeleteUser_Response(messageString, errDataNo)
                        RaiseEvent PCIfDeleteUserResponse(whichConnection, ReturnCode, errDataNo)

                    Case 88
                        Dim errDataNo As Short
                        ReturnCode = myLORVITOR.PCIF_xDeleteUserProfile_Response(messageString, errDataNo)
                        RaiseEvent PCIfDeleteUserProfileResponse(whichConnection, ReturnCode, errDataNo)

                    Case 44
                        Dim errDataNo As Short
                        Dim errDataNo2 As Byte
                        ReturnCode = myLORVITOR.PCIF_xDisableInput_Response(messageString, errDataNo, errDataNo2)
                        RaiseEvent PCIfDisableInputResponse(whichConnection, ReturnCode, errDataNo, errDataNo2)

                    Case 176
                        Dim errDataNo As Short
                        ReturnCode = myLORVITOR.PCIF_xDisableOutput_Response(messageString, errDataNo)
                        RaiseEvent PCIfDisableOutputResponse(whichConnection, ReturnCode, errDataNo)

                    Case 100
                        Dim name As String = ""
                        Dim content As String = ""
                        ReturnCode = myLORVITOR.PCIF_xFile(messageString, name, content)
                        RaiseEvent PCIfFile(whichConnection, ReturnCode, name, content)

                    Case 172
                        Dim areas As String = ""
                        Dim areaGroups As String = ""
                        ReturnCode = myLORVITOR.PCIF_xGetAreasUserHasAccessTo_Response(messageString, areas, areaGroups)
                        RaiseEvent PCIfGetAreasUserHasAccessToResponse(whichConnection, ReturnCode, areas, areaGroups)

                    Case 201
                        Dim allowedStates As Byte
                        Dim states As String = ""
                        ReturnCode = myLORVITOR.PCIF_xGetFormulaOperatorStates_Response(messageString, allowedStates, states)
                        RaiseEvent PCIfGetFormulaOperatorStatesResponse(whichConnection, ReturnCode, allowedStates, states)

                    Case 2
                        ' Nothing in this message is parsed. The event carries only the
                        ' connection, and ReturnCode is not passed.
                        RaiseEvent PCIfGetLifeSignResponse(whichConnection)

                    Case 151
                        Dim commentType As Byte

                        Dim comment As String = ""
                        ' Type 151 is parsed by PCIF_xLogMessagesAll and reported as
                        ' PCIFGetLogAllResponseEvent.
                        ReturnCode = myLORVITOR.PCIF_xLogMessagesAll(messageString, commentType, comment)
                        RaiseEvent PCIFGetLogAllResponse(whichConnection, ReturnCode, commentType, comment)

                    Case 145
                        Dim logState As Byte
                        Dim newMessageCount As Integer
                        ReturnCode = myLORVITOR.PCIF_xGetLogCount_Response(messageString, logState, newMessageCount)
                        RaiseEvent PCIFGetLogCountResponse(whichConnection, ReturnCode, logState, newMessageCount)

                    Case 227
                        Dim optionString As String = ""
                        ReturnCode = myLORVITOR.PCIF_xGetDebugOptionsResponse(messageString, optionString)
                        RaiseEvent PCIFGetDebugOptionsResponse(whichConnection, ReturnCode, optionString)

                    Case 127
                        Dim errDataNo As Short
                        Dim errDataNo2 As Short
                        Dim spDay As Short
                        Dim group As Short
                        Dim spName As String = ""
                        Dim spComment As String = ""
                        ReturnCode = myLORVITOR.PCIF_xGetSpecialday_Response(messageString, errDataNo, errDataNo2, spDay, group, spName, spComment)
                        RaiseEvent PCIFGetSpecialDayResponse(whichConnection, ReturnCode, errDataNo, errDataNo2, spDay, group, spName, spComment)

                    Case 113
                        Dim data As String = ""
                        ReturnCode = myLORVITOR.PCIF_xGetSpecialDayList_Response(messageString, data)
                        RaiseEvent PCIFGetSpecialDayListResponse(whichConnection, ReturnCode, data)

                    Case 8
                        Dim unitNo As Byte
                        Dim maxInputs As Byte
                        Dim maxOutputs As Byte
                        Dim xmlStructure As String = ""
                        ReturnCode = myLORVITOR.PCIF_xGetStructure_Response(messageString, unitNo, maxInputs, maxOutputs, xmlStructure)
                        RaiseEvent PCIfGetStructureResponse(whichConnection, ReturnCode, unitNo, maxInputs, maxOutputs, xmlStructure)

                    Case 129
                        Dim variableName As String = ""
                        Dim variableValue As String = ""
                        Dim counterNo As Integer
                        Dim userInfo As String = ""
                        ReturnCode = myLORVITOR.PCIF_xGetStructVar_Response(messageString, variableName, variableValue, counterNo, userInfo)
                        RaiseEvent PCIfGetStructVarResponse(whichConnection, ReturnCode, variableName, variableValue, counterNo, userInfo)

                    Case 117
                        Dim errDataNo As String = ""
                        Dim data As String = ""
                        ReturnCode = myLORVITOR.PCIF_xGetTimeprofileAccessTimeList_Response(messageString, errDataNo, data)
                        RaiseEvent PCIfGetTimeprofileAccessTimeListResponse(whichConnection, ReturnCode, errDataNo, data)

                    Case 115
                        Dim data As String = ""
                        ReturnCode = myLORVITOR.PCIF_xGetTimeprofileList_Response(messageString, data)
                        RaiseEvent PCIfGetTimeprofileListResponse(whichConnection, ReturnCode, data)

                    Case 168
                        Dim errDataNo As String = ""
                        Dim data1 As String = ""
                        Dim data2 As String = ""

                        ReturnCode = myLORVITOR.PCIF_xGetTimeProfileUsage_Response(messageString, errDataNo, data1, data2)
                        RaiseEvent PCIFGetTimeProfileUsageResponse(whichConnection, ReturnCode, errDataNo, data1, data2)

                    Case 161
                        Dim datastring As String = ""
                        Dim userID As Short
                        ReturnCode = myLORVITOR.PCIF_xGetUserInfo_Response(messageString, userID, datastring)
                        RaiseEvent PCIFGetUserInfoResponse(whichConnection, ReturnCode, userID, datastring)

                    Case 170
                        Dim errDataNo As Short
                        Dim data As String = ""
                        Dim users As Integer
                        ReturnCode = myLORVITOR.PCIF_xGetUserListWithAccessToArea_Response(messageString, errDataNo, data, users)
                        RaiseEvent PCIfGetUserListWithAccessToAreaResponse(whichConnection, ReturnCode, errDataNo, data, users)

                    Case 157
                        Dim elementname As String = ""
                        Dim fieldname As String = ""
                        Dim fieldvalue As String = ""
                        Dim fieldId As Integer
                        ' fieldId sits between elementname and fieldname in both the call and the
                        ' event.
                        ReturnCode = myLORVITOR.PCIF_xGetXMLfield_Response(messageString, elementname, fieldId, fieldname, fieldvalue)
                        RaiseEvent PCIfGetXMLfieldResponse(whichConnection, ReturnCode, elementname, fieldId, fieldname, fieldvalue)

                    Case 61
                        Dim unitID As Short
                        Dim areaNo As Short
                        Dim accesstimeOnly As Byte
                        Dim inputlist As String = ""
                        ReturnCode = myLORVITOR.PCIF_xInputsInArea(messageString, unitID, areaNo, accesstimeOnly, inputlist)
                        RaiseEvent PCIfInputsInArea(whichConnection, ReturnCode, unitID, areaNo, accesstimeOnly, inputlist)

                    Case 63
                        Dim unitID As Short
                        Dim inputNo As Short
                        Dim inputID As Short
                        Dim inputName As String = ""
                        Dim inputState As String = ""
                        Dim AreaID As String = ""
                        Dim areaName As String = ""
                        Dim sensor As Short
                        Dim userinfo As String = ""
                        ' inputState is filled before inputID, not in Dim order. The event matches
                        ' the call.
                        ReturnCode = myLORVITOR.PCIF_xResultInputNames(messageString, unitID, inputNo, inputState, inputID, inputName, AreaID, areaName, sensor, userinfo)
                        RaiseEvent PCIfInputName(whichConnection, ReturnCode, unitID, inputNo, inputState, inputID, inputName, AreaID, areaName, sensor, userinfo)

                    Case 32
                        Dim unitNo As Short
                        Dim inputNo As Byte
                        Dim statesCount As Byte
                        Dim inputName As String = ""
                        Dim inputState As String = ""
                        Dim areaNo As String = ""
                        Dim areaName As String = ""
                        Dim groupNo As String = ""
                        Dim userinfo As String = ""
                        Dim numberAll As Integer
                        ' numberAll comes right after areaNo, ahead of areaName. The event matches
                        ' the call.
                        ReturnCode = myLORVITOR.PCIF_xInputStates_Response(messageString, unitNo, inputNo, statesCount, inputName, inputState, areaNo, numberAll, areaName, groupNo, userinfo)
                        RaiseEvent PCIfInputState(whichConnection, ReturnCode, unitNo, inputNo, statesCount, inputName, inputState, areaNo, numberAll, areaName, groupNo, userinfo)

                    Case 107
                        Dim sort As Short
                        Dim name As String = ""
                        Dim comment As String = ""
                        Dim created As String = ""
                        Dim lastModified As String = ""
                        Dim user As String = ""
                        Dim group As String = ""
                        ReturnCode = myLORVITOR.PCIF_xInputProfileNames_Response(messageString, sort, name, comment, created, lastModified, user, group)
                        RaiseEvent PCIFInputProfileNamesResponse(whichConnection, ReturnCode, sort, name, comment, created, lastModified, user, group)

                    Case 4
                        ' Logged before parsing, so this entry appears even when the parse below
                        ' throws.
                        RaiseEvent IPLogMessage(whichConnection, " Received Login Response ")
                        Dim protocoll As Short
                        Dim maxInputs As Integer
                        Dim config As Short
                        Dim runtimeCfg As Byte
                        Dim fwType As Byte
                        Dim maxCounter As Byte
                        Dim systemType As Byte
                        Dim clientID As Integer
                        Dim protocollPID As Short
                        Dim radomDataCountSupported As Integer
                        Dim errdata As String = ""
                        ReturnCode = myLORVITOR.PCIF_xLogin_Response(messageString, protocoll, maxInputs, config, runtimeCfg, errdata, fwType, maxCounter, systemType, clientID, protocollPID, radomDataCountSupported)
                        ' ReturnCode is a byte, so it is turned into a character with lorvitorChr
                        ' before the comparison with PCIF_Response_OK. Connection setup runs only
                        ' on this OK result. A rejected login still raises PCIfLoginResponseEvent
                        ' but leaves the protocol type and random data as they were.
                        If NOXclass.lorvitorChr(ReturnCode) = myLORVITOR.PCIF_Response_OK Then
                            RaiseEvent IPLogMessage(whichConnection, " Received Login Response OK ")
                            ' Only BLOWFISH connections take the protocol type given in
                            ' protocollPID. For any other connection type the value is only passed
                            ' on to the event.
                            If myIPClient.GetConnectionType(whichConnection) = CONNECTION_TYPE.BLOWFISH Then
                                myIPClient.SetProtocolType(whichConnection, protocollPID)
                            End If
                            ' Runs for every connection type after an OK login, using the count
                            ' the panel reported in radomDataCountSupported.
                            myIPClient.EnableRandomData(whichConnection, radomDataCountSupported)
                        End If
                        ' Raised after the connection has been configured. A handler reacting to
                        ' the login therefore already sees the new protocol type and random-data
                        ' setting.
                        RaiseEvent PCIfLoginResponse(whichConnection, ReturnCode, protocoll, maxInputs, config, runtimeCfg, errdata, fwType, maxCounter, systemType, clientID, protocollPID, radomDataCountSupported)

                    Case 16
                        Dim commentTime As Integer
                        Dim commentType As Byte
                        Dim commentNumber As Integer
                        Dim commentText As String = ""
                        Dim alarmPoint As String = ""
                        Dim userinfo As String = ""
                        ReturnCode = myLORVITOR.PCIF_xLogMessage(messageString, commentType, commentTime, commentNumber, commentText, alarmPoint, userinfo)
                        RaiseEvent PCIfLogMessage(whichConnection, ReturnCode, commentType, commentTime, commentNumber, commentText, alarmPoint, userinfo)

                    Case 6
                        ReturnCode = myLORVITOR.PCIF_xLogout_Response(messageString)
                        RaiseEvent PCIfLogoutResponse(whichConnection, ReturnCode)

                    Case 153
                        Dim encryptstring As String = ""
                        Dim rndString As String = ""
                        ReturnCode = myLORVITOR.PCIF_xMD5(messageString, encryptstring, rndString)
                        RaiseEvent PCIfMD5(whichConnection, ReturnCode, encryptstring, rndString)

                    Case 82
                        Dim unitID As Short
                        Dim name As String = ""
                        Dim number As String = ""

                        ReturnCode = myLORVITOR.PCIF_xResultOutputNames(messageString, unitID, name, number)
                        RaiseEvent PCIfOutputName(whichConnection, ReturnCode, unitID, name, number)

                    Case 36
                        Dim unitNo As Short
                        Dim outputno As Byte
                        Dim state As Integer
                        Dim userinfo As Integer
                        ReturnCode = myLORVITOR.PCIF_xOutputState(messageString, unitNo, outputno, state, userinfo)
                        RaiseEvent PCIfOutputState(whichConnection, ReturnCode, unitNo, outputno, state, userinfo)

                    Case 218

                        Dim sht1 As String = ""
                        Dim sht2 As String = ""
                        Dim sht3 As String = ""
                        Dim sht4 As String = ""
                        Dim sht5 As String = ""
                        Dim sht6 As String = ""
                        Dim sht7 As String = ""
                        Dim sht8 As String = ""
                        Dim sht9 As String = ""

                        Dim g1 As String = ""
                        Dim g2 As String = ""

                        Dim i1 As String = ""
                        Dim i2 As String = ""

                        Dim d1 As String = ""
                        Dim d2 As String = ""

                        Dim mov As String = ""
                        Dim sov As String = ""

                        Dim l1 As Boolean
                        Dim l2 As Boolean
                        Dim maxHeatingVoltageLevel As Boolean
                        Dim batteryVoltageAging As Boolean
                        Dim asicTemperature As Boolean
                        Dim batteryTemperature As Boolean
                        Dim systemInterlock As Boolean
                        Dim maxVoltageReached As Boolean
                        Dim minVoltageReached As Boolean
                        Dim maxVoltageState As Boolean
                        Dim minVoltageState As Boolean
                        Dim batteryEmpty As Boolean
                        Dim interLockState As Boolean
                        Dim maxCurrentReached As Boolean
                        Dim maxCurrentState As Boolean
                        Dim currentTime As Boolean
                        Dim batteryCurrent As Boolean
                        Dim sensorVoltage As Boolean
                        Dim acOK As Boolean
                        Dim aliveState As Boolean
                        Dim aliveRelayState As Boolean
                        Dim nightSensorState As Boolean
                        Dim watchdogRelayState As Boolean
                        Dim runState As Boolean
                        Dim heaterState As Boolean
                        Dim commLost As Boolean

                        Dim wdI1 As Boolean
                        Dim wdI2 As Boolean
                        Dim ups As Boolean
                        Dim ext As Boolean
                        Dim watchdog As Boolean
                        Dim errFlags As Byte
                        Dim bitsCount As Integer
                        Dim proaRate As Short

                        ' A single parse fills every PS5B output. Near the end sov comes before
                        ' mov, and bitsCount is last.
                        ReturnCode = myLORVITOR.PCIF_xPS5Bstatus(messageString, proaRate, sht1, sht2, sht3, sht4, sht5, sht6, sht7, sht8, sht9, g1, g2, i1, i2, d1, d2, l1, l2, maxHeatingVoltageLevel, batteryVoltageAging, asicTemperature, batteryTemperature, systemInterlock, maxVoltageReached, minVoltageReached, maxVoltageState, minVoltageState, batteryEmpty, interLockState, maxCurrentReached, maxCurrentState, currentTime, batteryCurrent, sensorVoltage, acOK, aliveState, aliveRelayState, nightSensorState, watchdogRelayState, runState, heaterState, commLost, wdI1, wdI2, ups, ext, watchdog, errFlags, sov, mov, bitsCount)

                        ' The PS5B values are spread over three events, raised in order 1, 2, 3
                        ' from that one parse. A handler that needs values from more than one of
                        ' them has to keep them until the third arrives.
                        RaiseEvent PCIfPS5Bstatus1(whichConnection, ReturnCode, proaRate, sht1, sht2, sht3, sht4, sht5, sht6, sht7, sht8, sht9, g1, g2, i1, i2, d1, d2)
                        RaiseEvent PCIfPS5Bstatus2(whichConnection, ReturnCode, l1, l2, maxHeatingVoltageLevel, batteryVoltageAging, asicTemperature, batteryTemperature, systemInterlock, maxVoltageReached, minVoltageReached, maxVoltageState, minVoltageState, batteryEmpty, interLockState, maxCurrentReached, maxCurrentState, currentTime, batteryCurrent, sensorVoltage, acOK, aliveState, aliveRelayState, nightSensorState, watchdogRelayState, runState, heaterState, commLost)
                        RaiseEvent PCIfPS5Bstatus3(wdI1, wdI2, ups, ext, watchdog, errFlags, sov, mov, bitsCount)

                    Case 215
                        Dim entryCount As Short
                        Dim entryNumber As Byte
                        Dim errorText As String = ""
                        Dim errorValue As Single
                        Dim nominalValue As Single
                        Dim referenceId As String = ""
                        Dim tolerance As String = ""

                        ReturnCode = myLORVITOR.PCIF_xPSUDatabase(messageString, entryCount, entryNumber, errorText, errorValue, nominalValue, referenceId, tolerance)
                        RaiseEvent PCIfPSUDatabase(whichConnection, ReturnCode, entryCount, entryNumber, errorText, errorValue, nominalValue, referenceId, tolerance)
                    Case 214

                        Dim integrationTime As Short
                        Dim status As String = ""
                        Dim sensorVoltage As String = ""
                        Dim sensorResistance As String = ""
                        Dim errFlags As String = ""
                        Dim batteryVoltage As String = ""
                        Dim labelText As String = ""
                        ReturnCode = myLORVITOR.PCIF_xPSUstatus(messageString, integrationTime, status, sensorVoltage, sensorResistance, errFlags, batteryVoltage, labelText)
                        RaiseEvent PCIfPSUstatus(whichConnection, ReturnCode, integrationTime, status, sensorVoltage, sensorResistance, errFlags, batteryVoltage, labelText)

                    Case 224

                        Dim programVersion As String = ""
                        Dim bootVersion As String = ""
                        Dim dateOfFreeze As String = ""
                        Dim supplyVoltage As String = ""
                        Dim uptime As String = ""
                        Dim temperature As Integer
                        Dim lightSensorState As Boolean
                        Dim hardwareState As Boolean
                        Dim batteryVoltageState As Boolean
                        Dim batteryVoltageOK As Boolean
                        Dim buzzerState As Boolean
                        Dim buzzerActivated As Boolean
                        Dim adcRunning As Boolean
                        Dim watchdog As Boolean
                        Dim printerOK As Boolean
                        Dim printerBusy As Boolean
                        Dim printerPaper As Boolean
                        Dim status As String = ""
                        Dim macAddress As String = ""
                        Dim ipAddress As String = ""
                        Dim hostname As String = ""
                        Dim adrMode As Byte
                        Dim bitsCount As Short
                        '
                        ReturnCode = myLORVITOR.PCIF_xNX1status(messageString, bitsCount, programVersion, bootVersion, dateOfFreeze, supplyVoltage, uptime, lightSensorState, hardwareState, batteryVoltageState, batteryVoltageOK, buzzerState, buzzerActivated, adcRunning, watchdog, printerOK, printerBusy, printerPaper, status, macAddress, ipAddress, adrMode, hostname, temperature)
                        ' The event repeats the parser's output order, with bitsCount first and
                        ' temperature last.
                        RaiseEvent PCIfNX1status(whichConnection, ReturnCode, bitsCount, programVersion, bootVersion, dateOfFreeze, supplyVoltage, uptime, lightSensorState, hardwareState, batteryVoltageState, batteryVoltageOK, buzzerState, buzzerActivated, adcRunning, watchdog, printerOK, printerBusy, printerPaper, status, macAddress, ipAddress, adrMode, hostname, temperature)


                    Case 211
                        ReturnCode = myLORVITOR.PCIF_xReInitUnit_Response(messageString)
                        RaiseEvent PCIfReInitUnitResponse(whichConnection, ReturnCode)

                    Case 42
                        Dim errDataNo As Short
                        ReturnCode = myLORVITOR.PCIF_xResetDetector_Response(messageString, errDataNo)
                        RaiseEvent PCIfResetDetectorResponse(whichConnection, ReturnCode, errDataNo)

                    Case 76
                        Dim intLogCount As Integer
                        ReturnCode = myLORVITOR.PCIF_xPCIF_SaveLogs2File_done(messageString, intLogCount)
                        RaiseEvent PCIfSaveLogs2FileResponse(whichConnection, ReturnCode, intLogCount)

                    Case 74
                        ReturnCode = myLORVITOR.PCIF_xPCIF_SavePSU2File_done(messageString)
                        RaiseEvent PCIfSavePSUs2FileResponse(whichConnection, ReturnCode)

                    Case 155
                        Dim pid As Integer
                        Dim data As String = ""
                        ReturnCode = myLORVITOR.PCIF_xSearchUser_Reponse(messageString, pid, data)
                        RaiseEvent PCIFSearchUserReponse(whichConnection, ReturnCode, pid, data)

                    Case 205
                        ReturnCode = myLORVITOR.PCIF_xSendConfigFile_Response(messageString)
                        RaiseEvent PCIfSendConfigFileResponse(whichConnection, ReturnCode)

                    Case 220
                        Dim value As Short
                        Dim sensorNo As Byte
                        Dim unitNo As Byte
                        Dim stateCount As Byte

                        ReturnCode = myLORVITOR.PCIF_xSensorValue(messageString, value, sensorNo, unitNo, stateCount)
                        RaiseEvent PCIfSensorValue(whichConnection, ReturnCode, value, sensorNo, unitNo, stateCount)

                    Case 98
                        Dim sensorID As Short
                        Dim value As Short
                        Dim minv As Byte
                        Dim maxV As Integer
                        Dim maxAL As Integer
                        Dim nominalCurence As Integer
                        Dim maxCurrent As Integer
                        Dim minVoltage As Short
                        Dim maxVoltage As Short
                        Dim minR As Short
                        Dim maxR As Short
                        Dim varianceTime As Integer
                        Dim polling As Byte
                        Dim direction As Single
                        Dim sensorname As String = ""
                        Dim unit As String = ""
                        Dim userinfo As String = ""

                        ' sensorname is filled after maxR and before varianceTime, not in Dim
                        ' order. The event uses the call's order.
                        ReturnCode = myLORVITOR.PCIF_xSensorValues(messageString,
                                                        sensorID,
                                                        value,
                                                        minv,
                                                        maxV,
                                                        maxAL,
                                                        nominalCurence,
                                                        maxCurrent,
                                                        minVoltage,
                                                        maxVoltage,
                                                        minR,
                                                        maxR,
                                                        sensorname,
                                                        varianceTime,
                                                        polling,
                                                        direction,
                                                        unit,
                                                        userinfo)
                        RaiseEvent PCIfSensorValues(whichConnection,
                                                         ReturnCode,
                                                         sensorID,
                                                         value,
                                                         minv,
                                                         maxV,
                                                         maxAL,
                                                         nominalCurence,
                                                         maxCurrent,
                                                         minVoltage,
                                                         maxVoltage,
                                                         minR,
                                                         maxR,
                                                         sensorname,
                                                         varianceTime,
                                                         polling,
                                                         direction,
                                                         unit,
                                                         userinfo)

                    Case 48
                        Dim errDataNo As Byte
                        ReturnCode = myLORVITOR.PCIF_xSetServiceLevel_Response(messageString, errDataNo)
                        RaiseEvent PCIfSetServiceLevelResponse(whichConnection, ReturnCode, errDataNo)

                    Case 52
                        ReturnCode = myLORVITOR.PCIF_xSetOutputTestsOff_Response(messageString)
                        RaiseEvent PCIFSetOutputTestsOffResponse(whichConnection, ReturnCode)

                    Case 80
                        Dim serviceLevel As Byte
                        ReturnCode = myLORVITOR.PCIF_xServiceLevel(messageString, serviceLevel)
                        RaiseEvent PCIFServiceLevel(whichConnection, ReturnCode, serviceLevel)

                    Case 20
                        Dim errDataNo As Short
                        Dim areaNo As Integer
                        Dim userinfo As String = ""
                        Dim areaName As String = ""
                        ReturnCode = myLORVITOR.PCIF_xSetArea_Response(messageString, errDataNo, areaNo, userinfo, areaName)
                        RaiseEvent PCIfSetAreaResponse(whichConnection, ReturnCode, errDataNo, areaNo, userinfo, areaName)

                    Case 54
                        Dim errDataNo As Short
                        ReturnCode = myLORVITOR.PCIF_xSetOutput_Response(messageString, errDataNo)
                        RaiseEvent PCIfSetOutputResponse(whichConnection, ReturnCode, errDataNo)

                    Case 159
                        Dim elementname As String = ""
                        Dim fieldname As String = ""
                        Dim userinfo As String = ""
                        Dim fieldId As Integer
                        ReturnCode = myLORVITOR.PCIF_xSetXMLfield_Response(messageString, elementname, fieldId, fieldname, userinfo)

                        RaiseEvent PCIfSetXMLfieldResponse(whichConnection, ReturnCode, elementname, fieldId, fieldname, userinfo)
                    Case 109
                        Dim unit As Byte
                        Dim errData As Short
                        ReturnCode = myLORVITOR.PCIF_xSimulateInputStateChange_Response(messageString, unit, errData)
                        RaiseEvent PCIfSimulateInputStateChangeResponse(whichConnection, ReturnCode, unit, errData)

                    Case 38

                        Dim areaCount As Integer
                        Dim alarmCount As Short
                        Dim warningCount As Short
                        Dim errCount As Short
                        Dim commentCount As Short
                        Dim reportCount As Short
                        Dim definedAreaCount As Short
                        Dim unitCount As Short
                        Dim commErrCount As Short
                        Dim accessTimeCount As Short
                        Dim accessControlEvents As Short
                        Dim globalOutputsCount As Short
                        Dim globalCounterCount As Short
                        Dim availableMemory As Integer
                        Dim currentTime As Integer
                        Dim currentDate As Short
                        Dim temperature As Short
                        Dim temperature2 As Short
                        Dim reportCountaddNewUser As Short
                        Dim reportCountsimpleTest As Short
                        Dim reportCountareaTest As Short
                        Dim reportCountdeviceTest As Short
                        Dim alarmType As Short
                        Dim isClient As Boolean
                        Dim sendOutput As Boolean
                        Dim sendCrdField As Boolean
                        Dim sendArea As Boolean
                        Dim collectivedef As Boolean
                        Dim overview As Boolean
                        Dim alarmCounter As Integer
                        Dim counter As String = ""
                        Dim statusNumber1 As Integer
                        Dim statusNumber2 As Integer
                        Dim statusNumber3 As Integer
                        Dim systemType As Byte
                        Dim ext As String = ""
                        Dim hwVersion As Byte
                        Dim bitsCount As Short
                        Dim mov As String = ""
                        Dim statusValue1 As Short
                        Dim statusValue2 As Short
                        Dim statusByte1 As Byte
                        Dim statusByte2 As Byte
                        Dim sov As String = ""
                        Dim warning As String = ""
                        Dim alarm As String = ""
                        Dim statusNumber4 As Integer
                        Dim error_Renamed As String = ""
                        Dim errQueuesize As String = ""
                        Dim statusText1 As String = ""
                        Dim statusText2 As String = ""
                        Dim statusText3 As String = ""
                        Dim statusText4 As String = ""
                        Dim statusText5 As String = ""
                        Dim statusValue3 As Short
                        Dim statusValue4 As Short
                        Dim statusValue5 As Short
                        Dim statusNumber5 As Integer
                        Dim statusNumber6 As Integer
                        ' The system status is read by two parses of the same messageString. This
                        ' first call's return value is not stored, so ReturnCode in all four
                        ' events comes from the second parse alone.
                        myLORVITOR.PCIF_xGetSystemStatus_Response(messageString, areaCount, alarmCount, warningCount, errCount, commentCount, reportCount, definedAreaCount, unitCount, commErrCount, accessTimeCount, accessControlEvents, globalOutputsCount, globalCounterCount, availableMemory, currentTime, currentDate, temperature, temperature2, reportCountaddNewUser, reportCountsimpleTest, reportCountareaTest, reportCountdeviceTest, alarmType, isClient, sendOutput, sendCrdField, sendArea, collectivedef, overview, alarmCounter, counter, statusNumber1, statusNumber2, statusNumber3, systemType, ext, hwVersion, bitsCount, mov, statusValue1, statusValue2, statusByte1, statusByte2, sov, warning, alarm, statusNumber4, error_Renamed, errQueuesize, statusText1, statusText2, statusText3, statusText4, statusValue3, statusValue4, statusValue5, statusNumber5, statusNumber6)

                        Dim statusText6 As String = ""
                        Dim statusByte3 As Byte
                        Dim statusNumber7 As Integer
                        Dim statusNumber8 As Integer
                        Dim statusNumber9 As Integer
                        Dim statusNumber10 As Integer
                        Dim statusNumber11 As Integer
                        Dim statusNumber12 As Integer
                        Dim statusNumber13 As Integer
                        Dim statusNumber14 As Integer
                        Dim statusNumber15 As Integer
                        Dim statusNumber16 As Integer
                        Dim statusByte4 As Byte
                        Dim statusByte5 As Byte
                        Dim userDefinedRing As Boolean
                        Dim statusByte6 As Byte
                        Dim statusValue6 As Short
                        Dim statusText7 As String = ""
                        Dim statusByte7 As Byte
                        Dim statusByte8 As Byte
                        Dim collectivekvit As Boolean
                        Dim statusText8 As String = ""
                        Dim statusNumber17 As Integer
                        Dim statusNumber18 As Integer
                        Dim statusNumber19 As Integer
                        Dim mcrdTest As Boolean
                        Dim statusText9 As String = ""
                        Dim testdoc As Boolean
                        Dim statusText10 As String = ""
                        Dim statusText11 As String = ""
                        ' statusText5 is declared with the first group but is only passed to this
                        ' second parse. It is reported in the fourth event.
                        ReturnCode = myLORVITOR.PCIF_xGetSystemStatus_Response2(messageString, statusText6, statusByte3, statusNumber7, statusNumber8, statusNumber9, statusNumber10, statusNumber11, statusNumber12, statusNumber13, statusNumber14, statusNumber15, statusNumber16, statusByte4, statusByte5, userDefinedRing, statusByte6, statusValue6, statusText7, statusByte7, statusByte8, collectivekvit, statusText8, statusNumber17, statusNumber18, statusNumber19, statusText5, mcrdTest, statusText9, testdoc, statusText10, statusText11)

                        ' Ereignis vorbereiten
                        RaiseEvent PCIfSystemStatusResponse1(whichConnection, ReturnCode, areaCount, alarmCount, warningCount, errCount, commentCount, reportCount, definedAreaCount, unitCount, commErrCount, accessTimeCount, accessControlEvents, globalOutputsCount, globalCounterCount, availableMemory, currentTime, currentDate, temperature, temperature2, reportCountaddNewUser, reportCountsimpleTest, reportCountareaTest, reportCountdeviceTest, alarmType, isClient, sendOutput, sendCrdField, sendArea, collectivedef)
                        ' The values of both parses are split over four events, raised in order 1
                        ' to 4. statusNumber5 and statusNumber6 come from the first parse but
                        ' travel in the third event.
                        RaiseEvent PCIfSystemStatusResponse2(whichConnection, ReturnCode, overview, alarmCounter, counter, statusNumber1, statusNumber2, statusNumber3, systemType, ext, hwVersion, bitsCount, mov, statusValue1, statusValue2, statusByte1, statusByte2, sov, warning, alarm, statusNumber4, error_Renamed, errQueuesize, statusText1, statusText2, statusText3, statusText4, statusValue3, statusValue4, statusValue5)
                        RaiseEvent PCIfSystemStatusResponse3(whichConnection, ReturnCode, statusNumber5, statusNumber6, statusText6, statusByte3, statusNumber7, statusNumber8, statusNumber9, statusNumber10, statusNumber11, statusNumber12, statusNumber13, statusNumber14, statusNumber15, statusNumber16, statusByte4, statusByte5, userDefinedRing, statusByte6, statusValue6, statusText7, statusByte7, statusByte8, collectivekvit, statusText8, statusNumber17, statusNumber18, statusNumber19)
                        RaiseEvent PCIfSystemStatusResponse4(whichConnection, ReturnCode, statusText5, mcrdTest, statusText9, testdoc, statusText10, statusText11)

                    Case 166
                        Dim printString As String = ""
                        ReturnCode = myLORVITOR.PCIF_xTerminalMessage(messageString, printString)
                        RaiseEvent PCIfTerminalMessage(whichConnection, ReturnCode, printString)

                    Case 40
                        Dim errorDataNo As Short
                        Dim areaNo As Integer
                        Dim ausag As String = ""
                        Dim eindi As String = ""
                        ReturnCode = myLORVITOR.PCIF_xTestArea_Response(messageString, errorDataNo, areaNo, ausag, eindi)
                        RaiseEvent PCIfTestAreaResponse(whichConnection, ReturnCode, errorDataNo, areaNo, ausag, eindi)

                    Case 34
                        Dim errDataNo As Byte
                        Dim result As Integer
                        ReturnCode = myLORVITOR.PCIF_xTime_Response(messageString, errDataNo, result)
                        RaiseEvent PCIfTimeResponse(whichConnection, ReturnCode, errDataNo, result)

                    Case 92
                        Dim versionNo As String = ""
                        Dim scanfunctionStatus As Integer
                        Dim connectionStatus As Byte
                        Dim numberOfCRDunits As Byte
                        Dim configConsistency As Short
                        Dim CRDversion As String = ""
                        Dim p801version As String = ""
                        Dim p802version As String = ""
                        Dim unitText As String = ""
                        ReturnCode = myLORVITOR.PCIF_xUnitInfoResponse(messageString, versionNo, CRDversion, connectionStatus, numberOfCRDunits, configConsistency, p801version, p802version, unitText, scanfunctionStatus)
                        RaiseEvent PCIfUnitInfoResponse(whichConnection, ReturnCode, versionNo, CRDversion, connectionStatus, numberOfCRDunits, configConsistency, p801version, p802version, unitText, scanfunctionStatus)

                    Case 90
                        Dim profileID As Short
                        Dim name As String = ""
                        Dim guiLevel As Byte
                        Dim guiPLevel As Short
                        Dim comment As String = ""
                        Dim service As String = ""
                        Dim code As String = ""
                        Dim area As String = ""
                        Dim pacs2 As String = ""
                        Dim pacs1 As String = ""
                        Dim iRISsend As String = ""
                        Dim fileReceive As String = ""
                        Dim uDappend As String = ""
                        Dim fileSend As String = ""
                        Dim lsend As String = ""
                        Dim user As String = ""
                        Dim control As String = ""
                        Dim pdAppend As String = ""
                        Dim insAppend As String = ""
                        Dim urDappend As String = ""
                        Dim farea As String = ""
                        Dim parealist As String = ""
                        Dim programm As String = ""
                        Dim sysoverview As String = ""
                        Dim edit As String = ""
                        Dim controllar As String = ""
                        Dim pTel As String = ""
                        Dim pdEmail As String = ""
                        Dim pCorrect As String = ""
                        Dim userInfo As String = ""
                        Dim edit_at As String = ""
                        Dim edit_ct As String = ""
                        Dim edit_syst As String = ""
                        Dim edit_crd As String = ""
                        Dim edit_ring As String = ""
                        Dim edit_t_profile As String = ""
                        Dim edit_spdays As String = ""
                        Dim maxRing As Byte = 0
                        Dim supervisor As Boolean
                        Dim sareafilter As Integer
                        ReturnCode = myLORVITOR.PCIF_xUserProfile(messageString,
                                                       profileID,
                                                       name,
                                                       guiLevel,
                                                       guiPLevel,
                                                       comment,
                                                       service,
                                                       code,
                                                       area,
                                                       pacs2,
                                                       pacs1,
                                                       iRISsend,
                                                       fileReceive,
                                                       uDappend,
                                                       fileSend,
                                                       lsend,
                                                       user,
                                                       control,
                                                       pdAppend,
                                                       insAppend,
                                                       urDappend,
                                                       farea,
                                                       parealist,
                                                       programm,
                                                       sysoverview,
                                                       edit,
                                                       controllar,
                                                       pTel,
                                                       pdEmail,
                                                       pCorrect,
                                                       userInfo,
                                                       edit_at,
                                                       edit_ct,
                                                       edit_syst,
                                                       edit_crd,
                                                       edit_ring,
                                                       edit_t_profile,
                                                       edit_spdays,
                                                       maxRing,
                                                       supervisor,
                                                       sareafilter)
                        RaiseEvent PCIfUserProfile(whichConnection,
                                                        ReturnCode,
                                                        profileID,
                                                        name,
                                                        guiLevel,
                                                        guiPLevel,
                                                        comment,
                                                        service,
                                                        code,
                                                        area,
                                                        pacs2,
                                                        pacs1,
                                                        iRISsend,
                                                        fileReceive,
                                                        uDappend,
                                                        fileSend,
                                                        lsend,
                                                        user,
                                                        control,
                                                        pdAppend,
                                                        insAppend,
                                                        urDappend,
                                                        farea,
                                                        parealist,
                                                        programm,
                                                        sysoverview,
                                                        edit,
                                                        controllar,
                                                        pTel,
                                                        pdEmail,
                                                        pCorrect,
                                                        userInfo,
                                                        edit_at,
                                                        edit_ct,
                                                        edit_syst,
                                                        edit_crd,
                                                        edit_ring,
                                                        edit_t_profile,
                                                        edit_spdays,
                                                        maxRing,
                                                        supervisor,
                                                        sareafilter)
                    ' errDataNo is parsed first, and its value decides below which event is
                    ' raised.
                    Case 56
                        Dim errDataNo As Integer
                        Dim pid As Byte
                        Dim userName As String = ""
                        Dim groupName As String = ""
                        Dim state As Short
                        Dim locked As Byte
                        Dim validUntil As Integer
                        Dim failedAttempts As Integer
                        Dim name As String = ""
                        Dim comment As String = ""
                        Dim userFlag1 As Byte
                        Dim userFlag2 As Byte
                        Dim lastLogin As String = ""
                        Dim userFlag3 As Byte
                        Dim telphone As String = ""
                        Dim email As String = ""
                        Dim code As String = ""
                        Dim userinfo As String = ""
                        Dim area As String = ""
                        Dim password As String = ""
                        Dim lastFailedAttempt As String = ""
                        Dim exp3 As String = ""
                        Dim exp As Byte
                        ReturnCode = myLORVITOR.PCIF_xUsers(messageString,
                                                 errDataNo,
                                                 pid,
                                                 userName,
                                                 groupName,
                                                 state,
                                                 locked,
                                                 validUntil,
                                                 failedAttempts,
                                                 name,
                                                 comment,
                                                 userFlag1,
                                                 userFlag2,
                                                 lastLogin,
                                                 userFlag3,
                                                 telphone,
                                                 email,
                                                 code,
                                                 userinfo,
                                                 area,
                                                 password,
                                                 lastFailedAttempt,
                                                 exp3, exp)
                        ' The errDataNo values 31000 and 31001 raise PCIfUsersCompleteEvent with
                        ' only pid and name. Every other value raises the full per-user event.
                        Select Case errDataNo
                            Case 31000
                                RaiseEvent PCIfUsersComplete(whichConnection, ReturnCode, pid, name)
                            ' This code passes a fixed 100 in the pid position, where 31000 passes
                            ' the parsed pid.
                            Case 31001
                                RaiseEvent PCIfUsersComplete(whichConnection, ReturnCode, 100, name)
                            Case Else
                                ' Only this event also carries the raw messageString, placed
                                ' between exp3 and exp.
                                RaiseEvent PCIfUsers(whichConnection, ReturnCode, errDataNo, pid, userName, groupName, state, locked, validUntil, failedAttempts, name, comment, userFlag1, userFlag2, lastLogin, userFlag3, telphone, email, code, userinfo, area, password, lastFailedAttempt, exp3, messageString, exp)

                        End Select

                    Case 94
                        Dim commentTime As Short
                        Dim commentType As Integer
                        Dim unitID As Byte
                        Dim points As Short
                        Dim number As String = ""
                        ReturnCode = myLORVITOR.PCIF_xWarning(messageString, commentTime, commentType, unitID, points, number)
                        RaiseEvent PCIfWarning(whichConnection, ReturnCode, commentTime, commentType, unitID, points, number)

                    Case 143
                        Dim name As String = ""
                        Dim length As Byte
                        Dim errDataNo As Integer

                        ReturnCode = myLORVITOR.PCIF_xWriteFile_Response(messageString, name, length, errDataNo)

                        RaiseEvent PCIfWriteFileResponse(whichConnection, ReturnCode, name, length, errDataNo)

                    Case 180
                        ReturnCode = myLORVITOR.PCIF_xUpdateAreaGroups_Response(messageString)
                        RaiseEvent PCIfUpdateAreaGroupsResponse(whichConnection, ReturnCode)

                    Case 182
                        ReturnCode = myLORVITOR.PCIF_xUpdateVariables_Response(messageString)
                        RaiseEvent PCIfUpdateVariablesResponse(whichConnection, ReturnCode)

                    Case 231
                        Dim errorDataNo As Integer
                        Dim version As Byte
                        Dim value As String = ""
                        ReturnCode = myLORVITOR.PCIF_xLSNResponse(messageString, errorDataNo, version, value)
                        RaiseEvent PCIFLSNResponse(whichConnection, ReturnCode, errorDataNo, version, value)

                    Case 234
                        Dim typ As String = ""
                        ReturnCode = myLORVITOR.PCIF_xXMLfileChanged(messageString, typ)
                        RaiseEvent PCifXMLfileChanged(whichConnection, ReturnCode, typ)

                    Case 233
                        Dim errorCode As Byte = 0
                        ' cmd starts at the zero value of PMX_CMD and keeps it if the parser does
                        ' not set it.
                        Dim cmd As PMX_CMD
                        Dim Vaule As String = ""
                        ReturnCode = myLORVITOR.PCIF_xPMXResponse(messageString, errorCode, cmd, Vaule)
                        RaiseEvent PCIFPMXResponse(whichConnection, ReturnCode, errorCode, cmd, Vaule)

                    Case 255
                        Dim coData As String = ""
                        ReturnCode = myLORVITOR.PCIF_xCustomCommandResponse(messageString, coData)
                        RaiseEvent PCIFCustomCommandResponse(whichConnection, ReturnCode, coData)

                    Case 235
                        Dim rangeCount As Short
                        ' In a Dim list the trailing As applies to every name, so all six of these
                        ' are Byte. The same holds on the next line.
                        Dim clientCount, runningClients, serverState, clientType, version, cmoState1 As Byte
                        Dim uPgrade, cmoState2, cmoState3, cmoState4, cmoState5, cmoState6 As Byte
                        ' rangeCount is the only Short output here; all the others are Byte.
                        ReturnCode = myLORVITOR.PCIF_xGetCMOstatusResponse(messageString,
                                                                 rangeCount, clientCount,
                                                                 runningClients,
                                                                 serverState,
                                                                 clientType,
                                                                 version,
                                                                 cmoState1,
                                                                 uPgrade,
                                                                 cmoState2,
                                                                 cmoState3,
                                                                 cmoState4,
                                                                 cmoState5,
                                                                 cmoState6)
                        RaiseEvent PCifGetCMOstatusResponse(whichConnection, ReturnCode, rangeCount,
                                                                 clientCount,
                                                                 runningClients,
                                                                 serverState,
                                                                 clientType,
                                                                 version,
                                                                 cmoState1,
                                                                 uPgrade,
                                                                 cmoState2,
                                                                 cmoState3,
                                                                 cmoState4,
                                                                 cmoState5,
                                                                 cmoState6)


                    Case Else
                        ' Unknown types are logged only while myIsDebugging is set, with the type
                        ' shown as the numeric code of the first character. Otherwise they pass
                        ' without any log entry.
                        If myIsDebugging Then SendLogMessage(whichConnection, "PCIf Unknown Message: " & NOXclass.lorvitorAsc(Left(messageString, 1)))
                End Select
                ' Raised for every non-empty message that did not throw, unknown types included,
                ' and always after the type-specific events.
                RaiseEvent IPCommandReceived(whichConnection, typeOfMessage)

            End If
        Catch ex As Exception
            ' ex.ToString includes the stack trace. The exception is not rethrown, so the caller
            ' never sees it.
            RaiseEvent IPLogMessage(whichConnection, "Error in ProcessClientMessage:" & ex.ToString)
        End Try

    End Sub

End Class
