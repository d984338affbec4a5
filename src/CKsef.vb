Imports System.IO
Imports System.IO.Compression
Imports System.Net.Http
Imports System.Security.Cryptography.X509Certificates
Imports System.Text
Imports KSeF.Client.Api.Services
Imports KSeF.Client.Clients
Imports KSeF.Client.Core.Models.Authorization
Imports KSeF.Client.Core.Models.Certificates
Imports KSeF.Client.Core.Models.Invoices

''' <summary>
''' One connection to KSeF: signs in by KSeF token or by a personal certificate, keeps the access
''' and refresh tokens and downloads invoices through an export. Every step writes a line through
''' the log callback; failures come back as CResultError, never as exceptions.
''' </summary>
Public Class CKsef
    Implements IDisposable

    ''' <summary>
    ''' Starts with an empty token and Date.MinValue, so IsValid is false for both tokens until a
    ''' sign-in, a refresh or SetRefreshToken fills them.
    ''' </summary>
    Public Class CTokens
        Public AccessToken As New CBaseKsefParams.CToken("", Date.MinValue)
        Public RefreshToken As New CBaseKsefParams.CToken("", Date.MinValue)
    End Class

    ''' <summary>
    ''' The downloaded package: the summaries of _metadata.json and each invoice's XML under its
    ''' file name "&lt;KsefNumber&gt;.xml".
    ''' </summary>
    Public Class PackageProcessingResult
        ''' <summary>
        ''' Stays an empty list when the package has no _metadata.json entry; ReadPackage replaces
        ''' it with the deserialized Invoices list otherwise.
        ''' </summary>
        Public MetadataSummaries As New List(Of InvoiceSummary)
        ''' <summary>
        ''' Keyed by the ZIP entry's Name, which is the file name without its folder, so a later
        ''' entry with the same name overwrites the earlier text; every entry other than
        ''' _metadata.json lands here, whatever its extension.
        ''' </summary>
        Public InvoiceXmlFiles As New Dictionary(Of String, String)
    End Class

    ''' <summary>
    ''' Both polling loops keep asking while the code is 100 and stop on any other code; only 200
    ''' counts as success, so every other code becomes a CResultError.
    ''' </summary>
    Private Const STATUS_IN_PROGRESS As Integer = 100
    Private Const STATUS_DONE As Integer = 200
    ''' <summary>
    ''' With a one-second pause after each in-progress answer, 120 polls wait about two minutes; a
    ''' code still at 100 after that fails the 200 check and returns an error.
    ''' </summary>
    Private Const STATUS_POLL_LIMIT As Integer = 120

    ''' <summary>
    ''' The field itself never changes, but both of its tokens are replaced on each sign-in and the
    ''' access token on each refresh, so callers read the current tokens here.
    ''' </summary>
    Public ReadOnly Tokens As New CTokens
    ''' <summary>
    ''' May be Nothing, which WriteLog allows for.
    ''' </summary>
    Private ReadOnly mvarLog As Action(Of String)
    ''' <summary>
    ''' Kept after Initialize both for the RestClient and for downloading export parts by their own
    ''' URL; Dispose releases it.
    ''' </summary>
    Private mvarHttpClient As HttpClient
    Private mvarKsefClient As KSeFClient
    Private mvarCryptographyService As CryptographyService

    Public Sub New(lLog As Action(Of String))
        mvarLog = lLog
    End Sub

    ''' <summary>
    ''' With Nothing the public key certificates come from the service, otherwise from the list.
    ''' </summary>
    Public Async Function Initialize(lUrl As String, lCertificateList As ICollection(Of PemCertificateInfo)) As Task(Of CBaseResult)
        ' Initialize must succeed before any other instance method, because it creates the
        ' HttpClient, the KSeF client and the cryptography service that they all use.
        Try
            WriteLog("Połączenie z KSeF: " & lUrl)
            ' BaseAddress lets the relative API paths used by the client resolve against lUrl.
            mvarHttpClient = New HttpClient With {.BaseAddress = New Uri(lUrl)}
            ' One RestClient, and so one HttpClient, serves the API calls and, when no list is
            ' given, the certificate download as well.
            Dim lRestClient As New KSeF.Client.Http.RestClient(mvarHttpClient)
            mvarKsefClient = New KSeFClient(lRestClient)
            Dim lFetcher As KSeF.Client.Core.Interfaces.Services.ICertificateFetcher
            ' The collection that GetCertificateList returns as RetObject fits the other branch
            ' and avoids a download here.
            If IsNothing(lCertificateList) Then
                lFetcher = New KSeF.Client.Api.Services.Internal.DefaultCertificateFetcher(New CryptographyClient(lRestClient))
            Else
                lFetcher = New CCertificateFetcher(lCertificateList)
            End If
            mvarCryptographyService = New CryptographyService(lFetcher)
            ' An exception while warming up is caught below and returned through Failed, so the
            ' caller gets a CResultError.
            Await mvarCryptographyService.WarmupAsync()
            Return New CResultSuccess
        Catch ex As Exception
            Return Failed(ex)
        End Try
    End Function

    ''' <summary>
    ''' Restores a refresh token saved from an earlier session, so
    ''' RefreshAccessTokenIfNecessaryAsync can obtain an access token without a new sign-in.
    ''' </summary>
    Public Sub SetRefreshToken(lToken As String, lValidUntil As DateTime)
        Tokens.RefreshToken = New CBaseKsefParams.CToken(lToken, lValidUntil)
    End Sub

    ''' <summary>
    ''' Succeeds while the access token is valid or when the refresh token gives a new one; fails
    ''' without a valid refresh token or when the service refuses it.
    ''' </summary>
    Public Async Function RefreshAccessTokenIfNecessaryAsync() As Task(Of CBaseResult)
        ' Nothing is sent while the access token is still in date.
        If IsValid(Tokens.AccessToken) Then Return New CResultSuccess
        ' Without a usable refresh token no request is made; the caller has to sign in again by
        ' token or by certificate.
        If Not IsValid(Tokens.RefreshToken) Then
            WriteLog("Brak ważnego tokenu odświeżającego.")
            Return New CResultError("Brak ważnego tokenu odświeżającego.")
        End If
        Try
            WriteLog("Odświeżanie tokenu dostępowego.")
            ' The refresh token itself is passed as the credential of the refresh request.
            Dim lResponse = Await mvarKsefClient.RefreshAccessTokenAsync(Tokens.RefreshToken.Token)
            ' Only the access token is replaced; the refresh token keeps its old value and expiry.
            Tokens.AccessToken = ToToken(lResponse.AccessToken)
            WriteLog("Token dostępowy odświeżony.")
            Return New CResultSuccess
        Catch ex As Exception
            Return Failed(ex)
        End Try
    End Function

    Public Async Function AuthenticateByTokenAsync(lNip As String, lKsefToken As String) As Task(Of CBaseResult)
        Try
            WriteLog("Logowanie tokenem KSeF. NIP: " & lNip)
            Dim lChallenge = Await mvarKsefClient.GetAuthChallengeAsync()
            ' The plaintext is the KSeF token, a bar and the challenge time in Unix milliseconds;
            ' for token "abc" and a timestamp 1500 ms after the epoch it is "abc|1500".
            Dim lPlain = Encoding.UTF8.GetBytes(lKsefToken & "|" & lChallenge.Timestamp.ToUnixTimeMilliseconds().ToString())
            ' Encrypted with the service's public key held by the cryptography service from
            ' Initialize, then sent as Base64.
            Dim lEncrypted = mvarCryptographyService.EncryptKsefTokenWithRSAUsingPublicKey(lPlain)
            Dim lRequest = CKsefUtils.GetAuthorizationTokenForKsefTokenRequest(lChallenge.Challenge, lNip, Convert.ToBase64String(lEncrypted))
            ' Submits the request, then hands the response to FinishAuthenticationAsync;
            ' exceptions thrown there land in this Catch.
            Return Await FinishAuthenticationAsync(Await mvarKsefClient.SubmitKsefTokenAuthRequestAsync(lRequest))
        Catch ex As Exception
            Return Failed(ex)
        End Try
    End Function

    Public Async Function AuthenticateByNipXAdESAsync(lNip As String, lCertificate As X509Certificate2) As Task(Of CBaseResult)
        Try
            WriteLog("Logowanie certyfikatem (XAdES): " & lCertificate.Subject & ". NIP: " & lNip)
            Dim lChallenge = Await mvarKsefClient.GetAuthChallengeAsync()
            Dim lRequest = CKsefUtils.GetAuthorizationTokenForNipXAdESRequest(lChallenge.Challenge, AuthenticationTokenContextIdentifierType.Nip, lNip, AuthenticationTokenSubjectIdentifierTypeEnum.CertificateSubject)
            ' The request is serialized to XML and signed with the certificate, and the signed XML
            ' is what gets submitted.
            Dim lSignedXml = SignatureService.Sign(lRequest.SerializeToXmlString(), lCertificate)
            ' False is sent as the verifyCertificateChain flag.
            Return Await FinishAuthenticationAsync(Await mvarKsefClient.SubmitXadesAuthRequestAsync(lSignedXml, False))
        Catch ex As Exception
            Return Failed(ex)
        End Try
    End Function

    ''' <summary>
    ''' Waits for the sign-in to finish, then redeems its authentication token for the access and
    ''' refresh tokens.
    ''' </summary>
    Private Async Function FinishAuthenticationAsync(lSignature As SignatureResponse) As Task(Of CBaseResult)
        ' The authentication token authorizes both the status polls and the redeem call.
        Dim lAuthenticationToken = lSignature.AuthenticationToken.Token
        Dim lStatus As KSeF.Client.Core.Models.StatusInfo = Nothing
        For lPoll = 1 To STATUS_POLL_LIMIT
            ' There is no Try here; a failing call throws out to the Catch of the calling sign-in
            ' method.
            lStatus = (Await mvarKsefClient.GetAuthStatusAsync(lSignature.ReferenceNumber, lAuthenticationToken)).Status
            If lStatus.Code <> STATUS_IN_PROGRESS Then Exit For
            Await Task.Delay(1000)
        Next
        WriteLog("Status uwierzytelnienia " & lSignature.ReferenceNumber & ": " & lStatus.Code & " " & lStatus.Description)
        ' A code 300 with description D, for example, gives the message "D (300)".
        If lStatus.Code <> STATUS_DONE Then Return New CResultError(lStatus.Description & " (" & lStatus.Code & ")")

        ' Redeeming yields both tokens at once, and both replace the stored ones.
        Dim lTokens = Await mvarKsefClient.GetAccessTokenAsync(lAuthenticationToken)
        Tokens.AccessToken = ToToken(lTokens.AccessToken)
        Tokens.RefreshToken = ToToken(lTokens.RefreshToken)
        WriteLog("Zalogowano. Token odświeżający ważny do: " & Tokens.RefreshToken.ValidUntil.ToString())
        Return New CResultSuccess
    End Function

    ''' <summary>
    ''' Exports the invoices of the subject type whose invoicing date lies in the range. Success
    ''' without RetObject when the range holds none.
    ''' </summary>
    Public Async Function GetInvoicesDataAsync(lSubjectType As InvoiceSubjectType, lDataOd As DateTime, lDataDo As DateTime) As Task(Of CBaseResult)
        Try
            WriteLog("Eksport faktur: " & lSubjectType.ToString() & ", od: " & lDataOd.ToString() & ", do: " & lDataDo.ToString())
            ' A fresh key and IV for each export: EncryptionInfo goes to the service inside the
            ' request, and CipherKey and CipherIv from this same object decrypt the parts below.
            Dim lEncryption = mvarCryptographyService.GetEncryptionData()
            Dim lRequest As New InvoiceExportRequest With {
                .Encryption = lEncryption.EncryptionInfo,
                .Filters = New InvoiceQueryFilters With {
                    .SubjectType = lSubjectType,
                    .DateRange = New DateRange With {.DateType = DateType.Invoicing, .From = lDataOd, .To = lDataDo}}}
            ' Uses the stored access token as it is, with no validity check;
            ' RefreshAccessTokenIfNecessaryAsync is the call that renews it.
            Dim lOperation = Await mvarKsefClient.ExportInvoicesAsync(lRequest, Tokens.AccessToken.Token)

            Dim lStatus As InvoiceExportStatusResponse = Nothing
            For lPoll = 1 To STATUS_POLL_LIMIT
                lStatus = Await mvarKsefClient.GetInvoiceExportStatusAsync(lOperation.ReferenceNumber, Tokens.AccessToken.Token)
                If lStatus.Status.Code <> STATUS_IN_PROGRESS Then Exit For
                Await Task.Delay(1000)
            Next
            WriteLog("Status eksportu " & lOperation.ReferenceNumber & ": " & lStatus.Status.Code & " " & lStatus.Status.Description)
            If lStatus.Status.Code <> STATUS_DONE Then Return New CResultError(lStatus.Status.Description & " (" & lStatus.Status.Code & ")")

            WriteLog("Liczba faktur: " & lStatus.Package.InvoiceCount)
            ' An empty range gives plain CResultSuccess without RetObject, so callers must check
            ' for it.
            If lStatus.Package.InvoiceCount = 0 Then Return New CResultSuccess

            ' The whole package is built in memory: parts are fetched in OrdinalNumber order, each
            ' decrypted on its own with the same key and IV, and appended so the stream holds one
            ' ZIP archive.
            Using lZipStream As New MemoryStream
                For Each lPart In lStatus.Package.Parts.OrderBy(Function(p) p.OrdinalNumber)
                    ' An absolute part URL takes precedence over the base address, and no bearer
                    ' header is added to these downloads.
                    Dim lBytes = Await mvarHttpClient.GetByteArrayAsync(lPart.Url)
                    Dim lDecrypted = mvarCryptographyService.DecryptBytesWithAES256(lBytes, lEncryption.CipherKey, lEncryption.CipherIv)
                    lZipStream.Write(lDecrypted, 0, lDecrypted.Length)
                Next
                ' Rewound so the ZipArchive reads from the start.
                lZipStream.Position = 0
                ' ReadPackage runs inside the Using, while the stream is still open.
                Return New CResultSuccessWithRetObject(ReadPackage(lZipStream))
            End Using
        Catch ex As Exception
            Return Failed(ex)
        End Try
    End Function

    Private Shared Function ReadPackage(lZipStream As Stream) As PackageProcessingResult
        Dim lResult As New PackageProcessingResult
        ' Without leaveOpen, disposing the archive also disposes the stream.
        Using lZip As New ZipArchive(lZipStream, ZipArchiveMode.Read)
            For Each lEntry In lZip.Entries
                Dim lText As String
                ' Each entry is read whole as UTF-8 text.
                Using lReader As New StreamReader(lEntry.Open(), Encoding.UTF8)
                    lText = lReader.ReadToEnd()
                End Using
                ' The name match is exact and case-sensitive.
                If lEntry.Name = "_metadata.json" Then
                    lResult.MetadataSummaries = Newtonsoft.Json.JsonConvert.DeserializeObject(Of InvoicePackageMetadata)(lText).Invoices
                Else
                    lResult.InvoiceXmlFiles(lEntry.Name) = lText
                End If
            Next
        End Using
        Return lResult
    End Function

    ''' <summary>
    ''' The service's public key certificates, as RetObject.
    ''' </summary>
    Public Shared Async Function GetCertificateList(lUrl As String, lLog As Action(Of String), lTimeoutSeconds As Integer) As Task(Of CBaseResult)
        Try
            lLog("Pobieranie certyfikatów KSeF: " & lUrl)
            ' A client of its own with the given timeout, disposed on return, so this needs no
            ' instance and no Initialize.
            Using lHttpClient As New HttpClient With {.BaseAddress = New Uri(lUrl), .Timeout = TimeSpan.FromSeconds(lTimeoutSeconds)}
                Dim lList = Await New CryptographyClient(New KSeF.Client.Http.RestClient(lHttpClient)).GetPublicCertificatesAsync()
                Return New CResultSuccessWithRetObject(lList)
            End Using
        Catch ex As Exception
            lLog("Błąd: " & ex.Message)
            Return New CResultError(ex)
        End Try
    End Function

    Private Shared Function IsValid(lToken As CBaseKsefParams.CToken) As Boolean
        ' Valid only strictly before the expiry in local time: a token valid until 10:00 passes at
        ' 9:59 and fails at 10:00.
        Return Not String.IsNullOrEmpty(lToken.Token) AndAlso lToken.ValidUntil > Now
    End Function

    Private Shared Function ToToken(lTokenInfo As TokenInfo) As CBaseKsefParams.CToken
        ' Converted to local time so that IsValid can compare it with Now.
        Return New CBaseKsefParams.CToken(lTokenInfo.Token, lTokenInfo.ValidUntil.LocalDateTime)
    End Function

    Private Function Failed(lException As Exception) As CBaseResult
        WriteLog("Błąd: " & lException.Message)
        ' The message is logged and the exception itself is carried in the result.
        Return New CResultError(lException)
    End Function

    Private Sub WriteLog(lMessage As String)
        If Not IsNothing(mvarLog) Then mvarLog(lMessage)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Only the HttpClient is released; setting it to Nothing makes a second Dispose do
        ' nothing.
        If Not IsNothing(mvarHttpClient) Then mvarHttpClient.Dispose()
        mvarHttpClient = Nothing
    End Sub

End Class
