Option Explicit On

Imports System.Net.Sockets

<ComClass(IPCommServer.ClassId, IPCommServer.InterfaceId, IPCommServer.EventsId)> _
Public Class IPCommServer


#Region "COMClass"

    ' These GUIDs provide the COM identity for this class 
    ' and its COM interfaces. If you change them, existing 
    ' clients will no longer be able to access the class.
    Friend Const ClassId As String = "628E47CF-805B-4f58-94F5-ACA19560661F"
    Friend Const InterfaceId As String = "F5690039-B2BB-49be-A774-21069270C81A"
    Friend Const EventsId As String = "F5EE5F47-C0DF-4eee-AE1E-ADC626411BF3"

#End Region


    ''' <summary>
    ''' This is a value type. Fields must be changed through myConnections(i) directly, because a
    ''' copy in a local variable would change only the copy.
    ''' </summary>
    Private Structure Struct_myConnection
        Dim ClientAddress As String
        Dim isConnected As Boolean
        Dim mySocket As TcpClient
        Dim Tag As String
        Dim ThreadHashCode As Int32
        Dim ClientThread As System.Threading.Thread
        Dim LastMessageTicks As Int32
        Dim lastConnectTicks As Int32
        Dim lastResponseTicks As Int32
    End Structure
    Private myConnections() As Struct_myConnection
    Private myPort As Int32
    Private myTimeout As Int32
    Private myServerAddress As String
    Dim myLORVITOR As New NOXclass
    Private myListenForConnectionsThread As System.Threading.Thread
    Private PCifListner As TcpListener
    Private DoCloseAll As Boolean
    Private myTimerThread As System.Threading.Thread
    Private onlyReceiveAsBytearray As Boolean

    Public Property lastConnectTicks(ByVal ConnectionID As Integer) As Integer
        Get
            ' Out-of-range IDs read as -1, and writes to them are ignored.
            If ConnectionID <= UBound(myConnections) Then
                Return myConnections(ConnectionID).lastConnectTicks
            Else
                Return -1
            End If
        End Get
        Set(ByVal Value As Integer)
            If ConnectionID <= UBound(myConnections) Then
                myConnections(ConnectionID).lastConnectTicks = Value
            End If
        End Set
    End Property

    Public Property lastResponseTicks(ByVal ConnectionID As Integer) As Integer
        Get
            If ConnectionID <= UBound(myConnections) Then
                Return myConnections(ConnectionID).lastResponseTicks
            Else
                Return -1
            End If
        End Get
        Set(ByVal Value As Integer)
            If ConnectionID <= UBound(myConnections) Then
                myConnections(ConnectionID).lastResponseTicks = Value
            End If
        End Set
    End Property

    Private Function CurrentTicks() As Integer
        Return myLORVITOR.SystemTicks
    End Function

    Private Sub myTimer()
        'keep track of connection timeouts here
        Try
            While DoCloseAll = False
                System.Threading.Thread.Sleep(1000)
                ' A Timeout of 0 or less turns off the idle check.
                If Me.myTimeout > 0 Then
                    Dim idx As Int32
                    Dim ct As Int32 = Me.CurrentTicks
                    For idx = 0 To UBound(myConnections)
                        Try
                            ' Math.Abs measures the gap between the two tick values whichever way
                            ' round it falls. A slot with no socket is skipped by the next check,
                            ' whatever its stored ticks are.
                            If Math.Abs(ct - myConnections(idx).LastMessageTicks) > Me.myTimeout Then
                                If IsNothing(myConnections(idx).mySocket) = False Then
                                    Try
                                        ' Each closing step has its own Try so that a failed
                                        ' Shutdown still lets Close run. The slot becomes free
                                        ' again only when mySocket is set to Nothing. isConnected
                                        ' stays True here and no ConnectionClosed is raised. The
                                        ' client thread's Receive then fails, its loop ends, and
                                        ' that thread raises ConnectionClosed and clears the slot.
                                        If myConnections(idx).mySocket.Client.Connected Then myConnections(idx).mySocket.Client.Shutdown(SocketShutdown.Both)
                                    Catch e As Exception
                                    End Try
                                    Try
                                        myConnections(idx).mySocket.Client.Close()
                                    Catch e As Exception
                                    End Try
                                    myConnections(idx).mySocket.Close()
                                    myConnections(idx).mySocket = Nothing
                                End If
                            End If
                        Catch e As Exception
                        End Try
                    Next
                End If
            End While
        Catch e As Exception
            RaiseEvent ExceptionError("MyTimer Error:" & e.ToString)
        End Try
    End Sub


    ''' <summary>
    ''' These events are raised from the timer, listener and client threads, not from the thread
    ''' that created the object.
    ''' </summary>
    Public Event Connection(ByVal ConnectionID As Int32, ByVal byIPaddress As String)
    Public Event ConnectionFailed(ByVal ErrorMessage As String)
    Public Event ConnectionClosed(ByVal ConnectionID As Int32, ByVal FromIPaddress As String)
    Public Event ExceptionError(ByVal ErrorMessage As String)
    Public Event PacketReceived(ByVal ConnectionID As Int32, ByVal FromIPaddress As String, ByVal Packet As String)
    Public Event PacketReceivedBytes(ByVal ConnectionID As Int32, ByVal FromIPaddress As String, ByVal Packet() As Byte)
    Public Event LogMessage(ByVal Message As String)
    Public Event ConnectionTimeout()

    Public ReadOnly Property CurrentConnections() As Int32
        Get
            Try
                Dim idx As Int32
                Dim currConnections As Int32
                ' Only slots holding a socket are counted. A slot closed by the idle timer drops
                ' out here before its isConnected is cleared.
                For idx = 0 To UBound(myConnections)
                    If IsNothing(myConnections(idx).mySocket) = False Then
                        currConnections += 1
                    End If
                Next
                Return currConnections
            Catch e As Exception
                RaiseEvent ExceptionError("GetCurrentConnections Error:" & e.ToString)
            End Try
        End Get
    End Property

    Public ReadOnly Property NumberOfConnections() As Int32
        Get
            Return myConnections.Length
        End Get
    End Property

    Public Property Tag(ByVal ConnectionID As Int32) As String
        Get
            ' Out-of-range IDs read as an empty string, and writes to them are ignored.
            If ConnectionID <= UBound(myConnections) Then
                Return myConnections(ConnectionID).Tag
            Else
                Return ""
            End If
        End Get
        Set(ByVal Value As String)
            If ConnectionID <= UBound(myConnections) Then
                myConnections(ConnectionID).Tag = Value
            End If
        End Set
    End Property

    Public Property Port() As Int32
        Get
            Return myPort
        End Get
        Set(ByVal Value As Int32)
            myPort = Value
        End Set
    End Property

    Public Property ServerAddress() As String
        Get
            Return myServerAddress
        End Get
        Set(ByVal Value As String)
            myServerAddress = Value
        End Set
    End Property

    Public ReadOnly Property Connected(ByVal ConnectionID As Int32) As Boolean
        Get
            Try
                If ConnectionID <= UBound(myConnections) Then
                    Return myConnections(ConnectionID).isConnected
                Else
                    Return False
                End If
            Catch e As Exception
                RaiseEvent ExceptionError("GetConnected Error:" & e.ToString)
            End Try
        End Get
    End Property

    Public ReadOnly Property ClientAddress(ByVal ConnectionID As Int32) As String
        Get
            Try
                If ConnectionID <= UBound(myConnections) Then
                    Return myConnections(ConnectionID).ClientAddress
                Else
                    Return ""
                End If
            Catch e As Exception
                RaiseEvent ExceptionError("GetClientAddress Error:" & e.ToString)
                Return ""
            End Try
        End Get
    End Property
    '********************************************
    '* The Timeout property tells the component to
    '* halt socket communications if no data has
    '* been sent or received within this number
    '* of seconds.
    '********************************************
    Public Property Timeout() As Int32
        Get
            Return myTimeout
        End Get
        Set(ByVal Value As Int32)
            myTimeout = Value
        End Set
    End Property
    '********************************************
    '* InitIPcommServer(ByVal maxConnections As Int32, ByVal receiveAsByteArray As Boolean)
    '* InitIPcommServer Initializes the class, and
    '* allocates maxConnections ports for use.
    '********************************************
    Public Sub InitIPcommServer(ByVal maxConnections As Int32, ByVal receiveAsByteArray As Boolean)
        Try
            onlyReceiveAsBytearray = receiveAsByteArray
            ' This overwrites any Timeout set before initialisation with 60.
            myTimeout = 60
            ' maxConnections 10 gives slots 0 to 9. Members that call UBound fail until this has
            ' run. Preserve keeps existing slots if this is called again.
            ReDim Preserve myConnections(maxConnections - 1)
            myTimerThread = New System.Threading.Thread(AddressOf myTimer)
            myTimerThread.Start()
        Catch e As Exception
            RaiseEvent ExceptionError("InitIPcommServer Error:" & e.ToString)
        End Try
    End Sub
    '********************************************
    '* Dispose()
    '* Cleans up the socket and the dynamically
    '* allocated memory.
    '********************************************
    Public Sub Dispose()
        Dim idx As Int32
        ' Stops the listener, the timer and the client threads first.
        CloseAll()
        For idx = 0 To UBound(myConnections)
            If IsNothing(myConnections(idx).mySocket) = False Then
                Try
                    Try
                        If myConnections(idx).mySocket.Client.Connected Then myConnections(idx).mySocket.Client.Shutdown(SocketShutdown.Both)
                    Catch e As Exception
                    End Try
                    Try
                        myConnections(idx).mySocket.Client.Close()
                    Catch e As Exception
                    End Try
                Catch e As Exception
                    myConnections(idx).mySocket.Close()
                End Try
            End If
            myConnections(idx).mySocket = Nothing
        Next
        ' After this line, members that use myConnections fail or raise ExceptionError.
        myConnections = Nothing
    End Sub
    '********************************************
    '* ListenForConnections()
    '* Opens an socket (on the port you selected
    '* with the Port property) that waits for
    '* clients making a requests.
    '********************************************
    Public Function ListenForConnections() As Boolean
        Try
            If myPort > 0 Then
                myListenForConnectionsThread = New System.Threading.Thread(AddressOf StartListenForConnections)
                ' True means only that the listening thread started. Binding and accepting happen
                ' on that thread.
                myListenForConnectionsThread.Start()
                Return True
            Else
                Return False
            End If
        Catch e As Exception
            RaiseEvent ExceptionError("ListenForConnections Error:" & e.ToString)
        End Try
    End Function
    Private Sub StartListenForConnections()
        Try
            Dim i As Integer
            ' Slots still marked connected are closed before listening starts, without raising
            ' ConnectionClosed.
            For i = 0 To UBound(myConnections)
                If myConnections(i).isConnected = True Then
                    CloseConnection(i, False)
                End If
            Next
            Dim ipAddress As System.Net.IPAddress
            Try
                If Len(myServerAddress) > 0 Then
                    ipAddress = System.Net.IPAddress.Parse(myServerAddress)
                Else
                    ' An empty ServerAddress listens on every IPv4 interface.
                    ipAddress = System.Net.IPAddress.Parse("0.0.0.0")
                End If
            Catch ex As Exception
                ' ListenForConnections has already returned True by now, so this event is the only
                ' sign that listening failed.
                RaiseEvent ExceptionError("Can't listen on IP " & myServerAddress)
                Exit Sub
            End Try
            Try
                PCifListner = New TcpListener(ipAddress, myPort)
                PCifListner.Start()
            Catch ex As Exception
                RaiseEvent ExceptionError("Can't listen on IP " & myServerAddress)
                Exit Sub
            End Try


            Do Until DoCloseAll = True
                Dim acceptedTCPclient As TcpClient
                Try
                    Dim remoteEndPoint As System.Net.IPEndPoint
                    Dim foundSpot As Boolean = False
                    Dim freeSlot As Int32

                    acceptedTCPclient = PCifListner.AcceptTcpClient()
                    'look for an open place to put our new connection
                    For i = 0 To UBound(myConnections)
                        ' A slot counts as free only when mySocket is Nothing. isConnected is not
                        ' checked here.
                        If IsNothing(myConnections(i).mySocket) Then
                            freeSlot = i
                            foundSpot = True
                            Exit For
                        End If
                    Next
                    If foundSpot = True Then
                        ' The ticks are set before the socket, so the idle timer never judges the
                        ' new client by the previous client's ticks.
                        myConnections(freeSlot).LastMessageTicks = CurrentTicks()
                        myConnections(freeSlot).mySocket = acceptedTCPclient
                        remoteEndPoint = myConnections(freeSlot).mySocket.Client.RemoteEndPoint
                        myConnections(freeSlot).ClientAddress = remoteEndPoint.Address.ToString
                        myConnections(freeSlot).isConnected = True

                        '   called when a connection is accepted
                        RaiseEvent Connection(freeSlot, myConnections(freeSlot).ClientAddress)
                        ' This runs only after the Connection handlers return. Until then, no
                        ' other client is accepted and this client's receive thread has not
                        ' started.
                        myConnections(freeSlot).LastMessageTicks = CurrentTicks()
                        myConnections(freeSlot).ClientThread = New System.Threading.Thread(AddressOf CreateClientThread)
                        ' The hash code is stored before Start, because CreateClientThread finds
                        ' its own slot by matching its thread's hash code against this field.
                        myConnections(freeSlot).ThreadHashCode = myConnections(freeSlot).ClientThread.GetHashCode()
                        myConnections(freeSlot).ClientThread.Start()
                    Else
                        acceptedTCPclient.Close()
                        RaiseEvent ConnectionFailed("No more connections available")
                    End If

                Catch e As Exception
                    acceptedTCPclient = Nothing
                    ' CloseAll stops the listener, which makes AcceptTcpClient throw. DoCloseAll
                    ' is checked first so that this path exits instead of restarting the listener.
                    If DoCloseAll Then Exit Do
                    ' Any other accept error restarts the listener and pauses 10 ms before the
                    ' next accept.
                    PCifListner.Stop()
                    PCifListner.Start()
                    System.Threading.Thread.Sleep(10)
                End Try
            Loop
        Catch e As Exception
            RaiseEvent ExceptionError("StartListenForConnections Error:" & e.ToString)
        End Try
    End Sub
    '********************************************
    '* Send(ByVal ConnectionID As Int32, ByVal StringToSend As String)
    '* Sends StringtoSend to which you open with
    '* ConnectionID.
    '********************************************
    Public Function Send(ByVal ConnectionID As Int32, ByVal StringToSend As String) As Boolean
        Try
            If IsNothing(myConnections) = False Then
                If IsNothing(myConnections(ConnectionID)) = False Then
                    ' True means the text was handed to DoSend. Write errors arrive only through
                    ' ExceptionError.
                    If myConnections(ConnectionID).isConnected Then
                        Me.DoSend(ConnectionID, StringToSend)
                        Return True
                    Else
                        Return False
                    End If
                End If
            End If
        Catch e As Exception
            RaiseEvent ExceptionError("Send Error:" & e.ToString)
        End Try
    End Function
    '********************************************
    '* SendToIPaddress(ByVal IPaddress As String, ByVal StringToSend As String)
    '* Sends StringtoSend to every connection
    '* from IPaddress.
    '********************************************
    Public Function SendToIPaddress(ByVal IPaddress As String, ByVal StringToSend As String) As Boolean
        Try
            If IsNothing(myConnections) = False Then
                Dim i As Integer
                Dim sent As Boolean
                For i = 0 To UBound(myConnections)
                    ' ClientAddress stays set after a close, so only connected slots count.
                    If myConnections(i).ClientAddress = IPaddress And myConnections(i).isConnected Then
                        Me.DoSend(i, StringToSend)
                        sent = True
                    End If
                Next
                Return sent
            End If
        Catch e As Exception
            RaiseEvent ExceptionError("Send Error:" & e.ToString)
        End Try
    End Function
    '********************************************
    '* CloseAll()
    '* Closes down the client threads and sockets.
    '********************************************
    Public Sub CloseAll()
        Dim idx As Int32
        ' The flag is set before the listener stops, so the accept loop's catch sees it and exits.
        DoCloseAll = True
        System.Threading.Thread.Sleep(200)
        Try
            PCifListner.Stop()
            PCifListner = Nothing
        Catch e As Exception
        End Try
        For idx = 0 To UBound(myConnections)
            Try
                ' Closing the socket first makes a blocked Receive return. Abort then ends any
                ' client thread that is still running.
                CloseSocket(idx)
                If IsNothing(myConnections(idx).ClientThread) = False Then
                    myConnections(idx).ClientThread.Abort()
                End If
            Catch e As Exception
            End Try
        Next
        Try
            If IsNothing(myListenForConnectionsThread) = False Then
                myListenForConnectionsThread.Abort()
            End If
        Catch e As Exception
        End Try
    End Sub
    '********************************************
    '* CloseSocket(ByVal ConnectionID As Int32)
    '* Closes down one socket identified by
    '* ConnectionID.
    '********************************************
    Public Function CloseSocket(ByVal ConnectionID As Int32) As Boolean
        Try
            Dim wasConnected As Boolean = myConnections(ConnectionID).isConnected
            CloseConnection(ConnectionID, False)
            If wasConnected Then
                Return True
            Else
                Return False
            End If
        Catch e As Exception
            RaiseEvent ExceptionError("CloseSocket Error:" & e.ToString)
        End Try
    End Function
    '********************************************
    '* DoSend(ByVal WhichConnection As Int32, ByVal StringToSend As String)
    '* Sends StringtoSend to which you open with
    '* WhichConnection. This is called thru Send
    '* and SendToIPaddress
    '********************************************
    Private Sub DoSend(ByVal WhichConnection As Int32, ByVal StringToSend As String)
        Try
            Dim byteArray() As Byte
            ' The same encoding is used for PacketReceived, so text converts the same way in both
            ' directions on one machine.
            byteArray = System.Text.Encoding.Default.GetBytes(StringToSend)

            ' A slot that is closing or closed has no socket, so nothing is sent.
            If IsNothing(myConnections(WhichConnection).mySocket) Then Exit Sub
            If myConnections(WhichConnection).mySocket.Client.Connected Then
                myConnections(WhichConnection).mySocket.GetStream.Write(byteArray, 0, byteArray.Length)
                myConnections(WhichConnection).mySocket.GetStream.Flush()
                myConnections(WhichConnection).LastMessageTicks = Me.CurrentTicks
            End If

        Catch e As Exception
            RaiseEvent ExceptionError("DoSend Error:" & e.ToString)
        End Try
    End Sub
    Private Sub Async_Send_Receive(ByVal ar As System.IAsyncResult)
    End Sub
    ''' <summary>
    ''' Every caller in this class passes False for RaiseCloseEvent. ClientAddress is kept and Tag
    ''' is cleared.
    ''' </summary>
    Private Sub CloseConnection(ByVal whichConnection As Int32, ByVal RaiseCloseEvent As Boolean)
        Try
            If RaiseCloseEvent Then
                RaiseEvent ConnectionClosed(whichConnection, myConnections(whichConnection).ClientAddress)
            End If
            Try
                If IsNothing(myConnections(whichConnection).mySocket) = False Then
                    If IsNothing(myConnections(whichConnection).mySocket.Client) = False Then
                        Try
                            If myConnections(whichConnection).mySocket.Client.Connected Then myConnections(whichConnection).mySocket.Client.Shutdown(SocketShutdown.Both)
                        Catch e As Exception
                        End Try
                        Try
                            myConnections(whichConnection).mySocket.Client.Close()
                        Catch e As Exception
                        End Try
                    End If
                    myConnections(whichConnection).mySocket.Close()
                End If
            Catch e As Exception
            End Try
            ' These resets run even when closing the socket threw, because that part has its own
            ' Try.
            myConnections(whichConnection).mySocket = Nothing
            myConnections(whichConnection).isConnected = False
            myConnections(whichConnection).Tag = ""
        Catch e As Exception
            RaiseEvent ExceptionError("CloseConnection Error:" & e.ToString)
        End Try
    End Sub
    '********************************************
    '* CreateClientThread Handles the starting of
    '* threads to accept connections and receive
    '* client input. This creates the client/server
    '* relationship with the ClientThread sub's.
    '* after it loops thru and finds what connKy
    '* the client thread hashcode matches, it initiates
    '* the client thread loop, which can be exited
    '* by closing the socket, or calling CloseAll.
    '********************************************
    Private Sub CreateClientThread()
        Try
            Dim foundConnKy As Boolean = False
            Dim ConnKy As Int16
            Dim i As Int32
            For i = 0 To UBound(myConnections)
                If myConnections(i).ThreadHashCode = System.Threading.Thread.CurrentThread.GetHashCode Then
                    ConnKy = i
                    foundConnKy = True
                    Exit For
                End If
            Next
            ' A thread whose hash code is in no slot ends at once without touching any connection.
            If foundConnKy = False Then
                Exit Sub
            End If
            ' VB array bounds are inclusive, so this buffer holds 2049 bytes. That is the most one
            ' Receive call can return.
            Dim byteArray(2048) As Byte
            Dim count As Int32
            ' The thread reads only the socket it was started for; the idle timer may give the slot
            ' to a new client before this thread ends.
            Dim ownSocket As TcpClient = myConnections(ConnKy).mySocket
            While DoCloseAll = False
                Try
                    RaiseEvent LogMessage("Begin Receive")
                    Try
                        count = ownSocket.Client.Receive(byteArray, byteArray.Length, SocketFlags.None)
                    Catch ex As Exception
                        count = 0
                    End Try
                    ' A count of 0 means the peer closed the connection or Receive threw (see the
                    ' catch above). Both cases end the loop.
                    If count > 0 Then

                        If onlyReceiveAsBytearray Then
                            ' The upper bound count - 1 gives exactly count elements. For example,
                            ' count 5 gives indices 0 to 4, so no stale buffer bytes reach the
                            ' handler.
                            Dim VB6Bytes(count - 1) As Byte
                            Array.Copy(byteArray, 0, VB6Bytes, 0, count)
                            RaiseEvent PacketReceivedBytes(ConnKy, myConnections(ConnKy).ClientAddress, VB6Bytes)
                        Else
                            ' Each Receive raises one event. TCP keeps no message boundaries, so
                            ' one event may hold part of a client's send, or several sends.
                            RaiseEvent PacketReceived(ConnKy, myConnections(ConnKy).ClientAddress, System.Text.Encoding.Default.GetString(byteArray, 0, count))
                        End If

                        myConnections(ConnKy).LastMessageTicks = Me.CurrentTicks
                    Else
                        Exit While
                    End If
                Catch se As SocketException
                    RaiseEvent LogMessage("Socket Exeption:" & se.ToString)
                    ' Only error code 10004 keeps the loop receiving. Any other socket error ends
                    ' it.
                    If se.ErrorCode <> 10004 Then
                        Exit While
                    End If
                Catch ex As Exception
                    RaiseEvent LogMessage("Receive Exeption:" & ex.ToString)
                    Exit While
                End Try
                ' Waits 10 ms between Receive calls.
                System.Threading.Thread.Sleep(10)
            End While
            RaiseEvent LogMessage("Receive Loop Exit")
            ' The event is raised here, and CloseSocket then closes without raising it again. This
            ' path therefore reports a close once, and not for a new client already in the slot.
            If myConnections(ConnKy).mySocket Is Nothing OrElse myConnections(ConnKy).mySocket Is ownSocket Then
                RaiseEvent ConnectionClosed(ConnKy, myConnections(ConnKy).ClientAddress)
                CloseSocket(ConnKy)
            End If
        Catch e As Exception
            RaiseEvent LogMessage("CreateClientThread Error:" & e.ToString)
            RaiseEvent ExceptionError("CreateClientThread Error:" & e.ToString)
        End Try
    End Sub


End Class
