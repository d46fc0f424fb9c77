Imports System.Runtime.InteropServices

Partial Public Class PCIFComm

    ''' <summary>
    ''' This interface includes DOXY events. 
    ''' </summary>
    <System.Runtime.InteropServices.Guid("a223a590-e289-45d5-93db-2af8ace1e8d6"), InterfaceType(ComInterfaceType.InterfaceIsIDispatch), System.Runtime.InteropServices.ComVisible(True)> Public Interface __PCIFComm



        ''' <summary>
        ''' occurs when the PCommDLL completes a connection to an IP address
        ''' </summary>
        <DispId(1)> Sub IPConnectionEstablished(ByVal connectionID As Integer)

        ''' <summary>
        ''' occurs when the PCommDLL fails to connect (the module does not answer)
        ''' </summary>
        <DispId(2)> Sub IPConnectionFailed(ByVal connectionID As Integer, ByVal errorText As String)

        ''' <summary>
        ''' occurs when the PCommDLL closes an IP connection
        ''' </summary>
        <DispId(3)> Sub IPConnectionClosed(ByVal connectionID As Integer)

        ''' <summary>
        ''' occurs when the connection state of the PCommDLL (connection attempt, connection established, connection failed) is changing
        ''' </summary>
        <DispId(4)> Sub IPConnectionStateChanged(ByVal connectionID As Integer, ByVal state As CONNECTION_STATE)

        ''' <summary>
        ''' occurs when a communication error happens (the cancel error is only used for canceling waiting for login)
        ''' </summary>
        <DispId(5)> Sub IPCommunicationError(ByVal connectionID As Integer, ByVal errorCode As COMMUNICATION_ERROR)

        ''' <summary>
        ''' occurs whenever the PCommDll has something to log (e.g. a connection breaks from a unit breaks)
        ''' </summary>
        <DispId(6)> Sub IPLogMessage(ByVal connectionID As Integer, ByVal message As String)

        ''' <summary>
        ''' occurs whenever the PCommDLL gets a slave datalink, bus message or whenever there is important information to transfer to PCcontrol
        ''' </summary>
        <DispId(7)> Sub IPCommandReceived(ByVal connectionID As Integer, ByVal command As Byte)

        ''' <summary>
        ''' occurs when the mainprotocol has been timed out (i.e. after connecting to the other module (both open)
        ''' the main protocol is not started within two minutes)
        ''' </summary>
        <DispId(8)> Sub IPConnectionTimeout(ByVal connectionID As Integer)

        ''' <summary>
        ''' occurs whenever an unhandled exception happens in the PCommDLL
        ''' </summary>
        <DispId(9)> Sub IPExceptionError(ByVal connectionID As Integer, ByVal err As String)

        ''' <summary>
        ''' Event launched whenever a number of bytes are received on the IP connection
        ''' </summary>
        <DispId(10)> Sub IPBytesReceived(ByVal connectionID As Integer, ByVal bytesReceived As Integer)

        ''' <summary>
        ''' Triggered whenever a connection fails and the module is called again and again. In this case this event will be thrown so the module can hang up. 
        ''' Each time the calling application will have the chance to return true in the reference parameter to 'Wait' so the connection request will yield something, to avoid busy spinning in the calling task 
        ''' and hogging the CPU...
        ''' </summary>
        <DispId(11)> Sub IPShouldWaitConnectionRefused(ByVal connectionID As Integer, ByVal IPAddress As String, ByRef wait As Boolean)


        ' EveryProtocolMessageEventHandler 'every message for protocol
        <DispId(12)> Sub PCIfAccessControlRing(ByVal connectionID As Integer, ByVal result As Byte, ByVal ringID As Short, ByVal ringName As String, ByVal numberUsersInRing As Integer, ByVal userList As String)
        ''' <summary>
        ''' This is an IDispatch source interface, so COM clients dispatch each event by its DispId.
        ''' Existing DispIds, parameter order and parameter types have to stay as they are. Changing
        ''' any of them breaks handlers already compiled or scripted against this interface.
        ''' </summary>
        <DispId(13)> Sub PCIFAddSpecialdayToTimeprofileResponse(ByVal connectionID As Integer, ByVal result As Byte, ByVal specialdayID As Short, ByVal timeprofileID As Short)
        <DispId(14)> Sub PCIfAddToIRISqueueResponse(ByVal connectionID As Integer, ByVal result As Byte, ByVal iriSunitNo As Short, ByVal queueCount As Short)
        ''' <summary>
        ''' Area, input and alarm type IDs are Short, so they are limited to -32768 to 32767 on the
        ''' COM side. Widening one changes the event signature for every client.
        ''' </summary>
        <DispId(15)> Sub PCIfAlarm(ByVal connectionID As Integer, ByVal result As Byte, ByVal areaID As Short, ByVal dateTime As Integer, ByVal inputID As Short, ByVal alarmtype As Short, ByVal isDuress As Byte, ByVal alarmID As String, ByVal alarmSeen As Boolean, ByVal additionalInfo As String, ByVal updateExistingAlarm As Boolean, ByVal specificInputTextForAlarm As String)
        ''' <summary>
        ''' User IDs are Integer in every event that carries one (byUserID, userID), unlike the
        ''' Short area, input and output IDs. A handler has to declare each parameter with the type
        ''' used in that particular event.
        ''' </summary>
        <DispId(16)> Sub PCIfAlarmAcknowledged(ByVal connectionID As Integer, ByVal result As Byte, ByVal inputID As Short, ByVal alarmDateTime As Integer, ByVal ackAlarmResponse As Byte, ByVal alarmID As String, ByVal byUserID As Integer, ByVal byUsername As String)
        <DispId(17)> Sub PCIfAlarmTypeNamesResponse(ByVal connectionID As Integer, ByVal result As Byte, ByVal alarmTypeID As Short, ByVal name As String, ByVal fullName As String)
        <DispId(18)> Sub PCIfAllowedAreaStates(ByVal connectionID As Integer, ByVal result As Byte, ByVal areaID As Short, ByVal areaStateList As String, ByVal hasDetectorReset As Byte, ByVal numberOfInputsInArea As Short, ByVal numberOfActiveInputsInArea As Short, ByVal numberOfDeactivatedInputsInArea As Short)
        <DispId(19)> Sub PCIfAreas(ByVal connectionID As Integer, ByVal result As Byte, ByVal areaID As Short, ByVal areaState As Byte, ByVal areaName As String, ByVal fullAreaName As String, ByVal allowedAreaStates As String, ByVal inputsInArea As String, ByVal slaveAreas As String, ByVal timeProfile As Short, ByVal detResetTime As Short, ByVal areaType As Short, ByVal timeOfLastAreaStateChange As Integer, ByVal inAccessTime As Byte, ByVal sortingID As Integer)
        <DispId(20)> Sub PCIfAreaState(ByVal connectionID As Integer, ByVal result As Byte, ByVal areaID As Short, ByVal newState As Byte, ByVal tempTime As Short, ByVal byUserID As Integer, ByVal byUserName As String, ByVal allowedTargeAreaStates As String, ByVal timeOfLastAreaStateChange As Integer, ByVal inAccessTime As Byte, ByVal isDisarmedState As Byte)
        <DispId(21)> Sub PCIfAreaStateNameResponse(ByVal connectionID As Integer, ByVal result As Byte, ByVal areaStateID As Short, ByVal areaStateName As String, ByVal allowedAreaStatesList As String, ByVal areaStateColor As String, ByVal fullName As String)
        <DispId(22)> Sub PCIfAutoCRDCode(ByVal connectionID As Integer, ByVal result As Byte, ByVal unitNo As Short, ByVal cardCode As String, ByVal rawCode As String, ByVal siteCode As Integer)
        <DispId(23)> Sub PCIfBusInfo(ByVal connectionID As Integer, ByVal result As Byte, ByVal busNo As Byte, ByVal unitAddress As String, ByVal unitType As String, ByVal unitVersion As Short, ByVal configOk As Byte, ByVal unitNumber As Short)
        ''' <summary>
        ''' Apart from connectionID, this event carries only the result byte. A client that sends
        ''' several requests of this kind on one connection cannot tell from the event which one it
        ''' answers.
        ''' </summary>
        <DispId(24)> Sub PCIfChangeAddressResponse(ByVal connectionID As Integer, ByVal result As Byte)
        <DispId(25)> Sub PCIfChangeAccessControlRingResponse(ByVal connectionID As Integer, ByVal result As Byte)
        <DispId(26)> Sub PCIfChangeAccessTimeInTimeprofileResponse(ByVal connectionID As Integer, ByVal result As Byte, ByVal timeProfileID As Short)
        <DispId(27)> Sub PCIfChangeConfigRecordResponse(ByVal connectionID As Integer, ByVal result As Byte)
        <DispId(28)> Sub PCIfChangeConfigResponse(ByVal connectionID As Integer, ByVal result As Byte, ByVal type As Byte)
        <DispId(29)> Sub PCIfChangeInputInAreaResponse(ByVal connectionID As Integer, ByVal result As Byte, ByVal inputID As Short, ByVal areaID As Short)
        <DispId(30)> Sub PCIfChangeNameResponse(ByVal connectionID As Integer, ByVal result As Byte, ByVal whichName As Byte, ByVal whichID As Short, ByVal language As Byte, ByVal newText As String, ByVal fullText As String)
        ''' <summary>
        ''' Some events use the prefix PCIF and others PCIf. Visual Basic names are
        ''' case-insensitive, so no new event here may share a name with an existing one that
        ''' differs only in that casing.
        ''' </summary>
        <DispId(31)> Sub PCIFChangeSpecialdayResponse(ByVal connectionID As Integer, ByVal result As Byte, ByVal specialDayID As Short)
        <DispId(32)> Sub PCIfChangeTimeProfileResponse(ByVal connectionID As Integer, ByVal result As Byte, ByVal timeProfileID As Short, ByVal details As Short)
        <DispId(33)> Sub PCIfChangeUserResponse(ByVal connectionID As Integer, ByVal result As Byte, ByVal userID As Integer, ByVal details As Integer)
        <DispId(34)> Sub PCIfChangeUserProfileResponse(ByVal connectionID As Integer, ByVal result As Byte, ByVal userProfileID As Short, ByVal details As Integer)
        ''' <summary>
        ''' Boolean parameters marshal as VARIANT_BOOL, so COM clients see True as -1. Byte flags
        ''' such as isDuress or configOk arrive as plain values from 0 to 255 instead.
        ''' </summary>
        <DispId(35)> Sub PCIfCheckIfAreaGroupInUseResponse(ByVal connectionID As Integer, ByVal result As Byte, ByVal areaGroupNumber As Integer, ByVal stillInUse As Boolean)
        <DispId(36)> Sub PCIfCounterOrRingValueChanged(ByVal connectionID As Integer, ByVal result As Byte, ByVal ringChanged As Boolean, ByVal ringID As Short, ByVal usersInRing As Integer, ByVal ringUserList As String, ByVal counterChanged As Boolean, ByVal counterID As Short, ByVal counterNewValue As Integer, ByVal counterUserList As String, ByVal userNameAdded As String, ByVal userNameRemoved As String)
        <DispId(37)> Sub PCIfCounterStatus(ByVal connectionID As Integer, ByVal result As Byte, ByVal counterID As Short, ByVal counterName As String, ByVal currentValue As Integer, ByVal loginUserList As String)
        <DispId(38)> Sub PCIFCustomCommandResponse(ByVal connectionID As Integer, ByVal result As Byte, ByVal payloadData As String)
        <DispId(39)> Sub PCIFDeactivationAllowedResponse(ByVal connectionID As Integer, ByVal result As Byte, ByVal inputID As Short, ByVal testForDeactivation As Boolean, ByVal allowed As Boolean)
        <DispId(40)> Sub PCIFDeleteSpecialdayFromTimeprofileResponse(ByVal connectionID As Integer, ByVal result As Byte, ByVal specialDayId As Short, ByVal timeProfileID As Short)
        ''' <summary>
        ''' timeProfileID is Integer here, but it is Short in the other time-profile events. Clients
        ''' must match the type per event rather than reuse one handler signature.
        ''' </summary>
        <DispId(41)> Sub PCIFDeleteTimeProfileResponse(ByVal connectionID As Integer, ByVal result As Byte, ByVal timeProfileID As Integer)
        <DispId(42)> Sub PCIfDeleteUserProfileResponse(ByVal connectionID As Integer, ByVal result As Byte, ByVal userProfileID As Short)
        <DispId(43)> Sub PCIfDeleteUserResponse(ByVal connectionID As Integer, ByVal result As Byte, ByVal userID As Integer)
        <DispId(44)> Sub PCIfDisableInputResponse(ByVal connectionID As Integer, ByVal result As Byte, ByVal inputID As Short, ByVal detailedInfo As Byte)
        <DispId(45)> Sub PCIfDisableOutputResponse(ByVal connectionID As Integer, ByVal result As Byte, ByVal outputID As Short)
        <DispId(46)> Sub PCIfFile(ByVal connectionID As Integer, ByVal result As Byte, ByVal fileName As String, ByVal file As String)
        <DispId(47)> Sub PCIfGetAreasUserHasAccessToResponse(ByVal connectionID As Integer, ByVal result As Byte, ByVal userName As String, ByVal areaList As String)

        ''' <summary>
        ''' Requests such a list, which contains items of the structure CONNECTED CRD INFO. 
        ''' </summary>
        <DispId(48)> Sub PCIFGetCRDunitListResponse(ByVal connectionID As Integer, ByVal result As Byte, ByVal unitList As String)

        <DispId(49)> Sub PCIfGetFormulaOperatorStatesResponse(ByVal connectionID As Integer, ByVal result As Byte, ByVal totres As Byte, ByVal formulaResultString As String)
        ''' <summary>
        ''' This is the only protocol event with no result byte. Its arrival for the given
        ''' connectionID is all the information it gives.
        ''' </summary>
        <DispId(50)> Sub PCIfGetLifeSignResponse(ByVal connectionID As Integer)
        <DispId(51)> Sub PCIFGetLogAllResponse(ByVal connectionID As Integer, ByVal result As Byte, ByVal whichLog As Byte, ByVal logs As String)
        <DispId(52)> Sub PCIFGetLogCountResponse(ByVal connectionID As Integer, ByVal result As Byte, ByVal whichLog As Byte, ByVal logEntryCount As Integer)
        <DispId(53)> Sub PCIFLSNResponse(ByVal connectionID As Integer, ByVal result As Byte, ByVal gatewayAddress As Integer, ByVal cmd As Byte, ByVal para As String)
        <DispId(54)> Sub PCIFGetDebugOptionsResponse(ByVal connectionID As Integer, ByVal result As Byte, ByVal options As String)
        <DispId(55)> Sub PCIFGetSpecialDayResponse(ByVal connectionID As Integer, ByVal result As Byte, ByVal specialdayID As Short, ByVal year As Short, ByVal dayStart As Short, ByVal dayEnd As Short, ByVal accessTimes As String, ByVal name As String)
        <DispId(56)> Sub PCIFGetSpecialDayListResponse(ByVal connectionID As Integer, ByVal result As Byte, ByVal specialDayList As String)
        <DispId(57)> Sub PCIfGetStructureResponse(ByVal connectionID As Integer, ByVal result As Byte, ByVal whichStructure As Byte, ByVal onlyChanged As Byte, ByVal isCompressed As Byte, ByVal structureData As String)

        ''' <summary>
        ''' Get variables from linear configuration file pcctrl.txt (or any other file of the same type). For a description of possible values have a look at the linear config structure of pcctrl.txt
        ''' </summary>
        <DispId(58)> Sub PCIfGetStructVarResponse(ByVal connectionID As Integer, ByVal result As Byte, ByVal whichStructure As String, ByVal whichVar As String, ByVal number As Integer, ByVal varValue As String)

        ''' <summary>
        ''' The list is a valueseparer[10] list and the values separately compose the list item structure TIMEPROFILE ACCESS TIME LIST.
        ''' </summary>
        <DispId(59)> Sub PCIfGetTimeprofileAccessTimeListResponse(ByVal connectionID As Integer, ByVal result As Byte, ByVal accessTimeList As String, ByVal specialDayList As String)

        ''' <summary>
        ''' Tthe list is a ValueSeparer[10] list and the values separately compose the list item structure TIMEPROFILE LIST
        ''' </summary>
        <DispId(60)> Sub PCIfGetTimeprofileListResponse(ByVal connectionID As Integer, ByVal result As Byte, ByVal timeProfileList As String)

        ''' <summary>
        ''' The list is a ValueSeparer[12] list and inside the values separately compose the list item structure TIME PROFILE AND SPECIAL DAY TIME AREA AND USER PROFILE USAGE.
        ''' </summary>
        <DispId(61)> Sub PCIFGetTimeProfileUsageResponse(ByVal connectionID As Integer, ByVal result As Byte, ByVal areaList As String, ByVal userProfileList As String, ByVal userProfileAreas As String)

        ''' <summary>
        ''' Requests a list for display. The list is a ValueSeparer[10] list and the values separately compose the list item structure USER INFO 
        ''' </summary>
        <DispId(62)> Sub PCIFGetUserInfoResponse(ByVal connectionID As Integer, ByVal result As Byte, ByVal accessToArea As Short, ByVal userList As String)

        ''' <summary>
        ''' Get userNameList for Area
        ''' </summary>
        <DispId(63)> Sub PCIfGetUserListWithAccessToAreaResponse(ByVal connectionID As Integer, ByVal result As Byte, ByVal areaID As Short, ByVal userNameList As String, ByVal timeStamp As Integer)


        ''' <remarks>
        ''' PCIfGetXMLfieldResponse gets the value of a special recordNumber and compares it with the given recordValue. 
        ''' If the recordValue matches with the actual recordValue it returns TRUE. 
        ''' The only limitation is, that it does not allow to write fields whose identifier ends with "no", "displayno" 
        ''' and "renameno". This is to reserve the least significant value of a field to be an identifier. 
        ''' The value of this identifier field (the field ending with “no”) can be used to identify if a record is to 
        ''' be counted as existing record. It has to contain a value >0. A search function can use this value to build a 
        ''' unique combo box or at least an identifier while scanning an XML file. These identifiers can be given to the 
        ''' function and it directly finds the correct record and changes the values accordingly.
        ''' </remarks>
        <DispId(64)> Sub PCIfGetXMLfieldResponse(ByVal connectionID As Integer, ByVal result As Byte, ByVal XMLfileName As String, ByVal recordNumber As Integer, ByVal fieldName As String, ByVal recordValue As String)

        <DispId(65)> Sub PCIfInputsInArea(ByVal connectionID As Integer, ByVal result As Byte, ByVal areaID As Short, ByVal inputID As Short, ByVal state As Byte, ByVal inputStateName As String)
        <DispId(66)> Sub PCIfInputName(ByVal connectionID As Integer, ByVal result As Byte, ByVal inputID As Short, ByVal inputProfile As Short, ByVal dno As String, ByVal inArea As Short, ByVal name As String, ByVal fullName As String, ByVal inputUnitType As String, ByVal inUnit As Short, ByVal inputProfileName As String)
        <DispId(67)> Sub PCIFInputProfileNamesResponse(ByVal connectionID As Integer, ByVal result As Byte, ByVal inputProfileID As Short, ByVal name As String, ByVal inputStateNameClosed As String, ByVal inputStateNameOpen As String, ByVal inputStateNameOpen2 As String, ByVal inputStateNameSabClosed As String, ByVal inputStateNameSabOpen As String)

        ''' <summary>
        ''' E.g. the message receives [09;04;01;2;1;For example here is area 2 and state 1] and generates the event PCIFinputstate
        ''' </summary>
        <DispId(68)> Sub PCIfInputState(ByVal connectionID As Integer, ByVal result As Byte, ByVal inputID As Short, ByVal state As Byte, ByVal txMpower As Byte, ByVal areaList As String, ByVal dno As String, ByVal loggedUserName As String, ByVal loggedUserTime As Integer, ByVal timeOfLastInputStateChange As String, ByVal inputValue As String, ByVal inputStateName As String)

        ''' <summary>
        ''' Get Client action: Logout, Answer Server action: Logout
        ''' </summary>
        <DispId(69)> Sub PCIfLogoutResponse(ByVal connectionID As Integer, ByVal result As Byte)
        ''' <summary>
        ''' This is separate from IPLogMessage (DispId 6). This event carries a numbered entry from
        ''' the log selected by whichLog, with a result byte. IPLogMessage carries only free text.
        ''' </summary>
        <DispId(70)> Sub PCIfLogMessage(ByVal connectionID As Integer, ByVal result As Byte, ByVal whichLog As Byte, ByVal logEntryNumber As Integer, ByVal dateTime As Integer, ByVal logText As String, ByVal rawLogText As String, ByVal byUserName As String)
        <DispId(71)> Sub PCIfLoginResponse(ByVal connectionID As Integer, ByVal result As Byte, ByVal userProfileID As Integer, ByVal configDate As Integer, ByVal autoLogoutTime As Integer, ByVal whichChannel As Integer, ByVal loginUserName As String, ByVal slaveID As Integer, ByVal language As Integer, ByVal youAreInDuress As Integer, ByVal loginUserID As Integer, ByVal protocolVersion As Integer, ByVal supportsRandomData As Integer)
        <DispId(72)> Sub PCIfMD5(ByVal connectionID As Integer, ByVal result As Byte, ByVal fileName As String, ByVal md5 As String)
        <DispId(73)> Sub PCIfNX1status(ByVal connectionID As Integer, ByVal result As Byte, ByVal unitNo As Short, ByVal akkuVoltage As String, ByVal akkuCurrentI As String, ByVal totalCurrentI As String, ByVal busVoltage As String, ByVal sensorValue As String, ByVal saboState As Boolean, ByVal extSaboState As Boolean, ByVal failAC As Boolean, ByVal akkuExists As Boolean, ByVal akkuOverload As Boolean, ByVal state5V As Boolean, ByVal currentHigh As Boolean, ByVal busUstate As Boolean, ByVal led1State As Boolean, ByVal led2State As Boolean, ByVal led3State As Boolean, ByVal inputStates As String, ByVal outputStates As String, ByVal pcBtemp As String, ByVal firmwareVersion As Byte, ByVal akkuLaufzeit As String, ByVal gesamtStromMa24H As Integer)
        <DispId(74)> Sub PCIfOutputName(ByVal connectionID As Integer, ByVal result As Byte, ByVal outputID As Short, ByVal outputName As String, ByVal outputIDno As String)

        ''' <summary>
        ''' Triggered whenever an output state change occurs
        ''' </summary>
        <DispId(75)> Sub PCIfOutputState(ByVal connectionID As Integer, ByVal result As Byte, ByVal outputID As Short, ByVal outputState As Byte, ByVal timeOfLastStateChange As Integer, ByVal timeOfStateChange As Integer)
        ''' <summary>
        ''' cmd is typed PMX_CMD, so COM clients receive the enum's underlying integer value.
        ''' Renumbering PMX_CMD members changes what every client sees. PCIFLSNResponse passes its
        ''' cmd as a plain Byte instead.
        ''' </summary>
        <DispId(76)> Sub PCIFPMXResponse(ByVal connectionID As Integer, ByVal result As Byte, ByVal accessPointID As Byte, ByVal cmd As PMX_CMD, ByVal para As String)
        <DispId(77)> Sub PCIfPS5Bstatus1(ByVal connectionID As Integer, ByVal result As Byte, ByVal unitNo As Short, ByVal akkuSpannung As String, ByVal akkuEndLadeSpannung As String, ByVal ps5Temp As String, ByVal ps5Strom1mA As String, ByVal ps5Strom2mA As String, ByVal ps5Strom3mA As String, ByVal gesamtStromMa As String, ByVal akkuStrom As String, ByVal akkuTemperatur As String, ByVal sensor1 As String, ByVal sensor2 As String, ByVal chargeUsoll As String, ByVal accuTestImA As String, ByVal accuTestDropU As String, ByVal accuTestTime As String)
        ''' <summary>
        ''' Every parameter after result is Boolean. A handler that lists two flags in the wrong
        ''' order still binds without error and silently reads the wrong flag, so the order has to
        ''' be checked by name.
        ''' </summary>
        <DispId(78)> Sub PCIfPS5Bstatus2(ByVal connectionID As Integer, ByVal result As Byte, ByVal errNoInU As Boolean, ByVal errWrongInU As Boolean, ByVal errOut1F As Boolean, ByVal errOut2F As Boolean, ByVal errOut3F As Boolean, ByVal errHighOutI As Boolean, ByVal errHighPcbTemp As Boolean, ByVal errFaultyChargeU As Boolean, ByVal errFaultyS1 As Boolean, ByVal errNoAccu As Boolean, ByVal errFaultyAccuF As Boolean, ByVal errFaultyAccu As Boolean, ByVal errFaultyAccuOl As Boolean, ByVal errEmptyAccu As Boolean, ByVal errExtTempSensor As Boolean, ByVal errNoCommAl1 As Boolean, ByVal errNoCommAl2 As Boolean, ByVal errOutU As Boolean, ByVal al1State As Boolean, ByVal al2State As Boolean, ByVal errOut1Fet As Boolean, ByVal errOut2Fet As Boolean, ByVal errOut3Fet As Boolean, ByVal errNoCommElSi As Boolean, ByVal errExtTemp As Boolean, ByVal lastTestAktiv As Boolean)
        ''' <summary>
        ''' Unlike the other protocol events, this one starts directly with led1 and has no
        ''' connectionID or result. A handler declared in the usual pattern would shift every value
        ''' by two positions.
        ''' </summary>
        <DispId(79)> Sub PCIfPS5Bstatus3(ByVal led1 As Boolean, ByVal led2 As Boolean, ByVal led3 As Boolean, ByVal led4 As Boolean, ByVal errOut As Boolean, ByVal inputOpenState As Byte, ByVal batteryType As String, ByVal akkuLaufzeit As String, ByVal gesamtStromMa24H As Integer)
        ''' <summary>
        ''' an10Vvalue and an110Vvalue are Single, which marshals as a 4-byte float. They are the
        ''' only floating-point values apart from those in PCIfSensorValues.
        ''' </summary>
        <DispId(80)> Sub PCIfPSUDatabase(ByVal connectionID As Integer, ByVal result As Byte, ByVal unitNo As Short, ByVal whichDb As Byte, ByVal dBdata As String, ByVal an10Vvalue As Single, ByVal an110Vvalue As Single, ByVal einheit As String, ByVal einheitenFormat As String)
        <DispId(81)> Sub PCIfPSUstatus(ByVal connectionID As Integer, ByVal result As Byte, ByVal unitNo As Short, ByVal akkuSpannung As String, ByVal psUstrom As String, ByVal psUtemp As String, ByVal psUac As String, ByVal psUstrom2 As String, ByVal psUstrom3 As String)
        <DispId(82)> Sub PCIfReInitUnitResponse(ByVal connectionID As Integer, ByVal result As Byte)
        <DispId(83)> Sub PCIfResetDetectorResponse(ByVal connectionID As Integer, ByVal result As Byte, ByVal areaID As Short)
        <DispId(84)> Sub PCIfSaveLogs2FileResponse(ByVal connectionID As Integer, ByVal result As Byte, ByVal endCMUpos As Integer)
        <DispId(85)> Sub PCIfSavePSUs2FileResponse(ByVal connectionID As Integer, ByVal result As Byte)
        ''' <summary>
        ''' The member name is part of the published interface, spelling included. Renaming it
        ''' breaks clients that refer to the event by name.
        ''' </summary>
        <DispId(86)> Sub PCIFSearchUserReponse(ByVal connectionID As Integer, ByVal result As Byte, ByVal userID As Integer, ByVal userName As String)

        ''' <summary>
        ''' Loads a new text file into the config. This results in some configuration messages, which can be monitored in order to control the success of uploading or writing the file
        ''' </summary>
        <DispId(87)> Sub PCIfSendConfigFileResponse(ByVal connectionID As Integer, ByVal result As Byte)

        <DispId(88)> Sub PCIfSensorValue(ByVal connectionID As Integer, ByVal result As Byte, ByVal unitNo As Short, ByVal sensorValue1 As Byte, ByVal sensorValue2 As Byte, ByVal sensorStrom As Byte)
        <DispId(89)> Sub PCIfSensorValues(ByVal connectionID As Integer, ByVal result As Byte, ByVal unitID As Short, ByVal temperature As Short, ByVal humidity As Byte, ByVal temperatureWarningUpperLevel As Integer, ByVal temperatureWarningLowerLevel As Integer, ByVal temperatureAlarmUpperLevel As Integer, ByVal temperatureAlarmLowerLevel As Integer, ByVal humidityWarningUpperLevel As Short, ByVal humidityWarningLowerLevel As Short, ByVal humidityAlarmUpperLevel As Short, ByVal humidityAlarmLowerLevel As Short, ByVal unitName As String, ByVal unitIDnumber As Integer, ByVal an1Value As Byte, ByVal an1Realvalue As Single, ByVal einheitenname As String, ByVal anzeigeFormat As String)

        ''' <summary>
        ''' Triggered by the slave if unit wide or whole system wide modification changes to LORVITOR happen
        ''' </summary>
        <DispId(90)> Sub PCIFServiceLevel(ByVal connectionID As Integer, ByVal result As Byte, ByVal serviceLevel As Byte)

        <DispId(91)> Sub PCIfSetServiceLevelResponse(ByVal connectionID As Integer, ByVal result As Byte, ByVal newServiceLevel As Byte)
        <DispId(92)> Sub PCIFSetOutputTestsOffResponse(ByVal connectionID As Integer, ByVal result As Byte)

        ''' <summary>
        ''' Sets the state of an area. The function constructs a special string containing the necessary values and launches the SetAreaCommand, which handles user validation etc. 
        ''' Further on this function can set or unset an area. The value is written into the appropriate variable and the slave is informed about the change so it can launch a configuration message SetAreaResponse and further on an PCIfAreaState message.
        ''' </summary>
        <DispId(93)> Sub PCIfSetAreaResponse(ByVal connectionID As Integer, ByVal result As Byte, ByVal areaID As Short, ByVal setAreaResponse As Integer, ByVal openInputList As String, ByVal areaList As String)
        <DispId(94)> Sub PCIfSetOutputResponse(ByVal connectionID As Integer, ByVal result As Byte, ByVal outputID As Short)
        ''' <summary>
        ''' This has the same shape as PCIfGetXMLfieldResponse (DispId 64), except that the last
        ''' value is the written newValue. Keep the two parameter lists in step if either changes.
        ''' </summary>
        <DispId(95)> Sub PCIfSetXMLfieldResponse(ByVal connectionID As Integer, ByVal result As Byte, ByVal XMLfileName As String, ByVal recordNumber As Integer, ByVal fieldName As String, ByVal newValue As String)

        ''' <summary>
        ''' The answer is much similar to the PCIfInputState, but it does not trigger the logic parts and it may have changed the input values into a state “being tested”. 
        ''' You will obtain still the same information about inputStates, but in addition it contains information, if the input had been tested, what was the return value
        ''' </summary>
        <DispId(96)> Sub PCIfSimulateInputStateChangeResponse(ByVal connectionID As Integer, ByVal result As Byte, ByVal moreResult As Byte, ByVal inputID As Short)

        ''' <summary>
        ''' send from server to client
        ''' </summary>
        <DispId(97)> Sub PCIfSystemStatusResponse1(ByVal connectionID As Integer, ByVal result As Byte, ByVal freeMemKBytes As Integer, ByVal noOfAlarmTypes As Short, ByVal noOfAreas As Short, ByVal noOfAreaStates As Short, ByVal noOfInpProfs As Short, ByVal noOfInputs As Short, ByVal noOfMmi As Short, ByVal noOfOutputs As Short, ByVal noOfPrinters As Short, ByVal noOfSpecialdays As Short, ByVal noOfTimeProfs As Short, ByVal noOfUnits As Short, ByVal noOfUserProfs As Short, ByVal noOfUsers As Integer, ByVal dateOfLastRestart As Integer, ByVal version As Short, ByVal noAlarmlog As Short, ByVal noUserlog As Short, ByVal noInternallog As Short, ByVal perfCounterFormula As Short, ByVal perfCounterCom As Short, ByVal perfCounterTotal As Short, ByVal perfCounterPCif As Short, ByVal configChangedUnits As Boolean, ByVal configChangedUsers As Boolean, ByVal configChangedUserProfs As Boolean, ByVal configChangedTimeprofs As Boolean, ByVal configChangedSpecialdays As Boolean)
        ''' <summary>
        ''' The system status is spread over four events, PCIfSystemStatusResponse1 to 4 (DispIds 97
        ''' to 100). A client that needs all of it has to handle each of them.
        ''' </summary>
        <DispId(98)> Sub PCIfSystemStatusResponse2(ByVal connectionID As Integer, ByVal result As Byte, ByVal configChangedComplete As Boolean, ByVal configVersion As Integer, ByVal customerName As String, ByVal freeDisk As Integer, ByVal freeFlash As Integer, ByVal lastChange As Integer, ByVal CRDused As Byte, ByVal usedLanguages As String, ByVal scrambledCodesUsed As Byte, ByVal performanceCounterSecondsTimer As Short, ByVal busTraffic As String, ByVal crdWithKey As Short, ByVal numberCounters As Short, ByVal onlyAllowUsersBySims As Byte, ByVal isInSiemensMode As Byte, ByVal areaGroupsConfig As String, ByVal networkSetup As String, ByVal minorVersion As String, ByVal slaveStatus As Integer, ByVal kernelVersion As String, ByVal networkSetupMasterIP As String, ByVal systemLicence As String, ByVal systemLicenseFileDate As String, ByVal systemMacAddress As String, ByVal serialNumberCPU As String, ByVal numberOfAccessRings As Short, ByVal numberOfTPAs As Short, ByVal numberOfIos As Short)
        <DispId(99)> Sub PCIfSystemStatusResponse3(ByVal connectionID As Integer, ByVal result As Byte, ByVal pCcontrolPanelLightMode As Integer, ByVal pCcontrolPanelHideDuressTime As Integer, ByVal defaultDuress As String, ByVal randomCodeLength As Byte, ByVal logAlarmFromDate As Integer, ByVal logAlarmToDate As Integer, ByVal logUserFromDate As Integer, ByVal logUserToDate As Integer, ByVal logInternalFromDate As Integer, ByVal logInternalToDate As Integer, ByVal amountEntriesAlarmLog As Integer, ByVal amountEntriesUserLog As Integer, ByVal amountEntriesInternalLog As Integer, ByVal noUserlogInclArchive As Integer, ByVal hasSsh As Byte, ByVal hasIphone As Byte, ByVal connectedToSlave As Boolean, ByVal runningMainBackup As Byte, ByVal numberOfTHSs As Short, ByVal pCcontrolPanelAreaSorting As String, ByVal currentCpUload As Byte, ByVal slaveRunningMode As Byte, ByVal serviceLevelConfirm As Boolean, ByVal configInformation As String, ByVal temperatureCPUcore As Integer, ByVal temperatureCPUmodule As Integer, ByVal termSendBufferCount As Integer)
        <DispId(100)> Sub PCIfSystemStatusResponse4(ByVal connectionID As Integer, ByVal result As Byte, ByVal systemMacAddress2 As String, ByVal hasUserCheck As Boolean, ByVal TBSserverIP As String, ByVal hasPMX As Boolean, ByVal variables As String, ByVal areaTypes As String)
        <DispId(101)> Sub PCIfTimeResponse(ByVal connectionID As Integer, ByVal result As Byte, ByVal setGet As Byte, ByVal systemTime As Integer)
        ''' <summary>
        ''' The parameters match PCIfSetAreaResponse (DispId 93) one for one. Changing one without
        ''' the other breaks any handler shared between the two.
        ''' </summary>
        <DispId(102)> Sub PCIfTestAreaResponse(ByVal connectionID As Integer, ByVal result As Byte, ByVal areaID As Short, ByVal setAreaResponse As Integer, ByVal openInputList As String, ByVal areaList As String)
        <DispId(103)> Sub PCIfTerminalMessage(ByVal connectionID As Integer, ByVal result As Byte, ByVal message As String)

        ''' <summary>
        ''' Gets information about all units
        ''' </summary>
        <DispId(104)> Sub PCIfUnitInfoResponse(ByVal connectionID As Integer, ByVal result As Byte, ByVal unitAdr As String, ByVal unitType As String, ByVal unitPower As Byte, ByVal unitOnline As Byte, ByVal unitID As Short, ByVal unitName As String, ByVal lastPower As String, ByVal errorRate As String, ByVal fuEalarmTime As Integer)

        ''' <summary>
        ''' Get the data for a User profile. This function returns the data of a user profile. In the old interface (GUI is now WinForms.NET, old GUI was VB6.COM) it is more or less used as input too, because the window combines the information of user (profile) with the information of area settings. 
        ''' </summary>
        <DispId(105)> Sub PCIfUserProfile(ByVal connectionID As Integer, ByVal result As Byte, ByVal userProfileID As Short, ByVal name As String, ByVal alwaysAccess As Byte, ByVal timeProfileID As Short, ByVal areaOps As String, ByVal ackAlarms As String, ByVal disabeInputProfiles As String, ByVal commands As String, ByVal userCreate As String, ByVal MMIlist As String, ByVal onlyService As String, ByVal disarmAreasInBlocktime As String, ByVal areaGroups As String, ByVal plusAreasWithGroups As String, ByVal ackAlarmAreas As String, ByVal allowAddAreas As String, ByVal limitAreasLORVITOR As String, ByVal limitAreasPCbed As String, ByVal limitAreasTPA As String, ByVal limitAreasIOS As String, ByVal limitAreasSSH As String, ByVal userPlusAreas As String, ByVal limitTimeProfilesLORVITOR As String, ByVal limitTimeProfilesPCbed As String, ByVal limitTimeProfilesTPA As String, ByVal limitTimeProfilesIOS As String, ByVal limitTimeProfilesSSH As String, ByVal limitTHSnox As String, ByVal limitTHSpcBed As String, ByVal limitTHStpa As String, ByVal limitTHSios As String, ByVal limitTHSssh As String, ByVal limitCRDnox As String, ByVal limitCRDpcBed As String, ByVal limitCRDtpa As String, ByVal limitCRDios As String, ByVal limitCRDssh As String, ByVal alsoBlocked As Byte, ByVal autoDisableUser As Boolean, ByVal autoDisableUserTimeDays As Integer)

        ''' <summary>
        ''' Get a specific entries data. The answer is an item of the structure user. GET_USERS = 3
        ''' </summary>
        <DispId(106)> Sub PCIfUsers(ByVal connectionID As Integer, ByVal result As Byte, ByVal userID As Integer, ByVal getInfo As Byte, ByVal userCode As String, ByVal autoCode As String, ByVal userProfile As Short, ByVal language As Byte, ByVal validityStart As Integer, ByVal validityEnd As Integer, ByVal userName As String, ByVal userProfileName As String, ByVal useDuress As Byte, ByVal scrambledCode As Byte, ByVal plusAreasWithGroups As String, ByVal codeOnce As Byte, ByVal info As String, ByVal rawCode As String, ByVal userProfileAreaOps As String, ByVal userProfileAreaGroups As String, ByVal plusAreas As String, ByVal autoCodeRaw As String, ByVal loginName As String, ByVal password As String, ByVal completeMessage As String, ByVal configuration As Byte)

        ''' <summary>
        ''' Get a list of all entries. GET_USERS_COMPLETE=7
        ''' </summary>
        <DispId(107)> Sub PCIfUsersComplete(ByVal connectionID As Integer, ByVal result As Byte, ByVal getInfo As Byte, ByVal allUsersText As String)
        <DispId(108)> Sub PCIfWarning(ByVal connectionID As Integer, ByVal result As Byte, ByVal warningID As Short, ByVal dateTime As Integer, ByVal warningType As Byte, ByVal id As Short, ByVal userName As String)

        ''' <summary>
        ''' writes a file to the central flash file system of the unit
        ''' </summary>
        <DispId(109)> Sub PCIfWriteFileResponse(ByVal connectionID As Integer, ByVal result As Byte, ByVal fileName As String, ByVal options As Byte, ByVal writtenBytes As Integer)

        ''' <summary>
        ''' Triggers whenever an XML config file was changed by the LORVITOR component
        ''' </summary>
        <DispId(110)> Sub PCifXMLfileChanged(ByVal connectionID As Integer, ByVal result As Byte, ByVal XMLfileName As String)

        ''' <summary>
        ''' gets the groups the cmo inputs and outputs are members of
        ''' </summary>
        <DispId(111)> Sub PCifGetCMOstatusResponse(ByVal connectionID As Integer, ByVal result As Byte, ByVal unitNumber As Short, ByVal inputStateHousing As Byte, ByVal inputStateP2 As Byte, ByVal inputStateP6 As Byte, ByVal inputStateP7 As Byte, ByVal stateReader1 As Byte, ByVal stateReader2 As Byte, ByVal stateReader1Sabo As Byte, ByVal stateReader2Sabo As Byte, ByVal outputStateOC As Byte, ByVal outputStateRelays As Byte, ByVal pairingStateReader1 As Byte, ByVal pairingStateReader2 As Byte)
        ''' <summary>
        ''' DispId 113 is the highest in use. A new event takes an unused number rather than
        ''' renumbering the ones before it.
        ''' </summary>
        <DispId(112)> Sub PCIfUpdateAreaGroupsResponse(ByVal connectionID As Integer, ByVal result As Byte)

        ''' <summary>
        ''' Triggered whenever variables are updated on the LORVITOR component
        ''' </summary>
        <DispId(113)> Sub PCIfUpdateVariablesResponse(ByVal connectionID As Integer, ByVal result As Byte)

    End Interface

End Class
