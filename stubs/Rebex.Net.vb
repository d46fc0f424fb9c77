' Stands in for Rebex.Net (TlsSocket, ProxySocket and their types) of the Rebex TLS library, a paid
' library that can't be had. TLS 1.2 is done by System.Net.Security.SslStream over a plain Socket; the
' peer's certificate chain is handed to the ICertificateVerifier, whose answer decides the handshake.
Imports System.IO
Imports System.Net
Imports System.Net.Security
Imports System.Net.Sockets
Imports System.Security.Authentication
Imports System.Security.Cryptography.X509Certificates
Imports Rebex.Security.Certificates

Namespace Global.Rebex.Net

    Public Enum TlsConnectionEnd
        Client
        Server
    End Enum

    <Flags>
    Public Enum TlsVersion
        None = 0
        TLS12 = 8
    End Enum

    ''' <summary>The platform's SslStream picks the cipher suite itself; AllowedSuites is kept only.</summary>
    <Flags>
    Public Enum TlsCipherSuite As Long
        None = 0
    End Enum

    Public Enum TlsCertificateAcceptance
        Accept
        Other
    End Enum

    Public Interface ICertificateVerifier
        Function Verify(socket As TlsSocket, commonName As String, certificateChain As CertificateChain) As TlsCertificateAcceptance
    End Interface

    Public Class TlsParameters
        ''' <summary>The own certificate; a server presents its leaf certificate.</summary>
        Public Property Certificate As CertificateChain
        ''' <summary>Decides whether a client accepts the server's certificate chain.</summary>
        Public Property CertificateVerifier As ICertificateVerifier
        ''' <summary>Name the client expects of the server; handed to the verifier.</summary>
        Public Property CommonName As String
        Public Property Version As TlsVersion = TlsVersion.TLS12
        Public Property AllowedSuites As TlsCipherSuite
        Public Property Entity As TlsConnectionEnd = TlsConnectionEnd.Client
    End Class

    ''' <summary>Socket error while connecting; ErrorCode is the socket error (10061 refused, 10060 timed out).</summary>
    Public Class ProxySocketException
        Inherits Exception

        Private ReadOnly myErrorCode As Integer

        Public Sub New(message As String, errorCode As Integer, inner As Exception)
            MyBase.New(message, inner)
            myErrorCode = errorCode
        End Sub

        Public ReadOnly Property ErrorCode As Integer
            Get
                Return myErrorCode
            End Get
        End Property
    End Class

    ''' <summary>A connected socket; before Negotiate data passes in plain, afterwards through TLS.</summary>
    Public Class TlsSocket
        Private mySocket As Socket
        Private mySsl As SslStream
        Private myTimeout As Integer = -1
        Private ReadOnly myParameters As New TlsParameters()

        Public Sub New()
        End Sub

        Public Sub New(socket As Socket)
            mySocket = socket
            ApplyTimeout()
        End Sub

        Public ReadOnly Property Parameters As TlsParameters
            Get
                Return myParameters
            End Get
        End Property

        ''' <summary>Milliseconds for connect, negotiation and blocking send/receive; -1 (or 0) waits forever.</summary>
        Public Property Timeout As Integer
            Get
                Return myTimeout
            End Get
            Set(value As Integer)
                myTimeout = value
                ApplyTimeout()
            End Set
        End Property

        Private ReadOnly Property WaitMilliseconds As Integer
            Get
                Return If(myTimeout > 0, myTimeout, System.Threading.Timeout.Infinite)
            End Get
        End Property

        Private Sub ApplyTimeout()
            If mySocket Is Nothing Then Return
            Try
                mySocket.ReceiveTimeout = Math.Max(myTimeout, 0)
                mySocket.SendTimeout = Math.Max(myTimeout, 0)
            Catch ex As ObjectDisposedException
            End Try
        End Sub

        Public Sub Connect(remoteEP As EndPoint)
            If mySocket IsNot Nothing Then Throw New InvalidOperationException("Already connected.")
            mySocket = New Socket(remoteEP.AddressFamily, SocketType.Stream, ProtocolType.Tcp)
            Try
                Dim ar As IAsyncResult = mySocket.BeginConnect(remoteEP, Nothing, Nothing)
                If Not ar.AsyncWaitHandle.WaitOne(WaitMilliseconds) Then
                    mySocket.Close()
                    Throw New SocketException(CInt(SocketError.TimedOut))
                End If
                mySocket.EndConnect(ar)
                ApplyTimeout()
            Catch ex As SocketException
                mySocket.Close()
                Throw New ProxySocketException(ex.Message, ex.ErrorCode, ex)
            End Try
        End Sub

        ''' <summary>Runs the TLS handshake as Parameters.Entity; on failure the connection is closed.</summary>
        Public Sub Negotiate()
            Dim ssl As New SslStream(New NetworkStream(mySocket, False), False, AddressOf ValidatePeer)
            Dim protocols As SslProtocols = If((myParameters.Version And TlsVersion.TLS12) <> 0, SslProtocols.Tls12, SslProtocols.None)
            Try
                Dim handshake As Task
                If myParameters.Entity = TlsConnectionEnd.Server Then
                    If myParameters.Certificate Is Nothing OrElse myParameters.Certificate.Count = 0 Then
                        Throw New InvalidOperationException("No server certificate.")
                    End If
                    handshake = ssl.AuthenticateAsServerAsync(myParameters.Certificate.LeafCertificate.X509, False, protocols, False)
                Else
                    handshake = ssl.AuthenticateAsClientAsync(If(myParameters.CommonName, ""), Nothing, protocols, False)
                End If
                If Not handshake.Wait(WaitMilliseconds) Then Throw New TimeoutException("TLS negotiation timed out.")
                mySsl = ssl
            Catch ex As Exception
                Close()
                If TypeOf ex Is AggregateException Then Throw ex.InnerException
                Throw
            End Try
        End Sub

        Private Function ValidatePeer(sender As Object, certificate As X509Certificate, chain As X509Chain, errors As SslPolicyErrors) As Boolean
            If myParameters.Entity = TlsConnectionEnd.Server Then Return True ' no client certificate is asked for
            If myParameters.CertificateVerifier Is Nothing Then Return errors = SslPolicyErrors.None
            If certificate Is Nothing Then Return False
            Return myParameters.CertificateVerifier.Verify(Me, myParameters.CommonName, CertificateChain.FromPeer(certificate, chain)) = TlsCertificateAcceptance.Accept
        End Function

        Public Function Send(buffer As Byte(), offset As Integer, count As Integer, socketFlags As SocketFlags) As Integer
            If mySsl Is Nothing Then Return mySocket.Send(buffer, offset, count, socketFlags)
            mySsl.Write(buffer, offset, count)
            Return count
        End Function

        Public Function Receive(buffer As Byte(), offset As Integer, count As Integer, socketFlags As SocketFlags) As Integer
            If mySsl Is Nothing Then Return mySocket.Receive(buffer, offset, count, socketFlags)
            Return mySsl.Read(buffer, offset, count)
        End Function

        Public Function BeginReceive(buffer As Byte(), offset As Integer, count As Integer, socketFlags As SocketFlags, callback As AsyncCallback, state As Object) As IAsyncResult
            If mySsl Is Nothing Then Return mySocket.BeginReceive(buffer, offset, count, socketFlags, callback, state)
            Return mySsl.BeginRead(buffer, offset, count, callback, state)
        End Function

        Public Function EndReceive(asyncResult As IAsyncResult) As Integer
            If mySsl Is Nothing Then Return mySocket.EndReceive(asyncResult)
            Return mySsl.EndRead(asyncResult)
        End Function

        Public ReadOnly Property Connected As Boolean
            Get
                Return mySocket IsNot Nothing AndAlso mySocket.Connected
            End Get
        End Property

        Public ReadOnly Property IsSecure As Boolean
            Get
                Return mySsl IsNot Nothing AndAlso mySsl.IsAuthenticated AndAlso mySsl.IsEncrypted
            End Get
        End Property

        Public ReadOnly Property RemoteEndPoint As EndPoint
            Get
                Return mySocket.RemoteEndPoint
            End Get
        End Property

        Public Sub Close()
            If mySsl IsNot Nothing Then
                Try
                    mySsl.Close()
                Catch ex As Exception
                End Try
            End If
            If mySocket IsNot Nothing Then
                Try
                    If mySocket.Connected Then mySocket.Shutdown(SocketShutdown.Both)
                Catch ex As Exception
                End Try
                mySocket.Close()
            End If
        End Sub
    End Class

    ''' <summary>Wraps a connected Socket.</summary>
    Public Class ProxySocket
        Private ReadOnly mySocket As Socket

        Public Sub New(socket As Socket)
            mySocket = socket
        End Sub

        Public Function Receive(buffer As Byte(), offset As Integer, count As Integer, socketFlags As SocketFlags) As Integer
            Return mySocket.Receive(buffer, offset, count, socketFlags)
        End Function

        Public Sub Shutdown(how As SocketShutdown)
            mySocket.Shutdown(how)
        End Sub

        Public Sub Close()
            mySocket.Close()
        End Sub
    End Class

End Namespace
