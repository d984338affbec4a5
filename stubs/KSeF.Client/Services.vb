' Stand-in for the KSeF.Client library: the certificate fetcher, the cryptography and signature
' services and the XAdES request builder. RSA-OAEP with SHA-256 comes from BouncyCastle, which
' Mono's RSA lacks.
Imports System.Security.Cryptography
Imports System.Security.Cryptography.X509Certificates
Imports System.Security.Cryptography.Xml
Imports System.Threading
Imports System.Xml
Imports KSeF.Client.Core.Models.Authorization
Imports KSeF.Client.Core.Models.Certificates
Imports KSeF.Client.Core.Models.Sessions
Imports Org.BouncyCastle.Crypto.Digests
Imports Org.BouncyCastle.Crypto.Encodings
Imports Org.BouncyCastle.Crypto.Engines
Imports Org.BouncyCastle.Crypto.Parameters
Imports Org.BouncyCastle.Security
Imports Org.BouncyCastle.X509

Namespace KSeF.Client.Core.Interfaces.Services
    Public Interface ICertificateFetcher
        Function GetCertificatesAsync(cancellationToken As CancellationToken) As Task(Of ICollection(Of PemCertificateInfo))
    End Interface
End Namespace

Namespace KSeF.Client.Api.Services.Internal
    ''' <summary>Fetches the public key certificates from the service.</summary>
    Public Class DefaultCertificateFetcher
        Implements KSeF.Client.Core.Interfaces.Services.ICertificateFetcher

        Private ReadOnly mvarClient As KSeF.Client.Clients.CryptographyClient

        Public Sub New(lCryptographyClient As KSeF.Client.Clients.CryptographyClient)
            mvarClient = lCryptographyClient
        End Sub

        Public Function GetCertificatesAsync(cancellationToken As CancellationToken) As Task(Of ICollection(Of PemCertificateInfo)) Implements KSeF.Client.Core.Interfaces.Services.ICertificateFetcher.GetCertificatesAsync
            Return mvarClient.GetPublicCertificatesAsync()
        End Function
    End Class
End Namespace

Namespace KSeF.Client.Api.Services
    Public Class CryptographyService
        Private ReadOnly mvarFetcher As KSeF.Client.Core.Interfaces.Services.ICertificateFetcher
        Private mvarCertificates As ICollection(Of PemCertificateInfo)

        Public Sub New(lCertificateFetcher As KSeF.Client.Core.Interfaces.Services.ICertificateFetcher)
            mvarFetcher = lCertificateFetcher
        End Sub

        Public Async Function WarmupAsync() As Task
            mvarCertificates = Await mvarFetcher.GetCertificatesAsync(CancellationToken.None)
        End Function

        Public Function EncryptKsefTokenWithRSAUsingPublicKey(lContent As Byte()) As Byte()
            Return EncryptWithRsa(lContent, PublicKeyCertificateUsage.KsefTokenEncryption)
        End Function

        ''' <summary>A new AES-256 key and IV, the key encrypted for the service.</summary>
        Public Function GetEncryptionData() As EncryptionData
            Dim lKey(31) As Byte, lIv(15) As Byte
            Using lRandom = RandomNumberGenerator.Create()
                lRandom.GetBytes(lKey)
                lRandom.GetBytes(lIv)
            End Using
            Return New EncryptionData With {
                .CipherKey = lKey,
                .CipherIv = lIv,
                .EncryptionInfo = New EncryptionInfo With {
                    .EncryptedSymmetricKey = Convert.ToBase64String(EncryptWithRsa(lKey, PublicKeyCertificateUsage.SymmetricKeyEncryption)),
                    .InitializationVector = Convert.ToBase64String(lIv)}}
        End Function

        Public Function DecryptBytesWithAES256(lContent As Byte(), lKey As Byte(), lIv As Byte()) As Byte()
            Using lAes = Aes.Create()
                lAes.Mode = CipherMode.CBC
                lAes.Padding = PaddingMode.PKCS7
                Using lDecryptor = lAes.CreateDecryptor(lKey, lIv)
                    Return lDecryptor.TransformFinalBlock(lContent, 0, lContent.Length)
                End Using
            End Using
        End Function

        ''' <summary>RSA-OAEP with SHA-256, with the certificate that has this usage.</summary>
        Private Function EncryptWithRsa(lContent As Byte(), lUsage As PublicKeyCertificateUsage) As Byte()
            Dim lPem = mvarCertificates.FirstOrDefault(Function(c) c.Usage.Contains(lUsage))
            If lPem Is Nothing Then Throw New InvalidOperationException("Brak certyfikatu klucza publicznego: " & lUsage.ToString())
            Dim lCertificate = New X509CertificateParser().ReadCertificate(Convert.FromBase64String(lPem.Certificate))
            Dim lOaep As New OaepEncoding(New RsaEngine(), New Sha256Digest())
            lOaep.Init(True, New ParametersWithRandom(lCertificate.GetPublicKey(), New SecureRandom()))
            Return lOaep.ProcessBlock(lContent, 0, lContent.Length)
        End Function
    End Class

    Public Class SignatureService
        ''' <summary>
        ''' An enveloped XML signature (RSA-SHA256) made with the certificate's private key, the
        ''' certificate carried in KeyInfo.
        ''' </summary>
        Public Shared Function Sign(lXml As String, lCertificate As X509Certificate2) As String
            ' This stub writes a plain enveloped XML-DSig signature, fixed to RSA-SHA256, holding
            ' only the whole-document reference and the certificate in KeyInfo. The real library
            ' produces a XAdES signature, which also carries signed qualifying properties such as
            ' the signing time and the signing certificate's digest; none of these are added here.
            Dim lDoc As New XmlDocument With {.PreserveWhitespace = True}
            lDoc.LoadXml(lXml)
            Dim lSigned As New SignedXml(lDoc) With {.SigningKey = lCertificate.PrivateKey}
            lSigned.SignedInfo.SignatureMethod = "http://www.w3.org/2001/04/xmldsig-more#rsa-sha256"
            Dim lReference As New Reference("") With {.DigestMethod = "http://www.w3.org/2001/04/xmlenc#sha256"}
            lReference.AddTransform(New XmlDsigEnvelopedSignatureTransform())
            lSigned.AddReference(lReference)
            lSigned.KeyInfo = New KeyInfo()
            lSigned.KeyInfo.AddClause(New KeyInfoX509Data(lCertificate))
            lSigned.ComputeSignature()
            lDoc.DocumentElement.AppendChild(lDoc.ImportNode(lSigned.GetXml(), True))
            Return lDoc.OuterXml
        End Function
    End Class
End Namespace

Namespace KSeF.Client.Api.Builders.Auth
    Public Class AuthTokenRequestBuilder
        Private ReadOnly mvarRequest As New AuthenticationTokenRequest

        Public Shared Function Create() As AuthTokenRequestBuilder
            Return New AuthTokenRequestBuilder
        End Function

        Public Function WithChallenge(lChallenge As String) As AuthTokenRequestBuilder
            mvarRequest.Challenge = lChallenge
            Return Me
        End Function

        Public Function WithContext(lType As AuthenticationTokenContextIdentifierType, lValue As String) As AuthTokenRequestBuilder
            mvarRequest.ContextIdentifier = New AuthenticationTokenContextIdentifier With {.Type = lType, .Value = lValue}
            Return Me
        End Function

        Public Function WithIdentifierType(lType As AuthenticationTokenSubjectIdentifierTypeEnum) As AuthTokenRequestBuilder
            mvarRequest.SubjectIdentifierType = lType
            Return Me
        End Function

        Public Function WithAuthorizationPolicy(lPolicy As AuthorizationPolicy) As AuthTokenRequestBuilder
            mvarRequest.AuthorizationPolicy = lPolicy
            Return Me
        End Function

        Public Function Build() As AuthenticationTokenRequest
            Return mvarRequest
        End Function
    End Class
End Namespace
