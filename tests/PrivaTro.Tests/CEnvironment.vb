Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Security.Cryptography
Imports System.Security.Cryptography.X509Certificates
Imports MainProgram
Imports Org.BouncyCastle.Crypto
Imports Org.BouncyCastle.Crypto.Generators
Imports Org.BouncyCastle.Crypto.Operators
Imports Org.BouncyCastle.Crypto.Parameters
Imports Org.BouncyCastle.Security

''' <summary>
''' The example set up in MariaDB by the main program's stand-in, with the KSeF service stand-in
''' on a free port of this machine serving the example KSeF data.
''' </summary>
Public Class CEnvironment
    Implements IDisposable

    Public Const TOKEN_1111 As String = "20261201-EC-SM1-TOKEN-1111111111"
    Public Const TOKEN_2222 As String = "20261201-EC-WM2-TOKEN-2222222222"
    Public Shared ReadOnly DataOd As Date = #11/1/2026#
    Public Shared ReadOnly DataDo As Date = #11/30/2026 11:59:59 PM#

    Public ReadOnly Settings As CMainSettings
    Public ReadOnly KsefUrl As String
    Private ReadOnly mvarService As Process

    Public Sub New()
        Dim lListener As New TcpListener(IPAddress.Loopback, 0)
        lListener.Start()
        KsefUrl = "http://127.0.0.1:" & CType(lListener.LocalEndpoint, IPEndPoint).Port & "/"
        lListener.Stop()
        mvarService = Process.Start(New ProcessStartInfo("mono", """" & InBin("KsefService.exe") & """ " & KsefUrl & " """ & InBin("example/ksef") & """") With {
            .UseShellExecute = False, .RedirectStandardOutput = True})
        mvarService.StandardOutput.ReadLine()
        Settings = CMainSettings.Load(InBin("example/settings.json"))
        Settings.KsefServiceUrl = KsefUrl
        Reset()
    End Sub

    Public Shared Function InBin(lName As String) As String
        Return Path.Combine(AppDomain.CurrentDomain.BaseDirectory, lName)
    End Function

    ''' <summary>Registry values and databases made anew from the example settings.</summary>
    Public Sub Reset()
        MainProgram.MainProgram.Setup(Settings)
    End Sub

    Public Function Register(lSymbol As String) As CEwidencja
        Return CPvSharedTools.GetEwidencja(lSymbol, 2026)
    End Function

    Public Function Open(lSymbol As String) As CDb
        Dim lDb As New CDb
        Dim lRet = lDb.OtworzEwidencje(Register(lSymbol), Settings.UserName, Settings.UserPassword)
        Assert.True(lRet.BResult, lRet.Description)
        Return lDb
    End Function

    ''' <summary>
    ''' A personal certificate with its private key in the CurrentUser "My" store, made for this
    ''' run; returns its subject. Mono keeps the key in the container named by the hex SHA-256 of the
    ''' certificate's signed part, saved when PersistKeyInCsp is set after the import.
    ''' </summary>
    Public Function AddPersonalCertificate(lNip As String) As String
        Dim lGenerator As New RsaKeyPairGenerator
        lGenerator.Init(New KeyGenerationParameters(New SecureRandom(), 2048))
        Dim lKey As AsymmetricCipherKeyPair
        Dim lParameters As RSAParameters
        ' Mono reads a stored key back only when none of its parts starts with a zero byte.
        Do
            lKey = lGenerator.GenerateKeyPair()
            lParameters = DotNetUtilities.ToRSAParameters(CType(lKey.Private, RsaPrivateCrtKeyParameters))
        Loop While {lParameters.D, lParameters.P, lParameters.Q, lParameters.DP, lParameters.DQ, lParameters.InverseQ}.Any(Function(b) b(0) = 0)
        Dim lName As New Org.BouncyCastle.Asn1.X509.X509Name("CN=Jan Testowy " & Guid.NewGuid().ToString("N") & ",SERIALNUMBER=TINPL-" & lNip)
        Dim lCertGenerator As New Org.BouncyCastle.X509.X509V3CertificateGenerator
        lCertGenerator.SetSerialNumber(Org.BouncyCastle.Math.BigInteger.ValueOf(DateTime.UtcNow.Ticks))
        lCertGenerator.SetIssuerDN(lName)
        lCertGenerator.SetSubjectDN(lName)
        lCertGenerator.SetNotBefore(DateTime.UtcNow.AddDays(-1))
        lCertGenerator.SetNotAfter(DateTime.UtcNow.AddDays(1))
        lCertGenerator.SetPublicKey(lKey.Public)
        Dim lCertificate = lCertGenerator.Generate(New Asn1SignatureFactory("SHA256WITHRSA", lKey.Private))

        Dim lContainer = BitConverter.ToString(SHA256.Create().ComputeHash(lCertificate.GetTbsCertificate())).Replace("-", "")
        Using lCsp As New RSACryptoServiceProvider(New CspParameters With {.KeyContainerName = lContainer})
            lCsp.ImportParameters(lParameters)
            lCsp.PersistKeyInCsp = True
        End Using
        Dim lStore As New X509Store(StoreLocation.CurrentUser)
        lStore.Open(OpenFlags.ReadWrite)
        Dim lX509 As New X509Certificate2(lCertificate.GetEncoded())
        lStore.Add(lX509)
        lStore.Close()
        Return lX509.Subject
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        mvarService.Kill()
    End Sub
End Class

<CollectionDefinition("Environment")>
Public Class CEnvironmentCollection
    Implements ICollectionFixture(Of CEnvironment)
End Class
