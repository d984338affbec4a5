''' <summary>
''' Downloads KSeF invoices for every register (ewidencja) of a period and stores them locally,
''' recording each register's run as a task. KsefReadAllEw gets logon info and the register list,
''' then calls KsefReadEw for each register. KsefReadEw opens the register, builds CKsefReadParams
''' from its config and the current user, runs KsefReadAsync synchronously, saves the returned
''' package and closes the task through SaveZadanieKsefResult. KsefReadAsync initialises the client,
''' refreshes the access token or logs in again, stores the refresh token on the user, then fetches
''' invoices. Progress lines go to CollLogItems, while client messages go to a per-register
''' CKsefReadEwLog that is saved with the task.
''' </summary>
Public Class CKsefRead

    Public Sub New()
    End Sub


    ''' <summary>
    ''' AddToLog prefixes each entry with the current time; nothing in this class clears the list,
    ''' so it keeps growing across every call on the same instance.
    ''' </summary>
    Public CollLogItems As New List(Of String) 'Internal karta pracy z momentem przejscia programu do kolejnego etapu

    ''' <summary>
    ''' Reads one register and adds its count of newly saved documents to lIloscPobranych, which is
    ''' ByRef so the caller's total accumulates across registers; for example, a total of 3 and a
    ''' register yielding 2 new documents leaves 5. It returns success when KSeF is switched off for
    ''' the register and when no documents come back.
    ''' </summary>
    Private Function KsefReadEw(lEwidencja As CEwidencja, lUserName As String, lUserPwd As String,
                                lKontekst As CDokumentKsef.EKontekst, lDataOd As DateTime, lDataDo As DateTime, ByRef lIloscPobranych As Integer) As CBaseResult
        Dim lResult As CBaseResult = New CResultError("KsefReadEw() Nieznany błąd.")

        AddToLog("KsefReadEw. Ewidencja: " & lEwidencja.Nazwa & ", Użytkownik: " & lUserName & ", Kontekst: " & lKontekst)
        Dim lDb = New CDb
        Try
            Dim lResultOt = lDb.OtworzEwidencje(lEwidencja, lUserName, lUserPwd)
            If lResultOt.BResult Then
                ' Only an explicit No skips the register, and the skip counts as success, so the
                ' loop in KsefReadAllEw moves on to the next register.
                If Not IsNothing(lDb.Ewidencja.Config) AndAlso (lDb.Ewidencja.Config.Ksef = CApp.YesNo.No) Then
                    AddToLog("KsefReadEw. Ewidencja: " & lEwidencja.Nazwa & ". Brak konfiguracji Ksef. ")
                    Return New CResultSuccess
                End If

                ' The task record is created before the client is contacted; each branch after
                ' KsefReadAsync closes it with its own result code and the client log.
                Dim lZadanieKsef = CPvSharedTools.CreateZadanieKsef(lDb, CZadanieKsef.EAction.Read, lKontekst, lDataOd, lDataDo)

                'Create Ksef parameters
                Dim lKsefReadEwLog = New CKsefReadEwLog

                Dim lKsefParams = New CKsefReadParams
                lKsefParams.Nip = lDb.Ewidencja.Nip
                lKsefParams.KsefUrl = lDb.Ewidencja.Config.KsefService.Url

                ' The refresh token and expiry stored on the user are passed in so KsefReadAsync
                ' can try renewing the access token before doing a full login.
                lKsefParams.RefreshToken = New CBaseKsefParams.CToken(lDb.CurrentUser.KsefRefreshToken, lDb.CurrentUser.KsefRefreshTokenValidUntil)
                lKsefParams.Kontekst = lKontekst
                lKsefParams.DataOd = lDataOd
                lKsefParams.DataDo = lDataDo

                ' Token users need a non-empty KSeF token, while XAdES users need both a
                ' certificate name and a certificate returned by GetXadesCertificate; any other
                ' login type is refused.
                Select Case lDb.CurrentUser.KsefLoginType
                    Case CUser.EKsefLoginType.UserToken
                        If lDb.CurrentUser.KsefToken = "" Then
                            Return New CResultError("Brak tokena. Użytkownik " & lUserName & ", Ewidencja " & lEwidencja.Nazwa)
                        Else
                            lKsefParams.LoginType = CBaseKsefParams.ELoginType.Token
                            lKsefParams.LoginToken = lDb.CurrentUser.KsefToken
                        End If
                    Case CUser.EKsefLoginType.UserXades
                        If lDb.CurrentUser.XadesPersonalCertName = "" Then
                            Return New CResultError("Brak nazwy certyfikatu. Użytkownik " & lUserName & ", Ewidencja " & lEwidencja.Nazwa)
                        End If
                        lKsefParams.X509Certificate = lDb.CurrentUser.GetXadesCertificate
                        If IsNothing(lKsefParams.X509Certificate) Then
                            Return New CResultError("Brak certyfikatu (" & lDb.CurrentUser.XadesPersonalCertName & "). Użytkownik " & lUserName & ", Ewidencja " & lEwidencja.Nazwa)
                        End If
                        lKsefParams.LoginType = CBaseKsefParams.ELoginType.UserXades
                    Case Else
                        Return New CResultError("Dostęp do Ksef zabroniony. Użytkownik " & lUserName & ", Ewidencja " & lEwidencja.Nazwa)
                End Select


                ' GetAwaiter.GetResult blocks until the async read ends and rethrows the original
                ' exception rather than an AggregateException; KsefReadAsync wraps its own
                ' exceptions into a CResultError.
                lResult = KsefReadAsync(lDb, lKsefParams, lKsefReadEwLog).GetAwaiter.GetResult

                If lResult.BResult Then
                    ' A successful read with Nothing as RetObject means there are no documents in
                    ' the date range, which is handled by the Else branch below.
                    If Not IsNothing(lResult.RetObject) Then
                        Dim lPackage = DirectCast(lResult.RetObject, CKsef.PackageProcessingResult)
                        lResult = CPvSharedTools.SaveToDokumentyKsef(lDb, lKsefParams, lPackage)
                        If lResult.BResult Then
                            ' SaveToDokumentyKsef returns both the total count and the count of
                            ' new documents; only the new ones are added to the running total.
                            Dim lKsefReadResult = DirectCast(lResult.RetObject, CProgram.CKsefReadResult)
                            Dim lMessage = lEwidencja.Nazwa & ", " & "Pobrano: " & lKsefReadResult.Ilosc.ToString & " dokumentów. Nowych: " & lKsefReadResult.IloscNowych.ToString & "."
                            SaveZadanieKsefResult(lZadanieKsef, CProgram.EResultCode.Ok, lMessage, lKsefReadEwLog.LogAsString)

                            lIloscPobranych = lIloscPobranych + lKsefReadResult.IloscNowych
                            lResult = New CResultSuccess

                        Else
                            SaveZadanieKsefResult(lZadanieKsef, CProgram.EResultCode.SaveToDokumentyKsefError, lResult.Description, lKsefReadEwLog.LogAsString)
                            lResult = New CResultError(lResult.Description)
                        End If
                    Else
                        Dim lMessage = "Brak dokumentów dla zadanego przedziału czasowego."
                        SaveZadanieKsefResult(lZadanieKsef, CProgram.EResultCode.Ok, lMessage, lKsefReadEwLog.LogAsString)
                        lResult = New CResultSuccess
                    End If
                Else
                    SaveZadanieKsefResult(lZadanieKsef, CProgram.EResultCode.KsefReadError, lResult.Description, lKsefReadEwLog.LogAsString)
                    ' The description is prefixed with the symbol, year and user so that the
                    ' message passed up through KsefReadAllEw identifies the failing register.
                    lResult = New CResultError(lEwidencja.Symbol & ", Rok: " & lEwidencja.Rok & ", Użytkownik: " & lUserName & ", " & lResult.Description)
                End If
            Else
                lResult = New CResultError("Nie można otworzyć ewidencji. Symbol: " & lEwidencja.Symbol & ", Rok: " & lEwidencja.Rok & ", Użytkownik: " & lUserName & ", " & lResultOt.Description)
            End If
        Catch ex As Exception
            Return New CResultError(ex)
        Finally
            ' Every return above, early ones included, closes the register.
            lDb.ZamknijEwidencje()
        End Try

        Return lResult
    End Function

    ''' <summary>
    ''' Stops at the first register that fails and returns that error, so later registers are not
    ''' read and the new-document count gathered so far is not reported.
    ''' </summary>
    Public Function KsefReadAllEw(lOkresEw As Integer, lUserName As String, lUserPwd As String,
                                  lKontekst As CDokumentKsef.EKontekst, lDataOd As DateTime, lDataDo As DateTime) As CBaseResult

        Dim lLogOnInfo = New CLogOnInfo
        AddToLog("Start KsefReadAllEw() Kontekst: " & lKontekst & ", od: " & lDataOd.ToString() & ", do: " & lDataDo.ToString())

        AddToLog("KsefReadAllEw.GetLogOnInfo()")
        ' GetLogOnInfo fills lLogOnInfo in place, and that object is then used to fetch the
        ' registers of period lOkresEw.
        Dim lResult = CPvSharedTools.GetLogOnInfo(lLogOnInfo)
        If Not lResult.BResult Then
            AddToLog("KsefReadAllEw.GetLogOnInfo(). (Błąd)" & lResult.Description)
            Return lResult
        End If

        AddToLog("KsefReadAllEw. GetListaEwidencji()")
        lResult = CPvSharedTools.GetListaEwidencji(lLogOnInfo, lOkresEw)
        If Not lResult.BResult Then
            AddToLog("KsefReadAllEw.GetListaEwidencji(). " & lResult.Description)
            Return lResult
        End If

        ' On success RetObject is cast to a List(Of CEwidencja); an empty list skips the loop and
        ' reports zero new documents.
        Dim lListaEwidencji = DirectCast(lResult.RetObject, List(Of CEwidencja))
        AddToLog("KsefReadAllEw() Ilość ewidencji: " & lListaEwidencji.Count)

        Dim lIloscPobranych As Integer = 0
        For Each lEwidencja In lListaEwidencji
            AddToLog("KsefReadAllEw.KsefReadEw() Ewidencja: " & lEwidencja.Nazwa & ", Użytkownik: " & lUserName & ", Kontekst: " & lKontekst)
            lResult = KsefReadEw(lEwidencja, lUserName, lUserPwd, lKontekst, lDataOd, lDataDo, lIloscPobranych)
            If lResult.BResult Then
                AddToLog("KsefReadAllEw.KsefReadEw() (Ok). Ewidencja: " & lEwidencja.Nazwa & ", Użytkownik: " & lUserName & ", Kontekst: " & lKontekst)
            Else
                AddToLog("KsefReadAllEw.KsefReadEw() (Błąd). " & lResult.Description & ". Ewidencja: " & lEwidencja.Nazwa)
                Return lResult
            End If
        Next lEwidencja

        Return New CResultSuccess("Pobrano " & lIloscPobranych & " nowych dokumentów.")
    End Function
    ''' <summary>
    ''' Marks the task finished with the current time, result code, message and client log text,
    ''' then persists it; KsefReadEw calls it once on each outcome after the read.
    ''' </summary>
    Private Sub SaveZadanieKsefResult(ByRef lZadanieKsef As CZadanieKsef, lResultCode As CProgram.EResultCode, lResultMessage As String, lLog As String)
        lZadanieKsef.DataZakonczenia = Now
        lZadanieKsef.Status = CZadanieKsef.EStatus.Zakonczone
        lZadanieKsef.ResultCode = lResultCode
        lZadanieKsef.ResultMessage = lResultMessage
        lZadanieKsef.Log = lLog

        lZadanieKsef.Save()
    End Sub

    Private Sub AddToLog(lMessage As String)
        ' Now is concatenated using the current culture's default date and time format.
        CollLogItems.Add(Now & ", " & lMessage)
    End Sub

    ''' <summary>
    ''' Returns the result of the last step reached: initialise, then refresh or authenticate, then
    ''' GetInvoicesDataAsync with the subject type derived from Kontekst. The client reports through
    ''' the WriteToLog delegate of lKsefReadEwLog. Exceptions, including one thrown by SubjectType,
    ''' become a CResultError, and the client is disposed on every path.
    ''' </summary>
    Private Async Function KsefReadAsync(lDb As CDb, lKsefParams As CKsefReadParams, lKsefReadEwLog As CKsefReadEwLog) As Task(Of CBaseResult)
        Dim lKsef = New CKsef(AddressOf lKsefReadEwLog.WriteToLog)
        Try
            Dim lResult As CBaseResult = New CResultSuccess
#Region "Logowanie"
            'Inicjalizacja polaczen
            lResult = Await lKsef.Initialize(lKsefParams.KsefUrl, Nothing)

            If lResult.BResult Then
                'Odswieżenie Access tokenu jeżeli jest przeterminowany
                lKsef.SetRefreshToken(lKsefParams.RefreshToken.Token, lKsefParams.RefreshToken.ValidUntil)
                lResult = Await lKsef.RefreshAccessTokenIfNecessaryAsync

                ' When the refresh succeeds, the renewed refresh token is written back to the user
                ' so the next run can refresh again instead of logging in.
                If lResult.BResult Then
                    'Zapis do bazy
                    lDb.CurrentUser.KsefRefreshToken = lKsef.Tokens.RefreshToken.Token
                    lDb.CurrentUser.KsefRefreshTokenValidUntil = lKsef.Tokens.RefreshToken.ValidUntil
                    lDb.CurrentUser.Save()
                Else
                    'Logowanie
                    Select Case lKsefParams.LoginType
                        ' This branch is reached only when the refresh failed; it logs in with the
                        ' login type chosen in KsefReadEw and then stores the client's refresh
                        ' token on the user.
                        Case CBaseKsefParams.ELoginType.Token
                            lResult = Await lKsef.AuthenticateByTokenAsync(lKsefParams.Nip, lKsefParams.LoginToken)
                        Case CBaseKsefParams.ELoginType.UserXades
                            lResult = Await lKsef.AuthenticateByNipXAdESAsync(lKsefParams.Nip, lKsefParams.X509Certificate)
                        Case Else
                            lResult = New CResultError("Nieznany typ logowania.")
                    End Select

                    'Zapis do bazy
                    lDb.CurrentUser.KsefRefreshToken = lKsef.Tokens.RefreshToken.Token
                    lDb.CurrentUser.KsefRefreshTokenValidUntil = lKsef.Tokens.RefreshToken.ValidUntil
                    lDb.CurrentUser.Save()
                End If
            End If
#End Region

#Region "Read"
            ' Invoices are fetched only if initialisation and refresh or login succeeded;
            ' otherwise the earlier failure is returned unchanged.
            If lResult.BResult Then
                'Pobranie faktur
                lResult = Await lKsef.GetInvoicesDataAsync(lKsefParams.SubjectType, lKsefParams.DataOd, lKsefParams.DataDo)
            End If
#End Region

            Return lResult

        Catch ex As Exception
            Return New CResultError(ex)
        Finally
            lKsef.Dispose()
        End Try


    End Function

End Class

''' <summary>
''' Collects the client messages for a single register run, and KsefReadEw stores them on the task
''' as one text.
''' </summary>
Public Class CKsefReadEwLog

    Public CollMessages As New List(Of String)

    Public Sub WriteToLog(lMessage As String)
        CollMessages.Add(lMessage)
    End Sub

    Public ReadOnly Property LogAsString As String
        Get
            ' Each message is followed by Environment.NewLine, so the messages "a" and "b" become
            ' "a", newline, "b", newline; with no messages the result is empty.
            Dim lResult As String = ""
            For Each lMsg In CollMessages
                lResult = lResult & lMsg & Environment.NewLine
            Next
            Return lResult
        End Get
    End Property


End Class


''' <summary>
''' Adds a context and a date range to CBaseKsefParams. The defaults are the buyer context and both
''' dates set to construction time, giving a zero-width range until they are assigned.
''' </summary>
Public Class CKsefReadParams
    Inherits CBaseKsefParams

#Region "Properties"

    Public Kontekst As CDokumentKsef.EKontekst = CDokumentKsef.EKontekst.Nabywca
    Public DataOd As Date = Now
    Public DataDo As Date = Now

#End Region

#Region "Constructor"

    Public Sub New()
    End Sub

    Public Sub New(lKontekst As CDokumentKsef.EKontekst, lDataOd As Date, lDataDo As Date,
                   lNip As String, lLoginType As CBaseKsefParams.ELoginType, lUrl As String,
                   Optional lLoginToken As String = "", Optional lRefreshToken As CBaseKsefParams.CToken = Nothing)
        ' The base constructor stores the NIP, login type, URL, login token and refresh token, and
        ' the read-specific fields are set after it.
        MyBase.New(lNip, lLoginType, lUrl, lLoginToken, lRefreshToken)
        Kontekst = lKontekst
        DataOd = lDataOd
        DataDo = lDataDo
    End Sub

#End Region

    ''' <summary>
    ''' Nabywca maps to Subject2 and Sprzedawca to Subject1; any other context throws, and because
    ''' KsefReadAsync reads this inside its Try, the caller receives a CResultError.
    ''' </summary>
    Public ReadOnly Property SubjectType As KSeF.Client.Core.Models.Invoices.InvoiceSubjectType
        Get
            Select Case Kontekst
                Case CDokumentKsef.EKontekst.Nabywca
                    Return KSeF.Client.Core.Models.Invoices.InvoiceSubjectType.Subject2
                Case CDokumentKsef.EKontekst.Sprzedawca
                    Return KSeF.Client.Core.Models.Invoices.InvoiceSubjectType.Subject1
                Case Else
                    Throw New Exception("Błędny kontekst (InvoiceSubjectType)")
            End Select
        End Get
    End Property

End Class

''' <summary>
''' Shared helpers that build KSeF authentication requests and look up certificates in the Windows
''' certificate store.
''' </summary>
Public Class CKsefUtils

    Public Sub New()
    End Sub

    ''' <summary>
    ''' Builds a XAdES authentication request with the library builder from the challenge, the
    ''' context type with the NIP, and the subject identifier type, with no authorization policy.
    ''' </summary>
    Public Shared Function GetAuthorizationTokenForNipXAdESRequest(lChallengeToken As String, lContextIdentifierType As KSeF.Client.Core.Models.Authorization.AuthenticationTokenContextIdentifierType, lNip As String, lSubjectIdentifierTypeEnum As KSeF.Client.Core.Models.Authorization.AuthenticationTokenSubjectIdentifierTypeEnum) As KSeF.Client.Core.Models.Authorization.AuthenticationTokenRequest
        Return KSeF.Client.Api.Builders.Auth.AuthTokenRequestBuilder.Create.
            WithChallenge(lChallengeToken).
            WithContext(lContextIdentifierType, lNip).
            WithIdentifierType(lSubjectIdentifierTypeEnum).
            WithAuthorizationPolicy(Nothing).
            Build()
    End Function

    ''' <summary>
    ''' Builds the request for KSeF-token login by hand: the context is always of type Nip, the
    ''' token must arrive already encrypted as Base64, and the policy is left as Nothing.
    ''' </summary>
    Public Shared Function GetAuthorizationTokenForKsefTokenRequest(lChallengeToken As String, lNip As String, lEncryptedTokenB64 As String) As KSeF.Client.Core.Models.Authorization.AuthenticationKsefTokenRequest
        Dim lAuthRequest As New KSeF.Client.Core.Models.Authorization.AuthenticationKsefTokenRequest()
        lAuthRequest.Challenge = lChallengeToken
        lAuthRequest.ContextIdentifier = New KSeF.Client.Core.Models.Authorization.AuthenticationTokenContextIdentifier()
        With lAuthRequest.ContextIdentifier
            .Type = KSeF.Client.Core.Models.Authorization.AuthenticationTokenContextIdentifierType.Nip
            .Value = lNip
        End With

        lAuthRequest.EncryptedToken = lEncryptedTokenB64

        lAuthRequest.AuthorizationPolicy = Nothing

        Return lAuthRequest
    End Function

    ''' <summary>
    ''' Opens the current user's personal store, since the StoreLocation constructor uses the My
    ''' store, read-only. It returns the first certificate that is valid by date and matches
    ''' certName, or Nothing.
    ''' </summary>
    Public Shared Function GetCertificateFromStore(certName As String) As System.Security.Cryptography.X509Certificates.X509Certificate2
        Dim store As New System.Security.Cryptography.X509Certificates.X509Store(System.Security.Cryptography.X509Certificates.StoreLocation.CurrentUser)
        Try
            store.Open(System.Security.Cryptography.X509Certificates.OpenFlags.ReadOnly)
            ' FindByTimeValid with validOnly False filters by validity dates only, without chain
            ' validation; FindBySubjectDistinguishedName compares the whole subject DN, so
            ' certName must be the full DN, and with several matches the collection order decides.
            Dim certs = store.Certificates.Find(System.Security.Cryptography.X509Certificates.X509FindType.FindByTimeValid, Date.Now, False).Find(System.Security.Cryptography.X509Certificates.X509FindType.FindBySubjectDistinguishedName, certName, False)
            If certs.Count = 0 Then Return Nothing
            Return certs(0)
        Finally
            ' Closing in Finally releases the store on both Return paths and on exceptions.
            store.Close()
        End Try
    End Function

    ''' <summary>
    ''' Takes a store location and returns the whole collection instead of one certificate.
    ''' FindBySubjectName matches part of the subject name, an empty lCertName keeps every
    ''' date-valid certificate, and no match yields Nothing rather than an empty collection.
    ''' </summary>
    Public Shared Function GetCertificatesFromStore(lStoreLocation As System.Security.Cryptography.X509Certificates.StoreLocation, Optional lCertName As String = "") As System.Security.Cryptography.X509Certificates.X509Certificate2Collection
        Dim lStore As New System.Security.Cryptography.X509Certificates.X509Store(lStoreLocation)
        Try
            lStore.Open(System.Security.Cryptography.X509Certificates.OpenFlags.ReadOnly)

            Dim lCertificatesValidated = lStore.Certificates.Find(System.Security.Cryptography.X509Certificates.X509FindType.FindByTimeValid, Date.Now, validOnly:=False) 'validOnly:=True powoduje błędy dla niektórych certyfikatów
            Dim lCertificatesFiltered As System.Security.Cryptography.X509Certificates.X509Certificate2Collection
            If lCertName <> "" Then
                lCertificatesFiltered = lCertificatesValidated.Find(System.Security.Cryptography.X509Certificates.X509FindType.FindBySubjectName, lCertName, validOnly:=False)
            Else
                lCertificatesFiltered = lCertificatesValidated
            End If

            If lCertificatesFiltered.Count = 0 Then Return Nothing

            Return lCertificatesFiltered
        Finally
            lStore.Close()
        End Try
    End Function

End Class
