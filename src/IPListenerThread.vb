Imports System.Net
Imports System.Net.Sockets
Imports Rebex.Net

''' <summary>
''' Accept loop of an IPServer: waits for connections on the server's port and turns each accepted
''' one into a started IPSession. Reports its state as THREAD_ID_CONNECTIONS to the thread delegate.
''' </summary>
Public Class IPListenerThread

    ''' <summary>Steps of the accept loop, as ListenerStep reports them.</summary>
    Public Const IPLISTENSTEP_STARTING As Integer = 0
    Public Const IPLISTENSTEP_ACCEPT_NOTIFIED As Integer = 1
    Public Const IPLISTENSTEP_CONNECTION_ACCEPTED As Integer = 2
    Public Const IPLISTENSTEP_TLS_BINDING As Integer = 3
    Public Const IPLISTENSTEP_SESSION_STARTING As Integer = 4

    Private ReadOnly myServer As IPServer
    Private ReadOnly myIPConnectionDelegate As IPConnectionDelegate
    Private ReadOnly myIPThreadDelegate As IPThreadDelegate
    Private ReadOnly myPort As Integer
    Private ReadOnly mySyncRoot As New Object
    Private myTcpListener As TcpListener
    Private myThreadState As THREAD_STATE
    Private myShouldStop As Boolean
    Private myIsListening As Boolean
    Private myListenerStep As Integer
    Private myExceptionCount As Integer
    Private myConnectionsFailed As Integer

    Public Sub New(ByVal server As IPServer, ByVal ipThreadDelegate As IPThreadDelegate, ByVal port As Integer)
        myServer = server
        myIPConnectionDelegate = server
        myIPThreadDelegate = ipThreadDelegate
        myPort = port
        myListenerStep = IPLISTENSTEP_STARTING
        ThreadState = THREAD_STATE.THREAD_STARTING
    End Sub

    Public Property ThreadState() As THREAD_STATE
        Get
            Return myThreadState
        End Get
        Private Set(ByVal value As THREAD_STATE)
            myThreadState = value
            myIPThreadDelegate.ThreadStateChanged(THREAD_ID.THREAD_ID_CONNECTIONS, value)
        End Set
    End Property

    Public ReadOnly Property IsListening() As Boolean
        Get
            Return myIsListening
        End Get
    End Property

    Public ReadOnly Property ListenerStep() As Integer
        Get
            Return myListenerStep
        End Get
    End Property

    Public ReadOnly Property ExceptionCount() As Integer
        Get
            Return myExceptionCount
        End Get
    End Property

    Public ReadOnly Property ConnectionsFailed() As Integer
        Get
            Return myConnectionsFailed
        End Get
    End Property

    ''' <summary>
    ''' Thread body: listens on the port until RequestStop.
    ''' </summary>
    Public Sub Listen()
        Try
            SyncLock mySyncRoot
                If myShouldStop Then Return
                ThreadState = THREAD_STATE.THREAD_STARTED
                myTcpListener = New TcpListener(System.Net.IPAddress.Any, myPort)
                myTcpListener.Start()
                myIsListening = True
            End SyncLock
            If myServer.DebugType > DEBUG_TYPE.DEBUG_OFF Then
                myIPConnectionDelegate.EventLogMessage(0, "Thread started: Listen for connections on port " & myPort)
            End If

            Do While Not myShouldStop
                Dim client As TcpClient = Nothing
                Try
                    myListenerStep = IPLISTENSTEP_ACCEPT_NOTIFIED
                    client = myTcpListener.AcceptTcpClient()
                    myListenerStep = IPLISTENSTEP_CONNECTION_ACCEPTED
                    If myShouldStop Or myServer.IsStopping Then
                        client.Close()
                        Exit Do
                    End If
                    If Not AcceptConnection(client) Then
                        myConnectionsFailed += 1
                        client.Close()
                    End If
                Catch ex As Exception
                    If myShouldStop Then Exit Do
                    myExceptionCount += 1
                    If Not IsNothing(client) Then
                        myConnectionsFailed += 1
                        client.Close()
                    End If
                    myIPConnectionDelegate.EventExceptionError(0, "Listener Error:" & ex.ToString)
                End Try
            Loop

        Catch ex As Exception
            myExceptionCount += 1
            myIPConnectionDelegate.EventExceptionError(0, "Listener Error:" & ex.ToString)
        Finally
            myIsListening = False
            Try
                If Not IsNothing(myTcpListener) Then myTcpListener.Stop()
            Catch ex As Exception
            End Try
            SyncLock mySyncRoot
                ThreadState = THREAD_STATE.THREAD_ENDED
            End SyncLock
        End Try
    End Sub

    ''' <summary>
    ''' Creates, registers and starts the session of an accepted connection. Returns False when the
    ''' connection is refused: the server is full, no session ID is free, or the address is refused.
    ''' </summary>
    Private Function AcceptConnection(ByVal client As TcpClient) As Boolean
        Dim ipAddress As String = CType(client.Client.RemoteEndPoint, IPEndPoint).Address.ToString
        Dim sessionID As Integer
        Dim session As IPSession

        SyncLock myServer.IPSessions.SyncRoot
            If myServer.IPSessions.Count >= myServer.MaxConnections Then
                myIPConnectionDelegate.EventLogMessage(-1, "Connection from " & ipAddress & " refused: maximum connections reached")
                Return False
            End If
            sessionID = myServer.NextSessionID()
            If sessionID = 0 Then Return False
        End SyncLock

        If Not myServer.ShouldAcceptConnectionWithIPAddress(sessionID, ipAddress) Then
            myIPConnectionDelegate.EventLogMessage(sessionID, "Connection from " & ipAddress & " refused")
            Return False
        End If

        session = New IPSession(myServer, sessionID, GetSessionParams())
        session.TcpClient = client
        session.IPAddress = ipAddress
        session.Port = myPort

        ' Levels 3 and 4 are TLS from the first byte: the server end is negotiated here.
        If session.ConnectSecurityLevel > SECURITY_LEVEL.LEVEL2_STATIC_KEY_USERCODE Then
            myListenerStep = IPLISTENSTEP_TLS_BINDING
            session.SecureStream = New IPSecureStream(myServer, sessionID)
            session.SecureStream.Bind(client.Client, TlsConnectionEnd.Server)
            session.TLSSocket = session.SecureStream.Socket
            If IsNothing(session.TLSSocket) Then
                myIPConnectionDelegate.EventLogMessage(sessionID, "Connection from " & ipAddress & " refused: TLS negotiation failed")
                Return False
            End If
        End If

        myListenerStep = IPLISTENSTEP_SESSION_STARTING
        SyncLock myServer.IPSessions.SyncRoot
            myServer.IPSessions.Add(session, CStr(sessionID))
        End SyncLock
        session.SocketConnected()
        Return True
    End Function

    ''' <summary>
    ''' The server's settings as the params of a new session.
    ''' </summary>
    Private Function GetSessionParams() As IPParams
        Dim params As New IPParams
        params.Port = myPort
        params.ConnectSecurityLevel = myServer.ConnectSecurityLevel
        params.ProtocolType = myServer.ProtocolType
        params.UpgradeSecurityLevel = myServer.UpgradeSecurityLevel
        params.ReceiveByteArray = myServer.ReceiveByteArray
        params.ResponseTimeout = myServer.ResponseTimeout
        params.SendBlockCount = myServer.SendBlockCount
        params.SendBlockDelay = myServer.SendBlockDelay
        params.RandomDataTicks = myServer.RandomDataTicks
        params.CustomProtocol = myServer.CustomProtocol
        Return params
    End Function

    ''' <summary>
    ''' Ends the accept loop; the thread reports THREAD_ENDED when it has left it.
    ''' </summary>
    Public Sub RequestStop()
        SyncLock mySyncRoot
            If myThreadState < THREAD_STATE.THREAD_ENDING Then
                myShouldStop = True
                If myThreadState = THREAD_STATE.THREAD_STARTED Then
                    ThreadState = THREAD_STATE.THREAD_ENDING
                Else
                    ThreadState = THREAD_STATE.THREAD_ENDED
                End If
                Try
                    If Not IsNothing(myTcpListener) Then myTcpListener.Stop()
                Catch ex As Exception
                End Try
            End If
        End SyncLock
    End Sub

End Class

Public Interface IPServerDelegate
End Interface
