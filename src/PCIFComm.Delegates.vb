' Gives PCIFComm its IDisposable teardown and declares the delegate types that define the
' parameter lists handlers must match. Dispose() forwards to the Boolean overload. That overload
' calls StopPCIFComm only while myMDisposed is still False and then sets the flag, so IsDisposed
' turns True only after a teardown call has returned. The delegates are nested in the class, so
' outside code names them through PCIFComm. All but one begin with an Integer connectionID, and
' most follow it with a Byte result before their own payload, much of which is packed into String
' parameters.
Imports Rebex.Net
Imports System.IO
Imports System.Net
Imports EvreFen.LORVITORUtils


Partial Public Class PCIFComm
    Implements IDisposable

    ''' <summary>
    ''' Gets a value indicating whether this instance is disposed.
    ''' </summary>
    ''' <value>
    ''' <c>true</c> if this instance is disposed; otherwise, <c>false</c>.
    ''' </value>
    Public ReadOnly Property IsDisposed() As Boolean
        Get
            ' Reports myMDisposed, which Dispose(Boolean) sets to True only after StopPCIFComm
            ' returns without throwing; nothing here ever resets it to False.
            Return myMDisposed
        End Get
    End Property

    ''' <summary>
    ''' Public teardown entry point. It is Overridable, so a subclass override that does not call
    ''' the base would also skip StopPCIFComm and leave IsDisposed False.
    ''' </summary>
    Public Overridable Overloads Sub Dispose() Implements IDisposable.Dispose
        ' Passing True follows the usual dispose-pattern convention for an explicit call from user
        ' code.
        Dispose(True)
    End Sub

    ''' <summary>
    ''' The guard makes every call after the first completed one return at once, so callers may
    ''' dispose more than once without running StopPCIFComm again.
    ''' </summary>
    Protected Overridable Overloads Sub Dispose(ByVal disposing As Boolean)
        If Not myMDisposed Then
            ' If StopPCIFComm throws, the exception leaves this method before the flag is set, so
            ' myMDisposed stays False and a later Dispose call will run StopPCIFComm again.
            StopPCIFComm()

            ' Setting the flag after the stop call rather than before keeps IsDisposed False when
            ' stopping failed; moving it up would report disposal that did not finish and would
            ' block any retry.
            myMDisposed = True
        End If

    End Sub

    ''' <summary>
    ''' The IP-prefixed delegates that start here describe connection-level notifications: each
    ''' carries the connectionID, but none has the Byte result that the PCIF-prefixed delegates
    ''' carry. bytesReceived is an Integer count, so handlers get a size, not the bytes themselves.
    ''' </summary>
    Public Delegate Sub IPBytesReceivedEventHandler(ByVal connectionID As Integer, ByVal bytesReceived As Integer)
    ''' <summary>
    ''' command is a single raw Byte, so a handler sees the command code only, with no payload
    ''' attached.
    ''' </summary>
    Public Delegate Sub IPCommandReceivedEventHandler(ByVal connectionID As Integer, ByVal command As Byte)
    ''' <summary>
    ''' errorCode is typed as COMMUNICATION_ERROR rather than a plain number, so handlers compare it
    ''' against that type's values.
    ''' </summary>
    Public Delegate Sub IPCommunicationErrorEventHandler(ByVal connectionID As Integer, ByVal errorCode As COMMUNICATION_ERROR)
    Public Delegate Sub IPConnectionClosedEventHandler(ByVal connectionID As Integer)
    Public Delegate Sub IPConnectionEstablishedEventHandler(ByVal connectionID As Integer)
    ''' <summary>
    ''' The failure reason comes as free text in errorText, unlike the typed code of the
    ''' communication-error delegate, so handlers can show it but have no structured value to branch
    ''' on.
    ''' </summary>
    Public Delegate Sub IPConnectionFailedEventHandler(ByVal connectionID As Integer, ByVal errorText As String)
    ''' <summary>
    ''' The new state comes as a CONNECTION_STATE value. Established, closed and timeout
    ''' notifications each also have their own delegate with only the connectionID.
    ''' </summary>
    Public Delegate Sub IPConnectionStateChangedEventHandler(ByVal connectionID As Integer, ByVal state As CONNECTION_STATE)
    Public Delegate Sub IPConnectionTimeoutEventHandler(ByVal connectionID As Integer)
    ''' <summary>
    ''' The exception and log delegates both reduce their content to one String after the
    ''' connectionID, so any severity or structure has to live inside that text.
    ''' </summary>
    Public Delegate Sub IPExceptionErrorEventHandler(ByVal connectionID As Integer, ByVal err As String)
    Public Delegate Sub IPLogMessageEventHandler(ByVal connectionID As Integer, ByVal message As String)
    ''' <summary>
    ''' wait is ByRef, so the raiser passes its own variable and reads back whatever value a handler
    ''' leaves in it. When several handlers are attached to one event, they run in turn on that same
    ''' variable, so the last one to write decides the outcome.
    ''' </summary>
    Public Delegate Sub IPShouldWaitConnectionRefusedEventHandler(ByVal connectionID As Integer, ByVal IPAddress As String, ByRef wait As Boolean)
    ''' <summary>
    ''' Both IDs are Short and adjacent, so a handler that swaps them still compiles; bind them by
    ''' position, specialdayID first and timeprofileID second.
    ''' </summary>
    Public Delegate Sub PCIFAddSpecialdayToTimeprofileResponseEventHandler(ByVal connectionID As Integer, ByVal result As Byte, ByVal specialdayID As Short, ByVal timeprofileID As Short)
    Public Delegate Sub PCIFChangeSpecialdayResponseEventHandler(ByVal connectionID As Integer, ByVal result As Byte, ByVal specialDayID As Short)
    ''' <summary>
    ''' payloadData is one opaque String; the delegate gives it no structure, so any parsing is up
    ''' to the handler.
    ''' </summary>
    Public Delegate Sub PCIFCustomCommandResponseEventHandler(ByVal connectionID As Integer, ByVal result As Byte, ByVal payloadData As String)
    ''' <summary>
    ''' testForDeactivation and allowed are two adjacent Booleans; reordering them here would
    ''' compile cleanly while silently exchanging their meanings for every subscriber.
    ''' </summary>
    Public Delegate Sub PCIFDeactivationAllowedResponseEventHandler(ByVal connectionID As Integer, ByVal result As Byte, ByVal inputID As Short, ByVal testForDeactivation As Boolean, ByVal allowed As Boolean)
    Public Delegate Sub PCIFDeleteSpecialdayFromTimeprofileResponseEventHandler(ByVal connectionID As Integer, ByVal result As Byte, ByVal specialDayId As Short, ByVal timeProfileID As Short)
    ''' <summary>
    ''' timeProfileID is Integer here, whereas the other time-profile delegates use Short. A Short
    ''' value widens to it implicitly, but passing it on to a Short parameter needs an explicit
    ''' conversion.
    ''' </summary>
    Public Delegate Sub PCIFDeleteTimeProfileResponseEventHandler(ByVal connectionID As Integer, ByVal result As Byte, ByVal timeProfileID As Integer)
    Public Delegate Sub PCIFGetCRDunitListResponseEventHandler(ByVal connectionID As Integer, ByVal result As Byte, ByVal unitList As String)
    Public Delegate Sub PCIFGetDebugOptionsResponseEventHandler(ByVal connectionID As Integer, ByVal result As Byte, ByVal options As String)
    ''' <summary>
    ''' whichLog appears as a Byte in the log-all, log-count and log-message delegates, so a handler
    ''' can correlate those replies by that Byte together with connectionID.
    ''' </summary>
    Public Delegate Sub PCIFGetLogAllResponseEventHandler(ByVal connectionID As Integer, ByVal result As Byte, ByVal whichLog As Byte, ByVal logs As String)
    ''' <summary>
    ''' logEntryCount is an Integer count, while the log-all delegate delivers the entries
    ''' themselves as a single String.
    ''' </summary>
    Public Delegate Sub PCIFGetLogCountResponseEventHandler(ByVal connectionID As Integer, ByVal result As Byte, ByVal whichLog As Byte, ByVal logEntryCount As Integer)
    Public Delegate Sub PCIFGetSpecialDayListResponseEventHandler(ByVal connectionID As Integer, ByVal result As Byte, ByVal specialDayList As String)
    ''' <summary>
    ''' year, dayStart and dayEnd are three consecutive Shorts, so their order here is the only
    ''' thing that tells them apart for a handler.
    ''' </summary>
    Public Delegate Sub PCIFGetSpecialDayResponseEventHandler(ByVal connectionID As Integer, ByVal result As Byte, ByVal specialdayID As Short, ByVal year As Short, ByVal dayStart As Short, ByVal dayEnd As Short, ByVal accessTimes As String, ByVal name As String)
    Public Delegate Sub PCIFGetTimeProfileUsageResponseEventHandler(ByVal connectionID As Integer, ByVal result As Byte, ByVal areaList As String, ByVal userProfileList As String, ByVal userProfileAreas As String)
    Public Delegate Sub PCIFGetUserInfoResponseEventHandler(ByVal connectionID As Integer, ByVal result As Byte, ByVal accessToArea As Short, ByVal userList As String)
    Public Delegate Sub PCIFInputProfileNamesResponseEventHandler(ByVal connectionID As Integer, ByVal result As Byte, ByVal inputProfileID As Short, ByVal name As String, ByVal inputStateNameClosed As String, ByVal inputStateNameOpen As String, ByVal inputStateNameOpen2 As String, ByVal inputStateNameSabClosed As String, ByVal inputStateNameSabOpen As String)
    ''' <summary>
    ''' cmd is a raw Byte here, while the PMX delegate below types its cmd as PMX_CMD. Code shared
    ''' between the two handlers must convert between them explicitly.
    ''' </summary>
    Public Delegate Sub PCIFLSNResponseEventHandler(ByVal connectionID As Integer, ByVal result As Byte, ByVal gatewayAddress As Integer, ByVal cmd As Byte, ByVal para As String)
    ''' <summary>
    ''' accessPointID is a Byte and para a String, mirroring the LSN delegate, so both handler kinds
    ''' receive their parameters as unparsed text.
    ''' </summary>
    Public Delegate Sub PCIFPMXResponseEventHandler(ByVal connectionID As Integer, ByVal result As Byte, ByVal accessPointID As Byte, ByVal cmd As PMX_CMD, ByVal para As String)
    Public Delegate Sub PCIFSearchUserReponseEventHandler(ByVal connectionID As Integer, ByVal result As Byte, ByVal userID As Integer, ByVal userName As String)
    Public Delegate Sub PCIFServiceLevelEventHandler(ByVal connectionID As Integer, ByVal result As Byte, ByVal serviceLevel As Byte)
    ''' <summary>
    ''' The narrowest reply shape: connectionID and result only. Several change, save, logout and
    ''' update delegates further down share exactly this parameter list but remain distinct delegate
    ''' types.
    ''' </summary>
    Public Delegate Sub PCIFSetOutputTestsOffResponseEventHandler(ByVal connectionID As Integer, ByVal result As Byte)
    Public Delegate Sub PCIfAccessControlRingEventHandler(ByVal connectionID As Integer, ByVal result As Byte, ByVal ringID As Short, ByVal ringName As String, ByVal numberUsersInRing As Integer, ByVal userList As String)
    Public Delegate Sub PCIfAddToIRISqueueResponseEventHandler(ByVal connectionID As Integer, ByVal result As Byte, ByVal iriSunitNo As Short, ByVal queueCount As Short)
    ''' <summary>
    ''' alarmID is a String here and in the alarm delegate below, so a handler can pair an
    ''' acknowledgement with its alarm by comparing that value. byUserID and byUsername identify who
    ''' acknowledged.
    ''' </summary>
    Public Delegate Sub PCIfAlarmAcknowledgedEventHandler(ByVal connectionID As Integer, ByVal result As Byte, ByVal inputID As Short, ByVal alarmDateTime As Integer, ByVal ackAlarmResponse As Byte, ByVal alarmID As String, ByVal byUserID As Integer, ByVal byUsername As String)
    ''' <summary>
    ''' alarmSeen and updateExistingAlarm are separate Booleans, letting one signature both announce
    ''' a new alarm and revise one already reported; isDuress is a Byte, not a Boolean.
    ''' </summary>
    Public Delegate Sub PCIfAlarmEventHandler(ByVal connectionID As Integer, ByVal result As Byte, ByVal areaID As Short, ByVal dateTime As Integer, ByVal inputID As Short, ByVal alarmtype As Short, ByVal isDuress As Byte, ByVal alarmID As String, ByVal alarmSeen As Boolean, ByVal additionalInfo As String, ByVal updateExistingAlarm As Boolean, ByVal specificInputTextForAlarm As String)
    Public Delegate Sub PCIfAlarmTypeNamesResponseEventHandler(ByVal connectionID As Integer, ByVal result As Byte, ByVal alarmTypeID As Short, ByVal name As String, ByVal fullName As String)
    Public Delegate Sub PCIfAllowedAreaStatesEventHandler(ByVal connectionID As Integer, ByVal result As Byte, ByVal areaID As Short, ByVal areaStateList As String, ByVal hasDetectorReset As Byte, ByVal numberOfInputsInArea As Short, ByVal numberOfActiveInputsInArea As Short, ByVal numberOfDeactivatedInputsInArea As Short)
    ''' <summary>
    ''' inAccessTime and isDisarmedState are Bytes rather than Booleans, so handlers test them
    ''' numerically; allowedTargeAreaStates is a String list in the sender's own layout.
    ''' </summary>
    Public Delegate Sub PCIfAreaStateEventHandler(ByVal connectionID As Integer, ByVal result As Byte, ByVal areaID As Short, ByVal newState As Byte, ByVal tempTime As Short, ByVal byUserID As Integer, ByVal byUserName As String, ByVal allowedTargeAreaStates As String, ByVal timeOfLastAreaStateChange As Integer, ByVal inAccessTime As Byte, ByVal isDisarmedState As Byte)
    Public Delegate Sub PCIfAreaStateNameResponseEventHandler(ByVal connectionID As Integer, ByVal result As Byte, ByVal areaStateID As Short, ByVal areaStateName As String, ByVal allowedAreaStatesList As String, ByVal areaStateColor As String, ByVal fullName As String)
    ''' <summary>
    ''' Fifteen parameters mix Byte, Short, Integer and String; lists such as inputsInArea and
    ''' slaveAreas arrive as Strings, while timeProfile and areaType are Shorts.
    ''' </summary>
    Public Delegate Sub PCIfAreasEventHandler(ByVal connectionID As Integer, ByVal result As Byte, ByVal areaID As Short, ByVal areaState As Byte, ByVal areaName As String, ByVal fullAreaName As String, ByVal allowedAreaStates As String, ByVal inputsInArea As String, ByVal slaveAreas As String, ByVal timeProfile As Short, ByVal detResetTime As Short, ByVal areaType As Short, ByVal timeOfLastAreaStateChange As Integer, ByVal inAccessTime As Byte, ByVal sortingID As Integer)
    Public Delegate Sub PCIfAutoCRDCodeEventHandler(ByVal connectionID As Integer, ByVal result As Byte, ByVal unitNo As Short, ByVal cardCode As String, ByVal rawCode As String, ByVal siteCode As Integer)
    Public Delegate Sub PCIfBusInfoEventHandler(ByVal connectionID As Integer, ByVal result As Byte, ByVal busNo As Byte, ByVal unitAddress As String, ByVal unitType As String, ByVal unitVersion As Short, ByVal configOk As Byte, ByVal unitNumber As Short)
    ''' <summary>
    ''' Handlers of this type learn only success or failure through result; the delegate carries no
    ''' ring ID to say which ring was changed.
    ''' </summary>
    Public Delegate Sub PCIfChangeAccessControlRingResponseEventHandler(ByVal connectionID As Integer, ByVal result As Byte)
    Public Delegate Sub PCIfChangeAccessTimeInTimeprofileResponseEventHandler(ByVal connectionID As Integer, ByVal result As Byte, ByVal timeProfileID As Short)
    Public Delegate Sub PCIfChangeAddressResponseEventHandler(ByVal connectionID As Integer, ByVal result As Byte)
    Public Delegate Sub PCIfChangeConfigRecordResponseEventHandler(ByVal connectionID As Integer, ByVal result As Byte)
    Public Delegate Sub PCIfChangeConfigResponseEventHandler(ByVal connectionID As Integer, ByVal result As Byte, ByVal type As Byte)
    Public Delegate Sub PCIfChangeInputInAreaResponseEventHandler(ByVal connectionID As Integer, ByVal result As Byte, ByVal inputID As Short, ByVal areaID As Short)
    ''' <summary>
    ''' whichName and language are Bytes that select the kind of name and the language; newText and
    ''' fullText are both Strings, so their order matters.
    ''' </summary>
    Public Delegate Sub PCIfChangeNameResponseEventHandler(ByVal connectionID As Integer, ByVal result As Byte, ByVal whichName As Byte, ByVal whichID As Short, ByVal language As Byte, ByVal newText As String, ByVal fullText As String)
    Public Delegate Sub PCIfChangeTimeProfileResponseEventHandler(ByVal connectionID As Integer, ByVal result As Byte, ByVal timeProfileID As Short, ByVal details As Short)
    Public Delegate Sub PCIfChangeUserProfileResponseEventHandler(ByVal connectionID As Integer, ByVal result As Byte, ByVal userProfileID As Short, ByVal details As Integer)
    Public Delegate Sub PCIfChangeUserResponseEventHandler(ByVal connectionID As Integer, ByVal result As Byte, ByVal userID As Integer, ByVal details As Integer)
    Public Delegate Sub PCIfCheckIfAreaGroupInUseResponseEventHandler(ByVal connectionID As Integer, ByVal result As Byte, ByVal areaGroupNumber As Integer, ByVal stillInUse As Boolean)
    ''' <summary>
    ''' One call can carry ring and counter data side by side, each half introduced by its own
    ''' Boolean, ringChanged or counterChanged. The parameters of both halves are always present in
    ''' the signature.
    ''' </summary>
    Public Delegate Sub PCIfCounterOrRingValueChangedEventHandler(ByVal connectionID As Integer, ByVal result As Byte, ByVal ringChanged As Boolean, ByVal ringID As Short, ByVal usersInRing As Integer, ByVal ringUserList As String, ByVal counterChanged As Boolean, ByVal counterID As Short, ByVal counterNewValue As Integer, ByVal counterUserList As String, ByVal userNameAdded As String, ByVal userNameRemoved As String)
    Public Delegate Sub PCIfCounterStatusEventHandler(ByVal connectionID As Integer, ByVal result As Byte, ByVal counterID As Short, ByVal counterName As String, ByVal currentValue As Integer, ByVal loginUserList As String)
    Public Delegate Sub PCIfDeleteUserProfileResponseEventHandler(ByVal connectionID As Integer, ByVal result As Byte, ByVal userProfileID As Short)
    Public Delegate Sub PCIfDeleteUserResponseEventHandler(ByVal connectionID As Integer, ByVal result As Byte, ByVal userID As Integer)
    Public Delegate Sub PCIfDisableInputResponseEventHandler(ByVal connectionID As Integer, ByVal result As Byte, ByVal inputID As Short, ByVal detailedInfo As Byte)
    Public Delegate Sub PCIfDisableOutputResponseEventHandler(ByVal connectionID As Integer, ByVal result As Byte, ByVal outputID As Short)
    Public Delegate Sub PCIfFileEventHandler(ByVal connectionID As Integer, ByVal result As Byte, ByVal fileName As String, ByVal file As String)
    Public Delegate Sub PCIfGetAreasUserHasAccessToResponseEventHandler(ByVal connectionID As Integer, ByVal result As Byte, ByVal userName As String, ByVal areaList As String)
    Public Delegate Sub PCIfGetFormulaOperatorStatesResponseEventHandler(ByVal connectionID As Integer, ByVal result As Byte, ByVal totres As Byte, ByVal formulaResultString As String)
    ''' <summary>
    ''' The only delegate with no parameter but connectionID, so a handler can only note that a
    ''' reply arrived on that connection.
    ''' </summary>
    Public Delegate Sub PCIfGetLifeSignResponseEventHandler(ByVal connectionID As Integer)
    Public Delegate Sub PCIfGetStructVarResponseEventHandler(ByVal connectionID As Integer, ByVal result As Byte, ByVal whichStructure As String, ByVal whichVar As String, ByVal number As Integer, ByVal varValue As String)
    ''' <summary>
    ''' whichStructure, onlyChanged and isCompressed are three consecutive Bytes ahead of the
    ''' structureData String; their order here is what distinguishes them.
    ''' </summary>
    Public Delegate Sub PCIfGetStructureResponseEventHandler(ByVal connectionID As Integer, ByVal result As Byte, ByVal whichStructure As Byte, ByVal onlyChanged As Byte, ByVal isCompressed As Byte, ByVal structureData As String)
    Public Delegate Sub PCIfGetTimeprofileAccessTimeListResponseEventHandler(ByVal connectionID As Integer, ByVal result As Byte, ByVal accessTimeList As String, ByVal specialDayList As String)
    Public Delegate Sub PCIfGetTimeprofileListResponseEventHandler(ByVal connectionID As Integer, ByVal result As Byte, ByVal timeProfileList As String)
    Public Delegate Sub PCIfGetUserListWithAccessToAreaResponseEventHandler(ByVal connectionID As Integer, ByVal result As Byte, ByVal areaID As Short, ByVal userNameList As String, ByVal timeStamp As Integer)
    Public Delegate Sub PCIfGetXMLfieldResponseEventHandler(ByVal connectionID As Integer, ByVal result As Byte, ByVal XMLfileName As String, ByVal recordNumber As Integer, ByVal fieldName As String, ByVal recordValue As String)
    ''' <summary>
    ''' inputProfile, inArea and inUnit are Shorts, and inputProfileName is the matching text, so
    ''' handlers get both the number and the name for the profile.
    ''' </summary>
    Public Delegate Sub PCIfInputNameEventHandler(ByVal connectionID As Integer, ByVal result As Byte, ByVal inputID As Short, ByVal inputProfile As Short, ByVal dno As String, ByVal inArea As Short, ByVal name As String, ByVal fullName As String, ByVal inputUnitType As String, ByVal inUnit As Short, ByVal inputProfileName As String)
    ''' <summary>
    ''' state is a numeric Byte and inputStateName its text. timeOfLastInputStateChange is a String
    ''' here, while similar time fields elsewhere are Integers.
    ''' </summary>
    Public Delegate Sub PCIfInputStateEventHandler(ByVal connectionID As Integer, ByVal result As Byte, ByVal inputID As Short, ByVal state As Byte, ByVal txMpower As Byte, ByVal areaList As String, ByVal dno As String, ByVal loggedUserName As String, ByVal loggedUserTime As Integer, ByVal timeOfLastInputStateChange As String, ByVal inputValue As String, ByVal inputStateName As String)
    Public Delegate Sub PCIfInputsInAreaEventHandler(ByVal connectionID As Integer, ByVal result As Byte, ByVal areaID As Short, ByVal inputID As Short, ByVal state As Byte, ByVal inputStateName As String)
    ''' <summary>
    ''' logText and rawLogText are both supplied, so a handler can choose the formatted or the
    ''' unprocessed entry without another request.
    ''' </summary>
    Public Delegate Sub PCIfLogMessageEventHandler(ByVal connectionID As Integer, ByVal result As Byte, ByVal whichLog As Byte, ByVal logEntryNumber As Integer, ByVal dateTime As Integer, ByVal logText As String, ByVal rawLogText As String, ByVal byUserName As String)
    ''' <summary>
    ''' Eleven parameters after result are Integers, including flag-like ones such as youAreInDuress
    ''' and supportsRandomData. Reordering any of them would still compile and silently mismatch
    ''' handlers.
    ''' </summary>
    Public Delegate Sub PCIfLoginResponseEventHandler(ByVal connectionID As Integer, ByVal result As Byte, ByVal userProfileID As Integer, ByVal configDate As Integer, ByVal autoLogoutTime As Integer, ByVal whichChannel As Integer, ByVal loginUserName As String, ByVal slaveID As Integer, ByVal language As Integer, ByVal youAreInDuress As Integer, ByVal loginUserID As Integer, ByVal protocolVersion As Integer, ByVal supportsRandomData As Integer)
    Public Delegate Sub PCIfLogoutResponseEventHandler(ByVal connectionID As Integer, ByVal result As Byte)
    Public Delegate Sub PCIfMD5EventHandler(ByVal connectionID As Integer, ByVal result As Byte, ByVal fileName As String, ByVal md5 As String)
    ''' <summary>
    ''' Twelve consecutive Booleans from saboState to led3State are told apart only by position;
    ''' measured values such as akkuVoltage arrive as Strings, not numbers.
    ''' </summary>
    Public Delegate Sub PCIfNX1statusEventHandler(ByVal connectionID As Integer, ByVal result As Byte, ByVal unitNo As Short, ByVal akkuVoltage As String, ByVal akkuCurrentI As String, ByVal totalCurrentI As String, ByVal busVoltage As String, ByVal sensorValue As String, ByVal saboState As Boolean, ByVal extSaboState As Boolean, ByVal failAC As Boolean, ByVal akkuExists As Boolean, ByVal akkuOverload As Boolean, ByVal state5V As Boolean, ByVal currentHigh As Boolean, ByVal busUstate As Boolean, ByVal led1State As Boolean, ByVal led2State As Boolean, ByVal led3State As Boolean, ByVal inputStates As String, ByVal outputStates As String, ByVal pcBtemp As String, ByVal firmwareVersion As Byte, ByVal akkuLaufzeit As String, ByVal gesamtStromMa24H As Integer)
    Public Delegate Sub PCIfOutputNameEventHandler(ByVal connectionID As Integer, ByVal result As Byte, ByVal outputID As Short, ByVal outputName As String, ByVal outputIDno As String)
    Public Delegate Sub PCIfOutputStateEventHandler(ByVal connectionID As Integer, ByVal result As Byte, ByVal outputID As Short, ByVal outputState As Byte, ByVal timeOfLastStateChange As Integer, ByVal timeOfStateChange As Integer)
    ''' <summary>
    ''' Every measurement after unitNo is a String, so handlers convert them to numbers themselves
    ''' before doing any arithmetic.
    ''' </summary>
    Public Delegate Sub PCIfPS5Bstatus1EventHandler(ByVal connectionID As Integer, ByVal result As Byte, ByVal unitNo As Short, ByVal akkuSpannung As String, _
                                        ByVal akkuEndLadeSpannung As String, ByVal ps5Temp As String, ByVal ps5Strom1mA As String, _
                                        ByVal ps5Strom2mA As String, ByVal ps5Strom3mA As String, ByVal gesamtStromMa As String, _
                                        ByVal akkuStrom As String, ByVal akkuTemperatur As String, ByVal sensor1 As String, ByVal sensor2 As String, _
                                        ByVal chargeUsoll As String, ByVal accuTestImA As String, ByVal accuTestDropU As String, ByVal accuTestTime As String)
    ''' <summary>
    ''' Twenty-six Booleans follow result with no unit number. Handlers bind the flags purely by
    ''' position, so inserting or reordering one shifts the meaning of every flag after it.
    ''' </summary>
    Public Delegate Sub PCIfPS5Bstatus2EventHandler(ByVal connectionID As Integer, ByVal result As Byte, ByVal errNoInU As Boolean, ByVal errWrongInU As Boolean, _
        ByVal errOut1F As Boolean, ByVal errOut2F As Boolean, ByVal errOut3F As Boolean, ByVal errHighOutI As Boolean, _
        ByVal errHighPcbTemp As Boolean, ByVal errFaultyChargeU As Boolean, ByVal errFaultyS1 As Boolean, _
        ByVal errNoAccu As Boolean, ByVal errFaultyAccuF As Boolean, ByVal errFaultyAccu As Boolean, ByVal errFaultyAccuOl As Boolean, ByVal errEmptyAccu As Boolean, _
        ByVal errExtTempSensor As Boolean, ByVal errNoCommAl1 As Boolean, ByVal errNoCommAl2 As Boolean, ByVal errOutU As Boolean, ByVal al1State As Boolean, _
        ByVal al2State As Boolean, ByVal errOut1Fet As Boolean, ByVal errOut2Fet As Boolean, ByVal errOut3Fet As Boolean, _
        ByVal errNoCommElSi As Boolean, ByVal errExtTemp As Boolean, ByVal lastTestAktiv As Boolean)
    ''' <summary>
    ''' The only delegate without connectionID or result, so its handlers cannot tell from the
    ''' arguments alone which connection the values belong to.
    ''' </summary>
    Public Delegate Sub PCIfPS5Bstatus3EventHandler(ByVal led1 As Boolean, ByVal led2 As Boolean, ByVal led3 As Boolean, ByVal led4 As Boolean, ByVal errOut As Boolean, _
        ByVal inputOpenState As Byte, ByVal batteryType As String, ByVal akkuLaufzeit As String, ByVal gesamtStromMa24H As Integer)
    ''' <summary>
    ''' an10Vvalue and an110Vvalue are Single, the only floating-point values in this group, while
    ''' dBdata carries the database content as a String selected by whichDb.
    ''' </summary>
    Public Delegate Sub PCIfPSUDatabaseEventHandler(ByVal connectionID As Integer, ByVal result As Byte, ByVal unitNo As Short, ByVal whichDb As Byte, ByVal dBdata As String, _
        ByVal an10Vvalue As Single, ByVal an110Vvalue As Single, ByVal einheit As String, ByVal einheitenFormat As String)
    ''' <summary>
    ''' Every PSU reading after unitNo is a String, matching the PS5B status delegates, so numeric
    ''' handling is left to the handler.
    ''' </summary>
    Public Delegate Sub PCIfPSUstatusEventHandler(ByVal connectionID As Integer, ByVal result As Byte, ByVal unitNo As Short, ByVal akkuSpannung As String, ByVal psUstrom As String, ByVal psUtemp As String, ByVal psUac As String, ByVal psUstrom2 As String, ByVal psUstrom3 As String)
    Public Delegate Sub PCIfReInitUnitResponseEventHandler(ByVal connectionID As Integer, ByVal result As Byte)
    Public Delegate Sub PCIfResetDetectorResponseEventHandler(ByVal connectionID As Integer, ByVal result As Byte, ByVal areaID As Short)
    Public Delegate Sub PCIfSaveLogs2FileResponseEventHandler(ByVal connectionID As Integer, ByVal result As Byte, ByVal endCMUpos As Integer)
    Public Delegate Sub PCIfSavePSUs2FileResponseEventHandler(ByVal connectionID As Integer, ByVal result As Byte)
    Public Delegate Sub PCIfSendConfigFileResponseEventHandler(ByVal connectionID As Integer, ByVal result As Byte)
    Public Delegate Sub PCIfSensorValueEventHandler(ByVal connectionID As Integer, ByVal result As Byte, ByVal unitNo As Short, ByVal sensorValue1 As Byte, ByVal sensorValue2 As Byte, ByVal sensorStrom As Byte)
    ''' <summary>
    ''' temperature is a Short and humidity a Byte; their warning and alarm limits use Integer for
    ''' temperature and Short for humidity, so limit checks must widen before comparing.
    ''' </summary>
    Public Delegate Sub PCIfSensorValuesEventHandler(ByVal connectionID As Integer, ByVal result As Byte, ByVal unitID As Short, ByVal temperature As Short, ByVal humidity As Byte, ByVal temperatureWarningUpperLevel As Integer, ByVal temperatureWarningLowerLevel As Integer, ByVal temperatureAlarmUpperLevel As Integer, ByVal temperatureAlarmLowerLevel As Integer, ByVal humidityWarningUpperLevel As Short, ByVal humidityWarningLowerLevel As Short, ByVal humidityAlarmUpperLevel As Short, ByVal humidityAlarmLowerLevel As Short, ByVal unitName As String, ByVal unitIDnumber As Integer, ByVal an1Value As Byte, ByVal an1Realvalue As Single, ByVal einheitenname As String, ByVal anzeigeFormat As String)
    ''' <summary>
    ''' Same parameter list as the test-area delegate below, yet the two are distinct types: one
    ''' method can be bound to both, but an instance of one cannot be assigned to the other.
    ''' </summary>
    Public Delegate Sub PCIfSetAreaResponseEventHandler(ByVal connectionID As Integer, ByVal result As Byte, ByVal areaID As Short, ByVal setAreaResponse As Integer, ByVal openInputList As String, ByVal areaList As String)
    Public Delegate Sub PCIfSetOutputResponseEventHandler(ByVal connectionID As Integer, ByVal result As Byte, ByVal outputID As Short)
    Public Delegate Sub PCIfSetServiceLevelResponseEventHandler(ByVal connectionID As Integer, ByVal result As Byte, ByVal newServiceLevel As Byte)
    Public Delegate Sub PCIfSetXMLfieldResponseEventHandler(ByVal connectionID As Integer, ByVal result As Byte, ByVal XMLfileName As String, ByVal recordNumber As Integer, ByVal fieldName As String, ByVal newValue As String)
    Public Delegate Sub PCIfSimulateInputStateChangeResponseEventHandler(ByVal connectionID As Integer, ByVal result As Byte, ByVal moreResult As Byte, ByVal inputID As Short)
    ''' <summary>
    ''' System status is split across four delegates numbered 1 to 4; this first one carries object
    ''' counts as Shorts (noOfUsers is Integer) plus five configChanged Booleans.
    ''' </summary>
    Public Delegate Sub PCIfSystemStatusResponse1EventHandler(ByVal connectionID As Integer, ByVal result As Byte, ByVal freeMemKBytes As Integer, ByVal noOfAlarmTypes As Short, ByVal noOfAreas As Short, ByVal noOfAreaStates As Short, ByVal noOfInpProfs As Short, ByVal noOfInputs As Short, ByVal noOfMmi As Short, ByVal noOfOutputs As Short, ByVal noOfPrinters As Short, ByVal noOfSpecialdays As Short, ByVal noOfTimeProfs As Short, ByVal noOfUnits As Short, ByVal noOfUserProfs As Short, ByVal noOfUsers As Integer, ByVal dateOfLastRestart As Integer, ByVal version As Short, ByVal noAlarmlog As Short, ByVal noUserlog As Short, ByVal noInternallog As Short, ByVal perfCounterFormula As Short, ByVal perfCounterCom As Short, ByVal perfCounterTotal As Short, ByVal perfCounterPCif As Short, ByVal configChangedUnits As Boolean, ByVal configChangedUsers As Boolean, ByVal configChangedUserProfs As Boolean, ByVal configChangedTimeprofs As Boolean, ByVal configChangedSpecialdays As Boolean)
    ''' <summary>
    ''' The second part mixes version, network, licence and hardware identifiers, mostly as Strings,
    ''' with counts such as numberOfAccessRings kept as Shorts.
    ''' </summary>
    Public Delegate Sub PCIfSystemStatusResponse2EventHandler(ByVal connectionID As Integer, ByVal result As Byte, _
                                ByVal configChangedComplete As Boolean, _
                                ByVal configVersion As Integer, _
                                ByVal customerName As String, _
                                ByVal freeDisk As Integer, _
                                ByVal freeFlash As Integer, _
                                ByVal lastChange As Integer, _
                                ByVal CRDused As Byte, _
                                ByVal usedLanguages As String, _
                                ByVal scrambledCodesUsed As Byte, _
                                ByVal performanceCounterSecondsTimer As Short, _
                                ByVal busTraffic As String, _
                                ByVal crdWithKey As Short, _
                                ByVal numberCounters As Short, _
                                ByVal onlyAllowUsersBySims As Byte, _
                                ByVal isInSiemensMode As Byte, _
                                ByVal areaGroupsConfig As String, _
                                ByVal networkSetup As String, _
                                ByVal minorVersion As String, _
                                ByVal slaveStatus As Integer, _
                                ByVal kernelVersion As String, _
                                ByVal networkSetupMasterIP As String, _
                                ByVal systemLicence As String, _
                                ByVal systemLicenseFileDate As String, _
                                ByVal systemMacAddress As String, _
                                ByVal serialNumberCPU As String, _
                                ByVal numberOfAccessRings As Short, _
                                ByVal numberOfTPAs As Short, _
                                ByVal numberOfIos As Short)
    ''' <summary>
    ''' The third part carries log date ranges as Integer pairs of from and to values, entry counts,
    ''' and panel and slave settings; paired dates rely on their order here.
    ''' </summary>
    Public Delegate Sub PCIfSystemStatusResponse3EventHandler(ByVal connectionID As Integer, ByVal result As Byte, _
                                ByVal pCcontrolPanelLightMode As Integer, _
                                ByVal pCcontrolPanelHideDuressTime As Integer, _
                                ByVal defaultDuress As String, _
                                ByVal randomCodeLength As Byte, _
                                ByVal logAlarmFromDate As Integer, _
                                ByVal logAlarmToDate As Integer, _
                                ByVal logUserFromDate As Integer, _
                                ByVal logUserToDate As Integer, _
                                ByVal logInternalFromDate As Integer, _
                                ByVal logInternalToDate As Integer, _
                                ByVal amountEntriesAlarmLog As Integer, _
                                ByVal amountEntriesUserLog As Integer, _
                                ByVal amountEntriesInternalLog As Integer, _
                                ByVal noUserlogInclArchive As Integer, _
                                ByVal hasSsh As Byte, _
                                ByVal hasIphone As Byte, _
                                ByVal connectedToSlave As Boolean, _
                                ByVal runningMainBackup As Byte, _
                                ByVal numberOfTHSs As Short, _
                                ByVal pCcontrolPanelAreaSorting As String, _
                                ByVal currentCpUload As Byte, _
                                ByVal slaveRunningMode As Byte, _
                                ByVal serviceLevelConfirm As Boolean, _
                                ByVal configInformation As String, _
                                ByVal temperatureCPUcore As Integer, _
                                ByVal temperatureCPUmodule As Integer, _
                                ByVal termSendBufferCount As Integer)
    ''' <summary>
    ''' The fourth and shortest part; hasUserCheck and hasPMX are Booleans, while variables and
    ''' areaTypes arrive as Strings.
    ''' </summary>
    Public Delegate Sub PCIfSystemStatusResponse4EventHandler(ByVal connectionID As Integer, ByVal result As Byte, ByVal systemMacAddress2 As String, ByVal hasUserCheck As Boolean, ByVal TBSserverIP As String, ByVal hasPMX As Boolean, ByVal variables As String, ByVal areaTypes As String)
    Public Delegate Sub PCIfTerminalMessageEventHandler(ByVal connectionID As Integer, ByVal result As Byte, ByVal message As String)
    Public Delegate Sub PCIfTestAreaResponseEventHandler(ByVal connectionID As Integer, ByVal result As Byte, ByVal areaID As Short, ByVal setAreaResponse As Integer, ByVal openInputList As String, ByVal areaList As String)
    ''' <summary>
    ''' setGet is a Byte that lets one signature serve both setting and reading the time, with
    ''' systemTime as an Integer.
    ''' </summary>
    Public Delegate Sub PCIfTimeResponseEventHandler(ByVal connectionID As Integer, ByVal result As Byte, ByVal setGet As Byte, ByVal systemTime As Integer)
    Public Delegate Sub PCIfUnitInfoResponseEventHandler(ByVal connectionID As Integer, ByVal result As Byte, ByVal unitAdr As String, ByVal unitType As String, ByVal unitPower As Byte, ByVal unitOnline As Byte, ByVal unitID As Short, ByVal unitName As String, ByVal lastPower As String, ByVal errorRate As String, ByVal fuEalarmTime As Integer)
    Public Delegate Sub PCIfUpdateAreaGroupsResponseEventHandler(ByVal connectionID As Integer, ByVal result As Byte)
    Public Delegate Sub PCIfUpdateVariablesResponseEventHandler(ByVal connectionID As Integer, ByVal result As Byte)
    ''' <summary>
    ''' Over forty parameters, mostly consecutive Strings of per-channel limits; swapping any two
    ''' compiles unnoticed, so handlers must follow this order exactly.
    ''' </summary>
    Public Delegate Sub PCIfUserProfileEventHandler(ByVal connectionID As Integer, ByVal result As Byte, ByVal userProfileID As Short, ByVal name As String, ByVal alwaysAccess As Byte, ByVal timeProfileID As Short, ByVal areaOps As String, ByVal ackAlarms As String, ByVal disabeInputProfiles As String, ByVal commands As String, ByVal userCreate As String, ByVal MMIlist As String, ByVal onlyService As String, ByVal disarmAreasInBlocktime As String, ByVal areaGroups As String, ByVal plusAreasWithGroups As String, ByVal ackAlarmAreas As String, ByVal allowAddAreas As String, ByVal limitAreasLORVITOR As String, ByVal limitAreasPCbed As String, ByVal limitAreasTPA As String, ByVal limitAreasIOS As String, ByVal limitAreasSSH As String, ByVal userPlusAreas As String, ByVal limitTimeProfilesLORVITOR As String, ByVal limitTimeProfilesPCbed As String, ByVal limitTimeProfilesTPA As String, ByVal limitTimeProfilesIOS As String, ByVal limitTimeProfilesSSH As String, ByVal limitTHSnox As String, ByVal limitTHSpcBed As String, ByVal limitTHStpa As String, ByVal limitTHSios As String, ByVal limitTHSssh As String, ByVal limitCRDnox As String, ByVal limitCRDpcBed As String, ByVal limitCRDtpa As String, ByVal limitCRDios As String, ByVal limitCRDssh As String, ByVal alsoBlocked As Byte, ByVal autoDisableUser As Boolean, ByVal autoDisableUserTimeDays As Integer)
    ''' <summary>
    ''' Delivers every user in a single String, allUsersText, whereas the users delegate below
    ''' reports one user per call with separate fields.
    ''' </summary>
    Public Delegate Sub PCIfUsersCompleteEventHandler(ByVal connectionID As Integer, ByVal result As Byte, ByVal getInfo As Byte, ByVal allUsersText As String)
    ''' <summary>
    ''' Each user arrives with its fields split out, and completeMessage carries the whole record as
    ''' one String alongside them.
    ''' </summary>
    Public Delegate Sub PCIfUsersEventHandler(ByVal connectionID As Integer, ByVal result As Byte, ByVal userID As Integer, ByVal getInfo As Byte, ByVal userCode As String, ByVal autoCode As String, ByVal userProfile As Short, ByVal language As Byte, ByVal validityStart As Integer, ByVal validityEnd As Integer, ByVal userName As String, ByVal userProfileName As String, ByVal useDuress As Byte, ByVal scrambledCode As Byte, ByVal plusAreasWithGroups As String, ByVal codeOnce As Byte, ByVal info As String, ByVal rawCode As String, ByVal userProfileAreaOps As String, ByVal userProfileAreaGroups As String, ByVal plusAreas As String, ByVal autoCodeRaw As String, ByVal loginName As String, ByVal password As String, ByVal completeMessage As String, ByVal configuration As Byte)
    Public Delegate Sub PCIfWarningEventHandler(ByVal connectionID As Integer, ByVal result As Byte, ByVal warningID As Short, ByVal dateTime As Integer, ByVal warningType As Byte, ByVal id As Short, ByVal userName As String)
    ''' <summary>
    ''' writtenBytes reports the Integer count written for fileName, and options is the Byte that
    ''' went with the request.
    ''' </summary>
    Public Delegate Sub PCIfWriteFileResponseEventHandler(ByVal connectionID As Integer, ByVal result As Byte, ByVal fileName As String, ByVal options As Byte, ByVal writtenBytes As Integer)
    ''' <summary>
    ''' Thirteen consecutive Bytes follow unitNumber; their position is the only thing that
    ''' separates housing, reader, output and pairing states.
    ''' </summary>
    Public Delegate Sub PCifGetCMOstatusResponseEventHandler(ByVal connectionID As Integer, ByVal result As Byte, ByVal unitNumber As Short, ByVal inputStateHousing As Byte, ByVal inputStateP2 As Byte, ByVal inputStateP6 As Byte, ByVal inputStateP7 As Byte, ByVal stateReader1 As Byte, ByVal stateReader2 As Byte, ByVal stateReader1Sabo As Byte, ByVal stateReader2Sabo As Byte, ByVal outputStateOC As Byte, ByVal outputStateRelays As Byte, ByVal pairingStateReader1 As Byte, ByVal pairingStateReader2 As Byte)
    ''' <summary>
    ''' Names only the XML file that changed, so a handler that needs the new content has to ask for
    ''' it separately.
    ''' </summary>
    Public Delegate Sub PCifXMLfileChangedEventHandler(ByVal connectionID As Integer, ByVal result As Byte, ByVal XMLfileName As String)

End Class
