' Stands in for Rebex.Security.Certificates (Certificate, CertificateChain) of the Rebex TLS library, a
' paid library that can't be had: an X509Certificate2 with its private key, read from DER with
' BouncyCastle, and the chain of certificates from a leaf up to its root.
Imports System.IO
Imports System.Security.Cryptography.X509Certificates
Imports Org.BouncyCastle.Asn1
Imports Org.BouncyCastle.Asn1.Pkcs
Imports Org.BouncyCastle.Crypto
Imports Org.BouncyCastle.Crypto.Parameters
Imports Org.BouncyCastle.Pkcs
Imports Org.BouncyCastle.Security

Namespace Global.Rebex.Security.Certificates

    Public Class Certificate
        Implements IDisposable

        Private ReadOnly myX509 As X509Certificate2

        Friend Sub New(x509 As X509Certificate2)
            myX509 = x509
        End Sub

        Friend ReadOnly Property X509 As X509Certificate2
            Get
                Return myX509
            End Get
        End Property

        ''' <summary>Reads a DER certificate and its DER private key (PKCS#8, encrypted when a password is given, or RSA PKCS#1).</summary>
        Public Shared Function LoadDerWithKey(certificateStream As Stream, privateKeyStream As Stream, password As String) As Certificate
            Dim certificateBytes As Byte() = ReadAll(certificateStream)
            Dim keyBytes As Byte() = ReadAll(privateKeyStream)
            Dim key As AsymmetricKeyParameter
            If Not String.IsNullOrEmpty(password) Then
                key = PrivateKeyFactory.DecryptKey(password.ToCharArray(), keyBytes)
            Else
                Try
                    key = PrivateKeyFactory.CreateKey(keyBytes)
                Catch ex As Exception
                    Dim rsaKey As RsaPrivateKeyStructure = RsaPrivateKeyStructure.GetInstance(Asn1Sequence.GetInstance(keyBytes))
                    key = New RsaPrivateCrtKeyParameters(rsaKey)
                End Try
            End If
            ' Mono cannot attach a key to an X509Certificate2 directly; it loads one from PKCS#12, so the
            ' certificate and key are packed into one in memory (legacy 3DES/RC2 encryption, which Mono reads).
            Dim store As Pkcs12Store = New Pkcs12StoreBuilder().Build()
            Dim entry As New X509CertificateEntry(New Org.BouncyCastle.X509.X509CertificateParser().ReadCertificate(certificateBytes))
            store.SetKeyEntry("key", New AsymmetricKeyEntry(key), {entry})
            Using pfx As New MemoryStream()
                store.Save(pfx, If(password, "").ToCharArray(), New SecureRandom())
                Return New Certificate(New X509Certificate2(pfx.ToArray(), If(password, ""), X509KeyStorageFlags.Exportable))
            End Using
        End Function

        Private Shared Function ReadAll(stream As Stream) As Byte()
            Using buffer As New MemoryStream()
                stream.CopyTo(buffer)
                Return buffer.ToArray()
            End Using
        End Function

        Public Function GetExpirationDate() As Date
            Return myX509.NotAfter
        End Function

        Public Function GetCommonName() As String
            Return myX509.GetNameInfo(X509NameType.SimpleName, False)
        End Function

        Public ReadOnly Property Thumbprint As String
            Get
                Return myX509.Thumbprint
            End Get
        End Property

        Public Sub Dispose() Implements IDisposable.Dispose
            myX509.Reset()
        End Sub
    End Class

    ''' <summary>Certificates from the leaf (item 0) up to the root, as far as they are known.</summary>
    Public Class CertificateChain
        Private ReadOnly myCertificates As New List(Of Certificate)

        ''' <summary>The chain of a certificate, its issuers looked up in the system's stores.</summary>
        Public Shared Function BuildFrom(certificate As Certificate) As CertificateChain
            Using chain As New X509Chain()
                chain.ChainPolicy.RevocationMode = X509RevocationMode.NoCheck
                chain.Build(certificate.X509)
                Return Create(certificate, chain)
            End Using
        End Function

        ''' <summary>The chain a TLS peer presented.</summary>
        Friend Shared Function FromPeer(certificate As X509Certificate, chain As X509Chain) As CertificateChain
            Return Create(New Certificate(New X509Certificate2(certificate)), chain)
        End Function

        Private Shared Function Create(leaf As Certificate, chain As X509Chain) As CertificateChain
            Dim result As New CertificateChain()
            result.myCertificates.Add(leaf)
            If chain IsNot Nothing Then
                For index As Integer = 1 To chain.ChainElements.Count - 1
                    result.myCertificates.Add(New Certificate(chain.ChainElements(index).Certificate))
                Next
            End If
            Return result
        End Function

        Public ReadOnly Property Count As Integer
            Get
                Return myCertificates.Count
            End Get
        End Property

        Default Public ReadOnly Property Item(index As Integer) As Certificate
            Get
                Return myCertificates(index)
            End Get
        End Property

        Public ReadOnly Property LeafCertificate As Certificate
            Get
                Return myCertificates(0)
            End Get
        End Property
    End Class

End Namespace
