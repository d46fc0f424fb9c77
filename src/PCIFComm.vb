' Exposes a COM-visible class whose dual class interface is generated automatically and whose
' events reach COM clients through the __PCIFComm source interface. It declares events for two
' groups: the IP connection (connect, fail, close, timeout, errors, received bytes and commands)
' and the LORVITOR API responses and notifications. The class holds a NOXclass instance, an
' IPClient bound WithEvents, a debugging flag and a disposed flag.
Imports System
Imports System.net
Imports System.Net.Sockets
Imports System.Windows.Forms

<Runtime.InteropServices.Guid("822E47CF-905B-4f59-94F6-ACA19560661E"), Runtime.InteropServices.ClassInterface(Runtime.InteropServices.ClassInterfaceType.AutoDual), Runtime.InteropServices.ComSourceInterfaces(GetType(PCIFComm.__PCIFComm))> Public Partial Class PCIFComm
    Implements IDisposable

    ''' <summary>
    ''' ClassId and EventsId must stay identical to the GUIDs in the class attributes above (the
    ''' class and its hand-written events interface). COM clients find the class and its interfaces
    ''' by these IDs, so changing one breaks clients registered with the old value.
    ''' </summary>
    Public Const ClassId As String = "822E47CF-905B-4f59-94F6-ACA19560661E"
    Public Const InterfaceId As String = "22f7a062-df2e-4a63-b42b-e384fe4ca679"
    Public Const EventsId As String = "a223a590-e289-45d5-93db-2af8ace1e8d6"

#Region " events notifying the events of the IPclient"
    ''' <summary>
    ''' COM clients can only sink an event that has a member of the same name in the __PCIFComm
    ''' interface given in ComSourceInterfaces, so adding or renaming an event here means changing
    ''' that interface to match.
    ''' </summary>
    Public Event IPConnectionEstablished As IPConnectionEstablishedEventHandler
    Public Event IPConnectionFailed As IPConnectionFailedEventHandler
    Public Event IPConnectionClosed As IPConnectionClosedEventHandler
    Public Event IPConnectionStateChanged As IPConnectionStateChangedEventHandler
    Public Event IPCommunicationError As IPCommunicationErrorEventHandler

    Public Event IPLogMessage As IPLogMessageEventHandler
    Public Event IPCommandReceived As IPCommandReceivedEventHandler
    Public Event IPConnectionTimeout As IPConnectionTimeoutEventHandler
    Public Event IPExceptionError As IPExceptionErrorEventHandler

    ''' <summary>
    ''' The connection events above and these two share the same rule: they are declared here, and
    ''' COM clients reach them only through the matching members of the source interface.
    ''' </summary>
    Public Event IPBytesReceived As IPBytesReceivedEventHandler
    Public Event IPShouldWaitConnectionRefused As IPShouldWaitConnectionRefusedEventHandler

#End Region

#Region " LORVITOR API events "

    ''' <summary>
    ''' The mixed PCIf/PCIF prefixes are part of the public event names that COM clients bind to, so
    ''' they should be left exactly as written.
    ''' </summary>
    Public Event PCIfAccessControlRing As PCIfAccessControlRingEventHandler
    Public Event PCIFAddSpecialdayToTimeprofileResponse As PCIFAddSpecialdayToTimeprofileResponseEventHandler
    Public Event PCIfAddToIRISqueueResponse As PCIfAddToIRISqueueResponseEventHandler
    Public Event PCIfAlarm As PCIfAlarmEventHandler
    Public Event PCIfAlarmAcknowledged As PCIfAlarmAcknowledgedEventHandler

    Public Event PCIfAlarmTypeNamesResponse As PCIfAlarmTypeNamesResponseEventHandler
    Public Event PCIfAllowedAreaStates As PCIfAllowedAreaStatesEventHandler
    Public Event PCIfAreas As PCIfAreasEventHandler

    Public Event PCIfAreaState As PCIfAreaStateEventHandler
    Public Event PCIfAreaStateNameResponse As PCIfAreaStateNameResponseEventHandler
    Public Event PCIfAutoCRDCode As PCIfAutoCRDCodeEventHandler
    Public Event PCIfBusInfo As PCIfBusInfoEventHandler

    Public Event PCIfChangeAddressResponse As PCIfChangeAddressResponseEventHandler
    Public Event PCIfChangeAccessControlRingResponse As PCIfChangeAccessControlRingResponseEventHandler
    Public Event PCIfChangeAccessTimeInTimeprofileResponse As PCIfChangeAccessTimeInTimeprofileResponseEventHandler
    Public Event PCIfChangeConfigRecordResponse As PCIfChangeConfigRecordResponseEventHandler

    Public Event PCIfChangeConfigResponse As PCIfChangeConfigResponseEventHandler
    Public Event PCIfChangeInputInAreaResponse As PCIfChangeInputInAreaResponseEventHandler
    Public Event PCIfChangeNameResponse As PCIfChangeNameResponseEventHandler
    Public Event PCIFChangeSpecialdayResponse As PCIFChangeSpecialdayResponseEventHandler

    Public Event PCIfChangeTimeProfileResponse As PCIfChangeTimeProfileResponseEventHandler
    Public Event PCIfChangeUserResponse As PCIfChangeUserResponseEventHandler
    Public Event PCIfChangeUserProfileResponse As PCIfChangeUserProfileResponseEventHandler
    Public Event PCIfCheckIfAreaGroupInUseResponse As PCIfCheckIfAreaGroupInUseResponseEventHandler

    Public Event PCIfCounterOrRingValueChanged As PCIfCounterOrRingValueChangedEventHandler
#End Region

    Private myLORVITOR As NOXclass


    ''' <summary>
    ''' Because this field is WithEvents, methods of this class can handle the client's events with
    ''' a Handles clause, and assigning a new IPClient moves those handlers to the new instance
    ''' automatically.
    ''' </summary>
    Private WithEvents myIPClient As IPClient

    Private myIsDebugging As Boolean

    ''' <summary>
    ''' Boolean fields start as False, so a new instance begins in the not-disposed state.
    ''' </summary>
    Private myMDisposed As Boolean


End Class
