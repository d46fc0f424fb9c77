' Opens the network connection for one IPSession. Connect resolves the session's host string to an
' IPv4 endpoint, connects through IPSecureStream when the security level is above
' LEVEL2_STATIC_KEY_USERCODE or through a plain TcpClient otherwise, then either hands the session
' on through SocketConnected or reports failure and closes it. RequestStop marks the thread as
' ending and closes the session, and the THREAD_ENDED state that Connect sets at its end is what
' IPCloseThread waits for.
Imports Rebex
Imports Rebex.Net
Imports System
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading

''' <summary>
''' the IPConnectThread Class
''' </summary>
'''
Public Class IPConnectThread

    ''' <summary>
    ''' state of the current shouldStop
    ''' </summary>
    Private myShouldStop As Boolean
    ''' <summary>
    ''' the delegate for the IP sessions
    ''' </summary>
    Private ReadOnly myIPConnectionDelegate As IPConnectionDelegate
    ''' <summary>
    ''' the session for the IP connection
    ''' </summary>
    Private ReadOnly mySession As IPSession
    ''' <summary>
    ''' state of the current thread
    ''' </summary>
    Private myThreadState As THREAD_STATE

    ''' <summary>
    ''' The class IPConnectThread Sub New()
    ''' sets initial parameter
    ''' </summary>
    ''' <param name="ipConnectionDelegate">The IP Delegate.</param>
    ''' <param name="session">The session.</param>
    Public Sub New(ByVal ipConnectionDelegate As IPConnectionDelegate, ByVal session As IPSession)
        myIPConnectionDelegate = ipConnectionDelegate
        mySession = session
        ThreadState = THREAD_STATE.THREAD_STARTING
    End Sub


    ''' <summary>
    ''' Thread state
    ''' </summary>
    ''' 
    ''' <value>where of type THREAD_STATE</value>
    ''' 
    ''' <remarks>.</remarks>
    '''
    Public Property ThreadState() As THREAD_STATE
        Get
            Return myThreadState
        End Get
        Set(ByVal value As THREAD_STATE)
            myThreadState = value
        End Set
    End Property 'ThreadState 

    ''' <summary>
    ''' Thread connect connection 
    ''' </summary>
    ''' <param name="state">The sate of connection.</param>
    ''' <remarks>.</remarks>
    '''
    Public Sub Connect(ByVal state As Object)

        ' The state argument is never read; it only gives Connect the single-Object signature that
        ' WaitCallback and ParameterizedThreadStart expect.
        Try
            ' Moves forward only from an earlier state, so a THREAD_ENDING set by RequestStop
            ' before Connect ran is not overwritten.
            If myThreadState < THREAD_STATE.THREAD_STARTED Then

                ThreadState = THREAD_STATE.THREAD_STARTED
                If myIPConnectionDelegate.DebugType > DEBUG_TYPE.DEBUG_DEFAULT Then myIPConnectionDelegate.EventLogMessage(mySession.ID, "Thread started: Connect")
            End If

            ' With a stop requested or the delegate stopping, no connection is tried and only the
            ' Finally block runs; with myShouldStop set it takes the failure branch.
            If Not myShouldStop And Not myIPConnectionDelegate.IsStopping Then

                myIPConnectionDelegate.EventConnectionStateChanged(mySession.ID, CONNECTION_STATE.CONNECTING)

                ' Flags are reset for a fresh attempt; CanRemove stays False until IPCloseThread
                ' sets it True at the end of a close.
                mySession.IsConnecting = True
                mySession.ShouldSendConnectionClosed = False
                mySession.IsClosing = False
                mySession.CanRemove = False

                If myIPConnectionDelegate.DebugType > DEBUG_TYPE.DEBUG_DEFAULT Then
                    myIPConnectionDelegate.EventLogMessage(mySession.ID, "Begin Connecting")
                    myIPConnectionDelegate.EventLogMessage(mySession.ID, "Connect IP:" & mySession.IPAddress & " Port:" & mySession.Port)
                    myIPConnectionDelegate.EventLogMessage(mySession.ID, "Using security level:" & mySession.ConnectSecurityLevel)
                End If

                ' it could take a while until the TcpClient.Connect() returns
                If mySession.ConnectSecurityLevel > SECURITY_LEVEL.LEVEL2_STATIC_KEY_USERCODE Then
                    ' Security levels above LEVEL2_STATIC_KEY_USERCODE use IPSecureStream. That
                    ' level and lower use a plain TcpClient.
                    mySession.SecureStream = New IPSecureStream(myIPConnectionDelegate, mySession.ID)
                    ' Secure connections switch the protocol to V3, except that CUSTOM is kept.
                    If mySession.ProtocolType <> PROTOCOL_TYPE.CUSTOM Then
                        mySession.ProtocolType = PROTOCOL_TYPE.V3
                    End If
                    mySession.TLSSocket = mySession.SecureStream.Connect(GetIPEndPoint)

                    ' A refused connection is reported as CONNECTION_CLOSED_BY_REMOTE, in addition
                    ' to what the Finally block reports for the failed attempt.
                    If mySession.SecureStream.LastError() = SocketError.ConnectionRefused Then
                        myIPConnectionDelegate.EventCommunicationError(mySession.ID, COMMUNICATION_ERROR.CONNECTION_CLOSED_BY_REMOTE)
                    End If

                Else ' unsecure Client connection
                    mySession.TcpClient = New TcpClient
                    ' If GetIPEndPoint returned Nothing, TcpClient.Connect throws
                    ' ArgumentNullException; this and refused or unreachable hosts all end in the
                    ' Catch below.
                    mySession.TcpClient.Connect(GetIPEndPoint)
                End If
            End If

        Catch ex As Exception

            If myIPConnectionDelegate.DebugType > DEBUG_TYPE.DEBUG_DEFAULT Then myIPConnectionDelegate.EventLogMessage(mySession.ID, "Error connecting:" & ex.ToString)
            myIPConnectionDelegate.EventExceptionError(mySession.ID, "Connect:" & ex.ToString)

        Finally
            If myIPConnectionDelegate.DebugType > DEBUG_TYPE.DEBUG_DEFAULT Then myIPConnectionDelegate.EventLogMessage(mySession.ID, "End Connecting")

            ' The outcome comes from the session's socket state and the stop flag, not from
            ' whether an exception occurred, so a stop requested during the attempt takes the
            ' failure branch even if the socket connected.
            If Not myShouldStop Then
                myIPConnectionDelegate.EventLogMessage(mySession.ID, "SecLevel:" & mySession.ConnectSecurityLevel & " ConnectionType " & mySession.ConnectionType)

                If mySession.IsSocketConnected Then myIPConnectionDelegate.ShouldAcceptConnectionWithIPAddress(mySession.ID, mySession.IPAddress)

                If mySession.IsSocketConnected Then
                    mySession.TimeStampConnected = myIPConnectionDelegate.IPSystemTime.Ticks
                    mySession.TimeStampLastResponse = myIPConnectionDelegate.IPSystemTime.Ticks
                    mySession.SocketConnected()
                Else
                    ' The one-second pause runs before the failure events, and ThreadState stays
                    ' below THREAD_ENDED until it is over.
                    Thread.Sleep(1000)

                    mySession.IsConnecting = False
                    myIPConnectionDelegate.EventConnectionFailed(mySession.ID, "")
                    myIPConnectionDelegate.EventConnectionStateChanged(mySession.ID, CONNECTION_STATE.DISCONNECTED)
                    ' close 
                    If Not mySession.IsClosing Then mySession.Close()
                End If
            Else
                Thread.Sleep(1000)

                mySession.IsConnecting = False

                myIPConnectionDelegate.EventConnectionFailed(mySession.ID, "")
                myIPConnectionDelegate.EventConnectionStateChanged(mySession.ID, CONNECTION_STATE.DISCONNECTED)
                If Not mySession.IsClosing Then mySession.Close()
            End If
            ' Set after every event and any Close call; IPCloseThread polls for this value.
            ThreadState = THREAD_STATE.THREAD_ENDED

            If myIPConnectionDelegate.DebugType > DEBUG_TYPE.DEBUG_DEFAULT Then myIPConnectionDelegate.EventLogMessage(mySession.ID, "Thread ended: Connect")
        End Try

    End Sub 'Connect

    ''' <summary>
    ''' Connect Thread request for close
    ''' </summary>
    ''' <remarks>.</remarks>
    '''
    Public Sub RequestStop()
        If myIPConnectionDelegate.DebugType > DEBUG_TYPE.DEBUG_DEFAULT Then myIPConnectionDelegate.EventLogMessage(mySession.ID, "RequestStop:" & myThreadState)
        ' Acts only once: after the first call the state is THREAD_ENDING or later, so repeated
        ' requests only log.
        If myThreadState < THREAD_STATE.THREAD_ENDING Then

            ThreadState = THREAD_STATE.THREAD_ENDING

            myShouldStop = True

            ' Closing the session from here interrupts a pending attempt; the IsClosing check
            ' skips the call when a close is already under way.
            If Not mySession.IsClosing Then mySession.Close()
        End If
    End Sub 'RequestStop

    ''' <summary>
    ''' check if it's a IP address
    ''' </summary>
    ''' <param name="whichString">The string to check.</param>
    ''' <value>returns true or false</value>
    ''' <remarks>.</remarks>
    '''
    Public Function IsIPaddress(ByVal whichString As String) As Boolean


        ' True when the first character lies between "0" and "9" by NOXclass.lorvitorAsc; the rest
        ' is not checked, so a host name starting with a digit also counts, and an empty string
        ' gives False.
        If Len(whichString) > 0 Then
            If NOXclass.lorvitorAsc(Microsoft.VisualBasic.Left(whichString, 1)) >= NOXclass.lorvitorAsc("0") And NOXclass.lorvitorAsc(Microsoft.VisualBasic.Left(whichString, 1)) <= NOXclass.lorvitorAsc("9") Then
                IsIPaddress = True
            Else
                IsIPaddress = False
            End If
        Else
            IsIPaddress = False
        End If

    End Function


    ''' <summary>
    ''' delete nulls from IP address
    ''' </summary>
    ''' <param name="IPwithNulls">The IP address with nulls.</param>
    ''' <value>returns the realIPAddress</value>
    ''' <remarks>.</remarks>
    '''
    Public Function GetRealIP(ByVal IPwithNulls As String) As String
        Dim realIPAddress As String

        If IsIPaddress(IPwithNulls) Then
            If Microsoft.VisualBasic.Left(IPwithNulls, 1) = "0" Then IPwithNulls = Microsoft.VisualBasic.Right(IPwithNulls, Len(IPwithNulls) - 1)

            IPwithNulls = Replace(IPwithNulls, ".0", ".")
            IPwithNulls = Replace(IPwithNulls, ".0", ".")
            IPwithNulls = Replace(IPwithNulls, "..", ".0.")
            realIPAddress = Replace(IPwithNulls, "..", ".0.")

            If Microsoft.VisualBasic.Left(realIPAddress, 1) = "0" Then realIPAddress = Microsoft.VisualBasic.Right(realIPAddress, Len(realIPAddress) - 1)
        Else
            ' Strings that do not start with a digit, such as host names, are returned unchanged.
            Return IPwithNulls
        End If

        Return realIPAddress
    End Function


    ''' <summary>
    ''' build an IPEndPoint for the session
    ''' </summary>
    ''' 
    ''' <remarks>.</remarks>
    '''
    Private Function GetIPEndPoint() As IPEndPoint
        Dim ipEndPoint As IPEndPoint

        Try

            ' Uses the parameterless IsIPaddress on mySession.IPAddress: a leading digit means
            ' GetRealIP and parse, anything else goes to DNS.
            If IsIPaddress() Then
                Dim realIPAddress As String
                realIPAddress = GetRealIP(mySession.IPAddress)
                ipEndPoint = New IPEndPoint(IPAddress.Parse(realIPAddress), mySession.Port)
            Else
                ' If the lookup yields no IPv4 address, Array.Find returns Nothing, the IPEndPoint
                ' constructor throws, and the Catch returns Nothing.
                Dim ipHostEntry As IPHostEntry = Dns.GetHostEntry(mySession.IPAddress)
                ' The TcpClient is IPv4, so the first IPv4 address in the list is used.
                ipEndPoint = New IPEndPoint(Array.Find(ipHostEntry.AddressList, Function(a) a.AddressFamily = AddressFamily.InterNetwork), mySession.Port)
            End If

        Catch ex As Exception
            If myIPConnectionDelegate.DebugType > DEBUG_TYPE.DEBUG_DEFAULT Then myIPConnectionDelegate.EventLogMessage(mySession.ID, "Error GetIPEndPoint:" & ex.ToString)

            ' Any failure, including an unparsable address, gives Nothing instead of an exception;
            ' on the TcpClient path the Connect call then throws.
            Return Nothing
        End Try

        Return ipEndPoint
    End Function

    ''' <summary>
    ''' check if it's a IP address
    ''' </summary>
    ''' <value>returns true or false</value>
    ''' <remarks>.</remarks>
    '''
    Private Function IsIPaddress() As Boolean

        If Len(mySession.IPAddress) > 0 Then
            If NOXclass.lorvitorAsc(Microsoft.VisualBasic.Left(mySession.IPAddress, 1)) >= NOXclass.lorvitorAsc("0") And NOXclass.lorvitorAsc(Microsoft.VisualBasic.Left(mySession.IPAddress, 1)) <= NOXclass.lorvitorAsc("9") Then
                IsIPaddress = True
            Else
                IsIPaddress = False
            End If
        Else
            IsIPaddress = False
        End If

    End Function

End Class
