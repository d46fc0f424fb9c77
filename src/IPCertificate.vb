Imports Rebex.Security.Certificates
Imports System.IO
Imports Rebex.Net

''' <summary>
''' Rebex TLS certificate verifier that accepts a presented chain only when it matches the locally
''' held chain. It reports each outcome through the connection delegate.
''' </summary>
Public Class IPCertificateVerifier
    Implements ICertificateVerifier

    ''' <summary>
    ''' Holds the reference certificate and chain that incoming chains are compared with. It is
    ''' created empty in the constructor and filled by InitCertificate.
    ''' </summary>
    Private ReadOnly myCertificate As IPCertificate
    Private ReadOnly myIPConnectionDelegate As IPConnectionDelegate
    ''' <summary>
    ''' When False, Verify accepts every chain without comparing it. It starts as True.
    ''' </summary>
    Private myCertificateVerify As Boolean

    Public Sub New(ByVal connectionDelegate As IPConnectionDelegate)
        myIPConnectionDelegate = connectionDelegate
        myCertificate = New IPCertificate()
        myCertificateVerify = True
    End Sub

    ''' <summary>
    ''' IPCertificate signals success with an empty string and failure with the exception text. Any
    ''' non-empty text is logged under session 0 and turned into False.
    ''' </summary>
    Public Function InitCertificate(ByVal certificate As Certificate) As Boolean
        Dim message As String = myCertificate.InitCertificate(certificate)
        If Not (message = "") Then
            myIPConnectionDelegate.EventLogMessage(0, "Error initializing certificate:" + message)
            Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' Returns Nothing instead of propagating an exception if the chain cannot be read.
    ''' </summary>
    Public Function GetCertificateChain() As CertificateChain
        Try
            Return myCertificate.GetCertificateChain
        Catch
            Return Nothing
        End Try
    End Function

    Public WriteOnly Property CertificatVerify() As Boolean
        Set(ByVal value As Boolean)
            myCertificateVerify = value
        End Set
    End Property

    ''' <summary>
    ''' Reading this before InitCertificate has set a certificate dereferences Nothing and throws.
    ''' </summary>
    Public ReadOnly Property GetCertificateValidityUntil() As Date
        Get
            Return myCertificate.GetCertificate.GetExpirationDate()
        End Get
    End Property

    Public ReadOnly Property GetCertificate() As Certificate
        Get
            Return myCertificate.GetCertificate
        End Get
    End Property

    Public Sub Close()
        myCertificate.Close()
    End Sub

    ''' <summary>
    ''' Acceptance is decided by thumbprints. With equal chain lengths, every position must match;
    ''' for example, two presented certificates are compared index 0 with 0 and 1 with 1. With
    ''' different lengths, only the leaf certificates are compared. Any exception counts as a
    ''' mismatch, such as when no stored chain exists.
    ''' </summary>
    Public Function Verify(ByVal socket As Rebex.Net.TlsSocket, ByVal commonName As String, ByVal certificateChain As Rebex.Security.Certificates.CertificateChain) As Rebex.Net.TlsCertificateAcceptance Implements Rebex.Net.ICertificateVerifier.Verify
        Dim sessionID As Integer
        Dim ok As Boolean = True
        If myCertificateVerify = True Then
            Try
                ' The session ID used in log messages is parsed from the socket's CommonName
                ' parameter. A non-numeric value falls back to 0.
                sessionID = CInt(socket.Parameters.CommonName)
            Catch ex As Exception
                sessionID = 0
            End Try
            Try
                If certificateChain.Count = myCertificate.GetCertificateChain.Count Then
                    ' The loop runs from 1 to Count and indexes with certificateIndex - 1, so
                    ' items 0 to Count-1 are compared. It does not stop at the first mismatch.
                    For certificateIndex As Integer = 1 To certificateChain.Count
                        If Not (certificateChain.Item(certificateIndex - 1).Thumbprint = myCertificate.GetCertificateChain.Item(certificateIndex - 1).Thumbprint) Then
                            ok = False
                        End If
                    Next
                Else
                    ' When lengths differ, for example when the server sends only its leaf,
                    ' acceptance rests on the leaf alone.
                    If Not (certificateChain.LeafCertificate.Thumbprint = myCertificate.GetCertificateChain.LeafCertificate.Thumbprint) Then
                        ok = False
                    End If
                End If
            Catch ex As Exception
                ok = False
            End Try
        Else
            ' The parse is skipped on this branch, so this message is logged with sessionID still
            ' at 0.
            myIPConnectionDelegate.EventLogMessage(sessionID, "TLS certificate verification disabled")
            Return TlsCertificateAcceptance.Accept
        End If
        If ok Then
            myIPConnectionDelegate.EventLogMessage(sessionID, "TLS certificate accepted")
            Return TlsCertificateAcceptance.Accept
        End If
        myIPConnectionDelegate.EventLogMessage(sessionID, "TLS certificate different")
        ' A mismatch is both logged and raised as a CERTIFICATE_BAD communication error before
        ' Other, not Accept, is returned.
        myIPConnectionDelegate.EventCommunicationError(sessionID, COMMUNICATION_ERROR.CERTIFICATE_BAD)
        Return TlsCertificateAcceptance.Other
    End Function

End Class

''' <summary>
''' Holds one certificate and the chain built from it. The certificate is either supplied by the
''' caller or loaded from the embedded DER data below.
''' </summary>
Public Class IPCertificate

    ' === HANDLING PRIVATE AND PUBLIC KEY ===
    ' certificate and private key are stored as DER formated bytes in Base64 form
    Private Const PEM_CERTIFICATE_BASE64_1 As String = "MIIDvzCCAqegAwIBAgIJAJEx8VMC1FVSMA0GCSqGSIb3DQEBCwUAMHUxCzAJBgNVBAYTAkxJMQswCQYDVQQIDAJGTDEOMAwGA1UEBwwFVmFkdXoxFzAVBgNVBAoMDk5PWCBTeXN0ZW1zIEFHMQwwCgYDVQQLDANSJkQxIjAgBgkqhkiG9w0BCQEWE2luZm9Abm94c3lzdGVtcy5jb20wIBcNMTUwODMxMTYxMzA1WhgPMjExNTA4MDcxNjEzMDVaMHUxCzAJBgNVBAYTAkxJMQswCQYDVQQIDAJGTDEOMAwGA1UEBwwFVmFkdXoxFzAVBgNVBAoMDk5PWCBTeXN0ZW1zIEFHMQwwCgYDVQQLDANSJkQxIjAgBgkqhkiG9w0BCQEWE2luZm9Abm94c3lzdGVtcy5jb20wggEiMA0GCSqGSIb3DQEBAQUAA4IBDwAwggEKAoIBAQDRLZXfr5k4/5BE6It4Bl4Vi4NqRhCI4xagXnT0LBqkeit4Fjl0QqoE2+1ClL6v2pJXlSe+1WgWq+xEflXuGizffzNyVmmXlShkCPzFKMi+xLxepIONmyMOrcFv+m1T33h/QhoTSb/ikFv9JVGehdYBFreb3yTc5VgD0I2JUH7dELNzKvwtmnHbQbYSIsmBvXAMJaw93CUa2kg4/kFU+aGcGOf7sNtOJczsXLw715BYlsqvYEKQ3gzvlMg1yi/tLfqc3H5RQpIW2blKHr5kqZohysERrmu17uhzso10rN+zs4xYjWkt2Xt52ds6bfSZ5wc+7CUmUc0mwB77lDo/ImphAgMBAAGjUDBOMB0GA1UdDgQWBBRR8k3LWP7mJDnLay/n1gWgAyN+gzAfBgNVHSMEGDAWgBRR8k3LWP7mJDnLay/n1gWgAyN+gzAMBgNVHRMEBTADAQH/MA0GCSqGSIb3DQEBCwUAA4IBAQAPtiVK/DT5V8zBd1O/1W/wWFZD/vvf0VBddXODMJI0fzdnTSVjMNXWytC2k5WYRLcFjAhBG68LnJOo8UOOkYS6P3VHI0FJQMX0atFRFspC93wxd7U6tcMc9kxiMnnLJ9WKZ3jWIWChbqBJYNEcpWGBccoImNcVBq02PKxDOtTz6j7N8IDig5bEEi6qy4N455rlGqs+RNDcIW61b2a9VKHw0k9p75r0Ukv3ayz5INcMFQXOpDE80HJsaW16rYBVGFv0QxEWcNGqFsZOhD/rRHxrRt4YCMkhyl6DUZjq5qg2hjqLL+/Jkz1mE2zaDGmG9xB238blroC9l+pyI/pLMw4L"
    Private Const PEM_PRIVATE_KEY_BASE64_1 As String = "<PRIVATE_KEY_BASE64>"

    Private myCertificate As Certificate
    Private myCertificateChain As CertificateChain
    ''' <summary>
    ''' These streams wrap decoded DER bytes only during the fallback load in InitCertificate and
    ''' are closed in its Finally block.
    ''' </summary>
    Private myDERCertStream As MemoryStream
    Private myDERPKStream As MemoryStream

    Public Sub New()

    End Sub

    Public ReadOnly Property GetCertificate() As Certificate
        Get
            Return myCertificate
        End Get
    End Property

    Public ReadOnly Property GetCertificateChain() As CertificateChain
        Get
            Return myCertificateChain
        End Get
    End Property

    Public Sub SetCertificateChain(value As Rebex.Security.Certificates.CertificateChain)
        myCertificateChain = value
    End Sub

    ''' <summary>
    ''' Builds a fresh chain from the current certificate without storing it. SetCertificateChain
    ''' replaces the stored one.
    ''' </summary>
    Public Function CreateCertificateChain() As Rebex.Security.Certificates.CertificateChain
        Return CertificateChain.BuildFrom(myCertificate)
    End Function

    ''' <summary>
    ''' Disposes the certificate, so InitCertificate must have set it first.
    ''' </summary>
    Public Sub Close()
        myCertificate.Dispose()
    End Sub

    ''' <summary>
    ''' A non-null argument is adopted and its chain built, and errors on that path are not caught.
    ''' Otherwise the embedded certificate and key are decoded and loaded as DER with an empty
    ''' password. On failure the chain is set to Nothing and the exception text is returned.
    ''' </summary>
    Public Function InitCertificate(ByVal certificate As Certificate) As String
        Dim result As String = ""
        If Not certificate Is Nothing Then
            myCertificate = certificate
            myCertificateChain = Rebex.Security.Certificates.CertificateChain.BuildFrom(myCertificate)
        Else
            Try
                myDERCertStream = New MemoryStream(LoadCertificate())
                myDERPKStream = New MemoryStream(LoadPrivateKey())
                myCertificate = Certificate.LoadDerWithKey(myDERCertStream, myDERPKStream, "")
                myCertificateChain = Rebex.Security.Certificates.CertificateChain.BuildFrom(myCertificate)
            Catch ex As Exception
                myCertificateChain = Nothing
                result = ex.ToString
            Finally
                ' The IsNot Nothing guards cover a failure that happens before a stream has been
                ' assigned.
                If myDERCertStream IsNot Nothing Then myDERCertStream.Close()
                If myDERPKStream IsNot Nothing Then myDERPKStream.Close()
            End Try
        End If
        Return result
    End Function

    ''' <summary>
    ''' Convert.FromBase64String throws FormatException on invalid text, and InitCertificate catches
    ''' it.
    ''' </summary>
    Private Shared Function LoadCertificate() As Byte()
        Return Convert.FromBase64String(PEM_CERTIFICATE_BASE64_1)
    End Function

    Private Shared Function LoadPrivateKey() As Byte()
        Return Convert.FromBase64String(PEM_PRIVATE_KEY_BASE64_1)
    End Function

End Class
