Namespace Global.Rebex.Net
    Public Class TlsSocket
    End Class
    Public Class ProxySocket
    End Class
    Public Class ProxySocketException
        Inherits Exception
    End Class
    Public Enum TlsCertificateAcceptance
        Accept
    End Enum
    Public Interface ICertificateVerifier
        Function Verify(socket As TlsSocket, commonName As String, certificateChain As Global.Rebex.Security.Certificates.CertificateChain) As TlsCertificateAcceptance
    End Interface
    Public Enum TlsConnectionEnd
        Client
        Server
    End Enum
    Public Enum TlsVersion
        TLS12
    End Enum
    Public Enum TlsCipherSuite
        All
    End Enum
End Namespace
Namespace Global.Rebex.Security.Certificates
    Public Class Certificate
    End Class
    Public Class CertificateChain
    End Class
End Namespace
Namespace Global.Rebex.Networking
End Namespace
