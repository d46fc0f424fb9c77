' Holds the state of one TCP connection and takes it from connecting, through an optional in-band
' security upgrade, to closing. Connecting, sending, receiving and closing are done by helper
' objects (IPConnectThread, IPSendThread, IPReceiveThread, IPCloseThread), each constructed with
' this session. Send, SendBytes and SendMessage only add messages to a synchronized list and call
' Flush on the send object. SocketConnected must run once the socket exists: it creates the
' receiver, starts the send thread, either starts the upgrade or finishes the connection, and
' starts reading last. The security level decides the connection type and protocol, and at level 4
' or above each failed login adds to a delay given to later queued messages.
Imports System.Threading
Imports System.Net.Sockets
Imports System.Net
Imports System.Security.Cryptography
Imports System.Net.Security
Imports System.Text
Imports Rebex.Net
Partial Public Class IPSession
	Inherits IPBaseClass

	''' <summary>
	''' Upper bound for mySendMessageDelay: each failed login at level 4 or above adds 1 to it, so
	''' the delay stops growing once it reaches 1000.
	''' </summary>
	Private Const BRUTE_FORCE_MAX_WRONG_LOGIN_COUNT As Short = 1000
	''' <summary>
	''' Ticks since the last failed login after which BruteForceCheckLoginDelay drops the send delay
	''' back to 0.
	''' </summary>
	Private Const BRUTE_FORCE_RESET_WRONG_LOGIN_COUNT_DELAY As Short = 600

	Public Const REQUEST_UPGRADE_TIMEOUT As Short = 3

	''' <summary>
	''' Lock used only by Close, so that testing and setting myIsClosing happen as one step when
	''' several threads close at once.
	''' </summary>
	Private ReadOnly mySyncRoot As New Object
	Private myID As Integer
	Private myTcpClient As TcpClient
	Private mySocket As Socket
	Private myTLSSocket As TlsSocket
	Private mySecureStream As IPSecureStream
	''' <summary>
	''' Both timestamps are in ticks of the delegate's IPSystemTime, not wall-clock time.
	''' </summary>
	Private myTimeStampConnected As Integer
	Private myTimeStampLastResponse As Integer
	Private myTag1 As String
	Private myTag2 As String
	Private myPort As Integer
	Private myIPAddress As String
	Private myConnecter As IPConnectThread
	Private myReceiver As IPReceiveThread
	Private mySender As IPSendThread
	Private myCloser As IPCloseThread
	Private mySendThread As Thread
	Private myCloseThread As Thread
	Private ReadOnly myIPConnectionDelegate As IPConnectionDelegate
	Private myConnectionType As CONNECTION_TYPE
	Private ReadOnly myReceiveBytesArray As Boolean
	Private myShouldRemove As Boolean
	Private myCanRemove As Boolean
	Private myIsConnecting As Boolean
	''' <summary>
	''' Tick at which myIsConnecting last changed. The IsConnecting getter clears the flag once more
	''' than 30 ticks have passed since then.
	''' </summary>
	Private myIsConnectingStarted As Integer
	Private myIsAccepting As Boolean
	Private myIsClosing As Boolean
	Private ReadOnly myStartTime As String
	Private myMessagesReceived As Integer
	Private myMessagesSend As Integer
	Private ReadOnly myResponseTimeout As Integer
	Private ReadOnly myConnectingTimeout As Integer
	Private ReadOnly mySendBlockDelay As Integer
	Private ReadOnly mySendBlockCount As Integer
	Private myProtocolType As PROTOCOL_TYPE
	Private myPreviousProtocolType As PROTOCOL_TYPE
	Private myProtocolFrameStartChar As Byte
	Private myProtocolFrameEndChar As Byte
	Private myCounterSender As Byte
	Private myCounterReceiver As Byte
	Private myIsRequestingUpgradeConnection As Boolean
	Private myIsUpgradingConnection As Boolean
	''' <summary>
	''' Set to True only in RequestingUpgradeConnectionFinished and reset by Connect. IsConnected
	''' needs it as well as a connected socket.
	''' </summary>
	Private myUpgradeConnectionDone As Boolean
	Private myShouldSendConnectionClosed As Boolean
	Private myCustomObject As Object
	Private ReadOnly myKeyValues As New Dictionary(Of String, String)

	Private ReadOnly mySendMessageUnsynchronized As New ArrayList
	''' <summary>
	''' Every add and count in this class goes through this synchronized wrapper, because the list
	''' is shared with the send thread through SendMessageBuffer.
	''' </summary>
	Private ReadOnly mySendMessageBuffer As ArrayList = ArrayList.Synchronized(mySendMessageUnsynchronized)

	''' <summary>
	''' Extra delay added to DelayTics of every message built by Send and SendBytes. It counts
	''' failed logins and is cleared by a successful login or after a quiet period.
	''' </summary>
	Private mySendMessageDelay As Integer
	Private myLastWrongLoginTime As Integer

	Private myAuthenticationErrorCode As LOGIN_RESPONSE_CODE
	Private myAuthenticationState As AUTHENTICATION_STATE

	Private mySecurityLevel As SECURITY_LEVEL
	Private ReadOnly myConnectSecurityLevel As SECURITY_LEVEL
	Private myUpgradeSecurityLevel As SECURITY_LEVEL
	Private myUpgradeStartTime As Integer
	Private myAcceptUpgradeConnection As Boolean

	Private ReadOnly myCustomProtocol As IIPProtocol = Nothing
	Private myRandomDataTicks As Integer

	''' <summary>
	''' Cryptographic random source used only by SendRandomData to choose the dummy message length.
	''' </summary>
	Private myRNGCrypto As New RNGCryptoServiceProvider

	Public Sub New(ByVal ipConnectiondelegate As IPConnectionDelegate, ByVal sessionID As Integer, ByVal params As IPParams)
		myID = sessionID
		myTimeStampConnected = ipConnectiondelegate.IPSystemTime.Ticks
		myTimeStampLastResponse = myTimeStampConnected
		myConnectionType = params.ConnectionType
		myProtocolType = params.ProtocolType
		' The SecurityLevel setter runs UpdateConnectionParameters, so the connection type and,
		' unless it is CUSTOM, the protocol type set just above are replaced by the values for
		' this level.
		Me.SecurityLevel = params.ConnectSecurityLevel
		myConnectSecurityLevel = params.ConnectSecurityLevel
		myUpgradeSecurityLevel = params.UpgradeSecurityLevel
		myReceiveBytesArray = params.ReceiveByteArray
		myIPConnectionDelegate = ipConnectiondelegate
		' Keeps the protocol type from params even when the security level mapping has replaced
		' myProtocolType.
		myPreviousProtocolType = params.ProtocolType
		myRandomDataTicks = params.RandomDataTicks

		myStartTime = Date.Now.ToString

		myProtocolFrameStartChar = 2
		myProtocolFrameEndChar = 3

		mySendBlockCount = params.SendBlockCount
		mySendBlockDelay = params.SendBlockDelay
		myResponseTimeout = params.ResponseTimeout
		myCustomProtocol = params.CustomProtocol
		myConnectingTimeout = params.ConnectingTimeout
		' A connecting timeout of 0 in params becomes 10.
		If myConnectingTimeout = 0 Then myConnectingTimeout = 10

		' Needs myIPConnectionDelegate, which is assigned above, to read the current tick.
		SetUpgradeStartTime()

		myMessagesReceived = 0
		myMessagesSend = 0
		myUpgradeConnectionDone = False
	End Sub

	''' <summary>
	''' Restarts both the connected and the last-response timestamp at the current tick, as the
	''' constructor does.
	''' </summary>
	Public Sub ResetTimestamps(ByVal ipConnectiondelegate As IPConnectionDelegate)
		myTimeStampConnected = ipConnectiondelegate.IPSystemTime.Ticks
		myTimeStampLastResponse = myTimeStampConnected
	End Sub

	''' <summary>
	''' Starts connecting on a pool thread (IPConnectThread); the outcome arrives as events.
	''' </summary>
	Public Sub Connect()
		' Clears the removal and upgrade flags before each attempt, so IsConnected reads False
		' until the new connection finishes.
		myShouldRemove = False
		myCanRemove = False
		myUpgradeConnectionDone = False
		myConnecter = New IPConnectThread(myIPConnectionDelegate, Me)
		ThreadPool.QueueUserWorkItem(AddressOf myConnecter.Connect)
	End Sub

	''' <summary>
	''' Closes the session on its own thread (IPCloseThread). Only the first call of a session that
	''' is not already closing or closed does anything.
	''' </summary>
	Public Sub Close()
		SyncLock mySyncRoot
			' A session already closing, or already marked removable, returns at once, so only one
			' close thread is ever started for it.
			If myIsClosing Or myCanRemove Then Return
			myIsClosing = True
		End SyncLock
		myCloser = New IPCloseThread(myIPConnectionDelegate, Me)
		' The close work runs on its own background thread, so Close returns at once and the
		' thread does not keep the process alive.
		myCloseThread = New Thread(AddressOf myCloser.Close)
		myCloseThread.IsBackground = True
		myCloseThread.Start()
	End Sub

	''' <summary>
	''' Called once the socket is connected (or accepted): starts the send thread, starts the in-band
	''' upgrade to a higher level or finishes the connection at once, then starts receiving.
	''' </summary>
	Public Sub SocketConnected()
		' The receiver must exist before RequestingUpgradeConnectionFinished runs, because that
		' method calls myReceiver.ConnectionEstablished.
		myReceiver = New IPReceiveThread(myIPConnectionDelegate, Me, myReceiveBytesArray, myCustomProtocol)
		mySender = New IPSendThread(myIPConnectionDelegate, Me)
		myShouldSendConnectionClosed = True

		' The send thread starts before either branch below can queue the upgrade request or raise
		' the established event.
		mySendThread = New Thread(AddressOf mySender.Send)
		mySendThread.IsBackground = True
		mySendThread.Start()

		' The upgrade is taken only from level 2 to level 3 or higher. For example, connect level
		' 2 and upgrade level 3 takes this branch, while connect level 3 finishes the connection
		' at once.
		If myUpgradeSecurityLevel > myConnectSecurityLevel And myUpgradeSecurityLevel >= SECURITY_LEVEL.LEVEL3_DYNAMIC_KEY_USERCODE And myConnectSecurityLevel = SECURITY_LEVEL.LEVEL2_STATIC_KEY_USERCODE Then
			' Until the upgrade is done the session stays connecting; the watchdog ends a wait
			' longer than REQUEST_UPGRADE_TIMEOUT.
			Me.IsConnecting = True
			myAcceptUpgradeConnection = True
			SetUpgradeStartTime()
			' Only the client sends the request. The server waits for it while the session counts
			' as connecting.
			If Not myIPConnectionDelegate.IsServer Then SendUpgradeConnectionRequest()
		Else
			RequestingUpgradeConnectionFinished()
		End If

		' Reading starts last, so handlers of the established event can still set the protocol
		' type the first bytes are read with.
		If Not myIsClosing And Not myCanRemove Then myReceiver.Receive(Nothing)
	End Sub

	Public Property RandomDataTicks() As Integer
		Get
			Return myRandomDataTicks
		End Get
		Set(ByVal value As Integer)
			myRandomDataTicks = value
		End Set
	End Property

	''' <summary>
	''' Pads the connection with dummy messages of random length at random intervals, while
	''' RandomDataTicks holds a tick in the past.
	''' </summary>
	Public Sub SendRandomData()
		Try
			' A RandomDataTicks of 0 or less switches this off. Otherwise a message goes out once
			' the current tick passes the scheduled one.
			If myIPConnectionDelegate.IPSystemTime.Ticks > RandomDataTicks And RandomDataTicks > 0 Then
				Dim randomBytes(4) As Byte
				myRNGCrypto.GetBytes(randomBytes)
				Dim randomValue As UInt32 = BitConverter.ToUInt32(randomBytes, 0)
				' randomValue / 4 is a floating division that CInt rounds. Mod 2048 gives 0 to 2047,
				' which is then raised to at least 5. For example, seconds = 1234 gives a
				' 1234-character message and the next send 5 ticks later.
				Dim seconds As Integer = CInt(randomValue / 4) Mod 2048
				If seconds < 5 Then seconds = 5

				Dim dummyMessage As String = "DUMMY" & New String(" "c, seconds - 5)
				' Goes through Send, so it is dropped when the socket is down or the queue is
				' full. Any exception here is swallowed and no new time is scheduled.
				Send(dummyMessage, PROTOCOL_TYPE.UNDEFINED)
				' For example, seconds = 5 sends just "DUMMY" and schedules the next send 6 ticks
				' later. The interval is always 1 to 10 ticks.
				Dim nextSendInSeconds As Integer = (seconds Mod 10) + 1
				myRandomDataTicks = myIPConnectionDelegate.IPSystemTime.Ticks + nextSendInSeconds
				If myIPConnectionDelegate.DebugType >= DEBUG_TYPE.DEBUG_BYTES Then myIPConnectionDelegate.EventLogMessage(myID, "Send Next Random Data in " & nextSendInSeconds & "s")
			End If
		Catch ex As Exception

		End Try
	End Sub

	Public ReadOnly Property SendBlockDelay() As Integer
		Get
			Return mySendBlockDelay
		End Get
	End Property

	Public ReadOnly Property SendBlockCount() As Integer
		Get
			Return mySendBlockCount
		End Get
	End Property


	Public ReadOnly Property KeyValues() As Dictionary(Of String, String)
		Get
			Return myKeyValues
		End Get
	End Property

	Public ReadOnly Property ConnectSecurityLevel() As SECURITY_LEVEL
		Get
			Return myConnectSecurityLevel
		End Get
	End Property

	Public ReadOnly Property ReceiveByteArray() As Boolean
		Get
			Return myReceiveBytesArray
		End Get
	End Property

	Public ReadOnly Property ConnectionDelegate() As IPConnectionDelegate
		Get
			Return myIPConnectionDelegate
		End Get
	End Property

	Public Property CustomObject() As Object
		Get
			Return myCustomObject
		End Get
		Set(ByVal value As Object)
			myCustomObject = value
		End Set
	End Property

	''' <summary>
	''' messagecounter (used in V3Protocol)
	''' </summary>
	Public Property CounterSender() As Byte
		Get
			Return myCounterSender
		End Get
		Set(ByVal value As Byte)
			myCounterSender = value
		End Set
	End Property

	''' <summary>
	''' messagecounter (used in V3Protocol)
	''' </summary>
	Public Property CounterReceiver() As Byte
		Get
			Return myCounterReceiver
		End Get
		Set(ByVal value As Byte)
			myCounterReceiver = value
		End Set
	End Property

	Public Property ProtocolType() As PROTOCOL_TYPE
		Set(ByVal value As PROTOCOL_TYPE)
			If myIPConnectionDelegate.DebugType > DEBUG_TYPE.DEBUG_DEFAULT Then myIPConnectionDelegate.EventLogMessage(myID, "Session set protocoltype to:" & value)
			myProtocolType = value
		End Set
		Get
			Return myProtocolType
		End Get
	End Property

	Public Property ProtocolFrameStartChr() As Byte
		Get
			Return myProtocolFrameStartChar
		End Get
		Set(ByVal value As Byte)
			myProtocolFrameStartChar = value
		End Set
	End Property

	Public Property ProtocolFrameEndChr() As Byte
		Get
			Return myProtocolFrameEndChar
		End Get
		Set(ByVal value As Byte)
			myProtocolFrameEndChar = value
		End Set
	End Property

	Public Property PreviousProtocolType() As PROTOCOL_TYPE
		Get
			Return myPreviousProtocolType
		End Get
		Set(ByVal value As PROTOCOL_TYPE)
			myPreviousProtocolType = value
		End Set
	End Property

	Public Property ConnectionType() As CONNECTION_TYPE
		Get
			Return myConnectionType
		End Get
		Set(ByVal value As CONNECTION_TYPE)
			myConnectionType = value
		End Set
	End Property

	Public ReadOnly Property ResponseTimeout() As Integer
		Get
			Return myResponseTimeout
		End Get
	End Property

	Public ReadOnly Property ConnectingTimeout() As Integer
		Get
			Return myConnectingTimeout
		End Get
	End Property

	''' <summary>
	''' Maps a security level to the connection type and, unless the protocol is CUSTOM, the
	''' protocol. For example, level 2 gives BLOWFISH with V1, and any level not listed gives
	''' UNENCRYPTED with RAW.
	''' </summary>
	Private Sub UpdateConnectionParameters(ByVal securityLevel As SECURITY_LEVEL)
		Select Case securityLevel
			Case SECURITY_LEVEL.LEVEL4_DYNAMIC_KEY_AUTHENTICATION
				myConnectionType = CONNECTION_TYPE.TLS
				If myProtocolType <> PROTOCOL_TYPE.CUSTOM Then myProtocolType = PROTOCOL_TYPE.V3
			Case SECURITY_LEVEL.LEVEL3_DYNAMIC_KEY_USERCODE
				myConnectionType = CONNECTION_TYPE.TLS
				If myProtocolType <> PROTOCOL_TYPE.CUSTOM Then myProtocolType = PROTOCOL_TYPE.V3
			Case SECURITY_LEVEL.LEVEL2_STATIC_KEY_USERCODE
				myConnectionType = CONNECTION_TYPE.BLOWFISH
				If myProtocolType <> PROTOCOL_TYPE.CUSTOM Then myProtocolType = PROTOCOL_TYPE.V1
			Case Else
				myConnectionType = CONNECTION_TYPE.UNENCRYPTED
				If myProtocolType <> PROTOCOL_TYPE.CUSTOM Then myProtocolType = PROTOCOL_TYPE.RAW
		End Select
	End Sub

	Public Property SecurityLevel() As SECURITY_LEVEL
		Get
			Return mySecurityLevel
		End Get
		Set(ByVal value As SECURITY_LEVEL)
			mySecurityLevel = value
			' Every assignment through this property also resets the connection type and protocol
			' type for the new level.
			UpdateConnectionParameters(mySecurityLevel)
		End Set
	End Property

	Public Property ShouldRemove() As Boolean
		Get
			Return myShouldRemove
		End Get
		Set(ByVal value As Boolean)
			myShouldRemove = value
		End Set
	End Property

	Public Property CanRemove() As Boolean
		Get
			Return myCanRemove
		End Get
		Set(ByVal value As Boolean)
			myCanRemove = value
		End Set
	End Property

	Public ReadOnly Property State() As String
		Get
			' Checks are made in order, so a session that is both connecting and closing reports
			' "connecting". It reads the field directly, so the 30-tick limit of the IsConnecting
			' getter does not apply here.
			If myIsConnecting Then
				Return "connecting"
			ElseIf myIsClosing Then
				Return "closing"
			ElseIf Me.IsConnected Then
				Return "connected"
			Else
				Return "offline"
			End If
		End Get
	End Property

	Public ReadOnly Property StartTime() As String
		Get
			Return myStartTime
		End Get
	End Property

	Public Property MessagesSend() As Integer
		Get
			Return myMessagesSend
		End Get
		Set(ByVal value As Integer)
			myMessagesSend = value
		End Set
	End Property

	Public Property MessagesReceived() As Integer
		Get
			Return myMessagesReceived
		End Get
		Set(ByVal value As Integer)
			myMessagesReceived = value
		End Set
	End Property

	Public Property TimeStampConnected() As Integer
		Get
			Return myTimeStampConnected
		End Get
		Set(ByVal value As Integer)
			myTimeStampConnected = value
		End Set
	End Property

	Public Property TimeStampLastResponse() As Integer
		Get
			Return myTimeStampLastResponse
		End Get
		Set(ByVal value As Integer)
			myTimeStampLastResponse = value
		End Set
	End Property

	Public Property ID() As Integer
		Get
			Return myID
		End Get
		Set(ByVal value As Integer)
			myID = value
		End Set
	End Property

	Public Property Socket() As Socket
		Get
			Return mySocket
		End Get
		Set(ByVal value As Socket)
			mySocket = value
		End Set
	End Property

	Public Property TLSSocket() As TlsSocket
		Get
			Return myTLSSocket
		End Get
		Set(ByVal value As TlsSocket)
			myTLSSocket = value
		End Set
	End Property

	Public Property SecureStream() As IPSecureStream
		Get
			Return mySecureStream
		End Get
		Set(ByVal value As IPSecureStream)
			mySecureStream = value
		End Set
	End Property

	Public Property TcpClient() As TcpClient
		Get
			Return myTcpClient
		End Get
		Set(ByVal value As TcpClient)
			myTcpClient = value
			' Keeps mySocket in step with the client's underlying socket.
			mySocket = myTcpClient.Client
		End Set
	End Property

	Public ReadOnly Property IsSocketConnected() As Boolean
		Get
			' For TLS only the TLS socket counts. For other types the TcpClient's socket is used.
			' A missing socket or an exception gives False.
			If myConnectionType = CONNECTION_TYPE.TLS Then
				If Not IsNothing(myTLSSocket) Then
					Try
						Return myTLSSocket.Connected
					Catch ex As Exception
						myIPConnectionDelegate.EventLogMessage(myID, "IsSocketConnected TLS")
					End Try
				End If
			Else
				If (Not IsNothing(myTcpClient)) AndAlso Not IsNothing(myTcpClient.Client) Then
					Try
						' Reloads mySocket from the TcpClient on each check, in case the client's
						' socket object has changed.
						mySocket = myTcpClient.Client
						Return mySocket.Connected
					Catch ex As Exception
						myIPConnectionDelegate.EventLogMessage(myID, "IsSocketConnected")
					End Try
				End If
			End If
			Return False
		End Get
	End Property

	Public ReadOnly Property IsConnected() As Boolean
		Get
			' True only when the socket is connected and the upgrade step has finished, so a
			' session still waiting for its upgrade reads as not connected.
			Return Me.IsSocketConnected And myUpgradeConnectionDone
		End Get
	End Property

	Friend Property ShouldSendConnectionClosed() As Boolean
		Get
			Return myShouldSendConnectionClosed
		End Get
		Set(ByVal value As Boolean)
			myShouldSendConnectionClosed = value
		End Set
	End Property

	''' <summary>
	''' session is trying to get online (socket not connected or not securestream not online)
	''' </summary>
	Friend Property IsConnecting() As Boolean
		''safeguard if connecting will not finish!
		Get
			' Reading the property can change it: more than 30 ticks after the last change the
			' flag is cleared, so a connect that never finishes does not stay connecting.
			If (myIPConnectionDelegate.IPSystemTime.Ticks - myIsConnectingStarted) > 30 Then myIsConnecting = False
			Return myIsConnecting
		End Get
		Set(ByVal value As Boolean)
			' The start tick is only restamped on a real change, so setting True twice does not
			' extend the 30-tick window.
			If Not myIsConnecting = value Then
				myIsConnectingStarted = myIPConnectionDelegate.IPSystemTime.Ticks
			End If
			myIsConnecting = value
		End Set
	End Property

	Friend Property IsClosing() As Boolean
		Get
			Return myIsClosing
		End Get
		Set(ByVal value As Boolean)
			myIsClosing = value
		End Set
	End Property

	Public Property IsAccepting() As Boolean
		Get
			Return myIsAccepting
		End Get
		Set(ByVal value As Boolean)
			myIsAccepting = value
		End Set
	End Property

	Public ReadOnly Property ClientAddress() As String
		Get
			' Returns an empty string whenever the socket is not connected. Otherwise it takes the
			' remote address from the TLS socket or the plain socket, according to the connection
			' type.
			If IsSocketConnected Then
				If myConnectionType = CONNECTION_TYPE.TLS Then
					Return CType(myTLSSocket.RemoteEndPoint, IPEndPoint).Address.ToString
				Else
					Return CType(mySocket.RemoteEndPoint, IPEndPoint).Address.ToString
				End If
			End If
			Return ""
		End Get
	End Property

	Public Property Tag1() As String
		Get
			Return myTag1
		End Get
		Set(ByVal value As String)
			myTag1 = value
		End Set
	End Property

	Public Property Tag2() As String
		Get
			Return myTag2
		End Get
		Set(ByVal value As String)
			myTag2 = value
		End Set
	End Property

	Public Property Port() As Integer
		Get
			Return myPort
		End Get
		Set(ByVal value As Integer)
			myPort = value
		End Set
	End Property

	Public ReadOnly Property AuthenticationState() As AUTHENTICATION_STATE
		Get
			Return myAuthenticationState
		End Get
	End Property

	Public ReadOnly Property AuthenticationErrorCode() As LOGIN_RESPONSE_CODE
		Get
			Return myAuthenticationErrorCode
		End Get
	End Property

	''' <summary>
	''' sets the requested upgrade security level while checking if a upgrade to a higher level could be possible (client may send requests continuously, server not)!
	''' </summary>
	Public Sub SetRequestedUpgradeSecurityLevel(ByVal securityLevel As SECURITY_LEVEL)
		' Server side: an undefined request picks level 3 when no upgrade level is set yet. A
		' defined request is adopted if none is set, and closes the session if it differs from the
		' level already chosen.
		If myIPConnectionDelegate.IsServer Then
			If myIPConnectionDelegate.DebugType > DEBUG_TYPE.DEBUG_DEFAULT Then myIPConnectionDelegate.EventLogMessage(myID, "Requested security level:" & securityLevel)

			If securityLevel = SECURITY_LEVEL.UNDEFINED Then
				If myUpgradeSecurityLevel = SECURITY_LEVEL.UNDEFINED Then
					myUpgradeSecurityLevel = SECURITY_LEVEL.LEVEL3_DYNAMIC_KEY_USERCODE
				End If
			Else
				If myUpgradeSecurityLevel = SECURITY_LEVEL.UNDEFINED Then
					myUpgradeSecurityLevel = securityLevel
				Else
					If Not myUpgradeSecurityLevel = securityLevel Then
						If myIPConnectionDelegate.DebugType > DEBUG_TYPE.DEBUG_DEFAULT Then myIPConnectionDelegate.EventLogMessage(myID, "Requested security level " & securityLevel & " not supported!")
						Close()
					End If
				End If
			End If
		Else
			' Client side: an undefined level closes the session. Otherwise the rules for a
			' defined level are the same as on the server.
			If securityLevel = SECURITY_LEVEL.UNDEFINED Then
				Close()
			Else
				If myUpgradeSecurityLevel = SECURITY_LEVEL.UNDEFINED Then
					myUpgradeSecurityLevel = securityLevel
				Else
					If Not myUpgradeSecurityLevel = securityLevel Then
						If myIPConnectionDelegate.DebugType > DEBUG_TYPE.DEBUG_DEFAULT Then myIPConnectionDelegate.EventLogMessage(myID, "Requested security level " & securityLevel & " not supported!")
						Close()
					End If
				End If
			End If
		End If
	End Sub

	Public Sub SetAuthenticationState(ByVal authenticationState As AUTHENTICATION_STATE, ByVal authenticationErrorCode As LOGIN_RESPONSE_CODE)
		'LOGIN_RESPONSE_CODE.AUTHENTICATION_OK (0) contains also a errorcode elsewhere so we can`t use only the 3 bits for it
		myAuthenticationState = authenticationState
		myAuthenticationErrorCode = authenticationErrorCode

		' Assigns the field directly, not through SecurityLevel, so the connection type and
		' protocol type are left unchanged.
		If (authenticationErrorCode = LOGIN_RESPONSE_CODE.AUTHENTICATION_REQUIRED AndAlso mySecurityLevel < SECURITY_LEVEL.LEVEL4_DYNAMIC_KEY_AUTHENTICATION) Then
			mySecurityLevel = SECURITY_LEVEL.LEVEL4_DYNAMIC_KEY_AUTHENTICATION
		End If

		' Failed and successful logins only change the send delay at level 4 or above. For
		' example, three failures in a row leave mySendMessageDelay at 3.
		If mySecurityLevel >= SECURITY_LEVEL.LEVEL4_DYNAMIC_KEY_AUTHENTICATION Then
			If myAuthenticationState = AUTHENTICATION_STATE.AUTHENTICATION_FAILED Then
				BruteForceWrongLogin()
			ElseIf myAuthenticationState = AUTHENTICATION_STATE.AUTHENTICATION_SUCCESSFUL Then
				BruteForceReset()
			End If
		End If
	End Sub

	Public ReadOnly Property SendMessageBufferCount() As Integer
		Get
			' The count includes messages the send thread has not yet taken.
			Return mySendMessageBuffer.Count
		End Get
	End Property

	Friend ReadOnly Property SendMessageBuffer() As ArrayList
		Get
			Return mySendMessageBuffer
		End Get
	End Property

	Public Property IPAddress() As String
		Get
			Return myIPAddress
		End Get
		Set(ByVal value As String)
			myIPAddress = value
		End Set
	End Property

	Public ReadOnly Property ReceiveThread() As IPReceiveThread
		Get
			Return myReceiver
		End Get
	End Property

	Public ReadOnly Property SendThread() As IPSendThread
		Get
			Return mySender
		End Get
	End Property

	Public ReadOnly Property ConnectThread() As IPConnectThread
		Get
			Return myConnecter
		End Get
	End Property

	''' <summary>
	''' time when connection-upgrade started (only set while upgrading/requesting upgrade)
	''' </summary>
	Public ReadOnly Property UpgradeStartTime() As Integer
		Get
			Return myUpgradeStartTime
		End Get
	End Property

	''' <summary>
	''' session is upgrading from unencrypted to encrypted communication (only on the server)
	''' </summary>
	Public ReadOnly Property IsUpgradingConnection() As Boolean
		Get
			Return myIsUpgradingConnection
		End Get
	End Property

	''' <summary>
	''' client side : session is upgrading from unencrypted to encrypted communication
	''' </summary>
	Public ReadOnly Property IsRequestingUpgradeConnection() As Boolean
		Get
			Return myIsRequestingUpgradeConnection
		End Get
	End Property

	''' <summary>
	''' restart/update time!
	''' </summary>
	''' <remarks></remarks>
	Private Sub SetUpgradeStartTime()
		myUpgradeStartTime = myIPConnectionDelegate.IPSystemTime.Ticks
	End Sub

	Private Sub RequestingUpgradeConnectionFinished()
		If myAcceptUpgradeConnection Then
			If myIPConnectionDelegate.DebugType > DEBUG_TYPE.DEBUG_DEFAULT Then myIPConnectionDelegate.EventLogMessage(myID, "Connection upgrade process finished")
		End If

		' Clearing IsConnecting and setting myUpgradeConnectionDone before the events are raised
		' means their handlers already see IsConnected as True while the socket is up.
		Me.IsConnecting = False
		myAcceptUpgradeConnection = False
		myIsUpgradingConnection = False
		myIsRequestingUpgradeConnection = False
		myUpgradeConnectionDone = True

		' The delegate's established event is raised before the receiver is told, and the
		' CONNECTED state change comes last.
		myIPConnectionDelegate.EventConnectionEstablished(Me)
		myReceiver.ConnectionEstablished()
		myIPConnectionDelegate.EventConnectionStateChanged(myID, CONNECTION_STATE.CONNECTED)
	End Sub

	Public Sub RequestingUpgradeConnectionTimeout()
		myIPConnectionDelegate.EventLogMessage(myID, "Upgrading connection timed out")
		' At a required upgrade level of 3 or higher, a timeout ends the session. Below that the
		' session falls back to its connect level.
		If myUpgradeSecurityLevel >= SECURITY_LEVEL.LEVEL3_DYNAMIC_KEY_USERCODE Then
			myIPConnectionDelegate.EventLogMessage(myID, "Closing connection")
			Close()
		Else
			myIPConnectionDelegate.EventLogMessage(myID, "Continue with security level:" & myConnectSecurityLevel)
			'Offer old connection to clients (att:at this point myUpgradeSecurityLevel=SECURITY_LEVEL.UNDEFINED?!)
			Me.SecurityLevel = myConnectSecurityLevel
			RequestingUpgradeConnectionFinished()

			''force to process already received data
			If Not IsNothing(myReceiver) Then myReceiver.FlushBufferedData()
		End If
	End Sub

	''' <summary>
	''' Client side: sends a two-byte command made of the upgrade command and the upgrade level plus
	''' 64, queued with a 10 ms delay, and notes the start time so the timeout can be measured.
	''' </summary>
	Public Sub SendUpgradeConnectionRequest()
		myUpgradeStartTime = myIPConnectionDelegate.IPSystemTime.Ticks
		myIsRequestingUpgradeConnection = True
		Dim convertSecurityLevelByte(1) As Byte
		convertSecurityLevelByte(0) = PROTOCOL_CMD.UPGRADE_CONNECTION_TYPE
		' The level is always sent offset by 64. UpgradeConnection sends the same two bytes in the
		' same form.
		convertSecurityLevelByte(1) = myUpgradeSecurityLevel + 64
		''' Internal send
		Me.SendBytes(convertSecurityLevelByte, PROTOCOL_TYPE.UNDEFINED, 10)
		' The state change is raised right after queuing, not after the bytes have gone out.
		myIPConnectionDelegate.EventConnectionStateChanged(myID, CONNECTION_STATE.UPGRADING_REQUEST)
		If myIPConnectionDelegate.DebugType > DEBUG_TYPE.DEBUG_DEFAULT Then myIPConnectionDelegate.EventLogMessage(myID, "Request for upgrading connection...")
	End Sub

	Public ReadOnly Property AcceptUpgradeConnection() As Boolean
		Get
			Return myAcceptUpgradeConnection
		End Get
	End Property

	''' <summary>
	''' Without an accepted upgrade this only adopts the upgrade level, which changes the connection
	''' type and protocol through SecurityLevel.
	''' </summary>
	Public Sub UpgradeConnection()
		If Not myAcceptUpgradeConnection Then
			Me.SecurityLevel = myUpgradeSecurityLevel
			Return
		End If

		myIsUpgradingConnection = True
		If myIPConnectionDelegate.DebugType > DEBUG_TYPE.DEBUG_DEFAULT Then myIPConnectionDelegate.EventLogMessage(myID, "Connection is upgrading to SecurityLevel:" & myUpgradeSecurityLevel)

		myIPConnectionDelegate.EventConnectionStateChanged(myID, CONNECTION_STATE.UPGRADING)

		' The side that did not request the upgrade answers with the same command.
		' waitUntilBufferEmpty makes it wait until the queue is empty before the socket is wrapped
		' below.
		If Not myIsRequestingUpgradeConnection Then
			Dim convertSecurityLevelByte(1) As Byte
			convertSecurityLevelByte(0) = PROTOCOL_CMD.UPGRADE_CONNECTION_TYPE
			convertSecurityLevelByte(1) = myUpgradeSecurityLevel + 64
			' Internal send
			Me.SendBytes(convertSecurityLevelByte, PROTOCOL_TYPE.UNDEFINED, 0, True)
		End If

		' Only levels 3 and 4 bind a TLS stream, taking the server or client role from IsServer.
		If myUpgradeSecurityLevel >= SECURITY_LEVEL.LEVEL3_DYNAMIC_KEY_USERCODE Then
			mySecureStream = New IPSecureStream(myIPConnectionDelegate, myID)
			mySecureStream.Bind(mySocket, CInt(IIf(myIPConnectionDelegate.IsServer, TlsConnectionEnd.Server, TlsConnectionEnd.Client)))
			myTLSSocket = mySecureStream.Socket

			If Not IsNothing(myTLSSocket) Then
				' The upgrade counts as successful only when the TLS socket is both connected and
				' secure. Anything else raises UPGRADING_FAILED and closes the session.
				If myTLSSocket.Connected And myTLSSocket.IsSecure Then
					Me.ProtocolType = PROTOCOL_TYPE.V3
					Me.ConnectionType = CONNECTION_TYPE.TLS
					If myUpgradeSecurityLevel = SECURITY_LEVEL.LEVEL4_DYNAMIC_KEY_AUTHENTICATION Then
						Me.SecurityLevel = SECURITY_LEVEL.LEVEL4_DYNAMIC_KEY_AUTHENTICATION
						If myIPConnectionDelegate.DebugType > DEBUG_TYPE.DEBUG_DEFAULT Then myIPConnectionDelegate.EventLogMessage(myID, "Connection upgraded to SecurityLevel 4")
					Else
						Me.SecurityLevel = SECURITY_LEVEL.LEVEL3_DYNAMIC_KEY_USERCODE
						If myIPConnectionDelegate.DebugType > DEBUG_TYPE.DEBUG_DEFAULT Then myIPConnectionDelegate.EventLogMessage(myID, "Connection upgraded to SecurityLevel 3")
					End If
					myIPConnectionDelegate.EventConnectionStateChanged(myID, CONNECTION_STATE.UPGRADING_SUCCESSFUL)
					RequestingUpgradeConnectionFinished()
					' Hands data that arrived during the upgrade to the receiver, now that the
					' protocol type is V3.
					If Not IsNothing(myReceiver) Then myReceiver.FlushBufferedData()
				Else
					If myIPConnectionDelegate.DebugType > DEBUG_TYPE.DEBUG_DEFAULT Then myIPConnectionDelegate.EventLogMessage(myID, "Connection upgrading failed: Socket not connected")
					myIPConnectionDelegate.EventConnectionStateChanged(myID, CONNECTION_STATE.UPGRADING_FAILED)
					If Not IsClosing Then Close()
				End If
			Else
				If myIPConnectionDelegate.DebugType > DEBUG_TYPE.DEBUG_DEFAULT Then myIPConnectionDelegate.EventLogMessage(myID, "Connection upgrading failed")
				myIPConnectionDelegate.EventConnectionStateChanged(myID, CONNECTION_STATE.UPGRADING_FAILED)
				If Not IsClosing Then Close()
			End If
		End If
	End Sub

	''' <summary>
	''' Queues an already built message. The brute-force delay check only clears an expired delay
	''' here, because the message's own parameters are not changed.
	''' </summary>
	Public Sub SendMessage(ByVal message As IPMessage, Optional ByVal waitUntilBufferEmpty As Boolean = False)
		If IsSocketConnected And Not IsClosing Then
			If mySecurityLevel >= SECURITY_LEVEL.LEVEL4_DYNAMIC_KEY_AUTHENTICATION AndAlso myAuthenticationState <> AUTHENTICATION_STATE.AUTHENTICATION_SUCCESSFUL Then
				BruteForceCheckLoginDelay()
			End If

			' With 10000 or more messages waiting, the message is dropped without notice.
			If mySendMessageBuffer.Count < 10000 Then
				mySendMessageBuffer.Add(message)
			End If

			If Not IsNothing(mySender) Then mySender.Flush()
			' Blocks the caller, checking every 10 ms, until the whole buffer is empty, not just
			' this message.
			If waitUntilBufferEmpty Then
				While mySendMessageBuffer.Count > 0
					Thread.Sleep(10)
				End While
			End If
		End If
	End Sub

	Public Sub SendBytes(ByVal bytes As Byte(), Optional ByVal setProtocolType As PROTOCOL_TYPE = PROTOCOL_TYPE.UNDEFINED, Optional ByVal messageDelayMS As Integer = 0, Optional ByVal waitUntilBufferEmpty As Boolean = False)
		If IsSocketConnected And Not IsClosing Then
			If mySecurityLevel >= SECURITY_LEVEL.LEVEL4_DYNAMIC_KEY_AUTHENTICATION AndAlso myAuthenticationState <> AUTHENTICATION_STATE.AUTHENTICATION_SUCCESSFUL Then
				BruteForceCheckLoginDelay()
			End If

			If mySendMessageBuffer.Count < 10000 Then
				' Reads the current protocol type through the property. The message delay is the
				' brute-force delay plus the per-call delay; for example, a delay of 3 with
				' messageDelayMS = 10 gives DelayTics 13.
				Dim params As New IPMessageParams(ProtocolType, True, RandomDataTicks)
				params.SetProtocolType = setProtocolType
				params.DelayTics = mySendMessageDelay + messageDelayMS
				' The alternate key is used when the delegate's alternate-key direction is BOTH or
				' ENCRYPTING.
				params.IsUsingAltKey = myIPConnectionDelegate.AltKeyDirection = IPBlowfish.BLOWFISH_ALTKEY_DIRECTION.BOTH Or myIPConnectionDelegate.AltKeyDirection = IPBlowfish.BLOWFISH_ALTKEY_DIRECTION.ENCRYPTING
				params.Session = Me
				Dim message As New IPMessage(params)
				message.AddBytes(bytes)
				mySendMessageBuffer.Add(message)
			End If

			If Not IsNothing(mySender) Then mySender.Flush()
			If waitUntilBufferEmpty Then
				While mySendMessageBuffer.Count > 0
					Thread.Sleep(10)
				End While
			End If
		End If
	End Sub

	Public Function Send(ByVal stringToSend As String, Optional ByVal setProtocolType As PROTOCOL_TYPE = PROTOCOL_TYPE.UNDEFINED, Optional ByVal messageDelayMS As Integer = 0, Optional ByVal waitUntilBufferEmpty As Boolean = False) As Integer
		Dim queued As Integer
		If IsSocketConnected And Not IsClosing Then
			If mySecurityLevel >= SECURITY_LEVEL.LEVEL4_DYNAMIC_KEY_AUTHENTICATION AndAlso myAuthenticationState <> AUTHENTICATION_STATE.AUTHENTICATION_SUCCESSFUL Then
				BruteForceCheckLoginDelay()
			End If

			' At most 9999 are queued here, so a queue length never reads as the 10000 below.
			If mySendMessageBuffer.Count < 9999 Then
				Dim params As New IPMessageParams(myProtocolType, False, RandomDataTicks)
				params.SetProtocolType = setProtocolType
				params.DelayTics = mySendMessageDelay + messageDelayMS
				params.IsUsingAltKey = myIPConnectionDelegate.AltKeyDirection = IPBlowfish.BLOWFISH_ALTKEY_DIRECTION.BOTH Or myIPConnectionDelegate.AltKeyDirection = IPBlowfish.BLOWFISH_ALTKEY_DIRECTION.ENCRYPTING
				params.Session = Me
				Dim message As New IPMessage(params)
				message.AddString(stringToSend)
				' ArrayList.Add returns the zero-based index, so adding 1 gives the count right
				' after this message was added.
				queued = mySendMessageBuffer.Add(message) + 1
			Else
				' A full queue returns 10000 without queuing, which is how callers can tell it
				' apart from a queued message.
				Return 10000
			End If

			If Not IsNothing(mySender) Then mySender.Flush()
			If waitUntilBufferEmpty Then
				While mySendMessageBuffer.Count > 0
					Thread.Sleep(10)
				End While
			End If
			' Returns the queue length right after adding, before the send thread takes it. The 0
			' below means the session was not connected or was closing, and nothing was queued.
			Return queued
		End If
		Return 0
	End Function

	''' <summary>
	''' A successful login removes the whole extra delay at once.
	''' </summary>
	Private Sub BruteForceReset()
		mySendMessageDelay = 0
	End Sub

	Private Sub BruteForceCheckLoginDelay()
		If mySendMessageDelay > 0 Then
			' For example, with the last failed login at tick 1000, the delay is cleared on the
			' first send at tick 1601 or later, as long as the login has not yet succeeded.
			If (myIPConnectionDelegate.IPSystemTime.Ticks - myLastWrongLoginTime) > BRUTE_FORCE_RESET_WRONG_LOGIN_COUNT_DELAY Then
				myLastWrongLoginTime = 0
				mySendMessageDelay = 0
			End If
		End If
	End Sub

	Private Sub BruteForceWrongLogin()
		'increase delay for each failed login
		If mySendMessageDelay < BRUTE_FORCE_MAX_WRONG_LOGIN_COUNT Then
			mySendMessageDelay += 1
			myLastWrongLoginTime = myIPConnectionDelegate.IPSystemTime.Ticks
		End If
	End Sub

	''' <summary>
	''' Computes a 16-bit CRC with a byte lookup table. The function name holds the running value,
	''' which starts at 0.
	''' </summary>
	Function CRC16(ByRef buffer As Byte()) As Integer
		' Static, so the table array is created once per session object and not on each call.
		Static crcTable() As UInt16 = {&H0, &H1189, &H2312, &H329B, &H4624, &H57AD, &H6536, &H74BF, &H8C48, &H9DC1, &HAF5A, &HBED3, &HCA6C, &HDBE5, &HE97E,
			  &HF8F7, &H1081, &H108, &H3393, &H221A, &H56A5, &H472C, &H75B7, &H643E, &H9CC9, &H8D40, &HBFDB, &HAE52, &HDAED, &HCB64, &HF9FF, &HE876,
			  &H2102, &H308B, &H210, &H1399, &H6726, &H76AF, &H4434, &H55BD, &HAD4A, &HBCC3, &H8E58, &H9FD1, &HEB6E, &HFAE7, &HC87C, &HD9F5, &H3183,
			  &H200A, &H1291, &H318, &H77A7, &H662E, &H54B5, &H453C, &HBDCB, &HAC42, &H9ED9, &H8F50, &HFBEF, &HEA66, &HD8FD, &HC974, &H4204, &H538D,
			  &H6116, &H709F, &H420, &H15A9, &H2732, &H36BB, &HCE4C, &HDFC5, &HED5E, &HFCD7, &H8868, &H99E1, &HAB7A, &HBAF3, &H5285, &H430C, &H7197,
			  &H601E, &H14A1, &H528, &H37B3, &H263A, &HDECD, &HCF44, &HFDDF, &HEC56, &H98E9, &H8960, &HBBFB, &HAA72, &H6306, &H728F, &H4014, &H519D,
			  &H2522, &H34AB, &H630, &H17B9, &HEF4E, &HFEC7, &HCC5C, &HDDD5, &HA96A, &HB8E3, &H8A78, &H9BF1, &H7387, &H620E, &H5095, &H411C, &H35A3,
			  &H242A, &H16B1, &H738, &HFFCF, &HEE46, &HDCDD, &HCD54, &HB9EB, &HA862, &H9AF9, &H8B70, &H8408, &H9581, &HA71A, &HB693, &HC22C, &HD3A5,
			  &HE13E, &HF0B7, &H840, &H19C9, &H2B52, &H3ADB, &H4E64, &H5FED, &H6D76, &H7CFF, &H9489, &H8500, &HB79B, &HA612, &HD2AD, &HC324, &HF1BF,
			  &HE036, &H18C1, &H948, &H3BD3, &H2A5A, &H5EE5, &H4F6C, &H7DF7, &H6C7E, &HA50A, &HB483, &H8618, &H9791, &HE32E, &HF2A7, &HC03C, &HD1B5,
			  &H2942, &H38CB, &HA50, &H1BD9, &H6F66, &H7EEF, &H4C74, &H5DFD, &HB58B, &HA402, &H9699, &H8710, &HF3AF, &HE226, &HD0BD, &HC134, &H39C3,
			  &H284A, &H1AD1, &HB58, &H7FE7, &H6E6E, &H5CF5, &H4D7C, &HC60C, &HD785, &HE51E, &HF497, &H8028, &H91A1, &HA33A, &HB2B3, &H4A44, &H5BCD,
			  &H6956, &H78DF, &HC60, &H1DE9, &H2F72, &H3EFB, &HD68D, &HC704, &HF59F, &HE416, &H90A9, &H8120, &HB3BB, &HA232, &H5AC5, &H4B4C, &H79D7,
			  &H685E, &H1CE1, &HD68, &H3FF3, &H2E7A, &HE70E, &HF687, &HC41C, &HD595, &HA12A, &HB0A3, &H8238, &H93B1, &H6B46, &H7ACF, &H4854, &H59DD,
			  &H2D62, &H3CEB, &HE70, &H1FF9, &HF78F, &HE606, &HD49D, &HC514, &HB1AB, &HA022, &H92B9, &H8330, &H7BC7, &H6A4E, &H58D5, &H495C, &H3DE3,
			  &H2C6A, &H1EF1, &HF78}
		Dim index As Integer
		Dim item As Byte
		For index = 0 To buffer.Length - 1
			' Each step combines the low byte of the running value with the next buffer byte to
			' choose a table entry, then XORs that entry into the value shifted right by 8.
			item = CByte((CRC16 Xor buffer(index)) And &HFF)
			CRC16 = ((CRC16 >> 8) Xor crcTable(item))
		Next

		' The final value is inverted in its low 16 bits. An empty buffer skips the loop and gives
		' &HFFFF.
		CRC16 = CRC16 Xor &HFFFF
	End Function

End Class
