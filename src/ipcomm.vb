Option Explicit On
Option Strict On

Imports System
Imports System.Threading
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Runtime.InteropServices


''' <summary>
''' These GUIDs must stay equal to ClassId, InterfaceId and EventsId. Changing any of them breaks
''' COM clients registered against the old IDs.
''' </summary>
<ComClass("628E47CF-905B-4f59-94F6-ACA19560661E", "F5690039-A2BB-49bf-A775-21069270C819", "F5EE5F47-B0DF-4eef-AE1D-ADC626411BF2")> _
Public Class IPcomm
    Friend Const ClassId As String = "628E47CF-905B-4f59-94F6-ACA19560661E"
    Friend Const InterfaceId As String = "F5690039-A2BB-49bf-A775-21069270C819"
    Friend Const EventsId As String = "F5EE5F47-B0DF-4eef-AE1D-ADC626411BF2"
    Const InBufferLen As Integer = 32768

    '''''' Struktur eines Verbindungsdatensatzes
    Public Structure Struct_myConnection
        Dim TagZentrale As Integer
        Dim TagClient As Integer
        Dim HostAddress As String
        Dim Port As Integer
        Dim Tag As String
        Dim isConnected As Boolean
        Dim lastConnectTicks As Integer
        Dim lastResponseTicks As Integer
        Dim mySocket As Socket
        Dim myBuffer() As Byte
        Dim Connecting As Boolean
    End Structure

    Public myConnections() As Struct_myConnection
    ' """""""""" EVENTS """"""""""""""" 
    Dim onlyReceiveAsBytearray As Boolean

    Public Event Connection(ByVal ConnectionID As Integer) 'This event will be raised when a connection is established succesfully.
    Public Event ConnectionFailed(ByVal ConnectionID As Integer, ByVal ErrorText As String)  'This event will be raised when a connection attempt failed.
    Public Event ConnectionClosed(ByVal ConnectionID As Integer)  'This event will be raised when a connection to a host terminates or errors out.
    Public Event PacketReceived(ByVal ConnectionID As Integer, ByVal Packet As String)  'This event will be raised when the client receives a packet of data from any connection.
    Public Event PacketReceivedBytes(ByVal ConnectionID As Integer, ByVal Packet() As Byte)  'This event will be raised when the client receives a packet of data as byteArray from any connection.
    Public Event LogMessage(ByVal ConnectionID As Integer, ByVal Message As String)  'This event will be raised when the client receives a log message from any connection.

    ' """"" PROPERTIES """""
    Private IsInitialized As Boolean = False
    Private thisInstance As Object = Me ' don't ask me why but the EventHandler doesn't like to aim at Me

    Public Sub New()
        MyBase.New()
        ' An upper bound of -1 gives an empty array, so loops over UBound do nothing and the
        ' getters return their defaults until InitIPcomm runs.
        ReDim Preserve myConnections(-1)
    End Sub

    ' Liefert die Zentrale Tag eines Eintrags
    Property TagZentrale(ByVal ConnectionID As Integer) As Integer
        Get
            If ConnectionID >= 0 _
            And ConnectionID <= UBound(myConnections) Then
                Return myConnections(ConnectionID).TagZentrale
            Else
                Return -1
            End If
        End Get
        Set(ByVal value As Integer)
            ' Unlike the getter, this setter has no range check; an invalid ID throws
            ' IndexOutOfRangeException.
            myConnections(ConnectionID).TagZentrale = value
        End Set
    End Property
    ' Liefert die ClientTag eines Eintrags
    ReadOnly Property TagClient(ByVal ConnectionID As Integer) As Integer
        Get
            If ConnectionID >= 0 _
            And ConnectionID <= UBound(myConnections) Then
                Return myConnections(ConnectionID).TagClient
            Else
                Return -1
            End If
        End Get
    End Property
    ' Anzahl der definierten Connections
    ReadOnly Property Count() As Integer
        Get
            ' This is the highest index, not the number of slots: InitIPcomm(10, ...) gives 9, and
            ' a new instance gives -1.
            Count = UBound(myConnections)
        End Get
    End Property
    ' Liefert die HostAddress eines Eintrags
    ReadOnly Property HostAddress(ByVal ConnectionID As Integer) As String
        Get
            If ConnectionID >= 0 _
            And ConnectionID <= UBound(myConnections) Then
                Return myConnections(ConnectionID).HostAddress
            Else
                Return ""
            End If
        End Get
    End Property
    ' Liefert den Port eines Eintrags
    ReadOnly Property Port(ByVal ConnectionID As Integer) As Integer
        Get
            If ConnectionID >= 0 _
            And ConnectionID <= UBound(myConnections) Then
                Return myConnections(ConnectionID).Port
            Else
                Return -1
            End If
        End Get
    End Property
    ' Liefert den Initialized Status
    ReadOnly Property Initialized() As Boolean
        Get
            Initialized = IsInitialized
        End Get
    End Property
    Property lastConnectTicks(ByVal ConnectionID As Integer) As Integer
        Get
            If ConnectionID >= 0 _
            And ConnectionID <= UBound(myConnections) Then
                Return myConnections(ConnectionID).lastConnectTicks
            Else
                Return -1
            End If
        End Get
        Set(ByVal Value As Integer)
            If ConnectionID >= 0 _
            And ConnectionID <= UBound(myConnections) Then
                myConnections(ConnectionID).lastConnectTicks = Value
            End If
        End Set
    End Property
    Property lastResponseTicks(ByVal ConnectionID As Integer) As Integer
        Get
            If ConnectionID >= 0 _
            And ConnectionID <= UBound(myConnections) Then
                Return myConnections(ConnectionID).lastResponseTicks
            Else
                Return -1
            End If
        End Get
        Set(ByVal Value As Integer)
            If ConnectionID >= 0 _
            And ConnectionID <= UBound(myConnections) Then
                myConnections(ConnectionID).lastResponseTicks = Value
            End If
        End Set
    End Property
    Property Tag(ByVal ConnectionID As Integer) As String
        Get
            If ConnectionID >= 0 _
            And ConnectionID <= UBound(myConnections) Then
                Return myConnections(ConnectionID).Tag
            Else
                Return ""
            End If
        End Get
        Set(ByVal Value As String)
            If ConnectionID >= 0 _
            And ConnectionID <= UBound(myConnections) Then
                myConnections(ConnectionID).Tag = Value
            End If
        End Set
    End Property
    ReadOnly Property Connecting(ByVal ConnectionID As Integer) As Boolean
        Get
            If ConnectionID >= 0 _
            And ConnectionID <= UBound(myConnections) Then
                Return myConnections(ConnectionID).Connecting
            Else
                Return False
            End If
        End Get
    End Property

    ReadOnly Property ConnectingTag(ByVal TagZentrale As Integer, ByVal TagClient As Integer) As Boolean
        Get
            ' The first matching slot wins. Tags are not checked for uniqueness.
            For q = 0 To UBound(myConnections)
                If myConnections(q).TagZentrale = TagZentrale Then
                    If myConnections(q).TagClient = TagClient Then
                        Return myConnections(q).Connecting
                    End If
                End If
            Next
            Return False
        End Get
    End Property

    ReadOnly Property Connected(ByVal ConnectionID As Integer) As Boolean
        Get
            If ConnectionID >= 0 _
            And ConnectionID <= UBound(myConnections) Then
                Return myConnections(ConnectionID).isConnected
            Else
                Return False
            End If
        End Get
    End Property

    ReadOnly Property ConnectedTag(ByVal TagZentrale As Integer, ByVal TagClient As Integer) As Boolean
        Get
            For q = 0 To UBound(myConnections)
                If myConnections(q).TagZentrale = TagZentrale Then
                    If myConnections(q).TagClient = TagClient Then
                        Return myConnections(q).isConnected
                    End If
                End If
            Next
            Return False
        End Get
    End Property

    ' """"" Publics """"
    Sub InitIPcomm(ByVal maxConnections As Integer, ByVal receiveAsByteArray As Boolean)
        'Initialisiert die Klasse [Muss vor allen anderen Aufrufen passieren]        
        IsInitialized = True
        onlyReceiveAsBytearray = receiveAsByteArray
        ' maxConnections 0 leaves the array empty. Every slot, including ones kept by Preserve,
        ' gets a new 32768-byte receive buffer.
        ReDim Preserve myConnections(maxConnections - 1)
        For q = 0 To UBound(myConnections)
            myConnections(q).myBuffer = New Byte(InBufferLen - 1) {}
        Next
    End Sub
    Sub Dispose()
        For q = 0 To UBound(myConnections)
            Try
                If Not IsNothing(myConnections(q).mySocket) Then
                    Try
                        ' Shutdown runs only on a connected socket. It has its own Try so that
                        ' Close still runs if it throws.
                        If myConnections(q).mySocket.Connected Then myConnections(q).mySocket.Shutdown(SocketShutdown.Both)
                    Catch ex As Exception

                    End Try
                    Try
                        myConnections(q).mySocket.Close()
                    Catch ex As Exception

                    End Try
                End If
                myConnections(q).myBuffer = Nothing
                myConnections(q).mySocket = Nothing
            Catch ex As Exception

            End Try
        Next q
        ' After this, every member that calls UBound(myConnections) throws, so no call may follow
        ' Dispose.
        myConnections = Nothing
    End Sub
    Sub CloseAll()
        ' Only the sockets are closed here. Each receive thread then fails its Receive and calls
        ' CloseConnection, which raises ConnectionClosed and resets the slot.
        For q = 0 To UBound(myConnections)
            Try
                If Not IsNothing(myConnections(q).mySocket) Then
                    Try
                        If myConnections(q).mySocket.Connected Then myConnections(q).mySocket.Shutdown(SocketShutdown.Both)
                    Catch ex As Exception

                    End Try
                    Try
                        myConnections(q).mySocket.Close()
                    Catch ex As Exception

                    End Try
                End If
            Catch ex As Exception

            End Try
        Next q

    End Sub
    Function ConnectToHost(ByVal HostAddress As String, ByVal Port As Integer, ByVal TagZentrale As Integer, ByVal TagClient As Integer, ByVal ConnectionID As Integer) As Boolean
        'Versucht, eine Verbindung zu einem Host herzustellen.
        doLog("Connect toHost " & HostAddress)
        Dim found As Boolean
        Try
            For q = 0 To UBound(myConnections)
                ' ConnectionID -1 picks the first slot with Port 0. An ID of 0 or more reuses that
                ' slot even if it is in use. An ID out of range leaves found False and returns
                ' False. True only means the connect thread was started.
                If myConnections(q).Port = 0 And ConnectionID = -1 Then found = True ' find the next empty connection
                If ConnectionID >= 0 And ConnectionID = q Then found = True
                If found = True Then
                    myConnections(q).HostAddress = HostAddress
                    myConnections(q).Port = Port
                    myConnections(q).TagZentrale = TagZentrale
                    myConnections(q).TagClient = TagClient
                    DoConnect(q)
                    ConnectToHost = True
                    Exit Function
                End If
            Next
            If found = False Then ConnectToHost = False : Exit Function
        Catch ex As Exception
            doLog("ERROR Connect toHost " & ex.ToString)
        End Try


    End Function

    Function Send(ByVal ConnectionID As Integer, ByVal StringToSend As String) As Boolean
        Try
            ' An ID out of range throws here. The handler swallows it, so the result stays at its
            ' default, False.
            If myConnections(ConnectionID).isConnected Then
                DoSend(ConnectionID, StringToSend)
                Send = True
            Else
                Send = False
            End If

        Catch ex As Exception
        End Try
    End Function
    Function FindConnection(ByVal TagZentrale As Integer, ByVal TagClient As Integer) As Integer
        ' Funktion sucht nach den Laufzeitverbindungen
        ' auf Basis der vergebenen ZentraleTag und ClientTag

        Dim freeSocket As Integer = -1
        Try

            For q = 0 To UBound(myConnections)
                ' Returns the first slot whose tags match, else the first free slot, else -1. Free
                ' slots have TagClient 0, so a search for TagClient 0 can match a free slot.
                If myConnections(q).Port = 0 Then
                    If freeSocket = -1 Then freeSocket = q
                End If
                If myConnections(q).TagZentrale = TagZentrale Then
                    If myConnections(q).TagClient = TagClient Then
                        Return q
                    End If
                End If
            Next
            FindConnection = freeSocket ' kein Socket gefunden, eine freie Vrbindungsnummer liefern

        Catch ex As Exception
        End Try

    End Function
    Function SendTag(ByVal TagZentrale As Integer, ByVal TagClient As Integer, ByVal StringToSend As String) As Boolean
        ' Funktion sucht nach den Laufzeitverbindungen
        ' auf Basis der vergebenen Namen
        Dim found As Boolean
        Try
            For q = 0 To UBound(myConnections)
                If myConnections(q).TagZentrale = TagZentrale Then
                    If myConnections(q).TagClient = TagClient Then
                        found = True
                        DoSend(q, StringToSend)
                        SendTag = True
                        Exit Function
                    End If
                End If
            Next
            ' Only the first slot with matching tags is sent to. True means the send was
            ' attempted, not that the socket was connected.
            If found = False Then SendTag = False : Exit Function
        Catch ex As Exception
        End Try

    End Function
    Function CloseSocket(ByVal ConnectionID As Integer) As Boolean
        Try


            If ConnectionID >= 0 _
            And ConnectionID <= UBound(myConnections) Then
                Dim wasConnected As Boolean = myConnections(ConnectionID).isConnected
                CloseConnection(ConnectionID, False)
                If wasConnected = True Then
                    CloseSocket = True
                    Exit Function
                End If
            End If
        Catch ex As Exception
        End Try

    End Function
    Private Sub EventConnection(ByVal ConnectionID As Integer)
        RaiseEvent Connection(ConnectionID)
    End Sub

    Private Sub EventConnectionClosed(ByVal ConnectionID As Integer)
        RaiseEvent ConnectionClosed(ConnectionID)
    End Sub

    Private Sub EventConnectionFailed(ByVal ConnectionID As Integer, ByVal err As String)
        RaiseEvent ConnectionFailed(ConnectionID, err)
    End Sub

    ''' <summary>
    ''' Overridable, so a derived class can handle packets before or instead of raising the event.
    ''' </summary>
    Protected Overridable Sub EventPacketReceived(ByVal ConnectionID As Integer, ByVal Packet As String)
        RaiseEvent PacketReceived(ConnectionID, Packet)
    End Sub

    Protected Overridable Sub EventPacketReceivedBytes(ByVal ConnectionID As Integer, ByVal Packet() As Byte)
        RaiseEvent PacketReceivedBytes(ConnectionID, Packet)
    End Sub

    Protected Sub EventLogMessage(ByVal ConnectionID As Integer, ByVal Message As String)
        RaiseEvent LogMessage(ConnectionID, Message)
    End Sub
    Private Function IsIPaddress(ByVal WhichString As String) As Boolean
        ' Ist eine IP oder ein Domainname ?
        If Len(WhichString) > 0 Then
            If Asc(Left(WhichString, 1)) >= 48 And Asc(Left(WhichString, 1)) <= 57 Then
                Return (True)
            Else
                Return (False)
            End If
        Else
            Return (False)
        End If
    End Function
    Private Sub DoConnect(ByVal ConnectionID As Integer)
        ' The worker gets a reference to the same myConnections array, so its writes to the slot
        ' reach this class. InitIPcomm must therefore run before any connect: ReDim Preserve
        ' builds a new array, and running threads keep the array they were given.
        Dim tConnect As New Thread(AddressOf (New ConnectThread(Me, myConnections, ConnectionID)).Connect)
        tConnect.Start()
    End Sub
    Private Sub DoSend(ByVal WhichConnection As Integer, ByVal StringToSend As String)
        Try
            Dim strBytes() As Byte = Encoding.Default.GetBytes(StringToSend)
            ' The send is skipped when the socket is not connected. A null socket throws, and the
            ' error is swallowed.
            If myConnections(WhichConnection).mySocket.Connected Then
                myConnections(WhichConnection).mySocket.Send(strBytes, strBytes.Length, SocketFlags.None)
            End If
        Catch ex As Exception
        End Try
    End Sub
    Private Sub CloseConnection(ByVal whichConnection As Integer, ByVal RaiseCloseEvent As Boolean)
        'This function closes a connection and cleans up. By setting RaiseCloseEvent to false, the connectionclosed
        'event will not be raised by this routine. You want to do this when *you* closed the connection (since you
        '*know* YOU closed it).
        Try
            EventLogMessage(whichConnection, "CloseConnection " & CStr(whichConnection))
            doLog("CloseConnection " & CStr(whichConnection))
            ' When called from ReceiveThread, this event and the other events fire on a background
            ' thread, not on the caller's thread.
            If RaiseCloseEvent Then
                RaiseEvent ConnectionClosed(whichConnection)
            End If
            Try
                If Not IsNothing(myConnections(whichConnection).mySocket) Then
                    Try
                        If myConnections(whichConnection).mySocket.Connected Then myConnections(whichConnection).mySocket.Shutdown(SocketShutdown.Both)
                    Catch
                    End Try
                    ' Close sits outside the inner Try. If it throws, the outer handler swallows
                    ' the error and the fields below are still reset.
                    myConnections(whichConnection).mySocket.Close()

                End If
            Catch ex As Exception
            End Try
            myConnections(whichConnection).isConnected = False
            myConnections(whichConnection).HostAddress = ""
            ' Port Nothing is 0, and a Port of 0 marks the slot as free for ConnectToHost(-1) and
            ' FindConnection.
            myConnections(whichConnection).Port = Nothing
            myConnections(whichConnection).Connecting = Nothing
            myConnections(whichConnection).Tag = ""
            myConnections(whichConnection).TagClient = Nothing
            ' TagZentrale is cleared only when the close event is raised. After a failed connect
            ' (RaiseCloseEvent False) the slot keeps its TagZentrale but TagClient becomes 0.
            If RaiseCloseEvent Then myConnections(whichConnection).TagZentrale = Nothing

        Catch ex As Exception
            doLog("ERROR CloseConnection " & ex.ToString)
        End Try
    End Sub

    Public Shared Sub doLog(ByVal was As String)
    End Sub
    ' ""''''' HILFSKLASSEN START

    Private Class ReceiveThread


        ' """ OBJEKTZUORDNUNG """
        Private ConnectionID As Integer
        Private lep As IPEndPoint
        Private ConnectionAddress As String
        Private myConnections() As Struct_myConnection

        Private client As IPcomm
        Public Sub New(ByRef aClient As IPcomm, ByRef Connections() As Struct_myConnection, ByVal Connection As Integer)
            ConnectionID = Connection
            myConnections = Connections
            client = aClient
        End Sub
        Public Sub Read()
            Dim bytesIn As Integer
            Dim myBtArray() As Byte
            ' This needs mySocket and myBuffer to be set. It runs only after a successful Connect
            ' on a slot that InitIPcomm has prepared.
            client.EventLogMessage(ConnectionID, "Begin Read ConnectionID " & CStr(ConnectionID) & " Socket.connected " & CStr(myConnections(ConnectionID).mySocket.Connected) & " Bufsize " & myConnections(ConnectionID).myBuffer.Length)

            Try
                While (True)
                    Try
                        ' Receive blocks until data arrives. It returns 0 when the remote side
                        ' closes, which ends the loop; a closed or disposed socket throws, which
                        ' also ends the loop.
                        bytesIn = myConnections(ConnectionID).mySocket.Receive(myConnections(ConnectionID).myBuffer, myConnections(ConnectionID).myBuffer.Length, SocketFlags.None)
                        If bytesIn < 0 Then
                            Exit While
                        ElseIf bytesIn > 0 Then 'Ensure we actually got something before trying to parse it.
                            If client.onlyReceiveAsBytearray Then
                                ' The copy holds exactly bytesIn bytes in a new array, because
                                ' myBuffer is overwritten by the next Receive. For example, 120
                                ' bytes gives Packet(0 To 119).
                                ReDim myBtArray(bytesIn - 1)
                                Array.Copy(myConnections(ConnectionID).myBuffer, 0, myBtArray, 0, bytesIn)
                                client.EventPacketReceivedBytes(ConnectionID, myBtArray)
                            Else
                                ' Encoding.Default (the system ANSI code page) matches DoSend, so
                                ' text survives a round trip on the same machine.
                                client.EventPacketReceived(ConnectionID, Encoding.Default.GetString(myConnections(ConnectionID).myBuffer, 0, bytesIn))
                            End If
                        Else
                            Exit While
                        End If
                    Catch ex As Exception
                        Exit While
                    End Try
                    ' A 10 ms pause between reads. Data that arrives in the meantime waits in the
                    ' socket buffer and is not lost.
                    System.Threading.Thread.Sleep(10)
                End While
            Catch ex As Exception
                client.EventLogMessage(ConnectionID, "ReadException:" & ex.ToString)
            End Try
            client.EventLogMessage(ConnectionID, "End Read:" & CStr(ConnectionID))
            ' Every way out of the read loop ends here, so ConnectionClosed is raised and the slot
            ' is freed once per connection, on this worker thread.
            client.CloseConnection(ConnectionID, True)
        End Sub
    End Class

    Private Class ConnectThread
        ' """ OBJEKTZUORDNUNG """
        Private ConnectionID As Integer
        Private lep As IPEndPoint
        Private ConnectionAddress As String
        Private myConnections() As Struct_myConnection

        Private client As IPcomm

        Public Sub New(ByRef aClient As IPcomm, ByRef Connections() As Struct_myConnection, ByVal Connection As Integer)
            ConnectionID = Connection
            myConnections = Connections
            client = aClient
        End Sub
        Public Sub Connect()
            'Connects to a specific host. This function only executes when called in it's own thread.
            Dim hostEntry As IPHostEntry
            Dim myReceiveThread As ReceiveThread
            Dim tReceive As System.Threading.Thread
            Try
                ConnectionAddress = myConnections(ConnectionID).HostAddress

                client.EventLogMessage(ConnectionID, "Connect IP:" & ConnectionAddress & " ID:" & CStr(ConnectionID))
                'resolve the host
                If client.IsIPaddress(ConnectionAddress) Then
                    'this is an IP address...
                    lep = New IPEndPoint(IPAddress.Parse(myConnections(ConnectionID).HostAddress), myConnections(ConnectionID).Port)
                Else
                    'do an IP lookup to get the actual IP address.
                    hostEntry = Dns.GetHostEntry(ConnectionAddress)
                    ' The socket below is InterNetwork (IPv4), so the first IPv4 address is used.
                    lep = New IPEndPoint(Array.Find(hostEntry.AddressList, Function(a) a.AddressFamily = AddressFamily.InterNetwork), myConnections(ConnectionID).Port)
                End If
                'Now let's do the connect
                myConnections(ConnectionID).mySocket = New Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp)
                myConnections(ConnectionID).Connecting = True
                ' Connect blocks this worker thread. Connecting stays True for that time, so
                ' Connecting and ConnectingTag report it.
                myConnections(ConnectionID).mySocket.Connect(lep)

                'Try to determine if the socket is actually connected...
                If Not myConnections(ConnectionID).mySocket.Connected Then
                    'No dice, throw an error to the client.
                    client.EventLogMessage(ConnectionID, "Connecting Failed")
                    client.CloseConnection(ConnectionID, False)
                Else
                    'Yay, we're connected.                    
                    client.EventLogMessage(ConnectionID, "Connected")
                    ' isConnected is set before the Connection event, so handlers can already call
                    ' Send.
                    myConnections(ConnectionID).isConnected = True
                    myConnections(ConnectionID).Connecting = False
                    client.EventConnection(ConnectionID)
                    'Next, fire up a thread to monitor activity on this connection
                    myReceiveThread = New ReceiveThread(client, myConnections, ConnectionID)
                    tReceive = New Threading.Thread(AddressOf myReceiveThread.Read)
                    tReceive.Start() 'Execute the Read function on a thread
                End If
            Catch ex As Exception
                'Uh oh. Something went wrong trying to connect. Throw an error to the client and cleanup.
                client.EventLogMessage(ConnectionID, "Connecting Failed" & CStr(ConnectionID))
                client.EventConnectionFailed(ConnectionID, ex.ToString)
                ' CloseConnection below resets Connecting to False, so the slot ends up neither
                ' connecting nor connected.
                myConnections(ConnectionID).Connecting = True
                client.CloseConnection(ConnectionID, False)
            End Try
            client.EventLogMessage(ConnectionID, "Connect Thread End")
        End Sub
    End Class






End Class
