Imports System.Threading
Imports System.Runtime.InteropServices
Imports EvreFen.IPParams
Imports Rebex.Security.Certificates

''' <summary>IPClient handles multiple connection to servers using a network independent, 
''' protocol independent interface and threading model.
''' </summary>
''' <remarks> 
'''   The actual Socket are placed within the IPConnection layer. This classes manages 
'''   the IPSession layer. 
''' </remarks>
<ComClass(IPClient.ClassId, IPClient.InterfaceId, IPClient.EventsId)> Partial Public Class IPClient
    Inherits IPBaseClass
    Implements IPConnectionDelegate
    Implements ISystemNotification
    Implements IPThreadDelegate


    ''' <summary>
    ''' These GUIDs identify the COM class, its interface and its event interface. Changing them
    ''' breaks COM clients registered against the current values.
    ''' </summary>
    Public Const ClassId As [String] = "628E43CF-905B-4f59-94F6-ACA19560661E"
    Public Const InterfaceId As [String] = "F5693039-A2BB-49bf-A775-21069270C819"
    Public Const EventsId As [String] = "F5EE5F37-B0DF-4eef-AE1D-ADC626411BF2"

    'COM/RCW exposing of events and delegates in VB.net
    '//COMEVENT
    Public Event IPConnectionEstablished(ByVal connectionID As Integer, ByVal ipAddress As String)
    Public Event IPConnectionEstablishedSession(ByVal session As IPSession)
    Public Event IPConnectionFailed(ByVal connectionID As Integer, ByVal errorMessage As String)
    Public Event IPConnectionClosed(ByVal connectionID As Integer)
    Public Event IPConnectionStateChanged(ByVal connectionID As Integer, ByVal state As CONNECTION_STATE)
    Public Event IPCommunicationError(ByVal connectionID As Integer, ByVal communicationError As COMMUNICATION_ERROR)
    Public Event IPPacketReceived(ByVal connectionID As Integer, ByVal packet As String)
    ''' <summary>
    ''' packet is passed ByRef, so a handler can replace the array variable it receives.
    ''' </summary>
    Public Event IPPacketReceivedBytes(ByVal connectionID As Integer, ByRef packet() As Byte)
    Public Event IPMessageReceived(ByVal message As IPMessage)
    Public Event IPConnectionTimeout(ByVal connectionID As Integer)
    Public Event IPLogMessage(ByVal connectionID As Integer, ByVal logMessage As String)
    Public Event IPExceptionError(ByVal connectionID As Integer, ByVal errorMessage As String)
    Public Event IPBytesReceived(ByVal connectionID As Integer, ByVal bytesReceived As Integer)
    Public Event NewThreadStarted(ByVal threadID As Integer)
    ''' <summary>
    ''' wait is ByRef. ShouldAcceptConnectionWithIPAddress reads it back after the handlers run and
    ''' sleeps 250 ms if it was set to True.
    ''' </summary>
    Public Event IPShouldWaitConnectionRefused(ByVal connectionID As Integer, ByVal IPAddress As String, ByRef wait As Boolean)
    '//COMEVENT


    Private Enum SESSION_PROPERTIES As Byte
        AUTHENTICATION_ERROR_CODE = 1
        SECURITY_LEVEL = 2
        CONNECTION_TYPE = 3
        CUSTOM_OBJECT = 4
        IP_ADDRESS = 5
        PROTOCOL_TYPE = 6
        SEND_MESSAGE_BUFFER_COUNT = 7
        KEY_VALUE = 8
        CLIENT_ADDRESS = 9
        AUTHENTICATION_STATE = 10



    End Enum

    ''' <summary>
    ''' The session list and watchdog are created here. mySystemTime and the certificate verifier
    ''' stay Nothing until an InitIPClient variant runs. myMaxConnections is 0 until then, so
    ''' Connect refuses every session before initialization.
    ''' </summary>
    Public Sub New()

        MyBase.New()
        mySessions = New IPSessionList(Me)
        myWatchDog = New IPWatchdogThread(Me, Me)

    End Sub

    Private myDebugType As DEBUG_TYPE
    Private myDebugKey As String

    Private ReadOnly myKeyValues As Dictionary(Of String, String) = New Dictionary(Of String, String)

    Private mySyncRoot As Object = New Object

    Private ReadOnly mySessions As IPSessionList
    Private mySystemTime As IPSystemTime
    Private myMaxConnections As Integer

    ' For the connections thread:
    '-----------------------------
    Protected ThreadStateConnections As THREAD_STATE

    '-----------------------------

    'For the watchdog control:
    '-----------------------------
    Private myThreadStateWatchdog As THREAD_STATE
    Private myWatchdogThread As Thread
    Private ReadOnly myWatchDog As IPWatchdogThread

    Private myAltKey As String
    Private myAltKeyDirection As IPBlowfish.BLOWFISH_ALTKEY_DIRECTION


    Private myObserver As SystemNotificationObserver
    Private myIPCertificateVerifier As IPCertificateVerifier
    Private myIsServer As Boolean = False

    Private myNextSessionID As Integer
    Private myIsStopping As Boolean

#Region " Protocol independent commands for clients "

    'Summary 
    '   Connect is an asynchronous command to initiate a connection to a server returning the connectionID 
    '   Session supervision verifies that the given connection is not already established. 
    '   If so, the connection is used instead of creating a new session. 
    'Input: 
    '   Params: class defining the destination and connection information for establishing a 
    '       connection. Please note that there is a particular class for each protocol 
    '       used to especially relay this information.  
    '   ConnectionID: connectionID of the where the connection must be established. If no connectionID is 
    '       given (-1), the kernel will give an available connectionID. 
    '   Tag1 and 2: to be used later as search pointer
    'Return: 
    '   connectionID 

    Public Function Connect(ByVal params As IPParams, Optional ByVal tag1 As String = "", Optional ByVal tag2 As String = "", Optional ByVal connectionID As Integer = -1) As Integer
        Dim thisSession As IPSession = Nothing
        Dim sessionID As Integer = -1
        Dim restartConnection As Boolean = False

        ' If an exception is thrown after an ID was chosen, that ID is still returned, whether or
        ' not the session was added.
        Try


            SyncLock mySessions.SyncRoot
                ' A new session is refused once the list holds myMaxConnections entries or
                ' StopIPClient has begun. In that case nothing is created and -1 is returned, even
                ' when a connectionID was given. Every entry in the list counts toward the limit,
                ' whatever its connection state.
                If mySessions.Count < myMaxConnections And Not myIsStopping Then
                    ' Called on every Connect that passes the limit check, before the session is
                    ' created or reused, and while the list lock is held.
                    StartWatchdog()
                    ' Find a session ID if need be. 
                    If connectionID = -1 Then
                        sessionID = Me.NextSessionID
                    Else
                        sessionID = connectionID 'Take the given connectionID
                        ' A given ID that is already in the list is not an error: the existing
                        ' IPSession object is reused. Only Port, IPAddress and the tags are copied
                        ' onto it. Any other values in the new params are not applied to a reused
                        ' session.
                        If mySessions.Contains(sessionID) Then 'This connectionID is wrongly defined
                            'but we'll try to reuse that connection.
                            restartConnection = True
                            thisSession = CType(mySessions.Item(sessionID), IPSession)

                            'Close possible sockets left open
                            ' Connect() may never be called twice on the same Session
                            If thisSession.IsConnected = True Then
                                EventLogMessage(connectionID, "Connection already established:" & params.Port & ":" & params.IPAddress)
                                Return sessionID
                            End If
                        End If
                    End If

                    If Not restartConnection Then
                        ' An IPSession has to be created and added to the session list.
                        thisSession = New IPSession(Me, sessionID, params)
                        ' The session joins the list before Connect is called, so it counts toward
                        ' the limit and holds its ID while still connecting.
                        mySessions.Add(thisSession, sessionID)
                    Else
                        ' Now update time stamps to avoid session timeouts
                        thisSession.ResetTimestamps(Me)
                    End If


                    'Connection profil
                    thisSession.Port = params.Port
                    thisSession.IPAddress = params.IPAddress
                    thisSession.Tag1 = tag1
                    thisSession.Tag2 = tag2
                    'Do the job.
                    thisSession.Connect()
                End If
            End SyncLock

        Catch e As Exception
            EventExceptionError(connectionID, "ConnectToHostError:" & e.ToString)
        End Try

        Return sessionID

    End Function

#End Region

    ''' <summary>Initialize IP Client</summary> 
    ''' <remarks>need to be call once for all new LORVITOR connections</remarks> 
    ''' <param name="maxConnections">At initialization define the maximun connectionID 
    ''' for the applicaplication</param> 
    Public Function InitIPClient(Optional ByVal maxConnections As Integer = 10, Optional ByVal lorvitorClass As INOXClass = Nothing) As Boolean
        ' Initializes with no certificate and no alternate key.
        Return InitIPClientEx(maxConnections, lorvitorClass)
    End Function

#Region "Cleanup functions"


    ''' <summary>InitIPClientWithCertificate will initialize the ipclient with given certificate </summary> 
    Public Function InitIPClientWithCertificate(Optional ByVal maxConnections As Integer = 10, Optional ByVal lorvitorClass As INOXClass = Nothing, Optional ByVal certificate As Certificate = Nothing) As Boolean
        If Not IsNothing(certificate) Then
            ' certificate may be Nothing; then nothing is logged and InitIPClientEx receives
            ' Nothing.
            EventLogMessage(-1, "Using certificate " & certificate.GetCommonName())
        End If
        ' Passing no alternate key with direction NONE means the alt-key branch of InitIPClientEx
        ' is never taken.
        Return InitIPClientEx(maxConnections, lorvitorClass, certificate, "", IPBlowfish.BLOWFISH_ALTKEY_DIRECTION.NONE)
    End Function


    Public Function InitIPClientEx(Optional ByVal maxConnections As Integer = 10, Optional ByVal lorvitorClass As INOXClass = Nothing, Optional ByVal certificate As Certificate = Nothing, Optional ByVal altKey As String = "", Optional ByVal altKeyDirection As IPBlowfish.BLOWFISH_ALTKEY_DIRECTION = IPBlowfish.BLOWFISH_ALTKEY_DIRECTION.NONE) As Boolean

        ' The limit is stored before the certificate check, so it applies even when this method
        ' returns False.
        myMaxConnections = maxConnections
        ' The IPSystemTime is created only on the first initialization; on later calls
        ' lorvitorClass is ignored.
        If IsNothing(mySystemTime) Then
            mySystemTime = New IPSystemTime(Me, lorvitorClass)
        End If

        'Unwanted sessions could be waiting to be shut down
        'So shut them down
        CloseAllSessions()

        ' An alternate key direction is applied only when the key is exactly 12 characters and the
        ' direction is not NONE. In every other case the direction is reset to NONE.
        If (altKey.Length = 12 And altKeyDirection <> IPBlowfish.BLOWFISH_ALTKEY_DIRECTION.NONE) Then
            myAltKey = altKey
            myAltKeyDirection = altKeyDirection

            If Not IPBlowfish.SetAltKey(myAltKey) Then
                EventLogMessage(-1, "IP Client setting alt key failed")
            Else
                EventLogMessage(-1, "IP Client setting alt key successful")
            End If
        Else
            myAltKey = ""
            myAltKeyDirection = IPBlowfish.BLOWFISH_ALTKEY_DIRECTION.NONE
        End If

        ' A new verifier replaces the previous one on every call, and its InitCertificate result
        ' decides what this method returns.
        myIPCertificateVerifier = New IPCertificateVerifier(Me)
        If (myIPCertificateVerifier.InitCertificate(certificate)) Then
            EventLogMessage(-1, "IP Client Initialized")
            Return True
        Else
            EventLogMessage(-1, "IP Client initialization failed")
            Return False
        End If

    End Function

    ''' <summary>
    '''Cleanly close all sessions and free ressources
    ''' </summary>
    ''' <remarks>
    '''At the end of this function, you should be sure that IPClient is not using
    '''any system ressources and its state should be like just after that it's been created with
    '''New IPClient.
    ''' </remarks> 
    Public Sub StopIPClient()

        EventLogMessage(-1, "IP Client stopping")

        'Close properly all sessions
        myIsStopping = True
        ' Sessions are closed and the watchdog is stopped first; the system tick counter is
        ' stopped last.
        Close()
        EventLogMessage(-1, "IP Client stopping closed")

        'Then stop all watchdog threads
        If Not IsNothing(mySystemTime) Then
            mySystemTime.StopSystemTickCounter()
        End If

        EventLogMessage(-1, "IP Client stopping StopSystemTickCounter done")

        myIsStopping = False

    End Sub

    Private Sub CloseAllSessions()
        Dim keys As Collection
        Dim session As IPSession
        Dim key As String

        keys = mySessions.GetKeys
        For Each key In keys
            session = CType(mySessions.Item(key), IPSession)
            If session IsNot Nothing Then
                CloseSession(session)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Close all opened connection the find the correct state
    ''' </summary> 
    ''' <remarks>
    '''No connections are actives after the call of this function
    '''IPClient need to be properly re-initialized after this step to continue to avoid a close connection
    ''' </remarks>
    Public Sub Close()
        ' Sessions are closed before the watchdog is stopped.
        Disconnect(-1)
        StopWatchDog()
    End Sub
#End Region

    ''' <summary>
    ''' check if a connectionID is available for a new connection
    ''' </summary>
    Public ReadOnly Property HasFreeConnectionsAvailable() As Boolean
        Get


            ' Reports False if the count cannot be read. Every entry in the list counts, connected
            ' or not.
            HasFreeConnectionsAvailable = False
            Try

                SyncLock mySessions.SyncRoot
                    HasFreeConnectionsAvailable = (mySessions.Count < myMaxConnections)
                End SyncLock

            Catch ex As Exception
                EventExceptionError(-1, "HasFreeConnectionsAvailable:" & ex.ToString)
            End Try

        End Get
    End Property

    'Notifications system
    Public Sub NotificationAddObserver(ByVal notificationCenter As SystemNotificationCenter) Implements ISystemNotification.NotificationCenterAddObserver
        Try
            ' Any earlier observer is removed from the given center first, so this client holds at
            ' most one observer reference.
            If Not IsNothing(myObserver) Then
                notificationCenter.RemoveObserver(myObserver, "")
                myObserver = Nothing
            End If

            myObserver = New SystemNotificationObserver(Me, SYSTEM_NOTIFICATION.NOTIFICATION_DEBUG_OPTIONS_CHANGED, "")
            notificationCenter.AddObserver(myObserver)

        Catch ex As Exception
            EventExceptionError(-1, "AddObserver " & ex.ToString)
        End Try
    End Sub

    Public Sub NotificationRemoveObserver(ByVal notificationCenter As SystemNotificationCenter) Implements ISystemNotification.NotificationCenterRemoveObserver
        Try
            notificationCenter.RemoveObserver(myObserver, "")
        Catch ex As Exception
            EventExceptionError(-1, "RemoveObserver " & ex.ToString)
        End Try
    End Sub

    Public Sub Notification(ByVal notification As SystemNotificationMessage) Implements ISystemNotification.Notification
        Try
            ' Only a DEBUG_OPTIONS_CHANGED notification whose Collection holds this client's debug
            ' key (set with SetDebugKey) changes the debug type. Every other notification, and any
            ' exception, is ignored.
            If notification.Notification = SYSTEM_NOTIFICATION.NOTIFICATION_DEBUG_OPTIONS_CHANGED Then
                If TypeOf notification.Data Is Collection Then
                    If CType(notification.Data, Collection).Contains(myDebugKey) Then
                        SetDebugType(CType(CType(notification.Data, Collection).Item(myDebugKey), DEBUG_TYPE))
                    End If
                End If
            End If
        Catch ex As Exception
        End Try
    End Sub


    Public Function CurrentConnectionIDs() As ArrayList
        Return mySessions.CurrentConnectionIDs()

    End Function

    Public Function CurrentConnection() As Integer
        Return mySessions.CurrentConnections()
    End Function
#Region "Connection dependent commands: normally called directly after a WPE Connect event"

    ''' <summary> 
    ''' Disconnect notifies the destination thread to close the session/connection. 
    ''' After this command, the connectionID is available for reuse. 
    ''' </summary>
    ''' <param name="connectionID">connectionID to close</param> 
    Public Sub Disconnect(Optional ByVal connectionID As Integer = -1)
        Dim contains As Boolean
        Dim thisSession As IPSession

        ' Logged only when the debug type is above DEBUG_DEFAULT.
        If myDebugType > DEBUG_TYPE.DEBUG_DEFAULT Then
            EventLogMessage(connectionID, "Disconnect ")
        End If

        ' A negative ID closes every session in the list. This is what Close does too, but without
        ' stopping the watchdog.
        If connectionID >= 0 Then
            Try
                SyncLock mySessions.SyncRoot
                    contains = mySessions.Contains(connectionID)
                End SyncLock
                If contains Then
                    ' The session is fetched under the lock but closed after the lock is released,
                    ' so IPSession.Close runs without holding the list lock.
                    SyncLock mySessions.SyncRoot
                        thisSession = CType(mySessions.Item(connectionID), IPSession)
                    End SyncLock
                    CloseSession(thisSession)
                End If
            Catch ex As Exception
                EventLogMessage(connectionID, "Exception Disconnect:" & ex.ToString)
            End Try
        Else
            CloseAllSessions()
        End If
    End Sub

    ''' <summary>
    ''' GetConnectionID finds a connectionID based on a pair of search pointers.
    ''' </summary>
    ''' <param name="tag1">first pointer</param>
    ''' <param name="tag2">second pointer</param> 
    Public Function GetConnectionID(ByVal tag1 As String, ByVal tag2 As String) As Integer
        Return mySessions.GetConnectionID(tag1, tag2)
    End Function

    ''' <summary>
    ''' Function to get a specific property of a Session
    ''' </summary> 
    '''<param name="key">connection ID to search for</param> 
    '''<param name="prop">property to get</param> 
    '''<param name="valueKey">name of the value to read, for KEY_VALUE</param> 
    '''<param name="def">default value to return if the property doesn't exist</param> 
    Private Function SessionProperty(ByVal key As String, ByVal prop As SESSION_PROPERTIES, ByVal def As Object, Optional ByVal valueKey As Object = Nothing) As Object
        Dim thisSession As IPSession
        Dim value As Object

        'Get the ipsession corresponding to the connection ID
        'First set the default value to return if anything goes wrong 
        value = def
        SyncLock mySessions.SyncRoot
            Try

                'This session doesn't exist if it's not in the list
                If mySessions.Contains(key) Then


                    thisSession = CType(mySessions.Item(key), IPSession)
                    If thisSession IsNot Nothing Then
                        Select Case (prop)
                            Case SESSION_PROPERTIES.AUTHENTICATION_ERROR_CODE
                                value = thisSession.AuthenticationErrorCode()

                            Case SESSION_PROPERTIES.SECURITY_LEVEL
                                value = thisSession.SecurityLevel

                            Case SESSION_PROPERTIES.CONNECTION_TYPE
                                value = thisSession.ConnectionType

                            Case SESSION_PROPERTIES.CUSTOM_OBJECT
                                value = thisSession.CustomObject

                            Case SESSION_PROPERTIES.IP_ADDRESS
                                value = thisSession.IPAddress

                            Case SESSION_PROPERTIES.PROTOCOL_TYPE
                                value = thisSession.ProtocolType

                            Case SESSION_PROPERTIES.SEND_MESSAGE_BUFFER_COUNT
                                value = thisSession.SendMessageBufferCount

                            ' For KEY_VALUE, valueKey carries the key name to look up.
                            Case SESSION_PROPERTIES.KEY_VALUE
                                If thisSession.KeyValues.ContainsKey(CType(valueKey, String)) Then
                                    value = thisSession.KeyValues.Item(CType(valueKey, String))
                                End If

                            Case SESSION_PROPERTIES.CLIENT_ADDRESS
                                value = thisSession.ClientAddress()

                            Case SESSION_PROPERTIES.AUTHENTICATION_STATE
                                value = thisSession.AuthenticationState()

                        End Select
                    Else
                        ' Logged, not thrown; the caller still receives def.
                        EventLogMessage(-1, "Session " & key & " property " & CType(prop, Byte) & " is nothing")
                    End If
                End If

            Catch e As Exception
                EventLogMessage(-1, "Exception Session " & key & " property " & CType(prop, Byte) & " " & e.ToString)
            End Try
        End SyncLock

        Return value

    End Function

    ''' <summary>
    ''' returns the current state or AUTHENTICATION_FAILED if 
    ''' connection is not available. 
    ''' </summary>
    ''' <param name="connectionID">estamblished connection connectionID</param> 
    Public Function GetAuthenticationState(ByVal connectionID As Integer) As AUTHENTICATION_STATE
        Dim authenticationstate As AUTHENTICATION_STATE

        'Default error value
        authenticationstate = AUTHENTICATION_STATE.AUTHENTICATION_FAILED

        ' A negative ID, including -1, returns the default without touching the list. The other
        ' Get methods below follow the same pattern.
        If connectionID >= 0 Then
            authenticationstate = CType(SessionProperty(connectionID, SESSION_PROPERTIES.AUTHENTICATION_STATE, AUTHENTICATION_STATE.AUTHENTICATION_FAILED), AUTHENTICATION_STATE)
        End If

        Return authenticationstate

    End Function

    ''' <summary>
    ''' returns the current state or LOGIN_RESPONSE_CODE.OTHER ERROR
    ''' if connection is not available. 
    ''' </summary>
    ''' <param name="connectionID">estamblished connection connectionID</param> 
    Public Function GetAuthenticationErrorCode(ByVal connectionID As Integer) As LOGIN_RESPONSE_CODE
        Dim authenticationerrorcode As LOGIN_RESPONSE_CODE

        'Default error value
        authenticationerrorcode = LOGIN_RESPONSE_CODE.OTHER_ERROR

        If connectionID >= 0 Then
            authenticationerrorcode = CType(SessionProperty(connectionID, SESSION_PROPERTIES.AUTHENTICATION_ERROR_CODE, LOGIN_RESPONSE_CODE.OTHER_ERROR), LOGIN_RESPONSE_CODE)
        End If

        Return authenticationerrorcode

    End Function

    ''' <summary>
    ''' GetSecurityLevel returns the security level of the connection 
    ''' during the login/logon sequence.  
    ''' </summary>
    ''' <param name="connectionID">estamblished connection connectionID</param> 
    Public Function GetSecurityLevel(ByVal connectionID As Integer) As SECURITY_LEVEL
        Dim securitylevel As SECURITY_LEVEL

        'Default error value
        securitylevel = SECURITY_LEVEL.UNDEFINED

        If connectionID >= 0 Then
            securitylevel = CType(SessionProperty(connectionID, SESSION_PROPERTIES.SECURITY_LEVEL, SECURITY_LEVEL.UNDEFINED), SECURITY_LEVEL)
        End If

        Return securitylevel

    End Function

    ''' <summary>
    ''' GetConnectionType returns the type of the connection, 
    ''' such as OPEN_GENERAL, OPEN_SUBSCRIBE.  
    ''' </summary>
    ''' <param name="connectionID">estamblished connection connectionID</param> 
    Public Function GetConnectionType(ByVal connectionID As Integer) As CONNECTION_TYPE
        Dim connectiontype As CONNECTION_TYPE

        connectiontype = CONNECTION_TYPE.UNKWOWN

        If connectionID >= 0 Then
            connectiontype = CType(SessionProperty(connectionID, SESSION_PROPERTIES.CONNECTION_TYPE, CONNECTION_TYPE.UNKWOWN), CONNECTION_TYPE)
        End If

        Return connectiontype

    End Function

    ''' <summary>
    ''' GetCustomObject returns a pointer to the custom object as set with the SetCustomObject command. 
    ''' </summary>
    ''' <param name="connectionID">estamblished connection connectionID</param> 
    Public Function GetCustomObject(ByVal connectionID As Integer) As Object
        Dim customobject As Object

        'Default error value
        customobject = Nothing

        If connectionID >= 0 Then
            customobject = SessionProperty(connectionID, SESSION_PROPERTIES.CUSTOM_OBJECT, Nothing)
        End If

        Return customobject

    End Function

    ''' <summary>
    ''' GetIPAddress returns a string containing the IPAddress from the other end 
    ''' point bound to the connection id. If no active connection exists an empty string is returned. 
    ''' </summary>
    ''' <param name="connectionID">estamblished connection connectionID</param> 
    <ComVisible(False)> _
    Public ReadOnly Property GetIPAddress(ByVal connectionID As Integer) As String
        Get
            Dim ipaddress As String
            ipaddress = ""

            If connectionID >= 0 Then
                ipaddress = CType(SessionProperty(connectionID, SESSION_PROPERTIES.IP_ADDRESS, ""), String)
            End If

            Return ipaddress

        End Get
    End Property

    ''' <summary>
    ''' GetProtocolType returns the protocol type of the connection, such as V1, V2, CUSTOM. 
    ''' </summary>
    ''' <param name="connectionID">estamblished connection connectionID</param> 
    Public Function GetProtocolType(ByVal connectionID As Integer) As PROTOCOL_TYPE
        Dim protocoltype As PROTOCOL_TYPE

        protocoltype = PROTOCOL_TYPE.V1

        If connectionID >= 0 Then
            protocoltype = CType(SessionProperty(connectionID, SESSION_PROPERTIES.PROTOCOL_TYPE, PROTOCOL_TYPE.V1), PROTOCOL_TYPE)
        End If

        Return protocoltype

    End Function

    ''' <summary>
    ''' GetSendMessageBufferCount returns number of non-sent messages to this connection.  
    ''' </summary>
    ''' <param name="connectionID">estamblished connection connectionID</param> 
    Public ReadOnly Property GetSendMessageBufferCount(ByVal connectionID As Integer) As Integer
        Get
            Dim messagebuffercount As Integer
            messagebuffercount = 0

            If connectionID >= 0 Then
                messagebuffercount = CType(SessionProperty(connectionID, SESSION_PROPERTIES.SEND_MESSAGE_BUFFER_COUNT, 0), Integer)
            End If
            Return messagebuffercount

        End Get
    End Property

    ''' <summary>
    ''' GetValue returns the value of the key sent as parameter
    ''' </summary>
    ''' <param name="key">the key to read</param> 
    ''' <param name="connectionID">estamblished connection connectionID</param> 
    ''' <returns>the value associated to the key if key correct, or "" otherwise</returns>
    Public Function GetValue(ByVal key As String, Optional ByVal connectionID As Integer = -1) As String
        Dim value As String = ""

        ' -1 reads the client-wide dictionary. Any other ID, including other negative values,
        ' reads that session's values and returns "" when the key is absent.
        If connectionID = -1 Then
            SyncLock myKeyValues
                Try
                    If myKeyValues.ContainsKey(key) Then
                        value = myKeyValues.Item(key)
                    End If
                Catch ex As Exception
                    EventLogMessage(connectionID, "Exception GetValue1:" & ex.ToString)
                End Try
            End SyncLock
        Else
            value = CType(SessionProperty(connectionID, SESSION_PROPERTIES.KEY_VALUE, "", key), String)
        End If

        Return value
    End Function

    ''' <summary>
    ''' GetClientAddress returns the name or address of the client. 
    ''' </summary>
    ''' <param name="connectionID">estamblished connection connectionID</param> 
    Public ReadOnly Property GetClientAddress(ByVal connectionID As Integer) As String
        Get
            Dim clientaddress As String
            clientaddress = ""

            If connectionID >= 0 Then
                clientaddress = CType(SessionProperty(connectionID, SESSION_PROPERTIES.CLIENT_ADDRESS, ""), String)
            End If
            Return clientaddress

        End Get
    End Property

    ''' <summary>
    ''' IsConnected verifies if the connection is active. 
    ''' </summary>
    ''' <param name="connectionID">connectionID to verify</param> 
    Public ReadOnly Property IsConnected(Optional ByVal connectionID As Integer = -1) As Boolean
        Get
            Dim connected As Boolean
            Dim thisSession As IPSession
            Dim index As Integer

            'Default error value
            connected = False

            'Get the ipsession corresponding to the connection ID
            SyncLock mySessions.SyncRoot
                Try
                    ' -1 means any session: the result is True as soon as one session reports
                    ' connected.
                    If connectionID = -1 Then
                        ' The loop runs from 1 to Count, so ItemList is indexed from 1 here.
                        For index = 1 To mySessions.Count
                            thisSession = CType(mySessions.ItemList(index), IPSession)
                            If thisSession IsNot Nothing Then
                                If thisSession.IsConnected Then
                                    'This session is connected so we can stop the loop and value 
                                    connected = True
                                    Exit For
                                End If
                            End If
                        Next

                    Else
                        If mySessions.Contains(connectionID) Then
                            thisSession = CType(mySessions.Item(connectionID), IPSession)
                            If thisSession IsNot Nothing Then
                                connected = thisSession.IsConnected
                            End If
                        End If
                    End If

                Catch e As Exception
                    EventLogMessage(connectionID, "Exception IsConnected:" & e.ToString)
                End Try
            End SyncLock

            Return connected

        End Get
    End Property

    ''' <summary>
    ''' IsDisconnected verifies if the connectionID is available. 
    ''' </summary>
    ''' <param name="connectionID">connectionID to verify</param> 
    Public Function IsDisconnected(Optional ByVal connectionID As Integer = -1) As Boolean

        'mySyncRoot is locked by called functions
        Return mySessions.IsDisconnected(connectionID)

    End Function

    ''' <summary>
    ''' IsConnecting verifies if the connectionID is open to establish a connection. 
    ''' </summary>
    ''' <param name="connectionID">connectionID to verify</param> 
    Public Function IsConnecting(Optional ByVal connectionID As Integer = -1) As Boolean

        'mySyncRoot is locked by called functions
        Return mySessions.IsConnecting(connectionID)

    End Function

    ''' <summary>
    ''' IsConnectingTag verifies if the pair of array (tag1, tag2) available to establish a connection. 
    ''' </summary>
    ''' <param name="tag1">first pointer to verify</param> 
    ''' <param name="tag2">second pointer to verify</param> 
    Public Function IsConnectingTag(ByVal tag1 As String, ByVal tag2 As String) As Boolean

        'mySyncRoot is locked by called functions
        Return mySessions.IsConnectingTag(tag1, tag2)

    End Function

    ''' <summary>
    ''' IsClosing verifies if the connection is closing session. 
    ''' </summary>
    ''' <param name="connectionID">connectionID to verify</param> 
    Public Function IsClosing(Optional ByVal connectionID As Integer = -1) As Boolean

        'mySyncRoot is locked by called functions
        Return mySessions.IsClosing(connectionID)

    End Function

    ''' <summary>
    ''' IsClosingTag verifies if the pair of array (tag1, tag2) is closing session. 
    ''' </summary>
    ''' <param name="tag1">first pointer to verify</param> 
    ''' <param name="tag2">second pointer to verify</param> 
    Public Function IsClosingTag(ByVal tag1 As String, ByVal tag2 As String) As Boolean

        'mySyncRoot is locked by called functions
        Return mySessions.IsClosingTag(tag1, tag2)

    End Function

    ''' <summary>
    ''' GetTicksSinceLastConnect returns number of milliseconds since the last Connect. 
    ''' </summary>
    ''' <param name="connectionID">estamblished connection connectionID</param> 
    Public Property LastConnectTicks(ByVal connectionID As Integer) As Integer
        Get

            'mySyncRoot is locked by called functions
            Return mySessions.LastConnectTicks(connectionID)
        End Get
        Set(ByVal value As Integer)

            'mySyncRoot is locked by called functions
            mySessions.LastConnectTicks(connectionID) = value
        End Set
    End Property

    ''' <summary>
    ''' Property LastResponseTicks returns number of milliseconds since the latest InboundMessage.
    ''' </summary>
    ''' <param name="connectionID">estamblished connection connectionID</param> 
    Public Property LastResponseTicks(ByVal connectionID As Integer) As Integer
        Get
            'mySyncRoot is locked by called functions
            Return mySessions.LastResponseTicks(connectionID)
        End Get
        Set(ByVal value As Integer)

            'mySyncRoot is locked by called functions
            mySessions.LastResponseTicks(connectionID) = value
        End Set
    End Property

    ''' <summary>
    ''' - Send binary protocol message to the given customID. If connectionID is Nothing,
    ''' message is sent to all Protocol types of connections. 
    ''' - PROTOCOL_TYPE is used to control which type of out-going messages to send, if 
    ''' the connection allows more than one protocol during the lifetime of a connection. 
    ''' Special case is CUSTOM_TYPE(6) which means that the command is used to send an unspecified message. 
    ''' </summary>
    ''' <param name="connectionID">destination connection connectionID.</param>
    ''' <param name="stringToSend">protocol message to send.</param>
    ''' <param name="setProtocolType">protocol type of the string to send. Valid values V1, V2 and CUSTOM. 
    ''' If UNDEFINED value is used, send string to all connected protocol type V1 and V2.</param>
    ''' <param name="messageDelayMS">Optional parameter that indicates a delay in millseconds before actually sending the message
    ''' to allow IPClient to poll for new messages (send and/or receive in between). The default is no delay. A value of 50 milliseconds got 
    ''' satsfying results. When sending messages with IPClient it is recommended to send a series of messages with a delay so that 
    ''' client application can be responsive to control other connections and respond to messages. </param> 
    ''' <param name="waitUntilBufferEmpty">Optional parameter that in case of a very large message brings client
    ''' application to wait until buffer empty.</param> 
    ''' <returns>the send status of the session, or -1 if the connection does not exist or the send failed
    ''' </returns>
    Public Function Send(ByVal connectionID As Integer, ByVal stringToSend As String, Optional ByVal setProtocolType As PROTOCOL_TYPE = PROTOCOL_TYPE.UNDEFINED, Optional ByVal messageDelayMS As Integer = 0, Optional ByVal waitUntilBufferEmpty As Boolean = False) As Integer
        Dim thisSession As IPSession

        Try
            ' Returns the session's send status. Returns -1 when the ID is not in the list, when
            ' the entry is Nothing, or when an exception is thrown; the exception is also reported
            ' through IPExceptionError.
            If mySessions.Contains(CStr(connectionID)) Then
                thisSession = CType(mySessions.Item(connectionID), IPSession)
                If thisSession IsNot Nothing Then
                    Return thisSession.Send(stringToSend, setProtocolType, messageDelayMS, waitUntilBufferEmpty)
                End If
            End If
        Catch ex As Exception
            EventExceptionError(connectionID, "Exception Send:" & ex.ToString)
        End Try

        Return -1

    End Function

    ''' <summary>
    ''' - Send binary protocol message to the given customID. If connectionID is Nothing,
    ''' message is sent to all Protocol types of connections. 
    ''' - PROTOCOL_TYPE is used to control which type of out-going messages to send, if 
    ''' the connection allows more than one protocol during the lifetime of a connection. 
    ''' Special case is CUSTOM_TYPE(6) which means that the command is used to send an unspecified message. 
    ''' </summary>
    ''' <param name="connectionID">destination connection connectionID.</param>
    ''' <param name="bytesToSend">A byte array containing the binary message to send</param>
    ''' <param name="setProtocolType">Protocol type of the binary message. Valid values V1, V2 and CUSTOM. 
    ''' If UNDEFINED value is used, send string to all connected protocol type V1 and V2.</param>
    ''' <param name="messageDelayMS">Optional parameter that indicates a delay in millseconds before actually sending the message
    ''' to allow IPClient to poll for new messages (send and/or receive in between). The default is no delay. A value of 50 milliseconds got 
    ''' satsfying results. When sending messages with IPClient it is recommended to send a series of messages with a delay so that 
    ''' client application can be responsive to control other connections and respond to messages. </param> 
    ''' <param name="waitUntilBufferEmpty">Optional parameter that in case of a very large message (like LOADCONFIG) brings client
    ''' application to wait until buffer empty or message sent.</param> 
    Public Sub SendBytes(ByVal connectionID As Integer, ByVal bytesToSend() As Byte, Optional ByVal setProtocolType As PROTOCOL_TYPE = PROTOCOL_TYPE.UNDEFINED, Optional ByVal messageDelayMS As Integer = 0, Optional ByVal waitUntilBufferEmpty As Boolean = False)
        Dim thisSession As IPSession

        Try
            ' A missing session is ignored without any event; only exceptions are reported,
            ' through IPExceptionError.
            If mySessions.Contains(CStr(connectionID)) Then
                thisSession = CType(mySessions.Item(connectionID), IPSession)
                If thisSession IsNot Nothing Then
                    thisSession.SendBytes(bytesToSend, setProtocolType, messageDelayMS, waitUntilBufferEmpty)
                End If
            End If

        Catch ex As Exception
            EventExceptionError(connectionID, "Exception SendBytes:" & ex.ToString)
        End Try

    End Sub

    '================================================================================================================================================================
    '       - special case of SEND passing an IPMessage object that will be extended through time




    ''' <summary>
    ''' - Send binary protocol message to the given customID. if 
    ''' the connection allows more than one protocol during the lifetime of a connection. 
    ''' Protocol type is detected from messageToSend
    ''' </summary>
    ''' <param name="messageToSend">Message containing the protocol type and the data to send.</param>
    ''' <param name="waitUntilBufferEmpty">Optional parameter that in case of a very large message (like LOADCONFIG) brings client
    ''' application to wait until buffer empty or message sent.</param> 
    ''' <returns>a IPPROTOCOL_STATUS_CODE value:
    ''' SESSION_MISSING - the message has no session
    ''' SESSION_ACCEPTED - success to queue up the send
    ''' SESSION_INVALID - the session is not in the session list or the send failed
    ''' </returns>
    Public Function SendMessage(ByVal messageToSend As IPMessage, Optional ByVal waitUntilBufferEmpty As Boolean = False) As IIPProtocol.IPPROTOCOL_STATUS_CODE

        ' messageToSend must not be Nothing. This check is outside the Try, so a Nothing message
        ' throws to the caller.
        If IsNothing(messageToSend.Session) Then
            Return IIPProtocol.IPPROTOCOL_STATUS_CODE.SESSION_MISSING
        End If

        Dim ret As IIPProtocol.IPPROTOCOL_STATUS_CODE
        ret = IIPProtocol.IPPROTOCOL_STATUS_CODE.SESSION_INVALID
        Try
            ' The session must still be in the list under its ID, but the send goes to
            ' messageToSend.Session itself. SESSION_ACCEPTED only means that call returned without
            ' an exception.
            If mySessions.Contains(CStr(messageToSend.Session.ID)) Then
                messageToSend.Session.SendMessage(messageToSend, waitUntilBufferEmpty)
                ret = IIPProtocol.IPPROTOCOL_STATUS_CODE.SESSION_ACCEPTED
            End If
        Catch ex As Exception
            EventExceptionError(-1, "Exception SendMessage:" & ex.ToString)
        End Try
        Return ret
    End Function

    ''' <summary>
    ''' Set a pointer to the Custom Object. 
    ''' </summary>
    ''' <param name="connectionID">estamblished connection connectionID</param> 
    ''' <param name="obj">custom object pointer</param> 
    Public Sub SetCustomObject(ByVal connectionID As Integer, ByVal obj As Object)
        mySessions.SetCustomObject(connectionID, obj)
    End Sub

    ''' <summary>
    ''' The function will set the debug key used to read the debug options of this module
    ''' </summary>
    ''' <param name="debugKey">The key to set</param>
    Public Sub SetDebugKey(ByVal debugKey As String)
        myDebugKey = debugKey
    End Sub

    Public Sub SetDebugType(ByVal debugType As DEBUG_TYPE)
        'Store dubug type to pass to session when it gets created.
        myDebugType = debugType
    End Sub

    ''' <summary>
    ''' SetAuthenticationState sets the current state of the authentication
    ''' process and the error code if something went wrong.  
    ''' </summary>
    ''' <param name="connectionID">estamblished connection connectionID</param>
    ''' <param name="authenticationState">The state that the authentication is.</param> 
    ''' <param name="authenticationErrorCode">need to be 0 for SUCCESS else use LOGIN_RESPONSE_CODE.</param> 
    Public Sub SetAuthenticationState(ByVal connectionID As Integer, ByVal authenticationState As AUTHENTICATION_STATE, ByVal authenticationErrorCode As LOGIN_RESPONSE_CODE)
        mySessions.SetAuthenticationState(connectionID, authenticationState, authenticationErrorCode)
    End Sub

    ''' <summary>
    ''' SetProtocolType sets the protocol type of the connection, such as V1, V2, CUSTOM. 
    ''' </summary>
    ''' <param name="connectionID">estamblished connection connectionID</param> 
    ''' <param name="protocolType">Protocol type to set.</param> 
    Public Sub SetProtocolType(ByVal connectionID As Integer, ByVal protocolType As PROTOCOL_TYPE)
        mySessions.SetProtocolType(connectionID, protocolType)
    End Sub

    ''' <summary>
    ''' SetSecurityLevel sets the security level of the connection during the 
    ''' login/logon sequence.  
    ''' </summary>
    ''' <param name="connectionID">estamblished connection connectionID</param> 
    ''' <param name="securityLevel">Security level to set.</param> 
    Public Sub SetSecurityLevel(ByVal connectionID As Integer, ByVal securityLevel As SECURITY_LEVEL)
        mySessions.SetSecurityLevel(connectionID, securityLevel)
    End Sub

    ''' <summary>
    ''' EnableRandomData sets the connection to support randomized communication packets. 
    ''' When enabled, LORVITORKernel will add randomized data to all communications
    ''' </summary>
    ''' <param name="connectionID">estamblished connection connectionID</param> 
    ''' <param name="supportsRandomData">Enable randomized data: set to 1. Disable: set to 0.</param> 
    Public Sub EnableRandomData(ByVal connectionID As Integer, ByVal supportsRandomData As Integer)
        mySessions.EnableRandomData(connectionID, supportsRandomData)
    End Sub

    ''' <summary> 
    ''' SetValue stores a Key/Value pair. 
    ''' </summary>
    ''' <param name="key">Key to store (string).</param> 
    ''' <param name="value">string to store.</param> 
    Public Sub SetValue(ByVal key As String, ByVal value As String, Optional ByVal connectionID As Integer = -1)
        ' -1 writes the client-wide dictionary, overwriting an existing key. Any other ID is
        ' passed to the session list.
        If connectionID = -1 Then
            SyncLock myKeyValues
                If myKeyValues.ContainsKey(key) Then
                    myKeyValues.Item(key) = value
                Else
                    myKeyValues.Add(key, value)
                End If
            End SyncLock
        Else
            mySessions.SetValue(key, value, connectionID)
        End If

    End Sub

#End Region

    ''' <summary>
    ''' Starts the watchdog thread unless it is already running.
    ''' </summary>
    Private Sub StartWatchdog()
        myWatchdogThread = myWatchDog.Start(myWatchdogThread)
    End Sub

    ''' <summary>
    '''Stop watchdog process and therefore stop monitoring connectionthreads. 
    ''' </summary> 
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
                If myWatchDog.ThreadState >= THREAD_STATE.THREAD_STARTED Then

                    ' After RequestStop, the loop below polls the watchdog state every 100 ms
                    ' until it reaches THREAD_ENDED or a later value.
                    myWatchDog.RequestStop()

                    Dim waitStart As Date
                    waitStart = Now
                    EventLogMessage(-1, "Waiting for Watchdog stopped")

                    ' Relies on THREAD_STATE being ordered so that every running state is below
                    ' THREAD_ENDED. Reordering that enum changes when this loop ends.
                    While (myWatchDog.ThreadState < THREAD_STATE.THREAD_ENDED)
                        Thread.Sleep(100)
                        ' One log event is raised per 100 ms poll, so a full timeout produces
                        ' roughly 50 to 60 of these messages.
                        EventLogMessage(-1, "Waiting for Watchdog stop: " & Math.Abs(DateDiff(DateInterval.Second, waitStart, Now)))
                        ' DateDiff counts whole-second boundaries crossed, so the wait gives up
                        ' once more than 5 have passed, which is about 5 to 6 seconds. A timeout
                        ' is only reported through IPExceptionError. The method then returns
                        ' normally, and the thread may still be running.
                        If Math.Abs(DateDiff(DateInterval.Second, waitStart, Now)) > 5 Then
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
            ' Logged on every path, including when an exception was caught.
            EventLogMessage(-1, "End StopWatchDog")
        End Try

    End Sub

    ''' <summary>
    ''' returns a reference to the Systemtime object which reflects the system time in milliseconds
    ''' </summary> 
    Public ReadOnly Property SystemTime() As IPSystemTime
        Get
            ' Nothing until one of the InitIPClient variants has run.
            Return mySystemTime
        End Get
    End Property

    Public Property Tag1(ByVal connectionID As Integer) As String
        Get
            Return mySessions.Tag1(connectionID)
        End Get
        Set(ByVal value As String)
            mySessions.Tag1(connectionID) = value
        End Set
    End Property

    Public Property Tag2(ByVal connectionID As Integer) As String
        Get
            Return mySessions.Tag2(connectionID)
        End Get
        Set(ByVal value As String)
            mySessions.Tag2(connectionID) = value
        End Set
    End Property

    ''' <summary>
    ''' A Nothing session is ignored.
    ''' </summary>
    Private Shared Sub CloseSession(ByVal session As IPSession)
        If Not IsNothing(session) Then
            session.Close()
        End If

    End Sub

#Region "IPThreadDelegate: IPThreadDelegate"


    Protected Sub EventExceptionError(ByVal threadID As THREAD_ID, ByVal err As String) Implements IPThreadDelegate.EventExceptionError
        RaiseEvent IPExceptionError(0, err)
    End Sub

    <ComVisible(False)> _
    Public ReadOnly Property ThreadState(ByVal threadID As THREAD_ID) As THREAD_STATE
        Get
            ' Unknown thread IDs report THREAD_ENDED.
            Select Case threadID
                Case THREAD_ID.THREAD_ID_WATCHDOG
                    Return myThreadStateWatchdog
                Case THREAD_ID.THREAD_ID_CONNECTIONS
                    Return ThreadStateConnections
                Case Else
                    Return THREAD_STATE.THREAD_ENDED
            End Select
        End Get
    End Property

    Private Sub ThreadStateChanged(ByVal threadID As THREAD_ID, ByVal newState As THREAD_STATE) Implements IPThreadDelegate.ThreadStateChanged
        ' State changes for unknown thread IDs are ignored.
        Select Case threadID
            Case THREAD_ID.THREAD_ID_WATCHDOG
                myThreadStateWatchdog = newState

            Case THREAD_ID.THREAD_ID_CONNECTIONS
                ThreadStateConnections = newState

        End Select

    End Sub

#End Region

#Region "IPConnectionDelegate: IPClient interface for the IPConnectionThread and IPConnection"

    'Event delegate implementation of the Network Functionality for drivers

    Private ReadOnly Property AltKeyDirection() As IPBlowfish.BLOWFISH_ALTKEY_DIRECTION Implements IPConnectionDelegate.AltKeyDirection
        Get
            Return myAltKeyDirection
        End Get
    End Property

    <ComVisible(False)> _
    Public ReadOnly Property DebugType() As DEBUG_TYPE Implements IPConnectionDelegate.DebugType
        Get
            Return myDebugType
        End Get
    End Property

    <ComVisible(False)> _
    Public ReadOnly Property IPSessions() As IPCollection Implements IPConnectionDelegate.IPSessions
        Get
            Return mySessions
        End Get
    End Property

    <ComVisible(False)> _
    Public ReadOnly Property IPSystemTime() As IPSystemTime Implements IPConnectionDelegate.IPSystemTime
        Get
            Return mySystemTime
        End Get
    End Property

    <ComVisible(False)> _
    Public ReadOnly Property CertificateVerifier() As IPCertificateVerifier Implements IPConnectionDelegate.CertificateVerifier
        Get
            Return myIPCertificateVerifier
        End Get
    End Property

    <ComVisible(False)> _
    Public ReadOnly Property IsServer() As Boolean Implements IPConnectionDelegate.IsServer
        Get
            Return myIsServer
        End Get
    End Property

    <ComVisible(False)> _
    Public ReadOnly Property IsStopping() As Boolean Implements IPConnectionDelegate.IsStopping
        Get
            Return myIsStopping
        End Get
    End Property

    <ComVisible(False)> _
    Public ReadOnly Property MaxConnections() As Integer
        Get
            Return myMaxConnections
        End Get
    End Property

    ''' <summary>
    ''' Hands out session IDs in the range 1 to 200, continuing after the last ID given out rather
    ''' than starting from the lowest free one. For example, if the last ID was 200, the next
    ''' candidate is 1. If 1, 2 and 3 are in the list, 4 is returned. If 200 further candidates are
    ''' all taken, it logs the failure and returns 0. This range is separate from myMaxConnections,
    ''' which limits how many sessions exist, not which IDs they get.
    ''' </summary>
    Public Function NextSessionID() As Integer Implements IPConnectionDelegate.NextSessionID
        Dim sessionIDOverflows As Integer
        SyncLock mySessions.SyncRoot
            ' Runs under the session list lock so that two callers cannot get the same ID between
            ' the increment and the Contains check.
            myNextSessionID = myNextSessionID + 1
            If myNextSessionID > MAX_SESSION_ID Then
                myNextSessionID = 1
            End If
            While mySessions.Contains(CStr(myNextSessionID))
                myNextSessionID = myNextSessionID + 1
                If myNextSessionID > MAX_SESSION_ID Then
                    myNextSessionID = 1
                End If
                sessionIDOverflows = sessionIDOverflows + 1
                If sessionIDOverflows > MAX_SESSION_ID Then
                    EventLogMessage(0, "GetNextSessionID: no more sessionID available! abort")
                    Return 0
                End If
            End While
        End SyncLock
        Return myNextSessionID
    End Function

    Private Sub DisconnectSession(ByVal session As IPSession) Implements IPConnectionDelegate.DisconnectSession
        CloseSession(session)
    End Sub

    ''' <summary>
    ''' Method RemoveSession removes the session from the session list.
    ''' </summary> 
    Private Sub RemoveSession(ByVal session As IPSession) Implements IPConnectionDelegate.RemoveSession
        ' Removing a session that is no longer in the list does nothing.
        SyncLock mySessions.SyncRoot
            If mySessions.Contains(CStr(session.ID)) Then
                mySessions.Remove(CStr(session.ID))
            End If
        End SyncLock
    End Sub

    Protected Sub EventExceptionError(ByVal thisConnectionID As Integer, ByVal err As String) Implements IPConnectionDelegate.EventExceptionError
        RaiseEvent IPExceptionError(thisConnectionID, err)
    End Sub


    Protected Sub EventLogMessage(ByVal connectionID As Integer, ByVal message As String) Implements IPConnectionDelegate.EventLogMessage
        RaiseEvent IPLogMessage(connectionID, message)
    End Sub


    Private Sub EventBytesReceived(ByVal connectionID As Integer, ByVal bytesReceived As Integer) Implements IPConnectionDelegate.EventBytesReceived
        RaiseEvent IPBytesReceived(connectionID, bytesReceived)
    End Sub

    'Event delegate implementation of the Network Functionality for drivers
    Private Sub EventConnectionEstablished(ByVal session As IPSession) Implements IPConnectionDelegate.EventConnectionEstablished

        ' IPConnectionEstablished is raised before IPConnectionEstablishedSession for the same
        ' session.
        RaiseEvent IPConnectionEstablished(session.ID, session.IPAddress)
        RaiseEvent IPConnectionEstablishedSession(session)


    End Sub

    Private Sub EventConnectionClosed(ByVal connectionID As Integer) Implements IPConnectionDelegate.EventConnectionClosed
        RaiseEvent IPConnectionClosed(connectionID)
    End Sub

    Private Sub EventConnectionFailed(ByVal connectionID As Integer, ByVal err As String) Implements IPConnectionDelegate.EventConnectionFailed
        RaiseEvent IPConnectionFailed(connectionID, err)
    End Sub


    Private Sub EventConnectionStateChanged(ByVal connectionID As Integer, ByVal connectionState As CONNECTION_STATE) Implements IPConnectionDelegate.EventConnectionStateChanged
        RaiseEvent IPConnectionStateChanged(connectionID, connectionState)
    End Sub


    Private Sub EventConnectionTimeout(ByVal connectionID As Integer) Implements IPConnectionDelegate.EventConnectionTimeout
        RaiseEvent IPConnectionTimeout(connectionID)
    End Sub


    Private Sub EventCommunicationError(ByVal connectionID As Integer, ByVal communicationError As COMMUNICATION_ERROR) Implements IPConnectionDelegate.EventCommunicationError
        RaiseEvent IPCommunicationError(connectionID, communicationError)
    End Sub


    ''' <summary>
    ''' Always returns True, so handlers can delay acceptance but never refuse it. The 250 ms sleep
    ''' blocks the thread that called this method. An exception from a handler is discarded, and
    ''' wait keeps whatever value it had at that point.
    ''' </summary>
    Public Function ShouldAcceptConnectionWithIPAddress(ByVal connectionID As Integer, ByVal ipAddress As String) As Boolean Implements IPConnectionDelegate.ShouldAcceptConnectionWithIPAddress
        Dim wait As Boolean
        'By default server should accpet connections even in password observer mode
        'This flag can be set though to delay connection so that another client might get a chance
        wait = False
        Try
            RaiseEvent IPShouldWaitConnectionRefused(connectionID, ipAddress, wait)
        Catch e As Exception
        End Try
        If wait Then
            Thread.Sleep(250)
        End If
        Return True
    End Function


    'Event delegate implementation of the Network Functionality for drivers
    Private Sub EventPacketReceived(ByVal state As Object) Implements IPConnectionDelegate.EventPacketReceived

        Dim receivedMessage As IPMessage
        ' state must be an IPMessage. The cast is outside the Try, so any other object throws to
        ' the caller.
        receivedMessage = CType(state, IPMessage)

        Try
            ' CUSTOM messages are raised whole through IPMessageReceived. Other protocols raise
            ' only the connection ID and the data, as bytes or as a string.
            If receivedMessage.Protocoltype = PROTOCOL_TYPE.CUSTOM Then
                RaiseEvent IPMessageReceived(receivedMessage)
            Else
                If receivedMessage.IsByteArray Then
                    RaiseEvent IPPacketReceivedBytes(receivedMessage.ConnectionID, receivedMessage.DataBytes)
                Else
                    RaiseEvent IPPacketReceived(receivedMessage.ConnectionID, receivedMessage.DataString)

                End If
            End If
        Catch ex As Exception

        End Try
        ' Runs after dispatch even if a handler threw, because handler exceptions are caught and
        ' discarded above.
        If Not IsNothing(receivedMessage.MessageDelegate) Then
            receivedMessage.MessageDelegate.DidProcessReceivedData(receivedMessage)
        End If
    End Sub

#End Region


    Public Sub EventNewThreadStarted(ByVal threadID As Integer) Implements IPConnectionDelegate.EventNewThreadStarted
        RaiseEvent NewThreadStarted(threadID)
    End Sub

End Class
