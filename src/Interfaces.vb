Imports Rebex.Networking
Imports Rebex.Security.Cryptography
Imports System.Net
Imports System.Net.Sockets

Public Interface IIPProtocol
    Enum IPPROTOCOL_STATUS_CODE As Integer
        ''' <summary>
        ''' And OK frame
        ''' </summary>
        FRAME_OK = 0
        ''' <summary>
        ''' To short frame
        ''' </summary>
        FRAME_TO_SHORT = 1
        ''' <summary>
        ''' Incoming Session type is wrong
        ''' </summary>
        WRONG_HEADER = 2
        ''' <summary>
        ''' Incoming frame has wrong checksum
        ''' </summary>
        CHECKSUM_ERROR = 3
        ''' <summary>
        ''' Frame has SessionID, but the session is missing on Client or Server
        ''' </summary>
        SESSION_MISSING = 4
        ''' <summary>
        ''' Frame has SessionID, but the SessionID is invalid for remote object (Client or Server)
        ''' </summary>
        SESSION_INVALID = 5
        ''' <summary>
        ''' Frame has SessionID, and SessionID is valid for remote object (Client or Server)
        ''' </summary>
        SESSION_ACCEPTED = 6
        ''' <summary>
        ''' No Protocol object for received data
        ''' </summary>
        PROTOCOL_MISSING = 7
        ''' <summary>
        ''' Other errors
        ''' </summary>
        FRAME_CREATE_ERROR = 8
    End Enum
    Function BytesReceived(ByVal bytes As Byte(), ByVal params As IPMessageParams) As IPMessage
    Sub CreateFrame()
    Function Length() As Integer 'Number of bytes needed to create the frame
    Function DataLog(ByVal length As Integer) As String
End Interface

Public Interface IPConnectionDelegate
    ReadOnly Property AltKeyDirection() As IPBlowfish.BLOWFISH_ALTKEY_DIRECTION
    ReadOnly Property DebugType() As DEBUG_TYPE
    ReadOnly Property IPSystemTime() As IPSystemTime
    ReadOnly Property IPSessions() As IPCollection
    ReadOnly Property IsServer() As Boolean
    ReadOnly Property IsStopping() As Boolean
    ReadOnly Property CertificateVerifier() As IPCertificateVerifier
    Sub DisconnectSession(ByVal session As IPSession)
    Sub RemoveSession(ByVal session As IPSession)
    Function NextSessionID() As Integer
    Function ShouldAcceptConnectionWithIPAddress(ByVal connectionID As Integer, ByVal ipAddress As String) As Boolean
    Sub EventBytesReceived(ByVal connectionID As Integer, ByVal bytesReceived As Integer)
    Sub EventConnectionEstablished(ByVal session As IPSession)
    Sub EventConnectionTimeout(ByVal connectionID As Integer)
    Sub EventConnectionClosed(ByVal connectionID As Integer)
    Sub EventConnectionFailed(ByVal connectionID As Integer, ByVal err As String)
    Sub EventConnectionStateChanged(ByVal connectionID As Integer, ByVal connectionState As CONNECTION_STATE)
    Sub EventCommunicationError(ByVal connectionID As Integer, ByVal communicationError As COMMUNICATION_ERROR)
    Sub EventExceptionError(ByVal connectionID As Integer, ByVal errorMessage As String)
    Sub EventLogMessage(ByVal connectionID As Integer, ByVal message As String)
    Sub EventPacketReceived(ByVal state As Object)
    Sub EventNewThreadStarted(ByVal threadID As Integer)
End Interface

Public Interface IPThreadDelegate
    Sub EventExceptionError(ByVal threadID As THREAD_ID, ByVal errorMessage As String)
    Sub ThreadStateChanged(ByVal threadID As THREAD_ID, ByVal threadState As THREAD_STATE)
End Interface

Public Interface IPMessageDelegate
    Sub DidProcessReceivedData(ByVal receivedData As IPMessage)
End Interface

Public Interface IEvreFenDebug
    Sub Message(ByVal message As String)
End Interface

Public Interface INOXClass
    ReadOnly Property SystemTicks() As Integer
End Interface

''' <summary>
''' Implement this interface to receive system events and state changes from objects  
''' </summary>
Public Interface ISystemNotification
    ''' <summary>
    ''' Add to system state change notification center 
    ''' </summary>
    ''' <param name="notificationCenter">SystemNotificationCenter object.</param>
    Sub NotificationCenterAddObserver(ByVal notificationCenter As SystemNotificationCenter)
    ''' <summary>
    ''' Remove from system state change notification center 
    ''' </summary>
    ''' <param name="notificationCenter"></param>
    Sub NotificationCenterRemoveObserver(ByVal notificationCenter As SystemNotificationCenter)
    ''' <summary>
    ''' A notification has been posted. 
    ''' Your implementation should check if the notification should be handled.
    ''' You can use Select Case or SystemNotificationMessage.Notification = SYSTEM_NOTIFICATION.NOTIFICATION to check it.
    ''' Notifications are posted as SystemNotificationMessage object.
    ''' </summary>
    ''' <param name="notification"></param>
    Sub Notification(ByVal notification As SystemNotificationMessage)
End Interface
