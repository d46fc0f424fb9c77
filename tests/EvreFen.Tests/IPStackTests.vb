Imports System.Collections.Concurrent
Imports System.Net
Imports System.Net.Sockets

''' <summary>IPClient and IPServer over loopback: levels 0 to 2, watchdog, CUSTOM protocol, restart,
''' debug options, and the frame rules of the receive thread.</summary>
Public Class IPStackTests

    Private Const WaitMs As Integer = 5000

    Private Shared Function Take(Of T)(queue As BlockingCollection(Of T), Optional waitMilliseconds As Integer = WaitMs) As T
        Dim item As T = Nothing
        Assert.True(queue.TryTake(item, waitMilliseconds), "nothing arrived")
        Return item
    End Function

    ''' <summary>An IPServer and an IPClient on a free loopback port; what they raise is queued.
    ''' Received strings are queued as they are, received bytes with "b:" in front.</summary>
    Private NotInheritable Class Peers
        Implements IDisposable

        Public ReadOnly Server As New IPServer()
        Public ReadOnly Client As New IPClient()
        Public ReadOnly Port As Integer = FreePort()
        Public ReadOnly ServerUp As New BlockingCollection(Of IPSession)()
        Public ReadOnly ClientUp As New BlockingCollection(Of Integer)()
        Public ReadOnly ServerGot As New BlockingCollection(Of String)()
        Public ReadOnly ClientGot As New BlockingCollection(Of String)()
        Public ReadOnly ServerMessages As New BlockingCollection(Of IPMessage)()
        Public ReadOnly ServerClosed As New BlockingCollection(Of Integer)()
        Public ReadOnly ClientClosed As New BlockingCollection(Of Integer)()
        Public ReadOnly ClientTimeouts As New BlockingCollection(Of Integer)()
        Public ReadOnly ServerErrors As New BlockingCollection(Of COMMUNICATION_ERROR)()
        Public ReadOnly ClientLog As New ConcurrentQueue(Of String)()
        Public ReadOnly ServerLog As New ConcurrentQueue(Of String)()
        Public ClientId As Integer

        Public Sub New()
            AddHandler Server.IPConnectionEstablishedSession, Sub(session) ServerUp.Add(session)
            AddHandler Server.IPPacketReceived, Sub(id, packet) ServerGot.Add(packet)
            AddHandler Server.IPPacketReceivedBytes, Sub(id As Integer, ByRef packet() As Byte) ServerGot.Add("b:" & Encoding.Default.GetString(packet))
            AddHandler Server.IPMessageReceived, Sub(message) ServerMessages.Add(message)
            AddHandler Server.IPConnectionClosed, Sub(id) ServerClosed.Add(id)
            AddHandler Server.IPCommunicationError, Sub(id, communicationError) ServerErrors.Add(communicationError)
            AddHandler Server.IPLogMessage, Sub(id, message) ServerLog.Enqueue(message)
            AddHandler Client.IPConnectionEstablished, Sub(id, address) ClientUp.Add(id)
            AddHandler Client.IPPacketReceived, Sub(id, packet) ClientGot.Add(packet)
            AddHandler Client.IPPacketReceivedBytes, Sub(id As Integer, ByRef packet() As Byte) ClientGot.Add("b:" & Encoding.Default.GetString(packet))
            AddHandler Client.IPConnectionClosed, Sub(id) ClientClosed.Add(id)
            AddHandler Client.IPConnectionTimeout, Sub(id) ClientTimeouts.Add(id)
            AddHandler Client.IPLogMessage, Sub(id, message) ClientLog.Enqueue(message)
        End Sub

        Public Function Params(level As SECURITY_LEVEL, Optional receiveBytes As Boolean = False, Optional responseTimeout As Integer = 0) As IPParams
            Dim result As New IPParams()
            result.Init(Port, "127.0.0.1", level, SECURITY_LEVEL.UNDEFINED, receiveBytes, responseTimeout)
            Return result
        End Function

        Public Sub Serve(params As IPParams, Optional maxConnections As Integer = 5, Optional altKey As String = "", Optional direction As IPBlowfish.BLOWFISH_ALTKEY_DIRECTION = IPBlowfish.BLOWFISH_ALTKEY_DIRECTION.NONE)
            Server.InitIPServerEx(params, maxConnections, Nothing, Nothing, altKey, direction)
            Assert.True(Server.Accept())
        End Sub

        Public Sub Connect(params As IPParams, Optional altKey As String = "", Optional direction As IPBlowfish.BLOWFISH_ALTKEY_DIRECTION = IPBlowfish.BLOWFISH_ALTKEY_DIRECTION.NONE)
            Client.InitIPClientEx(5, Nothing, Nothing, altKey, direction)
            ClientId = Client.Connect(params)
            Assert.True(ClientId > 0)
        End Sub

        ''' <summary>Waits until both ends are established; returns the server's session.</summary>
        Public Function Up() As IPSession
            Assert.Equal(ClientId, Take(ClientUp))
            Return Take(ServerUp)
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            Client.StopIPClient()
            Server.StopIPServer()
        End Sub
    End Class

    <Fact>
    Public Sub Level0ExchangesStringsAndBytesAsRawAndRawFrameAndReportsClose()
        Using peers As New Peers()
            peers.Serve(peers.Params(SECURITY_LEVEL.LEVEL0_UNENCRYPTED_PLAINTEXT))
            peers.Connect(peers.Params(SECURITY_LEVEL.LEVEL0_UNENCRYPTED_PLAINTEXT, receiveBytes:=True))
            Dim session As IPSession = peers.Up()
            Assert.Equal(PROTOCOL_TYPE.RAW, peers.Server.GetProtocolType(session.ID))

            peers.Client.Send(peers.ClientId, "hello")
            Assert.Equal("hello", Take(peers.ServerGot))
            peers.Server.SendBytes(session.ID, {1, 2, 0, 255})
            Assert.Equal("b:" & Encoding.Default.GetString({1, 2, 0, 255}), Take(peers.ClientGot))

            peers.Client.SetProtocolType(peers.ClientId, PROTOCOL_TYPE.RAW_FRAME)
            peers.Server.SetProtocolType(session.ID, PROTOCOL_TYPE.RAW_FRAME)
            peers.Client.Send(peers.ClientId, "one")
            peers.Client.Send(peers.ClientId, "two")
            Assert.Equal("one", Take(peers.ServerGot))
            Assert.Equal("two", Take(peers.ServerGot))
            peers.Server.Send(session.ID, "three")
            Assert.Equal("b:three", Take(peers.ClientGot))

            peers.Client.Disconnect(peers.ClientId)
            Assert.Equal(peers.ClientId, Take(peers.ClientClosed))
            Assert.Equal(session.ID, Take(peers.ServerClosed))
        End Using
    End Sub

    <Fact>
    Public Sub Level2ExchangesV1AndV2WithStaticAndAlternateKey()
        Using peers As New Peers()
            peers.Serve(peers.Params(SECURITY_LEVEL.LEVEL2_STATIC_KEY_USERCODE))
            peers.Connect(peers.Params(SECURITY_LEVEL.LEVEL2_STATIC_KEY_USERCODE))
            Dim session As IPSession = peers.Up()
            Assert.Equal(CONNECTION_TYPE.BLOWFISH, peers.Client.GetConnectionType(peers.ClientId))
            Assert.Equal(PROTOCOL_TYPE.V1, session.ProtocolType)
            peers.Client.Send(peers.ClientId, "v1 " & Chr(3) & Chr(2) & "end")
            Assert.Equal("v1 " & Chr(3) & Chr(2) & "end", Take(peers.ServerGot))

            peers.Server.SetProtocolType(session.ID, PROTOCOL_TYPE.V2)
            ' The message is framed as V2 and switches the client's session to V2.
            peers.Client.Send(peers.ClientId, New String("x"c, 3000), PROTOCOL_TYPE.V2)
            Assert.Equal(New String("x"c, 3000), Take(peers.ServerGot))
            Assert.True(SpinWait.SpinUntil(Function() peers.Client.GetProtocolType(peers.ClientId) = PROTOCOL_TYPE.V2, WaitMs))
            peers.Server.Send(session.ID, "v2 back")
            Assert.Equal("v2 back", Take(peers.ClientGot))
        End Using

        ' The client encrypts with the alternate key, the server decrypts with it; the other way
        ' goes with the static key. A server that does not expect the alternate key reads nothing.
        For Each serverDirection In {IPBlowfish.BLOWFISH_ALTKEY_DIRECTION.DECRYPTING, IPBlowfish.BLOWFISH_ALTKEY_DIRECTION.NONE}
            Using peers As New Peers()
                peers.Serve(peers.Params(SECURITY_LEVEL.LEVEL2_STATIC_KEY_USERCODE), 5, "ABCDEFGHIJKL", serverDirection)
                peers.Connect(peers.Params(SECURITY_LEVEL.LEVEL2_STATIC_KEY_USERCODE), "ABCDEFGHIJKL", IPBlowfish.BLOWFISH_ALTKEY_DIRECTION.ENCRYPTING)
                Assert.Contains("IP Client setting alt key successful", peers.ClientLog)
                Dim session As IPSession = peers.Up()
                peers.Client.Send(peers.ClientId, "alt")
                peers.Server.Send(session.ID, "static")
                Assert.Equal("static", Take(peers.ClientGot))
                If serverDirection = IPBlowfish.BLOWFISH_ALTKEY_DIRECTION.NONE Then
                    Assert.False(peers.ServerGot.TryTake(Nothing, 1000))
                Else
                    Assert.Equal("alt", Take(peers.ServerGot))
                End If
            End Using
        Next
    End Sub

    <Fact>
    Public Sub WatchdogRaisesTimeoutsAndSendsRandomData()
        ' Response timeout: nothing arrives for more than one tick.
        Using peers As New Peers()
            peers.Serve(peers.Params(SECURITY_LEVEL.LEVEL0_UNENCRYPTED_PLAINTEXT))
            peers.Connect(peers.Params(SECURITY_LEVEL.LEVEL0_UNENCRYPTED_PLAINTEXT, responseTimeout:=1))
            peers.Up()
            Assert.Equal(peers.ClientId, Take(peers.ClientTimeouts))
            Assert.Equal(peers.ClientId, Take(peers.ClientClosed))
        End Using

        ' Connecting timeout: the peer never answers the upgrade request of level 2.
        Using peers As New Peers(), silent As New TcpListenerScope(peers.Port)
            Dim params As IPParams = peers.Params(SECURITY_LEVEL.LEVEL2_STATIC_KEY_USERCODE, responseTimeout:=10)
            params.UpgradeSecurityLevel = SECURITY_LEVEL.LEVEL3_DYNAMIC_KEY_USERCODE
            params.ConnectingTimeout = 1
            peers.Connect(params)
            Assert.Equal(peers.ClientId, Take(peers.ClientTimeouts))
            Assert.Equal(peers.ClientId, Take(peers.ClientClosed))
        End Using

        ' Random data: filler "DUMMY" plus spaces flows from the client.
        Using peers As New Peers()
            peers.Serve(peers.Params(SECURITY_LEVEL.LEVEL0_UNENCRYPTED_PLAINTEXT))
            Dim params As IPParams = peers.Params(SECURITY_LEVEL.LEVEL0_UNENCRYPTED_PLAINTEXT)
            params.RandomDataTicks = 1
            peers.Connect(params)
            peers.Up()
            Assert.StartsWith("DUMMY", Take(peers.ServerGot))
        End Using
    End Sub

    ''' <summary>Listens on the port and never answers.</summary>
    Private NotInheritable Class TcpListenerScope
        Implements IDisposable
        Private ReadOnly myListener As TcpListener
        Public Sub New(port As Integer)
            myListener = New TcpListener(IPAddress.Loopback, port)
            myListener.Start()
        End Sub
        Public Sub Dispose() Implements IDisposable.Dispose
            myListener.Stop()
        End Sub
    End Class

    <Fact>
    Public Sub ServerRefusesRefusedAddressAndConnectionsBeyondMaximum()
        Using peers As New Peers()
            AddHandler peers.Server.IPAcceptIPAddress, Sub(id As Integer, address As String, ByRef accept As Boolean) accept = False
            peers.Serve(peers.Params(SECURITY_LEVEL.LEVEL0_UNENCRYPTED_PLAINTEXT))
            peers.Connect(peers.Params(SECURITY_LEVEL.LEVEL0_UNENCRYPTED_PLAINTEXT))
            Assert.Equal(peers.ClientId, Take(peers.ClientClosed))
            Assert.Equal(1, peers.Server.ListenerConnectionsFailed())
            Assert.Equal(0, peers.ServerUp.Count)
        End Using

        Using peers As New Peers(), second As New Peers()
            peers.Serve(peers.Params(SECURITY_LEVEL.LEVEL0_UNENCRYPTED_PLAINTEXT), maxConnections:=1)
            peers.Connect(peers.Params(SECURITY_LEVEL.LEVEL0_UNENCRYPTED_PLAINTEXT))
            peers.Up()
            second.Connect(peers.Params(SECURITY_LEVEL.LEVEL0_UNENCRYPTED_PLAINTEXT))
            Assert.Equal(second.ClientId, Take(second.ClientClosed))
            Assert.Equal(1, peers.Server.ListenerConnectionsFailed())
            Assert.Equal(1, peers.Server.CurrentConnections())
        End Using
    End Sub

    ''' <summary>CUSTOM protocol of the test: [length][data].</summary>
    Private NotInheritable Class LengthPrefixed
        Inherits IPMessage
        Private myLength As Integer

        Public Sub New(params As IPMessageParams)
            MyBase.New(params)
        End Sub

        Public Overrides Function BytesReceived(bytes As Byte(), params As IPMessageParams) As IPMessage
            Dim message As New LengthPrefixed(params)
            If bytes.Length = 0 OrElse bytes.Length < 1 + bytes(0) Then
                message.StatusCode = IIPProtocol.IPPROTOCOL_STATUS_CODE.FRAME_TO_SHORT
            Else
                message.AddBytes(bytes.Skip(1).Take(bytes(0)).ToArray())
                message.myLength = 1 + bytes(0)
            End If
            Return message
        End Function

        Public Overrides Sub CreateFrame()
            Frame = New Byte() {CByte(DataBytes.Length)}.Concat(DataBytes).ToArray()
            StatusCode = IIPProtocol.IPPROTOCOL_STATUS_CODE.FRAME_OK
        End Sub

        Public Overrides Function Length() As Integer
            Return If(myLength > 0, myLength, DataBytes.Length)
        End Function
    End Class

    <Fact>
    Public Sub CustomProtocolHandedInFramesAndReadsMessages()
        Using peers As New Peers()
            Dim protocol As New LengthPrefixed(New IPMessageParams(PROTOCOL_TYPE.CUSTOM, True, 0))
            Dim serverParams As IPParams = peers.Params(SECURITY_LEVEL.LEVEL0_UNENCRYPTED_PLAINTEXT)
            serverParams.CustomProtocol = protocol
            Dim clientParams As IPParams = peers.Params(SECURITY_LEVEL.LEVEL0_UNENCRYPTED_PLAINTEXT)
            clientParams.CustomProtocol = protocol
            peers.Serve(serverParams)
            peers.Connect(clientParams)
            Dim session As IPSession = peers.Up()
            Assert.Equal(PROTOCOL_TYPE.CUSTOM, session.ProtocolType)

            Dim params As New IPMessageParams(PROTOCOL_TYPE.CUSTOM, True, 0)
            Dim clientSession As IPSession = CType(peers.Client.IPSessions.Item(CStr(peers.ClientId)), IPSession)
            params.Session = clientSession
            For Each word In {"first", "second"}
                Dim message As New LengthPrefixed(params)
                message.AddString(word)
                Assert.Equal(IIPProtocol.IPPROTOCOL_STATUS_CODE.SESSION_ACCEPTED, peers.Client.SendMessage(message))
            Next
            For Each word In {"first", "second"}
                Dim received As IPMessage = Take(peers.ServerMessages)
                Assert.IsType(Of LengthPrefixed)(received)
                Assert.Equal(word, received.DataString)
                Assert.Equal(session.ID, received.ConnectionID)
            Next
        End Using
    End Sub

    <Fact>
    Public Sub StopAndInitAgainWorksOnBothSides()
        Using peers As New Peers()
            For round As Integer = 1 To 2
                peers.Serve(peers.Params(SECURITY_LEVEL.LEVEL2_STATIC_KEY_USERCODE))
                peers.Connect(peers.Params(SECURITY_LEVEL.LEVEL2_STATIC_KEY_USERCODE))
                Dim session As IPSession = peers.Up()
                peers.Client.Send(peers.ClientId, "round " & round)
                Assert.Equal("round " & round, Take(peers.ServerGot))
                peers.Server.Send(session.ID, "back " & round)
                Assert.Equal("back " & round, Take(peers.ClientGot))
                peers.Client.StopIPClient()
                peers.Server.StopIPServer()
                Assert.False(peers.Server.ListenerIsListening())
                Assert.Equal(0, peers.Client.IPSessions.Count())
                Assert.Equal(0, peers.Server.IPSessions.Count())
            Next
        End Using
    End Sub

    <Fact>
    Public Sub DebugOptionsNotificationChangesDebugTypeOfClientAndServer()
        Using peers As New Peers()
            Dim center As New SystemNotificationCenter()
            peers.Client.NotificationAddObserver(center)
            peers.Server.NotificationAddObserver(center)
            ' Removing by name removes every observer of that name.
            center.AddObserver(New SystemNotificationObserver(peers.Client, SYSTEM_NOTIFICATION.NOTIFICATION_DEBUG_OPTIONS_CHANGED, "mine"))
            center.AddObserver(New SystemNotificationObserver(peers.Server, SYSTEM_NOTIFICATION.NOTIFICATION_DEBUG_OPTIONS_CHANGED, "mine"))
            center.RemoveObserver(Nothing, "mine")
            Assert.Equal(2, center.Count)
            peers.Client.SetDebugKey("ip")
            peers.Server.SetDebugKey("ip")
            peers.Serve(peers.Params(SECURITY_LEVEL.LEVEL0_UNENCRYPTED_PLAINTEXT))

            peers.Client.Disconnect(7)
            Assert.DoesNotContain("Disconnect ", peers.ClientLog)

            Dim options As New Collection()
            options.Add(DEBUG_TYPE.DEBUG_BYTES, "ip")
            center.PostNotification(New SystemNotificationMessage(SYSTEM_NOTIFICATION.NOTIFICATION_DEBUG_OPTIONS_CHANGED, Me, options))
            Assert.Equal(DEBUG_TYPE.DEBUG_BYTES, peers.Client.DebugType)
            Assert.Equal(DEBUG_TYPE.DEBUG_BYTES, peers.Server.DebugType)

            peers.Client.Disconnect(7)
            Assert.Contains("Disconnect ", peers.ClientLog)
            peers.Server.StopIPServer()
            Assert.Contains("Thread ended: Listen for connections", peers.ServerLog)
        End Using
    End Sub

    ''' <summary>A raw socket talks to an IPServer session of the protocol type given.</summary>
    Private NotInheritable Class RawPeer
        Implements IDisposable
        Public ReadOnly Peers As New Peers()
        Public ReadOnly Session As IPSession
        Private ReadOnly mySocket As New TcpClient()

        Public Sub New(protocolType As PROTOCOL_TYPE)
            Peers.Serve(Peers.Params(SECURITY_LEVEL.LEVEL0_UNENCRYPTED_PLAINTEXT))
            mySocket.Connect(IPAddress.Loopback, Peers.Port)
            Session = Take(Peers.ServerUp)
            Peers.Server.SetProtocolType(Session.ID, protocolType)
        End Sub

        Public Sub Write(ParamArray parts As Byte()())
            For Each part In parts
                mySocket.GetStream().Write(part, 0, part.Length)
                Thread.Sleep(100)
            Next
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            mySocket.Close()
            Peers.Dispose()
        End Sub
    End Class

    Private Shared Function Bytes(text As String) As Byte()
        Return Encoding.Default.GetBytes(text)
    End Function

    <Fact>
    Public Sub ReceiveThreadSkipsLeadingGarbageAndWaitsForWholeFrames()
        Using raw As New RawPeer(PROTOCOL_TYPE.RAW_FRAME)
            raw.Write(Bytes("junk" & Chr(2) & "abc" & Chr(3) & Chr(2) & "de"), Bytes("f" & Chr(3)))
            Assert.Equal("abc", Take(raw.Peers.ServerGot))
            Assert.Equal("def", Take(raw.Peers.ServerGot))
        End Using

        ' V2: the length header says how much to wait for; an impossible length drops the bytes up
        ' to the next frame start.
        Using raw As New RawPeer(PROTOCOL_TYPE.V2)
            Dim cipher As Byte() = IPBlowfish.EncryptBytes(Bytes("long enough text"), False, False)
            Dim frame As Byte() = {2, 0, 0, 0, CByte(cipher.Length + 4)}
            frame = frame.Concat(cipher).ToArray()
            raw.Write(frame.Take(9).ToArray(), frame.Skip(9).ToArray())
            Assert.Equal("long enough text", Take(raw.Peers.ServerGot))
            raw.Write(New Byte() {2, 255, 255, 255, 255, 65, 66}.Concat(frame).ToArray())
            Assert.Equal("long enough text", Take(raw.Peers.ServerGot))
        End Using
    End Sub

    <Fact>
    Public Sub V3FramesWithWrongCrcOrCounterAreReportedAndDropped()
        Using raw As New RawPeer(PROTOCOL_TYPE.V3)
            raw.Write(V3Frame(raw.Session, 1, "good", 0).Concat(V3Frame(raw.Session, 2, "crc", 1)).Concat(V3Frame(raw.Session, 2, "counter", 0)).ToArray())
            Assert.Equal("good", Take(raw.Peers.ServerGot))
            Assert.Equal(COMMUNICATION_ERROR.WRONG_CRC, Take(raw.Peers.ServerErrors))
            Assert.Equal(COMMUNICATION_ERROR.WRONG_COUNTER_RECEIVER, Take(raw.Peers.ServerErrors))
            Assert.Equal(0, raw.Peers.ServerGot.Count)
        End Using
    End Sub

    ''' <summary>[02][length 4 bytes][counter sent][counter received][payload][CRC16 hi][lo][03]</summary>
    Private Shared Function V3Frame(session As IPSession, counter As Byte, payload As String, crcError As Integer) As Byte()
        Dim data As Byte() = Bytes(payload)
        Dim crc As Integer = session.CRC16(data) Xor crcError
        Return New Byte() {2, 0, 0, 0, CByte(data.Length), counter, 0}.Concat(data).Concat({CByte(crc >> 8), CByte(crc And 255), 3}).ToArray()
    End Function

End Class
