Partial Public Class PCIFComm

    Public Sub New()
        ' These limits are process-wide, so they apply to every thread-pool user in the host
        ' application, not just this bridge. The maximum is raised first, since a minimum above the
        ' maximum is rejected. The Boolean results of both calls are ignored.
        System.Threading.ThreadPool.SetMaxThreads(32768, 32768)
        System.Threading.ThreadPool.SetMinThreads(10000, 10000)
    End Sub

    Public Event PCIfSystemStatusResponse1 As PCIfSystemStatusResponse1EventHandler
    Public Event PCIfSystemStatusResponse2 As PCIfSystemStatusResponse2EventHandler
    Public Event PCIfSystemStatusResponse3 As PCIfSystemStatusResponse3EventHandler
    Public Event PCIfSystemStatusResponse4 As PCIfSystemStatusResponse4EventHandler
    Public Event PCIfTimeResponse As PCIfTimeResponseEventHandler
    Public Event PCIfTestAreaResponse As PCIfTestAreaResponseEventHandler
    Public Event PCIfTerminalMessage As PCIfTerminalMessageEventHandler
    Public Event PCIfUnitInfoResponse As PCIfUnitInfoResponseEventHandler
    Public Event PCIfUserProfile As PCIfUserProfileEventHandler
    Public Event PCIfUsers As PCIfUsersEventHandler
    Public Event PCIfUsersComplete As PCIfUsersCompleteEventHandler
    Public Event PCIfWarning As PCIfWarningEventHandler
    Public Event PCIfWriteFileResponse As PCIfWriteFileResponseEventHandler
    Public Event PCifXMLfileChanged As PCifXMLfileChangedEventHandler
    Public Event PCifGetCMOstatusResponse As PCifGetCMOstatusResponseEventHandler
    Public Event PCIfUpdateAreaGroupsResponse As PCIfUpdateAreaGroupsResponseEventHandler
    Public Event PCIfUpdateVariablesResponse As PCIfUpdateVariablesResponseEventHandler

#Region "Dim's"

#End Region

#Region "Public Function's"

    ''' <summary>
    '''  Connects to a remote IP device
    ''' </summary>
    ''' <returns>
    '''  connectionID or -1 for error
    ''' </returns>
    Public Function Connect(ByVal params As IPParams, Optional ByVal tagg1 As String = "", Optional ByVal tagg2 As String = "", Optional ByVal connectionID As Integer = -1) As Integer
        Return myIPClient.Connect(params, tagg1, tagg2, connectionID)
    End Function

    Property Debugging() As Boolean
        Get
            Return myIsDebugging
        End Get
        Set(ByVal value As Boolean)
            myIsDebugging = value
        End Set
    End Property

    ''' <summary>
    '''  Disconnects from a remote IP device
    ''' </summary>
    Public Sub Disconnect(Optional ByVal connectionID As Integer = -1)
        myIPClient.Disconnect(connectionID)
    End Sub

    Public Function GetConnectionID(tagg1 As String, tagg2 As String) As Integer
        Return myIPClient.GetConnectionID(tagg1, tagg2)
    End Function

    Public Function GetConnectionType(ByVal connectionID As Integer) As CONNECTION_TYPE
        Return myIPClient.GetConnectionType(connectionID)
    End Function

    Public Function GetAuthenticationState(ByVal connectionID As Integer) As AUTHENTICATION_STATE
        Return myIPClient.GetAuthenticationState(connectionID)
    End Function

    Public Sub SetAuthenticationState(ByVal connectionID As Integer, ByVal authenticationState As AUTHENTICATION_STATE, ByVal authenticationErrorCode As LOGIN_RESPONSE_CODE)
        myIPClient.SetAuthenticationState(connectionID, authenticationState, authenticationErrorCode)
    End Sub

    Public Function GetProtocolType(ByVal connectionID As Integer) As PROTOCOL_TYPE
        Return myIPClient.GetProtocolType(connectionID)
    End Function

    Public Function GetSecurityLevel(ByVal connectionID As Integer) As SECURITY_LEVEL
        Return myIPClient.GetSecurityLevel(connectionID)
    End Function

    ''' <summary>
    '''  Gets a variable value for the specified key of a IPSession
    ''' </summary>
    ''' <param name="key"> Will return the value of this key</param>
    ''' <param name="connectionID"> ConnectionID of the Session</param>
    ''' <returns>
    '''  Returns the value of key as string
    ''' </returns>
    Public Function GetValue(ByVal key As String, Optional ByVal connectionID As Integer = -1) As String
        Return myIPClient.GetValue(key, connectionID)
    End Function

    ''' <summary>
    '''  Initializes the PCIfComm class
    ''' </summary>
    Public Function InitPCIFcomm(ByVal maxConnections As Integer, Optional ByVal lorvitorClass As NOXclass = Nothing) As Boolean
        Return InitPCIFcommWithCertificate(maxConnections, lorvitorClass, Nothing)
    End Function

    ''' <summary>
    '''  Initializes the PCIfComm class with a certificate
    ''' </summary>
    Public Function InitPCIFcommWithCertificate(ByVal maxConnections As Integer, Optional ByVal lorvitorClass As NOXclass = Nothing, Optional ByVal certificate As Rebex.Security.Certificates.Certificate = Nothing) As Boolean

        ' Each call replaces myLORVITOR, even when an IPClient already exists. If no class is
        ' passed, a fresh NOXclass is created.
        If lorvitorClass Is Nothing Then
            myLORVITOR = New NOXclass
        Else
            myLORVITOR = lorvitorClass
        End If

        ' A repeated Init reuses the existing IPClient and its event wiring, and only re-runs its
        ' initialisation.
        If myIPClient Is Nothing Then myIPClient = New IPClient

        If certificate IsNot Nothing Then
            Return myIPClient.InitIPClientWithCertificate(maxConnections, myLORVITOR, certificate)
        Else
            Return myIPClient.InitIPClient(maxConnections, myLORVITOR)
        End If

    End Function

    Public Function IsConnecting(Optional ByVal connectionID As Integer = -1) As Boolean
        Return myIPClient.IsConnecting(connectionID)
    End Function

    Public ReadOnly Property IsConnectingTag(tagg1 As String, tagg2 As String) As Boolean
        Get
            Return myIPClient.IsConnectingTag(tagg1, tagg2)
        End Get
    End Property

    Public Function IsConnected(Optional ByVal connectionID As Integer = -1) As Boolean
        Return myIPClient.IsConnected(connectionID)
    End Function

    Public Function IsClosing(Optional ByVal connectionID As Integer = -1) As Boolean
        Return myIPClient.IsClosing(connectionID)
    End Function

    Public ReadOnly Property IsClosingTag(tagg1 As String, tagg2 As String) As Boolean
        Get
            Return myIPClient.IsClosingTag(tagg1, tagg2)
        End Get
    End Property

    ''' <summary>
    '''  Gets the IPAddress of the connected device
    ''' </summary>
    ''' <returns>
    '''  Returns the IPAddress of the connected device
    ''' </returns>
    Public Function IPAddress(ByVal whichConnection As Integer) As String
        Return myIPClient.GetIPAddress(whichConnection)
    End Function

    Public Sub NotificationAddObserver(ByVal notificationCenter As SystemNotificationCenter)
        myIPClient.NotificationAddObserver(notificationCenter)
    End Sub

    Public Sub NotificationRemoveObserver(ByVal notificationCenter As SystemNotificationCenter)
        myIPClient.NotificationRemoveObserver(notificationCenter)
    End Sub

    ''' <summary>
    '''  Sends a string to a device
    ''' </summary>
    ''' <returns>
    '''  Returns True if the string was sent to the connected device,
    '''  False if it was not sent or there is no connection
    ''' </returns>
    Public Function Send(ByVal connectionID As Integer, ByVal stringToSend As String) As Boolean
        ' Returns True only when IPClient.Send reports more than zero. Not being connected, or an
        ' exception, ends at Return Nothing, which a Boolean function turns into False.
        Try
            If myIPClient.IsConnected(connectionID) Then
                If myIPClient.Send(connectionID, stringToSend, PROTOCOL_TYPE.UNDEFINED, 0, False) > 0 Then Return True
                Return False
            End If
        Catch ex As Exception
            If myIsDebugging Then SendLogMessage(connectionID, "PCIf Send Error:" & ex.ToString)
        End Try
        Return Nothing
    End Function

    Public Function SendBytes(ByVal connectionID As Integer, ByRef bytesToSend As Byte()) As Boolean
        ' True means the bytes were handed to a connected session; no connection, or a caught
        ' exception, gives False.
        Try
            If myIPClient.IsConnected(connectionID) Then
                myIPClient.SendBytes(connectionID, bytesToSend, PROTOCOL_TYPE.UNDEFINED, 0, False)
                Return True
            End If
        Catch ex As Exception
            If myIsDebugging Then SendLogMessage(connectionID, "PCIf Send Error:" & ex.ToString)
        End Try
        Return False
    End Function

    ''' <summary>
    '''  Sends a IPMessage to a device
    ''' </summary>
    ''' <returns>
    '''  Returns the status code of the send
    ''' </returns>
    Public Function SendMessage(ByVal messageToSend As IPMessage, Optional ByVal waitUntilBufferEmpty As Boolean = False) As IIPProtocol.IPPROTOCOL_STATUS_CODE
        Try
            ' A missing session is the only case reported as SESSION_MISSING. If messageToSend
            ' itself is Nothing, the exception is caught and the result is SESSION_INVALID.
            If IsNothing(messageToSend.Session) Then Return IIPProtocol.IPPROTOCOL_STATUS_CODE.SESSION_MISSING
            ' When the session is not connected, nothing is sent and SESSION_INVALID is returned.
            If myIPClient.IsConnected(messageToSend.Session.ID) Then Return myIPClient.SendMessage(messageToSend, waitUntilBufferEmpty)
        Catch ex As Exception
            ' Logged under connection 0 because the session may be unavailable at this point.
            If myIsDebugging Then SendLogMessage(0, "PCIf Send Error:" & ex.ToString)
        End Try
        Return IIPProtocol.IPPROTOCOL_STATUS_CODE.SESSION_INVALID
    End Function

    ''' <summary>
    '''  Sends a string to a connected device
    ''' </summary>
    ''' <returns>
    '''  Returns True if a connection with these tags exists, otherwise False
    ''' </returns>
    Public Function SendTag(ByVal tagZentrale As String, ByVal tagClient As String, ByVal stringToSend As String) As Boolean
        ' Only IDs above zero count as found, so 0 and the -1 error value both end at Return
        ' Nothing, which gives False.
        Dim ID As Integer = myIPClient.GetConnectionID(tagZentrale, tagClient)
        If ID > 0 Then
            If myIPClient.IsConnected(ID) Then
                myIPClient.Send(ID, stringToSend, PROTOCOL_TYPE.UNDEFINED, 0, False)
            End If
            ' True means a connection with these tags exists, not that the string was sent. A
            ' connection that is not yet connected also returns True.
            Return True
        End If
        Return Nothing
    End Function

    ''' <summary>
    '''  Sends bytes to a connected device
    ''' </summary>
    ''' <returns>
    '''  Returns True if a connection with these tags exists, otherwise False
    ''' </returns>
    Public Function SendBytesTag(ByVal tagZentrale As String, ByVal tagClient As String, ByRef bytesToSend As Byte()) As Boolean
        ' Same rules as SendTag: True when the tags map to an ID above zero, whether or not bytes
        ' were sent.
        Dim ID As Integer = myIPClient.GetConnectionID(tagZentrale, tagClient)
        If ID > 0 Then
            If myIPClient.IsConnected(ID) Then
                myIPClient.SendBytes(ID, bytesToSend, PROTOCOL_TYPE.UNDEFINED, 0, False)
            End If
            Return True
        End If
        Return Nothing
    End Function

    Public Sub SetDebugKey(ByVal debugKey As String)
        myIPClient.SetDebugKey(debugKey)
    End Sub

    Public Sub SetDebugType(ByVal debugType As DEBUG_TYPE)
        myIPClient.SetDebugType(debugType)
    End Sub

    Public Sub SetValueForKey(ByVal key As String, ByVal value As String, Optional ByVal connectionID As Integer = -1)
        myIPClient.SetValue(key, value, connectionID)
    End Sub

    Public Sub StopPCIFComm()
        myIPClient.StopIPClient()
    End Sub

    Public Property Tag1(ByVal whichConnection As Integer) As String
        Get
            ' Assigning to the property name sets the Get result.
            Tag1 = myIPClient.Tag1(whichConnection)
        End Get
        Set(ByVal value As String)
            myIPClient.Tag1(whichConnection) = value
        End Set
    End Property

    Public Property Tag2(ByVal whichConnection As Integer) As String
        Get
            Tag2 = myIPClient.Tag2(whichConnection)
        End Get
        Set(ByVal value As String)
            myIPClient.Tag2(whichConnection) = value
        End Set
    End Property

#End Region

#Region "IPClient Events"

    Private Sub ConnectionEstablished(ByVal whichConnection As Integer, ByVal address As String) Handles myIPClient.IPConnectionEstablished
        RaiseEvent IPConnectionEstablished(whichConnection)
    End Sub

    Private Sub ConnectionEstablishedSession(ByVal session As IPSession) Handles myIPClient.IPConnectionEstablishedSession
    End Sub

    ''' <summary>
    ''' wait is ByRef so that host handlers can change the decision IPClient reads after this
    ''' returns.
    ''' </summary>
    Private Sub myIPClient_IPShouldWaitConnectionRefused(ByVal connectionID As Integer, ByVal IPAddress As String, ByRef wait As Boolean) Handles myIPClient.IPShouldWaitConnectionRefused
        ' Exceptions thrown by host handlers are swallowed here, so they never reach IPClient, and
        ' wait keeps whatever value it held when the exception occurred.
        Try
            RaiseEvent IPShouldWaitConnectionRefused(connectionID, IPAddress, wait)
        Catch ex As Exception

        End Try
    End Sub

    Private Sub ConnectionFailed(ByVal whichConnection As Integer, ByVal err As String) Handles myIPClient.IPConnectionFailed
        RaiseEvent IPConnectionFailed(whichConnection, err)
    End Sub

    Private Sub ConnectionClosed(ByVal whichConnection As Integer) Handles myIPClient.IPConnectionClosed
        RaiseEvent IPConnectionClosed(whichConnection)
    End Sub

    Private Sub ConnectionStateChanged(ByVal whichConnection As Integer, ByVal state As CONNECTION_STATE) Handles myIPClient.IPConnectionStateChanged
        RaiseEvent IPConnectionStateChanged(whichConnection, state)
    End Sub

    Private Sub CommunicationError(ByVal whichConnection As Integer, ByVal communicationError As COMMUNICATION_ERROR) Handles myIPClient.IPCommunicationError
        RaiseEvent IPCommunicationError(whichConnection, communicationError)
    End Sub

    Private Sub ConnectionTimeout(ByVal whichConnection As Integer) Handles myIPClient.IPConnectionTimeout
        RaiseEvent IPConnectionTimeout(whichConnection)
    End Sub

    Private Sub ExceptionError(ByVal whichConnection As Integer, ByVal errormessage As String) Handles myIPClient.IPExceptionError
        RaiseEvent IPExceptionError(whichConnection, errormessage)
    End Sub

    Private Sub LogMessage(ByVal whichConnection As Integer, ByVal message As String) Handles myIPClient.IPLogMessage
        RaiseEvent IPLogMessage(whichConnection, message)
    End Sub

    Private Sub PacketReceived(ByVal whichConnection As Integer, ByVal packet As String) Handles myIPClient.IPPacketReceived
        ' Text packets are converted to bytes so that both receive paths share the same processing
        ' in PCifProcessClientMessage.
        PCifProcessClientMessage(whichConnection, NOXclass.StringToBytes(packet))
    End Sub

    Private Sub PacketReceivedBytes(ByVal whichConnection As Integer, ByRef packet As Byte()) Handles myIPClient.IPPacketReceivedBytes
        PCifProcessClientMessage(whichConnection, packet)
    End Sub

    Private Sub BytesReceived(ByVal connectionID As Integer, ByVal bytesReceived As Integer) Handles myIPClient.IPBytesReceived
        RaiseEvent IPBytesReceived(connectionID, bytesReceived)
    End Sub

    ''' <summary>
    ''' IPMessage arrivals are not forwarded; only packet events reach PCifProcessClientMessage.
    ''' </summary>
    Private Sub MessageReceived(ByVal message As IPMessage) Handles myIPClient.IPMessageReceived
        ' do nothing yet
    End Sub

    ''' <summary>
    ''' Uses the same IPLogMessage event as messages from IPClient, so the host cannot tell the two
    ''' sources apart except by their text.
    ''' </summary>
    Private Sub SendLogMessage(ByVal whichConnection As Integer, ByVal message As String)
        RaiseEvent IPLogMessage(whichConnection, message)
    End Sub

#End Region

End Class
