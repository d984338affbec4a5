' Stand-in for the Ministry of Finance's KSeF 2.0 service, for this machine only. It serves from a
' data folder: tokens.json ([{"token", "nip"}]), invoices.json (the invoices' metadata in the
' API's JSON shape) and "<ksefNumber>.xml" for each invoice. Its RSA key and certificate are made
' at start. Usage: mono KsefService.exe http://127.0.0.1:<port>/ <data folder>
Imports System.Globalization
Imports System.IO
Imports System.IO.Compression
Imports System.Net
Imports System.Security.Cryptography
Imports System.Security.Cryptography.X509Certificates
Imports System.Security.Cryptography.Xml
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Xml
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports Org.BouncyCastle.Crypto
Imports Org.BouncyCastle.Crypto.Digests
Imports Org.BouncyCastle.Crypto.Encodings
Imports Org.BouncyCastle.Crypto.Engines
Imports Org.BouncyCastle.Crypto.Generators
Imports Org.BouncyCastle.Crypto.Operators
Imports Org.BouncyCastle.Math
Imports Org.BouncyCastle.Security

Module KsefService

    Private Class Grant
        Public Nip As String
        Public ValidUntil As DateTimeOffset
    End Class

    Private Class AuthOperation
        Public Nip As String
        Public AuthenticationToken As String
        Public Code As Integer
        Public Description As String
        Public Redeemed As Boolean
    End Class

    Private Const AUTH_NS As String = "http://ksef.mf.gov.pl/auth/token/2.0"

    ' Dates stay text, so they are compared with the offsets they were written with.
    Private ReadOnly NoDates As New JsonSerializerSettings With {.DateParseHandling = DateParseHandling.None}
    Private DataFolder As String
    Private Key As AsymmetricCipherKeyPair
    Private Certificate As Org.BouncyCastle.X509.X509Certificate
    Private ReadOnly Challenges As New Dictionary(Of String, DateTimeOffset)
    Private ReadOnly Operations As New Dictionary(Of String, AuthOperation)
    Private ReadOnly AccessTokens As New Dictionary(Of String, Grant)
    Private ReadOnly RefreshTokens As New Dictionary(Of String, Grant)
    Private ReadOnly Exports As New Dictionary(Of String, JObject)
    Private ReadOnly Parts As New Dictionary(Of String, Byte())

    Sub Main(args As String())
        DataFolder = args(1)
        MakeKeyAndCertificate()
        Dim lListener As New HttpListener
        lListener.Prefixes.Add(args(0))
        lListener.Start()
        Console.WriteLine("KSeF stand-in listening on " & args(0) & ", data: " & Path.GetFullPath(DataFolder))
        Do
            Dim lContext = lListener.GetContext()
            Try
                Handle(lContext)
            Catch ex As Exception
                Fail(lContext, 500, ex.Message)
            End Try
        Loop
    End Sub

    Private Sub MakeKeyAndCertificate()
        Dim lGenerator As New RsaKeyPairGenerator
        lGenerator.Init(New KeyGenerationParameters(New SecureRandom(), 2048))
        Key = lGenerator.GenerateKeyPair()
        Dim lName As New Org.BouncyCastle.Asn1.X509.X509Name("CN=KSeF stand-in")
        Dim lCertGenerator As New Org.BouncyCastle.X509.X509V3CertificateGenerator
        lCertGenerator.SetSerialNumber(BigInteger.One)
        lCertGenerator.SetIssuerDN(lName)
        lCertGenerator.SetSubjectDN(lName)
        lCertGenerator.SetNotBefore(DateTime.UtcNow.AddDays(-1))
        lCertGenerator.SetNotAfter(DateTime.UtcNow.AddYears(1))
        lCertGenerator.SetPublicKey(Key.Public)
        Certificate = lCertGenerator.Generate(New Asn1SignatureFactory("SHA256WITHRSA", Key.Private))
    End Sub

    Private Sub Handle(lContext As HttpListenerContext)
        Dim lRequest = lContext.Request
        Dim lPath = lRequest.Url.AbsolutePath.TrimEnd("/"c)
        Dim lBody = New StreamReader(lRequest.InputStream, Encoding.UTF8).ReadToEnd()
        Dim lBearer = If(lRequest.Headers("Authorization"), "").Replace("Bearer ", "")
        Dim lGet = lRequest.HttpMethod = "GET"

        If lGet AndAlso lPath = "/api/v2/security/public-key-certificates" Then
            Reply(lContext, 200, {New With {
                .certificate = Convert.ToBase64String(Certificate.GetEncoded()),
                .validFrom = New DateTimeOffset(Certificate.NotBefore),
                .validTo = New DateTimeOffset(Certificate.NotAfter),
                .usage = {"KsefTokenEncryption", "SymmetricKeyEncryption"}}})
        ElseIf Not lGet AndAlso lPath = "/api/v2/auth/challenge" Then
            Dim lChallenge = Guid.NewGuid().ToString()
            Challenges(lChallenge) = DateTimeOffset.UtcNow
            Reply(lContext, 200, New With {.challenge = lChallenge, .timestamp = Challenges(lChallenge)})
        ElseIf Not lGet AndAlso lPath = "/api/v2/auth/ksef-token" Then
            KsefTokenAuth(lContext, JsonConvert.DeserializeObject(Of JObject)(lBody, NoDates))
        ElseIf Not lGet AndAlso lPath = "/api/v2/auth/xades-signature" Then
            XadesAuth(lContext, lBody)
        ElseIf Not lGet AndAlso lPath = "/api/v2/auth/token/redeem" Then
            Redeem(lContext, lBearer)
        ElseIf Not lGet AndAlso lPath = "/api/v2/auth/token/refresh" Then
            Dim lGrant As Grant = Nothing
            If Not RefreshTokens.TryGetValue(lBearer, lGrant) OrElse lGrant.ValidUntil < DateTimeOffset.UtcNow Then
                Fail(lContext, 401, "Nieprawidłowy lub wygasły token odświeżający.")
            Else
                Reply(lContext, 200, New With {.accessToken = Issue(AccessTokens, lGrant.Nip, TimeSpan.FromMinutes(15))})
            End If
        ElseIf lGet AndAlso lPath.StartsWith("/api/v2/auth/") Then
            Dim lOperation As AuthOperation = Nothing
            If Not Operations.TryGetValue(lPath.Substring("/api/v2/auth/".Length), lOperation) OrElse lOperation.AuthenticationToken <> lBearer Then
                Fail(lContext, 401, "Nieznana operacja uwierzytelnienia lub token.")
            Else
                Reply(lContext, 200, New With {.status = New With {.code = lOperation.Code, .description = lOperation.Description}})
            End If
        ElseIf Not lGet AndAlso lPath = "/api/v2/invoices/exports" Then
            Export(lContext, lBearer, JsonConvert.DeserializeObject(Of JObject)(lBody, NoDates))
        ElseIf lGet AndAlso lPath.StartsWith("/api/v2/invoices/exports/") Then
            Dim lExport As JObject = Nothing
            If SignedInNip(lBearer) Is Nothing Then
                Fail(lContext, 401, "Brak ważnego tokenu dostępowego.")
            ElseIf Not Exports.TryGetValue(lPath.Substring("/api/v2/invoices/exports/".Length), lExport) Then
                Fail(lContext, 404, "Nieznany eksport.")
            Else
                Reply(lContext, 200, lExport)
            End If
        ElseIf lGet AndAlso Parts.ContainsKey(lPath) Then
            Send(lContext, 200, "application/octet-stream", Parts(lPath))
        Else
            Fail(lContext, 404, "Nieznany adres: " & lRequest.HttpMethod & " " & lPath)
        End If
    End Sub

    ''' <summary>
    ''' The token comes as RSA-OAEP-SHA-256 of "token|challenge timestamp in Unix milliseconds".
    ''' </summary>
    Private Sub KsefTokenAuth(lContext As HttpListenerContext, lRequest As JObject)
        ' The contextIdentifier type is ignored here, and the value is always taken as a NIP. The
        ' real service also accepts other context identifier types, such as an internal identifier
        ' or a NIP-VAT UE pair.
        Dim lNip = CStr(lRequest("contextIdentifier")("value"))
        Dim lIssued As DateTimeOffset
        If Not TakeChallenge(CStr(lRequest("challenge")), lIssued) Then
            Fail(lContext, 400, "Nieznane lub użyte wyzwanie (challenge).")
            Return
        End If
        Dim lValid = False
        Try
            Dim lPlain = Encoding.UTF8.GetString(RsaDecrypt(Convert.FromBase64String(CStr(lRequest("encryptedToken"))))).Split("|"c)
            Dim lTokens = JArray.Parse(File.ReadAllText(Path.Combine(DataFolder, "tokens.json")))
            lValid = lPlain.Length = 2 AndAlso lPlain(1) = lIssued.ToUnixTimeMilliseconds().ToString() AndAlso
                lTokens.Any(Function(t) CStr(t("token")) = lPlain(0) AndAlso CStr(t("nip")) = lNip)
        Catch ex As CryptoException
        End Try
        If lValid Then
            StartOperation(lContext, lNip, 200, "Uwierzytelnianie zakończone sukcesem")
        Else
            StartOperation(lContext, lNip, 450, "Uwierzytelnianie zakończone niepowodzeniem z powodu błędnego tokenu")
        End If
    End Sub

    ''' <summary>
    ''' The signed AuthTokenRequest; the certificate in its KeyInfo must verify the signature and
    ''' carry the context NIP as its serial number (TINPL-&lt;nip&gt;).
    ''' </summary>
    Private Sub XadesAuth(lContext As HttpListenerContext, lBody As String)
        Dim lDoc As New XmlDocument With {.PreserveWhitespace = True}
        lDoc.LoadXml(lBody)
        Dim lNs As New XmlNamespaceManager(lDoc.NameTable)
        lNs.AddNamespace("a", AUTH_NS)
        Dim lNip = lDoc.SelectSingleNode("/a:AuthTokenRequest/a:ContextIdentifier/a:Nip", lNs)?.InnerText
        Dim lIssued As DateTimeOffset
        If Not TakeChallenge(lDoc.SelectSingleNode("/a:AuthTokenRequest/a:Challenge", lNs)?.InnerText, lIssued) Then
            Fail(lContext, 400, "Nieznane lub użyte wyzwanie (challenge).")
            Return
        End If
        Dim lCertificate As X509Certificate2 = Nothing
        Dim lValid = False
        Dim lSignatures = lDoc.GetElementsByTagName("Signature", SignedXml.XmlDsigNamespaceUrl)
        If lSignatures.Count = 1 Then
            Dim lSigned As New SignedXml(lDoc)
            lSigned.LoadXml(CType(lSignatures(0), XmlElement))
            Dim lData = lSigned.KeyInfo.OfType(Of KeyInfoX509Data)().FirstOrDefault()
            If lData IsNot Nothing AndAlso lData.Certificates.Count > 0 Then
                lCertificate = New X509Certificate2(CType(lData.Certificates(0), X509Certificate))
                lValid = lSigned.CheckSignature(lCertificate, True)
            End If
        End If
        If Not lValid Then
            StartOperation(lContext, lNip, 460, "Uwierzytelnianie zakończone niepowodzeniem z powodu błędu certyfikatu lub podpisu")
        ElseIf Not Regex.IsMatch(lCertificate.Subject, "(^|,\s*)SERIALNUMBER=TINPL-" & Regex.Escape(lNip) & "(,|$)", RegexOptions.IgnoreCase) Then
            StartOperation(lContext, lNip, 415, "Uwierzytelnianie zakończone niepowodzeniem z powodu braku nadanych uprawnień")
        Else
            StartOperation(lContext, lNip, 200, "Uwierzytelnianie zakończone sukcesem")
        End If
    End Sub

    Private Function TakeChallenge(lChallenge As String, ByRef lIssued As DateTimeOffset) As Boolean
        If lChallenge Is Nothing OrElse Not Challenges.TryGetValue(lChallenge, lIssued) Then Return False
        Challenges.Remove(lChallenge)
        Return True
    End Function

    Private Sub StartOperation(lContext As HttpListenerContext, lNip As String, lCode As Integer, lDescription As String)
        Dim lReference = DateTime.UtcNow.ToString("yyyyMMdd") & "-AU-" & Guid.NewGuid().ToString("N").Substring(0, 10).ToUpperInvariant()
        Dim lToken = Issue(Nothing, lNip, TimeSpan.FromMinutes(15))
        ' The operation gets its final code here at once, before the reply is sent. The real
        ' service processes authentication in the background, so a status query can first report
        ' an in-progress code (100) before the final one.
        Operations(lReference) = New AuthOperation With {.Nip = lNip, .AuthenticationToken = lToken.token, .Code = lCode, .Description = lDescription}
        Reply(lContext, 202, New With {.referenceNumber = lReference, .authenticationToken = lToken})
    End Sub

    Private Sub Redeem(lContext As HttpListenerContext, lBearer As String)
        Dim lOperation = Operations.Values.FirstOrDefault(Function(o) o.AuthenticationToken = lBearer)
        If lOperation Is Nothing OrElse lOperation.Code <> 200 OrElse lOperation.Redeemed Then
            Fail(lContext, 400, "Uwierzytelnianie nie zakończyło się sukcesem albo tokeny zostały już pobrane.")
            Return
        End If
        lOperation.Redeemed = True
        Reply(lContext, 200, New With {
            .accessToken = Issue(AccessTokens, lOperation.Nip, TimeSpan.FromMinutes(15)),
            .refreshToken = Issue(RefreshTokens, lOperation.Nip, TimeSpan.FromDays(7))})
    End Sub

    Private Function Issue(lStore As Dictionary(Of String, Grant), lNip As String, lValidFor As TimeSpan) As Object
        ' Tokens here are opaque random Base64 strings of two GUIDs, and they are checked only by
        ' dictionary lookup. The real service issues JWTs as access and refresh tokens.
        Dim lToken = Convert.ToBase64String(Guid.NewGuid().ToByteArray().Concat(Guid.NewGuid().ToByteArray()).ToArray())
        Dim lGrant As New Grant With {.Nip = lNip, .ValidUntil = DateTimeOffset.UtcNow.Add(lValidFor)}
        If lStore IsNot Nothing Then lStore(lToken) = lGrant
        Return New With {.token = lToken, .validUntil = lGrant.ValidUntil}
    End Function

    Private Function SignedInNip(lAccessToken As String) As String
        Dim lGrant As Grant = Nothing
        If AccessTokens.TryGetValue(lAccessToken, lGrant) AndAlso lGrant.ValidUntil > DateTimeOffset.UtcNow Then Return lGrant.Nip
        Return Nothing
    End Function

    ''' <summary>
    ''' Packs the signed-in NIP's invoices that match the filters into a ZIP, encrypted with the
    ''' AES key of the request, and serves it as one part.
    ''' </summary>
    Private Sub Export(lContext As HttpListenerContext, lBearer As String, lRequest As JObject)
        Dim lNip = SignedInNip(lBearer)
        If lNip Is Nothing Then
            Fail(lContext, 401, "Brak ważnego tokenu dostępowego.")
            Return
        End If
        Dim lReference = DateTime.UtcNow.ToString("yyyyMMdd") & "-EX-" & Guid.NewGuid().ToString("N").Substring(0, 10).ToUpperInvariant()
        Dim lKey As Byte()
        Try
            lKey = RsaDecrypt(Convert.FromBase64String(CStr(lRequest("encryption")("encryptedSymmetricKey"))))
        Catch ex As CryptoException
            Exports(lReference) = New JObject(New JProperty("status", Status(415, "Nie można odszyfrować klucza symetrycznego")))
            Reply(lContext, 202, New With {.referenceNumber = lReference})
            Return
        End Try
        Dim lIv = Convert.FromBase64String(CStr(lRequest("encryption")("initializationVector")))

        ' Only subjectType and dateRange are read from the filters, and any other filter in the
        ' request is ignored. The real service also filters by other criteria, such as amounts,
        ' currencies and counterparty identifiers.
        Dim lFilters = lRequest("filters")
        Dim lRange = lFilters("dateRange")
        Dim lDateField = Char.ToLowerInvariant(CStr(lRange("dateType"))(0)) & CStr(lRange("dateType")).Substring(1) & "Date"
        Dim lFrom = ToDate(lRange("from"))
        Dim lTo = If(lRange("to") Is Nothing, DateTimeOffset.MaxValue, ToDate(lRange("to")))
        Dim lInvoices = JsonConvert.DeserializeObject(Of JArray)(File.ReadAllText(Path.Combine(DataFolder, "invoices.json")), NoDates)
        Dim lSelected = lInvoices.Where(Function(i) IsSubject(i, CStr(lFilters("subjectType")), lNip) AndAlso
            ToDate(i(lDateField)) >= lFrom AndAlso ToDate(i(lDateField)) <= lTo).ToList()

        Dim lParts As New JArray
        If lSelected.Count > 0 Then
            ' Every matching invoice goes into a single part here, whatever its size. The real
            ' service splits a large package into several encrypted parts, each listed with its
            ' own ordinal number and URL.
            Dim lPartPath = "/parts/" & lReference & "/1"
            Parts(lPartPath) = AesEncrypt(Pack(lSelected), lKey, lIv)
            lParts.Add(New JObject(New JProperty("ordinalNumber", 1), New JProperty("url", lContext.Request.Url.GetLeftPart(UriPartial.Authority) & lPartPath)))
        End If
        ' The export is stored as finished as soon as the request is handled. The real service
        ' builds the package in the background, so a status query may first return an in-progress
        ' code before 200.
        Exports(lReference) = New JObject(
            New JProperty("status", Status(200, "Eksport zakończony sukcesem")),
            New JProperty("package", New JObject(New JProperty("invoiceCount", lSelected.Count), New JProperty("parts", lParts))))
        Reply(lContext, 202, New With {.referenceNumber = lReference})
    End Sub

    Private Function IsSubject(lInvoice As JToken, lSubjectType As String, lNip As String) As Boolean
        Select Case lSubjectType
            Case "Subject1"
                Return CStr(lInvoice.SelectToken("seller.nip")) = lNip
            Case "Subject2"
                Return CStr(lInvoice.SelectToken("buyer.identifier.type")) = "Nip" AndAlso CStr(lInvoice.SelectToken("buyer.identifier.value")) = lNip
            Case "Subject3"
                Return lInvoice("thirdSubjects") IsNot Nothing AndAlso lInvoice("thirdSubjects").Any(Function(t) CStr(t.SelectToken("identifier.value")) = lNip)
            Case Else
                Return CStr(lInvoice.SelectToken("authorizedSubject.nip")) = lNip
        End Select
    End Function

    Private Function Pack(lInvoices As List(Of JToken)) As Byte()
        Using lStream As New MemoryStream
            Using lZip As New ZipArchive(lStream, ZipArchiveMode.Create, True)
                For Each lInvoice In lInvoices
                    Dim lName = CStr(lInvoice("ksefNumber")) & ".xml"
                    AddEntry(lZip, lName, File.ReadAllText(Path.Combine(DataFolder, lName)))
                Next
                AddEntry(lZip, "_metadata.json", New JObject(New JProperty("invoices", New JArray(lInvoices))).ToString())
            End Using
            Return lStream.ToArray()
        End Using
    End Function

    Private Sub AddEntry(lZip As ZipArchive, lName As String, lText As String)
        Using lWriter As New StreamWriter(lZip.CreateEntry(lName).Open(), New UTF8Encoding(False))
            lWriter.Write(lText)
        End Using
    End Sub

    Private Function ToDate(lValue As JToken) As DateTimeOffset
        Return DateTimeOffset.Parse(CStr(lValue), CultureInfo.InvariantCulture)
    End Function

    Private Function RsaDecrypt(lData As Byte()) As Byte()
        Dim lOaep As New OaepEncoding(New RsaEngine(), New Sha256Digest())
        lOaep.Init(False, Key.Private)
        Try
            Return lOaep.ProcessBlock(lData, 0, lData.Length)
        Catch ex As InvalidCipherTextException
            Throw New CryptoException(ex.Message)
        End Try
    End Function

    Private Function AesEncrypt(lData As Byte(), lKey As Byte(), lIv As Byte()) As Byte()
        Using lAes = Aes.Create()
            lAes.Mode = CipherMode.CBC
            lAes.Padding = PaddingMode.PKCS7
            Using lEncryptor = lAes.CreateEncryptor(lKey, lIv)
                Return lEncryptor.TransformFinalBlock(lData, 0, lData.Length)
            End Using
        End Using
    End Function

    Private Function Status(lCode As Integer, lDescription As String) As JObject
        Return New JObject(New JProperty("code", lCode), New JProperty("description", lDescription))
    End Function

    ''' <summary>Errors as the API gives them: HTTP 4xx/5xx with an exception JSON.</summary>
    Private Sub Fail(lContext As HttpListenerContext, lHttpCode As Integer, lDescription As String)
        ' The exceptionCode here simply repeats the HTTP status. The real service reports its own
        ' numeric error codes in exceptionCode, separate from the HTTP status of the response.
        Reply(lContext, lHttpCode, New With {.exception = New With {
            .exceptionDetailList = {New With {.exceptionCode = lHttpCode, .exceptionDescription = lDescription}}}})
    End Sub

    Private Sub Reply(lContext As HttpListenerContext, lHttpCode As Integer, lValue As Object)
        Send(lContext, lHttpCode, "application/json", Encoding.UTF8.GetBytes(JsonConvert.SerializeObject(lValue)))
    End Sub

    Private Sub Send(lContext As HttpListenerContext, lHttpCode As Integer, lContentType As String, lBytes As Byte())
        lContext.Response.StatusCode = lHttpCode
        lContext.Response.ContentType = lContentType
        lContext.Response.ContentLength64 = lBytes.Length
        lContext.Response.OutputStream.Write(lBytes, 0, lBytes.Length)
        lContext.Response.Close()
    End Sub

End Module
