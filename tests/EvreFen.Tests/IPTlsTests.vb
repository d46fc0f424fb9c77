Imports System.Collections.Concurrent
Imports Rebex.Security.Certificates

''' <summary>Levels 3 and 4: TLS with a certificate handed in, at connect and by the in-band upgrade.</summary>
Public Class IPTlsTests

    Private Const WaitMs As Integer = 5000

    ''' <summary>Two self-signed certificates with their keys (DER), made once with openssl.</summary>
    Private Shared ReadOnly Certificates As New Lazy(Of Dictionary(Of String, Byte()()))(AddressOf MakeCertificates)

    Private Shared Function MakeCertificates() As Dictionary(Of String, Byte()())
        Dim result As New Dictionary(Of String, Byte()())
        Dim dir As String = Path.Combine(Path.GetTempPath(), "evrefen-tls-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(dir)
        Try
            For Each name As String In {"a", "b"}
                Dim start As New ProcessStartInfo("openssl", "req -x509 -newkey rsa:2048 -nodes -days 2 -subj /CN=test-" & name & " -keyout key.pem -outform DER -out crt.der") With {
                    .WorkingDirectory = dir, .UseShellExecute = False, .RedirectStandardError = True}
                Using openssl As Process = Process.Start(start)
                    openssl.StandardError.ReadToEnd()
                    openssl.WaitForExit()
                End Using
                Dim keyBase64 As String = String.Concat(File.ReadAllLines(Path.Combine(dir, "key.pem")).Where(Function(line) Not line.StartsWith("-----")))
                result(name) = {File.ReadAllBytes(Path.Combine(dir, "crt.der")), Convert.FromBase64String(keyBase64)}
            Next
        Finally
            Directory.Delete(dir, True)
        End Try
        Return result
    End Function

    Private Shared Function LoadCertificate(name As String) As Certificate
        Using crt As New MemoryStream(Certificates.Value(name)(0)), key As New MemoryStream(Certificates.Value(name)(1))
            Return Certificate.LoadDerWithKey(crt, key, "")
        End Using
    End Function

    ''' <summary>An IPServer and an IPClient on a free loopback port, each with the certificate named.</summary>
    Private NotInheritable Class Peers
        Implements IDisposable

        Public ReadOnly Server As New IPServer()
        Public ReadOnly Client As New IPClient()
        Public ReadOnly ServerUp As New ManualResetEventSlim()
        Public ReadOnly ClientUp As New ManualResetEventSlim()
        Public ReadOnly ServerGot As New BlockingCollection(Of String)()
        Public ReadOnly ClientGot As New BlockingCollection(Of String)()
        Public ReadOnly ClientErrors As New BlockingCollection(Of COMMUNICATION_ERROR)()
        Public ServerId As Integer
        Public ReadOnly ClientId As Integer

        Public Sub New(connectLevel As SECURITY_LEVEL, upgradeLevel As SECURITY_LEVEL, serverCertificate As String, clientCertificate As String)
            Dim port As Integer = FreePort()

            AddHandler Server.IPConnectionEstablished, Sub(id, address)
                                                           ServerId = id
                                                           ServerUp.Set()
                                                       End Sub
            AddHandler Server.IPPacketReceived, Sub(id, packet) ServerGot.Add(packet)
            AddHandler Client.IPConnectionEstablished, Sub(id, address) ClientUp.Set()
            AddHandler Client.IPPacketReceived, Sub(id, packet) ClientGot.Add(packet)
            AddHandler Client.IPCommunicationError, Sub(id, communicationError) ClientErrors.Add(communicationError)

            Dim serverParams As New IPParams()
            serverParams.Init(port, "", connectLevel, upgradeLevel, False)
            Assert.True(Server.InitIPServerWithCertificate(serverParams, 5, Nothing, LoadCertificate(serverCertificate)))
            Assert.True(Server.Accept())

            Assert.True(Client.InitIPClientWithCertificate(5, Nothing, LoadCertificate(clientCertificate)))
            Dim clientParams As New IPParams()
            clientParams.Init(port, "127.0.0.1", connectLevel, upgradeLevel, False)
            ClientId = Client.Connect(clientParams)
        End Sub

        ''' <summary>Both sides are up, at the level given, over TLS, and a message goes each way.</summary>
        Public Sub AssertExchange(level As SECURITY_LEVEL)
            Dim packet As String = Nothing
            Assert.True(ClientUp.Wait(WaitMs) And ServerUp.Wait(WaitMs))
            Assert.Equal(level, Client.GetSecurityLevel(ClientId))
            Assert.Equal(level, Server.GetSecurityLevel(ServerId))
            Assert.Equal(CONNECTION_TYPE.TLS, Client.GetConnectionType(ClientId))
            Assert.Equal(CONNECTION_TYPE.TLS, Server.GetConnectionType(ServerId))
            Client.Send(ClientId, "ping")
            Assert.True(ServerGot.TryTake(packet, WaitMs))
            Assert.Equal("ping", packet)
            Server.Send(ServerId, "pong")
            Assert.True(ClientGot.TryTake(packet, WaitMs))
            Assert.Equal("pong", packet)
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Client.StopIPClient()
            Server.StopIPServer()
        End Sub
    End Class

    <Fact>
    Public Sub InitWithoutCertificateReportsTheMissingBuiltInKey()
        Dim client As New IPClient()
        Dim log As New ConcurrentQueue(Of String)()
        AddHandler client.IPLogMessage, Sub(id, message) log.Enqueue(message)
        Try
            Assert.False(client.InitIPClient())
            Assert.Contains(log, Function(message) message.StartsWith("Error initializing certificate:"))
        Finally
            client.StopIPClient()
        End Try
    End Sub

    <Fact>
    Public Sub Level3AtConnectExchangesMessagesOverTls()
        Using peers As New Peers(SECURITY_LEVEL.LEVEL3_DYNAMIC_KEY_USERCODE, SECURITY_LEVEL.UNDEFINED, "a", "a")
            peers.AssertExchange(SECURITY_LEVEL.LEVEL3_DYNAMIC_KEY_USERCODE)
        End Using
    End Sub

    <Fact>
    Public Sub UpgradeFromLevel2ToLevel4ExchangesMessagesOverTls()
        Using peers As New Peers(SECURITY_LEVEL.LEVEL2_STATIC_KEY_USERCODE, SECURITY_LEVEL.LEVEL4_DYNAMIC_KEY_AUTHENTICATION, "a", "a")
            peers.AssertExchange(SECURITY_LEVEL.LEVEL4_DYNAMIC_KEY_AUTHENTICATION)
        End Using
    End Sub

    <Fact>
    Public Sub ServerWithOtherCertificateIsRefused()
        Using peers As New Peers(SECURITY_LEVEL.LEVEL3_DYNAMIC_KEY_USERCODE, SECURITY_LEVEL.UNDEFINED, "b", "a")
            Dim communicationError As COMMUNICATION_ERROR
            Assert.True(peers.ClientErrors.TryTake(communicationError, WaitMs))
            Assert.Equal(COMMUNICATION_ERROR.CERTIFICATE_BAD, communicationError)
            Assert.False(peers.ClientUp.Wait(1000))
            Assert.False(peers.ServerUp.IsSet)
        End Using
    End Sub

End Class
