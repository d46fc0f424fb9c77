Imports System.Net

' IPcomm (TCP client) and IPCommServer (TCP server) talking over 127.0.0.1.
Public Class IPcommTests
    Implements IDisposable

    Private ReadOnly ev As New List(Of String)
    Private ReadOnly servers As New List(Of IPCommServer)
    Private ReadOnly clients As New List(Of IPcomm)
    Private lastServerConnection As Integer

    Public Sub Dispose() Implements IDisposable.Dispose
        servers.ForEach(Sub(s) s.CloseAll())
        clients.ForEach(Sub(c) c.CloseAll())
        ' A server's timer thread sees CloseAll within a second; let it end before the runner unloads.
        If servers.Count > 0 Then Thread.Sleep(1100)
    End Sub

    Private Sub Log(entry As String)
        SyncLock ev
            ev.Add(entry)
        End SyncLock
    End Sub

    ' How many logged events start with prefix. (IPCommServer.CloseAll aborts its threads, which
    ' can leave an empty entry behind.)
    Private Function Count(prefix As String) As Integer
        SyncLock ev
            Return ev.Where(Function(e) e IsNot Nothing AndAlso e.StartsWith(prefix)).Count()
        End SyncLock
    End Function

    ' Waits (a few seconds at most) until cond holds.
    Private Shared Function Until(cond As Func(Of Boolean), Optional ms As Integer = 5000) As Boolean
        Dim sw = Stopwatch.StartNew()
        While Not cond() AndAlso sw.ElapsedMilliseconds < ms
            Thread.Sleep(20)
        End While
        Return cond()
    End Function

    ' Waits until at least n events start with prefix.
    Private Function Saw(prefix As String, Optional n As Integer = 1, Optional ms As Integer = 5000) As Boolean
        Return Until(Function() Count(prefix) >= n, ms)
    End Function

    Private Function NewServer(asBytes As Boolean) As IPCommServer
        Dim s As New IPCommServer
        servers.Add(s)
        AddHandler s.Connection, Sub(id, ip)
                                     lastServerConnection = id
                                     Log("S conn " & ip)
                                 End Sub
        AddHandler s.ConnectionClosed, Sub(id, ip) Log("S closed " & ip)
        AddHandler s.PacketReceived, Sub(id, ip, p) Log("S text " & p)
        AddHandler s.PacketReceivedBytes, Sub(id, ip, p) Log("S bytes " & BitConverter.ToString(p))
        s.InitIPcommServer(2, asBytes)
        s.ServerAddress = "127.0.0.1"
        s.Port = FreePort()
        Assert.True(s.ListenForConnections())
        ' Listening starts on the server's own thread, after ListenForConnections returns.
        Assert.True(Until(Function() NetworkInformation.IPGlobalProperties.GetIPGlobalProperties().GetActiveTcpListeners().Any(Function(e) e.Port = s.Port)))
        Return s
    End Function

    Private Function NewClient(name As String, asBytes As Boolean) As IPcomm
        Dim c As New IPcomm
        clients.Add(c)
        AddHandler c.Connection, Sub(id) Log(name & " conn " & id)
        AddHandler c.ConnectionFailed, Sub(id, err) Log(name & " failed " & id)
        AddHandler c.ConnectionClosed, Sub(id) Log(name & " closed " & id)
        AddHandler c.PacketReceived, Sub(id, p) Log(name & " text " & p)
        AddHandler c.PacketReceivedBytes, Sub(id, p) Log(name & " bytes " & BitConverter.ToString(p))
        c.InitIPcomm(2, asBytes)
        Return c
    End Function

    ' Connects the client's slot 0 to the server and waits for both Connection events.
    Private Sub Connect(c As IPcomm, name As String, s As IPCommServer)
        Dim before = Count("S conn 127.0.0.1")
        Assert.True(c.ConnectToHost("127.0.0.1", s.Port, 1, 1, -1))
        Assert.True(Saw(name & " conn 0"))
        Assert.True(Saw("S conn 127.0.0.1", before + 1))
    End Sub

    <Fact>
    Public Sub PacketsGoBothWaysAndClosingEndsTheConnections()
        For Each asBytes In {False, True}
            Dim s = NewServer(asBytes)
            Dim c = NewClient("C", asBytes)
            Dim d = NewClient("D", asBytes)
            Connect(c, "C", s)
            Assert.True(c.Send(0, "ping" & ChrW(228)))
            Assert.True(s.Send(0, "pong"))
            If asBytes Then
                Assert.True(Saw("S bytes 70-69-6E-67-E4"))
                Assert.True(Saw("C bytes 70-6F-6E-67"))
            Else
                Assert.True(Saw("S text ping" & ChrW(228)))
                Assert.True(Saw("C text pong"))
            End If
            ' The client closes its socket: both sides report it, the client once.
            Assert.True(c.CloseSocket(0))
            Assert.False(c.Connected(0))
            Assert.True(Saw("C closed 0"))
            Assert.True(Saw("S closed", 1))
            Assert.False(c.CloseSocket(0))
            ' The server closes its socket: the client sees the close.
            Connect(c, "C", s)
            Assert.True(s.CloseSocket(lastServerConnection))
            Assert.True(Saw("C closed 0", 2))
            ' CloseAll on either side ends the connection; the server's own CloseAll reports
            ' nothing itself, but the client sees the close.
            Connect(d, "D", s)
            If asBytes Then s.CloseAll() Else d.CloseAll()
            Assert.True(Saw("D closed 0"))
            If Not asBytes Then Assert.True(Saw("S closed", 3))
            Thread.Sleep(200)
            Assert.Equal(2, Count("C closed 0"))
            Assert.Equal(1, Count("D closed 0"))
            SyncLock ev
                ev.Clear()
            End SyncLock
        Next
    End Sub

    <Fact>
    Public Sub ConnectToAClosedPortRaisesConnectionFailed()
        Dim c = NewClient("C", False)
        Assert.True(c.ConnectToHost("127.0.0.1", FreePort(), 1, 1, -1))
        Assert.True(Saw("C failed 0"))
        Assert.Equal(0, Count("C conn"))
        ' The slot is reset right after the event.
        Assert.True(Until(Function() Not c.Connected(0) AndAlso Not c.Connecting(0)))
    End Sub

    <Fact>
    Public Sub ServerDropsAnIdleConnectionAfterTimeout()
        Dim s = NewServer(False)
        Dim c = NewClient("C", False)
        s.Timeout = 1
        Connect(c, "C", s)
        ' Sending counts as traffic: the connection stays while the server sends.
        For i As Integer = 1 To 10
            Assert.True(s.Send(0, "keep"))
            Thread.Sleep(300)
        Next
        Assert.Equal(0, Count("S closed"))
        Assert.True(Saw("S closed 127.0.0.1", 1, 10000))
        Assert.True(Saw("C closed 0"))
        Assert.Equal(0, s.CurrentConnections)
    End Sub

    <Fact>
    Public Sub SendToIPaddressReachesTheClientsFromThatAddress()
        Dim s = NewServer(False)
        Dim a = NewClient("A", False)
        Dim b = NewClient("B", False)
        Connect(a, "A", s)
        Connect(b, "B", s)
        ' Both clients come from 127.0.0.1; an address no client uses reaches nobody.
        Assert.False(s.SendToIPaddress("::1", "none"))
        Assert.True(s.SendToIPaddress("127.0.0.1", "hello"))
        Assert.True(Saw("A text hello"))
        Assert.True(Saw("B text hello"))
        ' Both slots are taken: the server closes a third client at once.
        Dim x = NewClient("X", False)
        Assert.True(x.ConnectToHost("127.0.0.1", s.Port, 1, 1, -1))
        Assert.True(Saw("X closed 0"))
        ' A closed connection keeps its address but is skipped.
        Assert.True(a.CloseSocket(0))
        Assert.True(Saw("S closed"))
        Assert.True(s.SendToIPaddress("127.0.0.1", "again"))
        Assert.True(Saw("B text again"))
        Assert.Equal(0, Count("A text again"))
        Assert.Equal(0, Count("A text none") + Count("B text none"))
    End Sub
End Class
