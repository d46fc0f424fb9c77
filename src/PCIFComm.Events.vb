' Declares the public events of PCIFComm, each typed by its own delegate, so a subscriber receives
' whatever arguments that delegate defines. Consumers attach handlers with AddHandler or
' RemoveHandler, or hold a PCIFComm in a WithEvents variable and use Handles clauses. Option
' Explicit On makes every variable in this file need a declaration.
Option Explicit On


Partial Public Class PCIFComm

#Region "Event declarations"

    ''' <summary>
    ''' Visual Basic names are case-insensitive, so the mixed PCIf/PCIF prefixes count as one
    ''' spelling. A new event whose name differs from an existing one only by case will fail to
    ''' compile.
    ''' </summary>
    Public Event PCIfCounterStatus As PCIfCounterStatusEventHandler
    Public Event PCIFCustomCommandResponse As PCIFCustomCommandResponseEventHandler
    Public Event PCIFDeactivationAllowedResponse As PCIFDeactivationAllowedResponseEventHandler
    ''' <summary>
    ''' Because each event is declared with As and a delegate type, no nested EventHandler delegate
    ''' is generated. Changing a delegate's parameter list changes this event's signature and breaks
    ''' every attached handler.
    ''' </summary>
    Public Event PCIFDeleteSpecialdayFromTimeprofileResponse As PCIFDeleteSpecialdayFromTimeprofileResponseEventHandler
    Public Event PCIFDeleteTimeProfileResponse As PCIFDeleteTimeProfileResponseEventHandler
    Public Event PCIfDeleteUserResponse As PCIfDeleteUserResponseEventHandler
    Public Event PCIfDeleteUserProfileResponse As PCIfDeleteUserProfileResponseEventHandler
    Public Event PCIfDisableInputResponse As PCIfDisableInputResponseEventHandler
    Public Event PCIfDisableOutputResponse As PCIfDisableOutputResponseEventHandler
    Public Event PCIfFile As PCIfFileEventHandler
    Public Event PCIfGetAreasUserHasAccessToResponse As PCIfGetAreasUserHasAccessToResponseEventHandler
    Public Event PCIFGetCRDunitListResponse As PCIFGetCRDunitListResponseEventHandler
    Public Event PCIfGetFormulaOperatorStatesResponse As PCIfGetFormulaOperatorStatesResponseEventHandler
    Public Event PCIfGetLifeSignResponse As PCIfGetLifeSignResponseEventHandler
    Public Event PCIFGetLogAllResponse As PCIFGetLogAllResponseEventHandler
    Public Event PCIFGetLogCountResponse As PCIFGetLogCountResponseEventHandler
    Public Event PCIFLSNResponse As PCIFLSNResponseEventHandler
    Public Event PCIfGetStructureResponse As PCIfGetStructureResponseEventHandler
    Public Event PCIfGetStructVarResponse As PCIfGetStructVarResponseEventHandler
    Public Event PCIfGetTimeprofileAccessTimeListResponse As PCIfGetTimeprofileAccessTimeListResponseEventHandler
    Public Event PCIfGetTimeprofileListResponse As PCIfGetTimeprofileListResponseEventHandler
    Public Event PCIFGetTimeProfileUsageResponse As PCIFGetTimeProfileUsageResponseEventHandler
    Public Event PCIFGetUserInfoResponse As PCIFGetUserInfoResponseEventHandler
    Public Event PCIfGetUserListWithAccessToAreaResponse As PCIfGetUserListWithAccessToAreaResponseEventHandler
    Public Event PCIfGetXMLfieldResponse As PCIfGetXMLfieldResponseEventHandler
    Public Event PCIfInputsInArea As PCIfInputsInAreaEventHandler
    Public Event PCIfInputName As PCIfInputNameEventHandler
    Public Event PCIFInputProfileNamesResponse As PCIFInputProfileNamesResponseEventHandler
    Public Event PCIfInputState As PCIfInputStateEventHandler
    ''' <summary>
    ''' A raised event calls its handlers one after another, in the order they were attached, on the
    ''' raising thread. If a handler throws, the later handlers are skipped and the exception
    ''' reaches the raiser.
    ''' </summary>
    Public Event PCIfLogMessage As PCIfLogMessageEventHandler
    Public Event PCIfLoginResponse As PCIfLoginResponseEventHandler
    Public Event PCIfLogoutResponse As PCIfLogoutResponseEventHandler
    Public Event PCIfMD5 As PCIfMD5EventHandler
    Public Event PCIfNX1status As PCIfNX1statusEventHandler
    Public Event PCIfOutputName As PCIfOutputNameEventHandler
    Public Event PCIfOutputState As PCIfOutputStateEventHandler
    Public Event PCIFPMXResponse As PCIFPMXResponseEventHandler
    ''' <summary>
    ''' These three events share a prefix but each has its own delegate, so a listener that wants
    ''' all of them must attach three handlers.
    ''' </summary>
    Public Event PCIfPS5Bstatus1 As PCIfPS5Bstatus1EventHandler
    Public Event PCIfPS5Bstatus2 As PCIfPS5Bstatus2EventHandler
    Public Event PCIfPS5Bstatus3 As PCIfPS5Bstatus3EventHandler
    Public Event PCIfPSUDatabase As PCIfPSUDatabaseEventHandler
    Public Event PCIfPSUstatus As PCIfPSUstatusEventHandler
    Public Event PCIfReInitUnitResponse As PCIfReInitUnitResponseEventHandler
    Public Event PCIfResetDetectorResponse As PCIfResetDetectorResponseEventHandler
    Public Event PCIfSaveLogs2FileResponse As PCIfSaveLogs2FileResponseEventHandler
    Public Event PCIfSavePSUs2FileResponse As PCIfSavePSUs2FileResponseEventHandler
    Public Event PCIFSearchUserReponse As PCIFSearchUserReponseEventHandler
    Public Event PCIfSendConfigFileResponse As PCIfSendConfigFileResponseEventHandler
    ''' <summary>
    ''' PCIfSensorValue and PCIfSensorValues are separate events, and a handler attached to one
    ''' never receives the other.
    ''' </summary>
    Public Event PCIfSensorValue As PCIfSensorValueEventHandler
    Public Event PCIfSensorValues As PCIfSensorValuesEventHandler
    Public Event PCIFServiceLevel As PCIFServiceLevelEventHandler
    Public Event PCIfSetServiceLevelResponse As PCIfSetServiceLevelResponseEventHandler
    Public Event PCIFSetOutputTestsOffResponse As PCIFSetOutputTestsOffResponseEventHandler
    Public Event PCIfSetAreaResponse As PCIfSetAreaResponseEventHandler
    Public Event PCIfSetOutputResponse As PCIfSetOutputResponseEventHandler
    Public Event PCIfSetXMLfieldResponse As PCIfSetXMLfieldResponseEventHandler
    Public Event PCIfSimulateInputStateChangeResponse As PCIfSimulateInputStateChangeResponseEventHandler

#End Region

#Region "Compability Events"

    ''' <summary>
    ''' These three events are declared the same way as those above. Renaming or removing any of
    ''' them breaks compilation for every subscriber that uses the name.
    ''' </summary>
    Public Event PCIFGetDebugOptionsResponse As PCIFGetDebugOptionsResponseEventHandler
    Public Event PCIFGetSpecialDayListResponse As PCIFGetSpecialDayListResponseEventHandler
    Public Event PCIFGetSpecialDayResponse As PCIFGetSpecialDayResponseEventHandler

#End Region

End Class
