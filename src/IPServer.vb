' Runs a COM-visible TCP server that accepts connections on a configured port, keeps them as
' sessions in a shared session list, and relays what each connection does to the host as events.
' The usual call order is InitIPServerEx (or one of its two wrappers) to store settings and build
' the certificate verifier, then Accept to start the watchdog and the listener thread, and later
' StopIPServer or Close to stop the listener, close the sessions and stop the watchdog, in that
' order. Listener, watchdog and session code call back through the IPConnectionDelegate and
' IPThreadDelegate members implemented here. Through them they read shared settings, draw session
' IDs from NextSessionID, report thread states that the stop logic polls, and trigger the public
' events. mySessions and its SyncRoot are the state shared between the host's calls and those
' worker threads.
Imports System.Threading
Imports Rebex.Security
Imports Rebex.Security.Cryptography
Imports Rebex.Security.Certificates


<ComClass(IPServer.ClassId, IPServer.InterfaceId, IPServer.EventsId)> _
Partial Public Class IPServer
    Inherits IPBaseClass
    Implements IPServerDelegate
    Implements IPConnectionDelegate
    Implements IPThreadDelegate
    Implements ISystemNotification

    ''' <summary>
    ''' These three GUIDs feed the ComClass attribute and give the class, its default interface and
    ''' its event interface fixed COM identities, so changing any of them breaks COM clients
    ''' registered against the old values.
    ''' </summary>
    Public Const ClassId As String = "628E47CF-805B-4f53-94F5-ACA19560661F"
    Public Const InterfaceId As String = "F5690039-B23B-49be-A774-21069270C81A"
    Public Const EventsId As String = "F5EE5F47-C0DF-43ee-AE1E-ADC626411BF3"

#Region "Private Declarations"
    ''' <summary>
    ''' Copied from params.Port in InitIPServerEx; Accept refuses to start anything while it is zero
    ''' or negative.
    ''' </summary>
    Private myPort As Integer
    Private mySyncRoot As New Object
    Private myAcceptIPAddressOnly As String
    ''' <summary>
    ''' Copied from IPParams in InitIPServerEx and handed to connection code only through the
    ''' read-only SendBlockDelay and SendBlockCount properties.
    ''' </summary>
    Private mySendBlockDelay As Integer
    Private mySendBlockCount As Integer
    ''' <summary>
    ''' Stays Nothing until StartListener creates it and is set back to Nothing by StopListener; the
    ''' Listener* query methods return fixed fallback values while it is Nothing.
    ''' </summary>
    Private myListener As IPListenerThread

    ''' <summary>
    ''' Rebuilt on every InitIPServerEx call, so it is Nothing before the first call and
    ''' GetCertificateValidityUntil must not be used before then.
    ''' </summary>
    Private myIPCertificateVerifier As IPCertificateVerifier

    ''' <summary>
    ''' Reported to connection code through IsServer so that shared connection logic can tell this
    ''' side of a connection from the client side.
    ''' </summary>
    Private ReadOnly myIsServer As Boolean = True

    Private myCustomProtocol As IIPProtocol   'customProtocol to use
    ''' <summary>
    ''' Starts from params.RandomDataTicks and can be overwritten through the RandomDataTicks
    ''' property until the next InitIPServerEx call.
    ''' </summary>
    Private myRandomDataTicks As Integer
    ''' <summary>
    ''' Changed by SetDebugType, either directly or through a debug-options notification that
    ''' carries myDebugKey; StopListener logs extra detail only when it is above DEBUG_DEFAULT.
    ''' </summary>
    Private myDebugType As DEBUG_TYPE
    Private myDebugKey As String
    ''' <summary>
    ''' Server-wide key/value store used by GetValue and SetValue when connectionID is exactly -1;
    ''' values for a connection are kept by the session list instead.
    ''' </summary>
    Private ReadOnly myKeyValues As New Dictionary(Of String, String)

    Private myProtocolType As PROTOCOL_TYPE
    Private myConnectSecurityLevel As SECURITY_LEVEL
    Private myUpgradeSecurityLevel As SECURITY_LEVEL

    ''' <summary>
    ''' The session list, created with this server as its owner; its SyncRoot serialises
    ''' CloseAllSessions, the single-session Disconnect and NextSessionID.
    ''' </summary>
    Private ReadOnly mySessions As New IPSessionList(Me)
    ''' <summary>
    ''' Created lazily by the first InitIPServerEx call and kept afterwards; StopIPServer only stops
    ''' its tick counter.
    ''' </summary>
    Private mySystemTime As IPSystemTime
    ''' <summary>
    ''' Stored by InitIPServerEx and exposed read-only through MaxConnections.
    ''' </summary>
    Private myMaxConnections As Integer

    Private myReceiveByteArray As Boolean
    Private myResponseTimeout As Integer

    ''' <summary>
    ''' Both thread states are written only by IPThreadDelegate_ThreadStateChanged; StopListener
    ''' busy-waits on the connections state.
    ''' </summary>
    Private myThreadStateConnections As THREAD_STATE
    Private myThreadStateWatchdog As THREAD_STATE


    ''' <summary>
    ''' Thread handle returned by myWatchDog.Start and passed back to it on the next start, so Start
    ''' can see the thread it started before.
    ''' </summary>
    Private myWatchdogThread As System.Threading.Thread

    ''' <summary>
    ''' Built once with this server for both constructor arguments and kept for the server's
    ''' lifetime; only its thread is started and stopped.
    ''' </summary>
    Private ReadOnly myWatchDog As New IPWatchdogThread(Me, Me)
    ''' <summary>
    ''' Set to a real direction only when InitIPServerEx receives a 12-character key together with a
    ''' direction other than NONE; otherwise it is NONE and myAltKey is empty.
    ''' </summary>
    Private myAltKeyDirection As IPBlowfish.BLOWFISH_ALTKEY_DIRECTION
    Private myAltKey As String

    ''' <summary>
    ''' The observer currently registered for debug-option changes; NotificationAddObserver replaces
    ''' it each time it runs.
    ''' </summary>
    Private myObserver As SystemNotificationObserver


    ''' <summary>
    ''' The last session ID handed out; NextSessionID advances it and wraps it back to 1 past
    ''' MAX_SESSION_ID.
    ''' </summary>
    Private myNextSessionID As Integer


    ''' <summary>
    ''' True only while StopIPServer runs; connection code reads it through IsStopping to tell a
    ''' shutdown from an ordinary disconnect.
    ''' </summary>
    Private myIsStopping As Boolean

#End Region


#Region "Public Methods and properties"
    ''' <summary>
    ''' Convenience entry point with no certificate and no alternate key.
    ''' </summary>
    Public Function InitIPServer(ByVal params As IPParams, ByVal maxConnections As Integer, Optional ByVal lorvitorClass As INOXClass = Nothing) As Boolean
        Return InitIPServerEx(params, maxConnections, lorvitorClass)
    End Function
    ''' <summary>
    ''' Convenience entry point that passes a certificate but no alternate key.
    ''' </summary>
    Public Function InitIPServerWithCertificate(ByVal params As IPParams, ByVal maxConnections As Integer, Optional ByVal lorvitorClass As INOXClass = Nothing, Optional ByVal certificate As Certificate = Nothing) As Boolean
        Return InitIPServerEx(params, maxConnections, lorvitorClass, certificate)

    End Function


    ''' <summary>
    ''' Reconfigures the server. It first closes every existing session, then copies the settings
    ''' from params, sets up the optional alternate Blowfish key, and builds a new certificate
    ''' verifier. It returns False only when certificate initialization fails; a rejected alternate
    ''' key is only logged. A running listener or watchdog is not stopped, so a changed port takes
    ''' effect only when StartListener later has to create a new listener.
    ''' </summary>
    Public Function InitIPServerEx(ByVal params As IPParams, ByVal maxConnections As Integer, Optional ByVal lorvitorClass As INOXClass = Nothing, Optional ByVal certificate As Certificate = Nothing, Optional ByVal altKey As String = "", Optional ByVal altKeyDirection As IPBlowfish.BLOWFISH_ALTKEY_DIRECTION = IPBlowfish.BLOWFISH_ALTKEY_DIRECTION.NONE) As Boolean


        ' IPSystemTime is created only on the first call, so lorvitorClass is ignored on later
        ' calls.
        If IsNothing(mySystemTime) Then
            mySystemTime = New IPSystemTime(Me, lorvitorClass)
        End If

        ' With the default argument this closes all sessions, so no existing session carries on
        ' under settings that are about to be replaced.
        Disconnect()

        myPort = params.Port
        myAcceptIPAddressOnly = params.IPAddress

        myProtocolType = params.ProtocolType
        myConnectSecurityLevel = params.ConnectSecurityLevel
        myUpgradeSecurityLevel = params.UpgradeSecurityLevel
        myResponseTimeout = params.ResponseTimeout
        myReceiveByteArray = params.ReceiveByteArray

        myCustomProtocol = params.CustomProtocol

        mySendBlockDelay = params.SendBlockDelay
        mySendBlockCount = params.SendBlockCount
        myRandomDataTicks = params.RandomDataTicks

        myMaxConnections = maxConnections

        ' Both conditions must hold. For example, an 11-character key with a direction, or a
        ' 12-character key with NONE, goes to the Else branch and clears any earlier alternate
        ' key.
        If altKey.Length = 12 And altKeyDirection <> IPBlowfish.BLOWFISH_ALTKEY_DIRECTION.NONE Then
            myAltKey = altKey
            myAltKeyDirection = altKeyDirection
            ' A False result is only logged; the key and direction stored just above remain in
            ' place.
            If Not IPBlowfish.SetAltKey(myAltKey) Then
                EventLogMessage(-1, "IP Server setting alt key failed")
            Else
                EventLogMessage(-1, "IP Server setting alt key successful")
            End If
        Else
            myAltKeyDirection = IPBlowfish.BLOWFISH_ALTKEY_DIRECTION.NONE
            myAltKey = ""
        End If

        ' Connection code reaches the verifier through the CertificateVerifier property, so
        ' replacing it here affects connections that look it up after this call.
        myIPCertificateVerifier = New IPCertificateVerifier(Me)
        ' Returning False at this point leaves the settings above already applied and all sessions
        ' already closed.
        If Not myIPCertificateVerifier.InitCertificate(certificate) Then
            EventLogMessage(-1, "IP Server initialization failed")
            Return False
        End If
        EventLogMessage(-1, "IP Server Initialized")

        Return True
    End Function

    ''' <summary>
    ''' Reads from the verifier built by InitIPServerEx, so InitIPServerEx must have run first.
    ''' </summary>
    Public Function GetCertificateValidityUntil() As Date
        Return myIPCertificateVerifier.GetCertificateValidityUntil
    End Function


    ''' <summary>
    ''' Marks the server as stopping for the whole shutdown so that connection code can tell a
    ''' shutdown close apart, then stops the system tick counter once listener, sessions and
    ''' watchdog are down. The flag is cleared at the end so a later Accept runs in normal mode.
    ''' mySystemTime is kept, so a later InitIPServerEx reuses it.
    ''' </summary>
    Public Sub StopIPServer()
        myIsStopping = True
        EventLogMessage(-1, "IP Server stopping")

        Close()

        EventLogMessage(-1, "IP Server stopping closed")

        If IsNothing(mySystemTime) = False Then
            mySystemTime.StopSystemTickCounter()
        End If

        EventLogMessage(-1, "IP Server stopping StopSystemTickCounter done")

        myIsStopping = False

    End Sub

    ''' <summary>
    ''' Starts the watchdog before the listener and returns the listener's result. A port of zero or
    ''' below returns False without starting either thread, and any exception is reported and also
    ''' gives False.
    ''' </summary>
    Public Function Accept() As Boolean
        Try
            If myPort > 0 Then
                StartWatchdog()
                Return StartListener()
            Else
                Return False
            End If
        Catch ex As Exception
            EventExceptionError(0, "ListenForConnections Error:" & ex.ToString)
            Return False
        End Try
    End Function

    'Close server, close all connections, wait till all connections are closed and threads killed (or timeout)
    Public Sub Close()
        ' Stops the listener first so no new sessions arrive while the existing ones are closed,
        ' then closes the remaining sessions, then stops the watchdog. Each step has its own Try
        ' so that a failure in one step still lets the later steps run.
        EventLogMessage(-1, "IP Server shutting down")
        Try
            StopListener()
        Catch ex As Exception
            EventExceptionError(0, "Close: StopListener Error:" & ex.ToString)
        End Try
        EventLogMessage(-1, "IP Server shutting down: Listener is shut down")
        Try
            Disconnect()
        Catch ex As Exception
            EventExceptionError(0, "Close: Disconnect Error:" & ex.ToString)
        End Try
        EventLogMessage(-1, "IP Server shutting down: All connections closed")
        Try
            StopWatchDog()
        Catch ex As Exception
            EventExceptionError(0, "Close: StopWatchdog Error:" & ex.ToString)
        End Try
        EventLogMessage(-1, "IP Server shutting down: Watchdog ended")
    End Sub

    ''' <summary>
    ''' Subscribes only to NOTIFICATION_DEBUG_OPTIONS_CHANGED. An observer from an earlier call is
    ''' first removed from the given center, so calling this twice on one center leaves a single
    ''' subscription.
    ''' </summary>
    Public Sub NotificationAddObserver(ByVal notificationCenter As SystemNotificationCenter) Implements ISystemNotification.NotificationCenterAddObserver
        Try
            If Not IsNothing(myObserver) Then
                Call notificationCenter.RemoveObserver(myObserver, "")
                myObserver = Nothing
            End If
            myObserver = New SystemNotificationObserver(Me, SYSTEM_NOTIFICATION.NOTIFICATION_DEBUG_OPTIONS_CHANGED, "")
            Call notificationCenter.AddObserver(myObserver)
        Catch ex As Exception
            EventExceptionError(-1, "AddObserver " & ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' myObserver is left set after removal; the next NotificationAddObserver removes and replaces
    ''' it again.
    ''' </summary>
    Public Sub NotificationRemoveObserver(ByVal notificationCenter As SystemNotificationCenter) Implements ISystemNotification.NotificationCenterRemoveObserver
        Try
            Call notificationCenter.RemoveObserver(myObserver, "")
        Catch ex As Exception
            EventExceptionError(-1, "RemoveObserver " & ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Only debug-option notifications whose Data is a VB Collection are used. If that Collection
    ''' has an entry under the key given to SetDebugKey, the entry is converted to DEBUG_TYPE and
    ''' applied. Any other notification, data type or key is ignored, and conversion errors are
    ''' reported as exception events.
    ''' </summary>
    Public Sub Notification(ByVal message As SystemNotificationMessage) Implements ISystemNotification.Notification
        Try
            If message.Notification = SYSTEM_NOTIFICATION.NOTIFICATION_DEBUG_OPTIONS_CHANGED Then
                If TypeOf message.Data Is Collection Then
                    If CType(message.Data, Collection).Contains(myDebugKey) Then
                        SetDebugType(CType(CType(message.Data, Collection).Item(myDebugKey), DEBUG_TYPE))
                    End If
                End If
            End If
        Catch ex As Exception
            EventExceptionError(-1, "Notification " & ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' After requesting the stop (and possibly waiting), it closes all sessions and drops the
    ''' listener reference. ListenerIsListening then returns False, and the next StartListener
    ''' builds a fresh listener.
    ''' </summary>
    Private Sub StopListener()
        If Not IsNothing(myListener) Then
            myListener.RequestStop()
            If myListener.ThreadState = THREAD_STATE.THREAD_ENDING Then
                ' This wait has no time limit. It ends only when
                ' IPThreadDelegate_ThreadStateChanged, the only writer of
                ' myThreadStateConnections, reports THREAD_ENDED or later. The wait is
                ' entered only if the listener is in THREAD_ENDING right after RequestStop.
                While myThreadStateConnections < THREAD_STATE.THREAD_ENDED
                    Thread.Sleep(1)
                End While
            End If
            ' The end of the thread is logged only when debugging above DEBUG_DEFAULT is on; this
            ' logging does not depend on whether the wait above ran.
            If myDebugType > DEBUG_TYPE.DEBUG_DEFAULT Then
                EventLogMessage(0, "Thread ended: Listen for connections")
            End If
            ' Sessions are closed here whether or not the wait above was entered.
            CloseAllSessions()
            myListener = Nothing
        End If
    End Sub

    'Event will be raised when connection to remote party has been established
    Public Event IPConnectionEstablished(ByVal connectionID As Integer, ByVal paddress As String)
    ''' <summary>
    ''' Raised right after IPConnectionEstablished for the same connection and carries the whole
    ''' session object instead of its ID and address.
    ''' </summary>
    Public Event IPConnectionEstablishedSession(ByVal session As IPSession)

    'Event will be raised when connection to remote party fails
    Public Event IPConnectionFailed(ByVal connectionID As Integer, ByVal errorMessage As String)

    'Event will be raised when connection to remote party has been closed (if initiated by the connection itself)
    Public Event IPConnectionClosed(ByVal connectionID As Integer)

    'Event will be raised when ConnectionState changes
    Public Event IPConnectionStateChanged(ByVal connectionID As Integer, ByVal state As CONNECTION_STATE)

    'Event will be raised in case of a communication error
    Public Event IPCommunicationError(ByVal connectionID As Integer, ByVal communicationError As COMMUNICATION_ERROR)

    'Event will be raised when new data is received
    Public Event IPPacketReceived(ByVal connectionID As Integer, ByVal packet As String)
    ''' <summary>
    ''' Raised instead of IPPacketReceived for non-custom messages whose IsByteArray is set; the
    ''' array is passed ByRef from message.DataBytes.
    ''' </summary>
    Public Event IPPacketReceivedBytes(ByVal connectionID As Integer, ByRef packet() As Byte)

    'Event will be raised when valid data has been received with a custom protocol
    Public Event IPMessageReceived(ByVal message As IPMessage)

    'Event will be raised when connection times out
    Public Event IPConnectionTimeout(ByVal connectionID As Integer)

    'Event will be raised when IPclass needs to log somehting
    Public Event IPLogMessage(ByVal connectionID As Integer, ByVal logMessage As String)

    'Event will be raised when there is an unexpected exception
    Public Event IPExceptionError(ByVal connectionID As Integer, ByVal errorMessage As String)

    'Event will be raised when bytes have been received
    Public Event IPBytesReceived(ByVal connectionID As Integer, ByVal bytesReceived As Integer)

    ''' <summary>
    ''' Relayed unchanged from connection code through IPConnectionDelegate.EventNewThreadStarted.
    ''' </summary>
    Public Event NewThreadStarted(ByVal threadID As Integer)

    ''' <summary>
    ''' Raised from ShouldAcceptConnectionWithIPAddress with Accept already True; a handler rejects
    ''' the connection by setting it to False.
    ''' </summary>
    Public Event IPAcceptIPAddress(ByVal connectionID As Integer, ByVal IPAddress As String, ByRef Accept As Boolean)

    'End Events
#End Region

#Region "Public 'synchronous methods' can be called from client side and will run on client side"
    ''' <summary>
    ''' Overwrites the value taken from params until the next InitIPServerEx call.
    ''' </summary>
    Public Property RandomDataTicks() As Integer
        Get
            Return myRandomDataTicks
        End Get
        Set(ByVal Value As Integer)
            myRandomDataTicks = Value
        End Set
    End Property

    'close all connected sessions
    Public Sub CloseAllSessions()
        ' Holds the session list's SyncRoot while walking the keys from GetKeys and closing each
        ' session through CloseSession. A failure on one session is reported under that session's
        ' ID. Errors outside the per-session Try are swallowed without any event.
        EventLogMessage(-1, "CloseAllSessions")
        SyncLock mySessions.SyncRoot
            ' A session that fails to close is reported, and the loop goes on with the next one.
            Try
                Dim sessKeys As Collection
                Dim sess As IPSession
                Dim sessKey As String
                sessKeys = mySessions.GetKeys()
                For Each sessKey In sessKeys
                    If Not IsNothing(mySessions.Item(sessKey)) Then
                        sess = CType(mySessions.Item(sessKey), IPSession)
                        If Not sess Is Nothing Then
                            Try
                                CloseSession(sess)
                            Catch ex As Exception
                                EventExceptionError(sess.ID, "CloseAllSessions:" & ex.ToString)
                            End Try
                        End If
                    End If
                Next
            Catch ex As Exception
            End Try
        End SyncLock
    End Sub

    'Return all currently used connectionIDs (usefull for updating/refreshing data)
    Public Function CurrentConnectionIDs() As System.Collections.ArrayList
        ' Delegates to the session list, which decides which IDs count as current.
        Return mySessions.CurrentConnectionIDs()
    End Function

    'Return number of current connected connections
    Public Function CurrentConnections() As Integer
        Return mySessions.CurrentConnections
    End Function

    'Disconnects all connections or closes single connection if sessionID is set
    Public Sub Disconnect(Optional ByVal connectionID As Integer = -1)
        ' Any negative connectionID, not just the default -1, closes every session. A non-negative
        ' ID closes only that session, under SyncRoot, and an unknown ID is ignored without an
        ' event.
        Try
            EventLogMessage(-1, "Disconnect:" & connectionID)
            If connectionID >= 0 Then
                'disconnect single session
                SyncLock mySessions.SyncRoot
                    Try
                        If mySessions.Contains(connectionID) Then
                            If Not IsNothing(mySessions.Item(connectionID)) Then
                                Dim sess As IPSession = CType(mySessions.Item(connectionID), IPSession)
                                EventLogMessage(-1, "Closing Session - isClosing:" & sess.IsClosing & " - IsConnected:" & sess.IsConnected)
                                CloseSession(sess)
                            End If
                        End If
                    Catch ex As Exception
                        EventExceptionError(-1, "Disconnect:" & ex.ToString)
                    End Try
                End SyncLock
            Else
                'no sessionID given, close ALL connections
                CloseAllSessions()
            End If
        Catch ex As Exception
            EventExceptionError(-1, "Disconnect Error:" & ex.ToString)
        End Try
    End Sub

    'Get current authentication state
    Public Function GetAuthenticationState(ByVal connectionID As Integer) As AUTHENTICATION_STATE
        Return mySessions.GetAuthenticationState(connectionID)
    End Function

    'Get errorCode of the last authentication request
    Public Function GetAuthenticationErrorCode(ByVal connectionID As Integer) As LOGIN_RESPONSE_CODE
        Return mySessions.GetAuthenticationErrorCode(connectionID)
    End Function

    'returns connected address
    Public Function GetClientAddress(ByVal connectionID As Integer) As String
        Return mySessions.GetClientAddress(connectionID)
    End Function

    Public Function GetConnectionID(ByVal tag1 As String, ByVal tag2 As String) As Integer
        Return mySessions.GetConnectionID(tag1, tag2)
    End Function

    'get the connection type (kind of protocol used)
    Public Function GetConnectionType(ByVal connectionID As Integer) As CONNECTION_TYPE
        Return mySessions.GetConnectionType(connectionID)
    End Function

    'Gets your own object associated with a session
    Public Function GetCustomObject(ByVal connectionID As Integer) As Object
        Return mySessions.GetCustomObject(connectionID)
    End Function

    'Get the ipaddress  of this connection
    Public Function GetIPAddress(ByVal connectionID As Integer) As String
        Return mySessions.GetIPAddress(connectionID)
    End Function

    'get the protocol in use for the specified socket
    Public Function GetProtocolType(ByVal connectionID As Integer) As PROTOCOL_TYPE
        Return mySessions.GetProtocolType(connectionID)
    End Function

    'get the security level in use
    Public Function GetSecurityLevel(ByVal connectionID As Integer) As SECURITY_LEVEL
        Return mySessions.GetSecurityLevel(connectionID)
    End Function

    'Returns (with the IP LORVITOR protocol) number of messages were sent and not yet acknowledged at the remote connection
    'this can be usefull to control the flow of messages
    Public Function GetSendMessageCount(ByVal connectionID As Integer) As Integer
        Return mySessions.GetSendMessageCount(connectionID)
    End Function

    ''' <summary>
    ''' A connectionID of exactly -1 reads the server-wide dictionary and returns "" for a missing
    ''' key. Any other value, including -2, is passed to the session list. An exception is reported
    ''' and also yields "".
    ''' </summary>
    Public Function GetValue(ByVal key As String, Optional ByVal connectionID As Integer = -1) As String
        Dim defaultValue As String = ""
        Dim value As String
        Try
            If connectionID = -1 Then
                If Not myKeyValues.ContainsKey(key) Then
                    ' Exit Try skips Return value and ends at Return defaultValue, so a missing
                    ' key gives "".
                    Exit Try
                End If
                value = myKeyValues.Item(key)
            Else
                value = mySessions.GetValue(key, connectionID)
            End If
            Return value
        Catch ex As Exception
            EventExceptionError(-1, "GetValue Error:" & ex.ToString)
        End Try
        Return defaultValue
    End Function

    'this method can be used to check if the listener is 'listening'
    Public Function ListenerIsListening() As Boolean
        ' AndAlso keeps IsListening from being read on a listener that has been dropped.
        Return ((Not IsNothing(myListener)) AndAlso myListener.IsListening)
    End Function

    'It is nice to see during a failed connect, what step in the connect process failed
    'the state should be one of the IPLISTENSTEP_x consts
    'IPLISTENSTEP_ACCEPT_NOTIFIED indicates the thread started properly
    'if state is higher, it indicates a connection between the Server has been setup, but the
    'Server was unable to perform a proper handshake
    'usually this indicates that Client has a wrong (old) version of this class
    'or the client is not using the correct port number (in SSL)
    'or the client is not in client mode
    Public Function ListenerState() As Integer
        ' Returns the listener's current step, or the fixed value 100 when no listener exists.
        If Not IsNothing(myListener) Then
            Return myListener.ListenerStep
        End If
        Return 100
    End Function

    ' this method can be used to count number of exceptions housekeeping on listener detects
    Public Function ListenerExceptionCount() As Integer
        ' Both counters come from the current listener object and read 0 while there is none.
        If Not IsNothing(myListener) Then
            Return myListener.ExceptionCount
        End If
        Return 0
    End Function

    Public Function ListenerConnectionsFailed() As Integer
        If Not IsNothing(myListener) Then
            Return myListener.ConnectionsFailed
        End If
        Return 0
    End Function

    'Check if the player is connected to a (any specified) connection
    Public Function IsConnected(Optional ByVal connectionID As Integer = -1) As Boolean
        ' The optional -1 is passed through unchanged; the session list decides what -1 means.
        Return mySessions.IsConnected(connectionID)
    End Function
    Public Function IsDisconnected(Optional ByVal connectionID As Integer = -1) As Boolean
        Return mySessions.IsDisconnected(connectionID)
    End Function

    'Check if player is connection to a (any specified) connection
    Public Function IsConnecting(Optional ByVal connectionID As Integer = -1) As Boolean
        Return mySessions.IsConnecting(connectionID)
    End Function
    Public Function IsConnectingTag(ByVal tag1 As String, ByVal tag2 As String) As Boolean
        Return mySessions.IsConnectingTag(tag1, tag2)
    End Function

    'Check if player is closing to a (any specified) connection
    Public Function IsClosing(Optional ByVal connectionID As Integer = -1) As Boolean
        Return mySessions.IsClosing(connectionID)
    End Function
    Public Function IsClosingTag(ByVal tag1 As String, ByVal tag2 As String) As Boolean
        Return mySessions.IsClosingTag(tag1, tag2)
    End Function

    ''' <summary>
    ''' Delegates to the session list; the server keeps no tick data of its own.
    ''' </summary>
    Public Function LastConnectTicks(ByVal connectionID As Integer) As Integer
        Return mySessions.LastConnectTicks(connectionID)
    End Function

    'Returns the number of ticks passed since last response was received for this connectionID
    Public Property LastResponseTicks(ByVal connectionID As Integer) As Integer
        Get
            Return mySessions.LastResponseTicks(connectionID)
        End Get
        Set(ByVal Value As Integer)
            mySessions.LastResponseTicks(connectionID) = Value
        End Set
    End Property

    'Send a string to the session 
    'if connectionID = -1, this called is ignored
    Public Function Send(ByVal connectionID As Integer, ByVal stringToSend As String, Optional ByVal setProtocolType As PROTOCOL_TYPE = PROTOCOL_TYPE.UNDEFINED, Optional ByVal messageDelayMS As Integer = 0, Optional ByVal waitUntilBufferEmpty As Boolean = False) As Integer
        ' Returns whatever the session's Send returns, and -1 when the ID is not in the list, its
        ' entry is Nothing, or an exception occurs. The lookup is done without taking SyncRoot.
        Try
            If mySessions.Contains(connectionID) Then
                If Not IsNothing(mySessions.Item(connectionID)) Then
                    Dim sess As IPSession = CType(mySessions.Item(connectionID), IPSession)
                    If Not sess Is Nothing Then
                        Return sess.Send(stringToSend, setProtocolType, messageDelayMS, waitUntilBufferEmpty)
                    End If
                End If
            End If
            Return -1
        Catch ex As Exception
            EventExceptionError(connectionID, "DoSend Error:" & ex.ToString)
            Return -1
        End Try
    End Function

    'Send a byte array to the session 
    'if connectionID = -1, this called is ignored
    Public Sub SendBytes(ByVal connectionID As Integer, ByVal bytesToSend() As Byte, Optional ByVal setProtocolType As PROTOCOL_TYPE = PROTOCOL_TYPE.UNDEFINED, Optional ByVal messageDelayMS As Integer = 0, Optional ByVal waitUntilBufferEmpty As Boolean = False)
        ' Unlike Send this gives no result, so an unknown ID and a failed send both go unseen by
        ' the caller, apart from an exception event.
        Try
            If mySessions.Contains(connectionID) Then
                If Not IsNothing(mySessions.Item(connectionID)) Then
                    Dim sess As IPSession = CType(mySessions.Item(connectionID), IPSession)
                    If Not sess Is Nothing Then
                        sess.SendBytes(bytesToSend, setProtocolType, messageDelayMS, waitUntilBufferEmpty)
                    End If
                End If
            End If
        Catch ex As Exception
            EventExceptionError(connectionID, "DoSend Error:" & ex.ToString)
        End Try
    End Sub


    'Send a IPMessage to associated session
    Public Function SendMessage(ByVal messageToSend As IPMessage, Optional ByVal waitUntilBufferEmpty As Boolean = False) As IIPProtocol.IPPROTOCOL_STATUS_CODE
        ' The target session comes from messageToSend.Session, and the list is only used to check
        ' that its ID is still registered. SESSION_MISSING means the message has no session,
        ' SESSION_INVALID means the ID is not registered or its entry is Nothing, and
        ' SESSION_ACCEPTED means only that the message was handed to the session, not that it was
        ' delivered.
        Try
            If IsNothing(messageToSend.Session) Then
                Return IIPProtocol.IPPROTOCOL_STATUS_CODE.SESSION_MISSING
            End If
            If mySessions.Contains(messageToSend.Session.ID) Then
                'valid connectionID
                If Not IsNothing(mySessions.Item(messageToSend.Session.ID)) Then
                    'IPSession exists
                    messageToSend.Session.SendMessage(messageToSend, waitUntilBufferEmpty)
                    Return IIPProtocol.IPPROTOCOL_STATUS_CODE.SESSION_ACCEPTED
                Else
                    Return IIPProtocol.IPPROTOCOL_STATUS_CODE.SESSION_INVALID
                End If
            Else
                Return IIPProtocol.IPPROTOCOL_STATUS_CODE.SESSION_INVALID
            End If
        Catch ex As Exception
            EventExceptionError(messageToSend.Session.ID, "DoSend Error:" & ex.ToString)
            Return IIPProtocol.IPPROTOCOL_STATUS_CODE.SESSION_INVALID
        End Try

    End Function

    ''' <summary>
    ''' Lets the host record the outcome of its own login check; GetAuthenticationState and
    ''' GetAuthenticationErrorCode read the same values back.
    ''' </summary>
    Public Sub SetAuthenticationState(ByVal connectionID As Integer, ByVal authenticationState As AUTHENTICATION_STATE, ByVal authenticationErrorCode As LOGIN_RESPONSE_CODE)
        mySessions.SetAuthenticationState(connectionID, authenticationState, authenticationErrorCode)
    End Sub

    'Set your own object as property of a session (sets the object reference)
    Public Sub SetCustomObject(ByVal connectionID As Integer, ByVal obj As Object)
        ' Stores the reference itself, so GetCustomObject returns the very object the host passed
        ' in.
        mySessions.SetCustomObject(connectionID, obj)
    End Sub

    ''' <summary>
    ''' The key that Notification looks for in a debug-options Collection; it must be set before
    ''' such a notification can change the debug type.
    ''' </summary>
    Public Sub SetDebugKey(ByVal debugKey As String)
        myDebugKey = debugKey
    End Sub

    ''' <summary>
    ''' Read by StopListener for logging and by connection code through the DebugType property.
    ''' </summary>
    Public Sub SetDebugType(ByVal debugType As DEBUG_TYPE)
        myDebugType = debugType
    End Sub

    'Set protocolType to use
    Public Sub SetProtocolType(ByVal connectionID As Integer, ByVal protocolType As PROTOCOL_TYPE)
        mySessions.SetProtocolType(connectionID, protocolType)
    End Sub

    Public Sub SetSecurityLevel(ByVal connectionID As Integer, ByVal securityLevel As SECURITY_LEVEL)
        mySessions.SetSecurityLevel(connectionID, securityLevel)
    End Sub

    'With the IP NNX protocol, specify the size of the random block in which the message is encoded
    'regular settings: 0 (no random data), 1, 2 (medium paranoia) and 3 (paranoia)
    Public Sub EnableRandomData(ByVal connectionID As Integer, ByVal supportsRandomData As Integer)
        mySessions.EnableRandomData(connectionID, supportsRandomData)
    End Sub

    ''' <summary>
    ''' A connectionID of -1 inserts or overwrites the key in the server-wide dictionary, and Exit
    ''' Try then leaves the method. Any other ID is passed to the session list, and Exit Sub returns
    ''' after that call.
    ''' </summary>
    Public Sub SetValue(ByVal key As String, ByVal value As String, Optional ByVal connectionID As Integer = -1)
        Try
            If connectionID = -1 Then
                If myKeyValues.ContainsKey(key) Then
                    myKeyValues.Item(key) = value
                Else
                    myKeyValues.Add(key, value)
                End If
                Exit Try
            End If
            mySessions.SetValue(key, value, connectionID)
            Exit Sub
        Catch ex As Exception
            EventExceptionError(-1, "SetValue Error:" & ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Starts the watchdog thread unless it is already running.
    ''' </summary>
    Private Sub StartWatchdog()
        ' The current thread handle is passed in and the returned one is stored, so repeated
        ' Accept calls reuse a running watchdog thread.
        myWatchdogThread = myWatchDog.Start(myWatchdogThread)
    End Sub

    ''' <summary>
    ''' Starts the listener thread on the server's port unless one is running, and waits up to
    ''' 3 seconds for it to listen. Returns whether it listens.
    ''' </summary>
    Private Function StartListener() As Boolean
        ' A new listener is built only when none exists or the old one has reached THREAD_ENDING
        ' or later; otherwise the running one is kept and its state is returned without waiting.
        If IsNothing(myListener) OrElse myListener.ThreadState >= THREAD_STATE.THREAD_ENDING Then
            myListener = New IPListenerThread(Me, Me, myPort)
            Dim listenerThread As New Thread(AddressOf myListener.Listen)
            ' As a background thread the listener does not keep the process alive on exit.
            listenerThread.IsBackground = True
            listenerThread.Start()
            Dim startWaitTime As Date = Now
            ' Polls every 10 ms until the listener is listening, its thread is ending, or 3
            ' seconds of wall-clock time have passed. For example, a listener that starts
            ' listening after about 40 ms ends the loop after about four sleeps.
            While Not myListener.IsListening And myListener.ThreadState < THREAD_STATE.THREAD_ENDING And (Now - startWaitTime).TotalSeconds < 3
                Thread.Sleep(10)
            End While
        End If
        ' After a timeout this returns False while the listener thread may still be starting.
        Return myListener.IsListening
    End Function

    Public Sub StopWatchDog()
        Try
            EventLogMessage(-1, "Begin StopWatchDog")
            If IsNothing(myWatchDog) Then
                EventLogMessage(-1, "No watchdog")
            End If
            If IsNothing(myWatchdogThread) Then
                EventLogMessage(-1, "No watchdog thread")
            End If
            If Not IsNothing(myWatchDog) And Not IsNothing(myWatchDog) Then
                ' RequestStop is sent only when the watchdog reports THREAD_STARTED or a later
                ' state; in any earlier state it counts as already stopped.
                If myWatchDog.ThreadState >= THREAD_STATE.THREAD_STARTED Then
                    myWatchDog.RequestStop()
                    ' Waiting for stop
                    Dim startwaitTime As Date = Now
                    EventLogMessage(-1, "Waiting for Watchdog stopped")
                    ' Polls every millisecond until the watchdog reports THREAD_ENDED
                    ' or later. DateDiff counts whole second boundaries, so the limit of more than
                    ' 5 allows roughly 5 to 6 seconds. Math.Abs also ends the wait if the clock is
                    ' set back by more than that. After a timeout the method returns and the
                    ' watchdog may still be running.
                    While myWatchDog.ThreadState < THREAD_STATE.THREAD_ENDED
                        System.Threading.Thread.Sleep(1)
                        If Math.Abs(DateDiff(DateInterval.Second, startwaitTime, Now)) > 5 Then
                            EventExceptionError(-1, "Unable to stop WatchDog")
                            Exit While
                        End If
                    End While
                    EventLogMessage(-1, "End Waiting for Watchdog stopped")

                Else
                    EventLogMessage(-1, "Watchdog already stopped")
                End If

            End If
        Catch ex As Exception
            EventExceptionError(-1, "StopWatchDog Error:" & ex.ToString)
        Finally
            EventLogMessage(-1, "End StopWatchDog")
        End Try
    End Sub

    ''' <summary>
    ''' Nothing until the first InitIPServerEx call.
    ''' </summary>
    Public ReadOnly Property SystemTime() As IPSystemTime
        Get
            Return mySystemTime
        End Get
    End Property

    'Two values can be stored via the IP class. This allows the application and allows the application to easyly associate client with additional data
    Public Property Tag1(ByVal connectionID As Integer) As String
        Get
            Return mySessions.Tag1(connectionID)
        End Get
        Set(ByVal Value As String)
            mySessions.Tag1(connectionID) = Value
        End Set
    End Property

    'Two values can be stored via the IP class. This allows the application and allows the application to easyly associate client with additional data
    Public Property Tag2(ByVal connectionID As Integer) As String
        Get
            Return mySessions.Tag2(connectionID)
        End Get
        Set(ByVal Value As String)
            mySessions.Tag2(connectionID) = Value
        End Set
    End Property

#End Region

#Region "Private Methods"

#Region "handle closing of a session"
    ''' <summary>
    ''' All session closes in this class, whether from the host, from shutdown or from connection
    ''' code, go through this one method.
    ''' </summary>
    Private Shared Sub CloseSession(ByVal session As IPSession)
        session.Close()
    End Sub
#End Region

#End Region

#Region "Thread Exception Events"
    ''' <summary>
    ''' Overload for thread-level errors; the event is raised with connection ID 0, and the thread
    ''' ID is not passed on.
    ''' </summary>
    Protected Sub EventExceptionError(ByVal threadID As THREAD_ID, ByVal err As String)
        RaiseEvent IPExceptionError(0, err)
    End Sub

    ''' <summary>
    ''' Errors reported by the listener and watchdog threads arrive here.
    ''' </summary>
    Private Sub IPThreadDelegate_EventExceptionError(ByVal threadID As EvreFen.THREAD_ID, ByVal err As String) Implements EvreFen.IPThreadDelegate.EventExceptionError
        EventExceptionError(threadID, err)
    End Sub

    ''' <summary>
    ''' Stores the reported state per thread; reports for other thread IDs are dropped.
    ''' </summary>
    Private Sub IPThreadDelegate_ThreadStateChanged(ByVal threadID As EvreFen.THREAD_ID, ByVal threadState As EvreFen.THREAD_STATE) Implements EvreFen.IPThreadDelegate.ThreadStateChanged
        Select Case threadID
            Case THREAD_ID.THREAD_ID_WATCHDOG
                myThreadStateWatchdog = threadState
            Case THREAD_ID.THREAD_ID_CONNECTIONS
                myThreadStateConnections = threadState
        End Select
    End Sub

    ''' <summary>
    ''' Reports THREAD_ENDED for any thread ID other than the watchdog and connections IDs.
    ''' </summary>
    Private ReadOnly Property IPThreadDelegate_getThreadState(ByVal threadID As EvreFen.THREAD_ID) As EvreFen.THREAD_STATE
        Get
            Select Case threadID
                Case THREAD_ID.THREAD_ID_WATCHDOG
                    Return myThreadStateWatchdog
                Case THREAD_ID.THREAD_ID_CONNECTIONS
                    Return myThreadStateConnections
                Case Else
                    Return THREAD_STATE.THREAD_ENDED
            End Select
        End Get
    End Property


#End Region

#Region "Common IP properties"
    ''' <summary>
    ''' These properties are read by connection code and hold the values copied in InitIPServerEx
    ''' until it runs again.
    ''' </summary>
    Public ReadOnly Property ResponseTimeout() As Integer
        Get
            Return myResponseTimeout
        End Get
    End Property

    Public ReadOnly Property ConnectSecurityLevel() As EvreFen.SECURITY_LEVEL
        Get
            Return myConnectSecurityLevel
        End Get
    End Property

    Public ReadOnly Property ReceiveByteArray() As Boolean
        Get
            Return myReceiveByteArray
        End Get
    End Property

    Public ReadOnly Property UpgradeSecurityLevel() As EvreFen.SECURITY_LEVEL
        Get
            Return myUpgradeSecurityLevel
        End Get
    End Property

    Public ReadOnly Property ProtocolType() As PROTOCOL_TYPE
        Get
            Return myProtocolType
        End Get
    End Property

    Public ReadOnly Property CustomProtocol() As IIPProtocol
        Get
            Return myCustomProtocol
        End Get
    End Property

    Public ReadOnly Property SendBlockCount() As Integer
        Get
            Return mySendBlockCount
        End Get
    End Property

    Public ReadOnly Property SendBlockDelay() As Integer
        Get
            Return mySendBlockDelay
        End Get
    End Property

    ''' <summary>
    ''' NONE unless InitIPServerEx accepted a 12-character key with a direction.
    ''' </summary>
    Private ReadOnly Property IPConnectionDelegate_AltKeyDirection() As IPBlowfish.BLOWFISH_ALTKEY_DIRECTION Implements EvreFen.IPConnectionDelegate.AltKeyDirection
        Get
            Return myAltKeyDirection
        End Get
    End Property

    Public ReadOnly Property DebugType() As DEBUG_TYPE Implements IPConnectionDelegate.DebugType
        Get
            Return myDebugType
        End Get
    End Property

    ''' <summary>
    ''' True only while StopIPServer is running.
    ''' </summary>
    Public ReadOnly Property IsStopping() As Boolean Implements IPConnectionDelegate.IsStopping
        Get
            Return myIsStopping
        End Get
    End Property

#End Region

#Region "Connection Thread specific Properties and Methods"

    ''' <summary>
    ''' Exposes the same list the server locks on, so connection code shares its state.
    ''' </summary>
    Public ReadOnly Property IPSessions() As IPCollection Implements IPConnectionDelegate.IPSessions
        Get
            Return mySessions
        End Get
    End Property

    Public ReadOnly Property IPSystemTime() As IPSystemTime Implements IPConnectionDelegate.IPSystemTime
        Get
            Return mySystemTime
        End Get
    End Property

    ''' <summary>
    ''' Returns the verifier built by the latest InitIPServerEx, or Nothing before the first call.
    ''' </summary>
    Public ReadOnly Property CertificateVerifier() As IPCertificateVerifier Implements IPConnectionDelegate.CertificateVerifier
        Get
            Return myIPCertificateVerifier
        End Get
    End Property

    Public ReadOnly Property IsServer() As Boolean Implements IPConnectionDelegate.IsServer
        Get
            Return myIsServer
        End Get
    End Property

    ''' <summary>
    ''' Only stored and returned here; no check against it takes place in this class.
    ''' </summary>
    Public ReadOnly Property MaxConnections() As Integer
        Get
            Return myMaxConnections
        End Get
    End Property

    ''' <summary>
    ''' Under SyncRoot it advances the counter by one, wrapping past MAX_SESSION_ID back to 1, and
    ''' skips IDs still in the session list, so issued IDs run from 1 to MAX_SESSION_ID. For
    ''' example, with the counter at 1 and IDs 2 and 3 in use, it returns 4. A result of 0 means no
    ''' free ID was found.
    ''' </summary>
    Public Function NextSessionID() As Integer Implements EvreFen.IPConnectionDelegate.NextSessionID
        Dim extraProbes As Integer
        SyncLock mySessions.SyncRoot
            myNextSessionID += 1
            If myNextSessionID > MAX_SESSION_ID Then
                myNextSessionID = 1
            End If
            ' Reset on every call, so the exhaustion check counts probes only within this call.
            extraProbes = 0
            While mySessions.Contains(myNextSessionID)
                myNextSessionID += 1
                If myNextSessionID > MAX_SESSION_ID Then
                    myNextSessionID = 1
                End If
                extraProbes += 1
                ' extraProbes counts the probes after the first pick; once it passes 200, all 200
                ' IDs have been found in use.
                If extraProbes > MAX_SESSION_ID Then
                    EventLogMessage(0, "GetNextSessionID: no more sessionID available! abort")
                    Return 0
                End If
            End While
            Return myNextSessionID
        End SyncLock
    End Function

    ''' <summary>
    ''' Starts from True, so with no IPAcceptIPAddress handler every address is accepted. An
    ''' exception from a handler is swallowed, and the value at that moment is returned.
    ''' </summary>
    Public Function ShouldAcceptConnectionWithIPAddress(ByVal connectionID As Integer, ByVal ipAddress As String) As Boolean Implements EvreFen.IPConnectionDelegate.ShouldAcceptConnectionWithIPAddress
        Dim ShouldAccept As Boolean
        ShouldAccept = True
        Try
            RaiseEvent IPAcceptIPAddress(connectionID, ipAddress, ShouldAccept)
        Catch ex As Exception

        End Try
        Return ShouldAccept
    End Function

#End Region

#Region "IPConnectionDelegate events and methods"

    ''' <summary>
    ''' Session closes requested by connection code go through the same CloseSession path as closes
    ''' requested by the host.
    ''' </summary>
    Private Sub IPConnectionDelegate_DisconnectSession(ByVal session As IPSession) Implements EvreFen.IPConnectionDelegate.DisconnectSession
        EventLogMessage(-1, "DisconnectSession")
        CloseSession(session)
    End Sub

    ''' <summary>
    ''' Removing an ID that is not in the list does nothing; errors are reported with connection ID
    ''' -1.
    ''' </summary>
    Private Sub IPConnectionDelegate_RemoveSession(ByVal session As IPSession) Implements EvreFen.IPConnectionDelegate.RemoveSession
        Try
            SyncLock mySessions
                If mySessions.Contains(session.ID) Then
                    mySessions.Remove(session.ID)
                End If
            End SyncLock
        Catch ex As Exception
            EventExceptionError(-1, "RemoveSession Error:" & ex.ToString)
        End Try
    End Sub

#Region "Event Relays to IPConnection Object"
    ''' <summary>
    ''' Overload for connection-level errors; it passes the connection ID to the event unchanged.
    ''' </summary>
    Protected Sub EventExceptionError(ByVal connectionID As Integer, ByVal err As String)
        RaiseEvent IPExceptionError(connectionID, err)
    End Sub


    Private Sub IPConnectionDelegate_EventExceptionError(ByVal connectionID As Integer, ByVal err As String) Implements EvreFen.IPConnectionDelegate.EventExceptionError
        EventExceptionError(connectionID, err)
    End Sub


    ''' <summary>
    ''' Every log line in this class is delivered only as this event, so with no handler attached it
    ''' is dropped.
    ''' </summary>
    Protected Sub EventLogMessage(ByVal connectionID As Integer, ByVal message As String)
        RaiseEvent IPLogMessage(connectionID, message)
    End Sub

    Private Sub IPConnectionDelegate_EventLogMessage(ByVal connectionID As Integer, ByVal message As String) Implements EvreFen.IPConnectionDelegate.EventLogMessage
        EventLogMessage(connectionID, message)
    End Sub

    Private Sub IPConnectionDelegate_EventBytesReceived(ByVal connectionID As Integer, ByVal bytesReceived As Integer) Implements EvreFen.IPConnectionDelegate.EventBytesReceived
        RaiseEvent IPBytesReceived(connectionID, bytesReceived)
    End Sub

    ''' <summary>
    ''' The two events are raised in this order for the same session.
    ''' </summary>
    Private Sub IPConnectionDelegate_EventConnectionEstablished(ByVal session As EvreFen.IPSession) Implements EvreFen.IPConnectionDelegate.EventConnectionEstablished
        RaiseEvent IPConnectionEstablished(session.ID, session.IPAddress)
        RaiseEvent IPConnectionEstablishedSession(session)
    End Sub

    Private Sub IPConnectionDelegate_EventConnectionClosed(ByVal connectionID As Integer) Implements EvreFen.IPConnectionDelegate.EventConnectionClosed
        RaiseEvent IPConnectionClosed(connectionID)
    End Sub

    Private Sub IPConnectionDelegate_EventConnectionFailed(ByVal connectionID As Integer, ByVal err As String) Implements EvreFen.IPConnectionDelegate.EventConnectionFailed
        RaiseEvent IPConnectionFailed(connectionID, err)
    End Sub

    Private Sub IPConnectionDelegate_EventConnectionStateChanged(ByVal connectionID As Integer, ByVal connectionState As CONNECTION_STATE) Implements EvreFen.IPConnectionDelegate.EventConnectionStateChanged
        RaiseEvent IPConnectionStateChanged(connectionID, connectionState)
    End Sub

    Private Sub IPConnectionDelegate_EventConnectionTimeout(ByVal connectionID As Integer) Implements EvreFen.IPConnectionDelegate.EventConnectionTimeout
        RaiseEvent IPConnectionTimeout(connectionID)
    End Sub

    Private Sub IPConnectionDelegate_EventCommunicationError(ByVal connectionID As Integer, ByVal communicationError As COMMUNICATION_ERROR) Implements EvreFen.IPConnectionDelegate.EventCommunicationError
        RaiseEvent IPCommunicationError(connectionID, communicationError)
    End Sub

    ''' <summary>
    ''' The state argument must be an IPMessage. Messages using PROTOCOL_TYPE.CUSTOM go to
    ''' IPMessageReceived, and all others go to the byte or string packet event depending on
    ''' IsByteArray. The message delegate is told that the data was processed only after the host's
    ''' handlers return. If the cast fails or a handler throws, that notification is skipped and the
    ''' error is reported.
    ''' </summary>
    Private Sub IPConnectionDelegate_EventPacketReceived(ByVal state As Object) Implements EvreFen.IPConnectionDelegate.EventPacketReceived
        Try
            Dim message As IPMessage = CType(state, IPMessage)
            If message.Protocoltype = PROTOCOL_TYPE.CUSTOM Then
                RaiseEvent IPMessageReceived(message)
            Else
                If message.IsByteArray Then
                    RaiseEvent IPPacketReceivedBytes(message.ConnectionID, message.DataBytes)
                Else
                    RaiseEvent IPPacketReceived(message.ConnectionID, message.DataString)
                End If
            End If
            If Not IsNothing(message.MessageDelegate) Then
                message.MessageDelegate.DidProcessReceivedData(message)
            End If
        Catch ex As Exception
            EventExceptionError(-1, "EventPacketReceived Error:" & ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Relays the thread ID unchanged to the host.
    ''' </summary>
    Private Sub IPConnectionDelegate_EventNewThreadStarted(ByVal threadID As Integer) Implements EvreFen.IPConnectionDelegate.EventNewThreadStarted
        RaiseEvent NewThreadStarted(threadID)
    End Sub

#End Region

#End Region

End Class
