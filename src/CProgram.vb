' Command-line entry point that downloads invoice data from the KSeF service and stores it
' locally. Main reads "name:value" arguments and either hands a date-range read to CKsefRead,
' reporting the result in a message box, or runs the task-driven path. That path reads connection
' settings from the current user's registry, opens the register through CDb, loads a CZadanieKsef
' task, logs in and fetches invoices, then saves the ones not yet stored. The outcome is reported
' through the process exit code. The task path also writes the code, the message and the
' accumulated log to the task record before closing the register.
Imports KSeF.Client.Core.Models.Invoices

Public Class CProgram

    ''' <summary>
    ''' These values become the process exit code, and the task path also stores them as the task's
    ''' ResultCode, so renumbering changes what both external callers and stored tasks see.
    ''' </summary>
    Enum EResultCode
        Ok = 0
        ParametersError = 10
        OpenConfig = 11
        OpenEwError = 12
        UserNotHaveAccessToKsefLogin = 13
        UserBrakTokena = 14
        UserBrakNazwyCertyfikatuXades = 15
        UserBrakCertyfikatuXades = 16
        NieznanaAkcja = 20
        KsefReadError = 21
        KsefReadNothing = 22
        SaveToDokumentyKsefError = 23
        FillZadanieKsefError = 24
        OtherError = 999
    End Enum

    ''' <summary>
    ''' Counts returned by SaveToDokumentyKsef. Ilosc counts every summary processed and IloscNowych
    ''' only those newly saved, so 5 summaries with 2 already stored give 5 and 3.
    ''' </summary>
    Class CKsefReadResult
        Public Ilosc As Integer = 0
        Public IloscNowych As Integer = 0
    End Class

    ''' <summary>
    ''' Argument names as written before the colon. NameValueCollection compares keys
    ''' case-insensitively by default, so "akcja:..." matches too.
    ''' </summary>
    Const PARAM_AKCJA = "Akcja"
    Const PARAM_IDZADANIA = "IdZadania"
    Const PARAM_USER_NAME = "UserName"
    Const PARAM_USER_PWD = "UserPwd"
    Const PARAM_SYMBOL_EW = "SymbolEw"
    Const PARAM_OKRES_EW = "OkresEw"
    Const PARAM_DATA_OD = "DataOd"
    Const PARAM_DATA_DO = "DataDo"

    Public Class CParameters
        Inherits Specialized.NameValueCollection

        Public Sub New(args() As String)
            For Each arg As String In args
                ' The split is made on every colon, so an argument whose value contains a colon
                ' yields more than two parts and is ignored. Base64 text contains no colons, so
                ' encoded values pass through intact.
                Dim pair() As String = arg.Split(":")
                If pair.Length = 2 Then
                    ' Add keeps duplicates, so a name given twice is read back by Item as both
                    ' values joined with a comma.
                    Me.Add(pair(0), pair(1))
                End If
            Next
        End Sub

        ''' <summary>
        ''' An absent name makes Item return Nothing rather than throw, so callers check Exist first
        ''' instead of relying on the fallback text.
        ''' </summary>
        Public Function GetValue(lName As String) As String
            Try
                Return MyBase.Item(lName)
            Catch ex As Exception
            End Try
            Return "Brak wymaganego parametru!"
        End Function

        Public Function Exist(lName As String) As Boolean
            Try
                ' VB string comparison treats Nothing as equal to "", so both a missing name and
                ' an empty value give False.
                If MyBase.Item(lName) <> "" Then Return True
            Catch ex As Exception
            End Try
            Return False
        End Function

    End Class

    ''' <summary>
    ''' Db is assigned only after the register opens successfully. ExitApp uses it to decide whether
    ''' to close the register.
    ''' </summary>
    Private Parameters As CParameters
    Protected Db As CDb
    Protected ZadanieKsef As CZadanieKsef
    ''' <summary>
    ''' Accumulated by WriteToLog, which the KSeF client calls back into, and saved on the task when
    ''' the program exits.
    ''' </summary>
    Protected Log As String = ""

    Public Sub New(lParameters As CParameters)
        Parameters = lParameters
    End Sub

    Shared Sub Main(args() As String)

        Dim Params As New CParameters(args)

        ' Every path ends through Environment.Exit, so the exit code is the only result a caller
        ' receives.
        If (Not Params.Exist(PARAM_AKCJA)) Then Environment.Exit(EResultCode.ParametersError)

        Dim Akcja As String = Params.GetValue(PARAM_AKCJA)

        If Akcja = "KsefReadAllEw" Then

            If (Not Params.Exist(PARAM_OKRES_EW)) Then Environment.Exit(EResultCode.ParametersError)
            If (Not Params.Exist(PARAM_USER_NAME)) Then Environment.Exit(EResultCode.ParametersError)
            If (Not Params.Exist(PARAM_USER_PWD)) Then Environment.Exit(EResultCode.ParametersError)
            If (Not Params.Exist(PARAM_DATA_OD)) Then Environment.Exit(EResultCode.ParametersError)
            If (Not Params.Exist(PARAM_DATA_DO)) Then Environment.Exit(EResultCode.ParametersError)

            Dim OkresEw As Integer = CType(Params.GetValue(PARAM_OKRES_EW), Integer)
            ' The user name and dates arrive as UTF-8 base64 text and the password as encrypted
            ' base64. The decoding helpers return an empty string when decoding fails.
            Dim UserName As String = FromUTF8Base64String(Params.GetValue(PARAM_USER_NAME))
            Dim UserPwd As String = DecryptPwdFromBase64String(Params.GetValue(PARAM_USER_PWD))
            Dim DataOd As DateTime = Date.Parse(FromUTF8Base64String(Params.GetValue(PARAM_DATA_OD)))
            Dim DataDo As DateTime = Date.Parse(FromUTF8Base64String(Params.GetValue(PARAM_DATA_DO)))

            Dim KsefRead As New CKsefRead
            ' Reads documents in the buyer context for the given register period and date range.
            ' CKsefRead performs the login and storage itself, so this path never opens Db here.
            Dim lRet As CBaseResult = KsefRead.KsefReadAllEw(OkresEw, UserName, UserPwd, CDokumentKsef.EKontekst.Nabywca, DataOd, DataDo)

            ' Results are shown in a message box, so the process waits until the user closes it.
            If lRet.BResult Then
                MsgBox("Pobieranie zakończone. " & lRet.Description, vbInformation Or vbOKOnly, "Pobieranie")
                Environment.Exit(EResultCode.Ok)
            Else
                MsgBox("Pobieranie zakończone błędem. " & Environment.NewLine & lRet.Description, vbExclamation Or vbOKOnly, "Pobieranie")
                Environment.Exit(EResultCode.OtherError)
            End If

        ElseIf Akcja = "KsefReadEw" Then

            ' The raw args are passed on so the task path can build its own CProgram instance
            ' around a fresh parameter collection.
            KsefReadEwOld(args)

        Else

            ' An unrecognised Akcja is reported the same way as a missing argument.
            Environment.Exit(EResultCode.ParametersError)

        End If

    End Sub

    ''' <summary>
    ''' The order matters: parameters are checked, the register is located from registry settings,
    ''' the database is opened with the user's credentials, and only then is the task loaded. Exits
    ''' before Db is assigned have nothing to close or record.
    ''' </summary>
    Public Shared Sub KsefReadEwOld(args() As String)

        Dim App As New CProgram(New CParameters(args))

        Dim lResult As CBaseResult = App.ChkParameters()
        If Not lResult.BResult Then Environment.Exit(EResultCode.ParametersError)

        ' Returns Nothing when any registry logon value is missing, which maps to the OpenConfig
        ' code.
        Dim Ew As CEwidencja = App.GetEwidencja(App.Parameters.GetValue(PARAM_SYMBOL_EW), CType(App.Parameters.GetValue(PARAM_OKRES_EW), Integer))
        If IsNothing(Ew) Then Environment.Exit(EResultCode.OpenConfig)

        Dim Db As New CDb

        If Not Db.OtworzEwidencje(Ew, App.Parameters.GetValue(PARAM_USER_NAME), DecryptPwdFromBase64String(App.Parameters.GetValue(PARAM_USER_PWD), Nothing)).BResult Then Environment.Exit(EResultCode.OpenEwError)

        ' Db is stored on the instance before any ExitApp call, so every later exit closes the
        ' register.
        App.Db = Db

        App.ZadanieKsef = New CZadanieKsef(Db)
        ' The single-argument ExitApp is used here because the task did not load, so nothing can
        ' be recorded on it.
        If Not App.ZadanieKsef.Fill(CType(App.Parameters.GetValue(PARAM_IDZADANIA), Integer)).BResult Then App.ExitApp(EResultCode.FillZadanieKsefError)

        Select Case App.ZadanieKsef.Action

            Case CZadanieKsef.EAction.Read

                Dim KsefReadParams As New CKsefReadParams
                KsefReadParams.Nip = Db.Ewidencja.Nip
                KsefReadParams.KsefUrl = Db.Ewidencja.Config.KsefService.Url
                ' The refresh token saved on the user record by an earlier run lets KsefReadAsync
                ' try to reuse the session before logging in again.
                KsefReadParams.RefreshToken = New CBaseKsefParams.CToken(Db.CurrentUser.KsefRefreshToken, Db.CurrentUser.KsefRefreshTokenValidUntil)
                KsefReadParams.Kontekst = App.ZadanieKsef.KontekstOdczyt
                KsefReadParams.DataOd = App.ZadanieKsef.DataOd
                KsefReadParams.DataDo = App.ZadanieKsef.DataDo

                ' The login type selects the credential. A missing token or certificate ends the
                ' run with its own code before any network call is made.
                Select Case Db.CurrentUser.KsefLoginType

                    Case CUser.EKsefLoginType.UserToken
                        If Db.CurrentUser.KsefToken = "" Then App.ExitApp(EResultCode.UserBrakTokena)

                        KsefReadParams.LoginType = CBaseKsefParams.ELoginType.Token
                        KsefReadParams.LoginToken = Db.CurrentUser.KsefToken

                    Case CUser.EKsefLoginType.UserXades
                        If Db.CurrentUser.XadesPersonalCertName = "" Then App.ExitApp(EResultCode.UserBrakNazwyCertyfikatuXades)
                        KsefReadParams.X509Certificate = Db.CurrentUser.GetXadesCertificate()
                        If IsNothing(KsefReadParams.X509Certificate) Then App.ExitApp(EResultCode.UserBrakCertyfikatuXades)

                        KsefReadParams.LoginType = CBaseKsefParams.ELoginType.UserXades

                    Case Else
                        App.ExitApp(EResultCode.UserNotHaveAccessToKsefLogin)
                End Select

                ' Blocks the entry thread until the read finishes. Exceptions raised inside are
                ' already turned into CResultError by KsefReadAsync.
                lResult = App.KsefReadAsync(KsefReadParams).GetAwaiter.GetResult()

                If lResult.BResult Then

                    ' A successful read with no RetObject is treated as an empty date range and
                    ' still ends with Ok.
                    If Not IsNothing(lResult.RetObject) Then

                        Dim PackageProcessingResult As CKsef.PackageProcessingResult = lResult.RetObject

                        lResult = App.SaveToDokumentyKsef(KsefReadParams, PackageProcessingResult, App.Db)
                        If lResult.BResult Then
                            Dim ReadResult As CKsefReadResult = lResult.RetObject
                            Dim WynikOpis As String = "Pobrano: " & ReadResult.Ilosc.ToString & " dokumentów. Nowych: " & ReadResult.IloscNowych.ToString & "."
                            App.ExitApp(EResultCode.Ok, WynikOpis, App.Log)
                        Else
                            App.ExitApp(EResultCode.SaveToDokumentyKsefError, lResult.Description, App.Log)
                        End If

                    Else
                        Dim WynikOpis = "Brak dokumentów dla zadanego przedziału czasowego."
                        App.ExitApp(EResultCode.Ok, WynikOpis, App.Log)
                    End If

                Else
                    App.ExitApp(EResultCode.KsefReadError, lResult.Description, App.Log)
                End If

            ' Write tasks are not processed by this program and end with NieznanaAkcja, as unknown
            ' actions do.
            Case CZadanieKsef.EAction.Write

                App.ExitApp(EResultCode.NieznanaAkcja, lResult.Description, App.Log)

            Case Else

                App.ExitApp(EResultCode.NieznanaAkcja, lResult.Description, App.Log)

        End Select

    End Sub

    ''' <summary>
    ''' Walks the package's metadata summaries and skips any whose KSeF number is already stored.
    ''' Each new document is saved in its own transaction. The first exception stops the loop and
    ''' returns an error, while documents committed before it stay saved.
    ''' </summary>
    Private Function SaveToDokumentyKsef(lKsefReadParams As CKsefReadParams, lPackageResult As CKsef.PackageProcessingResult, lDb As CDb) As CBaseResult

        Dim KsefReadResult As New CKsefReadResult

        For Each lInvoiceSummary As InvoiceSummary In lPackageResult.MetadataSummaries
            Try
                Dim lDokumentKsef As CDokumentKsef = CDokumentKsefCreator.Create(lInvoiceSummary, lDb)
                If Not CDokumentKsef.Exist(lDokumentKsef.KsefNumber, lDb) Then
                    lDokumentKsef.StatusWew = CDokumentKsef.EStatusWew.Brak
                    lDokumentKsef.Kontekst = lKsefReadParams.Kontekst
                    lDokumentKsef.DataWyslaniaOdebrania = Now
                    ' The XML file is looked up by the summary's KSeF number plus ".xml", so a
                    ' number ABC selects the entry "ABC.xml".
                    lDokumentKsef.Xml = lPackageResult.InvoiceXmlFiles(lInvoiceSummary.KsefNumber & ".xml")
                    lDokumentKsef.HtmlPreview = ""

                    ' On a failed Save the transaction is rolled back and the failure rethrown, so
                    ' the Catch below converts it into the returned error.
                    lDokumentKsef.BeginTrans()
                    Dim Ret As CRet = lDokumentKsef.Save()
                    If Not Ret.BResult Then
                        lDokumentKsef.RollbackTrans()
                        Throw New Exception(Ret.Description & ". (lDokumentKsef.Save())")
                    Else
                        lDokumentKsef.CommitTrans()

                        KsefReadResult.IloscNowych += 1

                    End If

                End If

                ' Incremented for existing documents too, which is why Ilosc can exceed
                ' IloscNowych.
                KsefReadResult.Ilosc += 1

            Catch ex As Exception
                Return New CResultError(ex)
            End Try
        Next

        Return New CResultSuccessWithRetObject(KsefReadResult)
    End Function

    Private Sub WriteToLog(lMessage As String)
        Log &= lMessage & Environment.NewLine
    End Sub

    ''' <summary>
    ''' Registry logon data is required to build the register. A failed lookup yields Nothing rather
    ''' than an error result.
    ''' </summary>
    Private Function GetEwidencja(lSymbol As String, lRok As Integer) As CEwidencja
        Dim LogOnInfo As New CLogOnInfo
        Dim Ret As CBaseResult = GetLogOnInfo(LogOnInfo)
        If Ret.BResult Then
            Return CEwidencja.Create(LogOnInfo, lSymbol, lRok)
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Fills the caller's CLogOnInfo from the current user's registry key, decrypting the stored
    ''' password with CSimpleCr. Any value left as Nothing produces an error result. The Or
    ''' operators evaluate every check, which is harmless here.
    ''' </summary>
    Private Function GetLogOnInfo(ByRef lLogOnInfo As CLogOnInfo) As CBaseResult
        Dim RegPath As String = "SOFTWARE\AlreTra\AlreTra Księgowość SM/WM\MainConfig"
        Dim Reg As New CRegistry(CRegistry.eRegistryTree.CurrentUser)
        Try
            lLogOnInfo.ComputerName = Reg.GetKeyValueIfExist(RegPath, "Computer")
            lLogOnInfo.ServerName = Reg.GetKeyValueIfExist(RegPath, "Server")
            lLogOnInfo.DatabaseName = Reg.GetKeyValueIfExist(RegPath, "Database")
            lLogOnInfo.UserName = Reg.GetKeyValueIfExist(RegPath, "UserId")
            lLogOnInfo.Password = CSimpleCr.DecryptString(Reg.GetKeyValueIfExist(RegPath, "Password"))
            If IsNothing(lLogOnInfo.ComputerName) Or IsNothing(lLogOnInfo.ServerName) Or IsNothing(lLogOnInfo.DatabaseName) Or IsNothing(lLogOnInfo.UserName) Or IsNothing(lLogOnInfo.Password) Then
                Return New CResultError("Brak informacji do logowania.")
            End If
        Catch ex As Exception
            Return New CResultError(ex)
        End Try
        Return New CResultSuccess()
    End Function

    ''' <summary>
    ''' Returns an empty string when the text is not valid base64 or decryption throws, so callers
    ''' must treat "" as a failed decode.
    ''' </summary>
    Public Shared Function DecryptPwdFromBase64String(lCryptedBase64String As String, Optional lVector As Byte() = Nothing) As String
        Try
            Return CSimpleCr.DeCrypt(Convert.FromBase64String(lCryptedBase64String))
        Catch ex As Exception
        End Try
        Return ""
    End Function

    ''' <summary>
    ''' Decodes base64 to UTF-8 text. Invalid input yields an empty string instead of an exception.
    ''' </summary>
    Public Shared Function FromUTF8Base64String(lBase64String As String) As String
        Try
            Dim Bytes() As Byte = Convert.FromBase64String(lBase64String)
            Return System.Text.Encoding.UTF8.GetString(Bytes)
        Catch ex As Exception
        End Try
        Return ""
    End Function

    ''' <summary>
    ''' Presence of all required arguments is checked before numeric form, and the first failing
    ''' check is the one reported.
    ''' </summary>
    Private Function ChkParameters() As CBaseResult
        If IsNothing(Parameters) Then Return New CResultError("Brak wymaganych parametrów")
        If Not Parameters.Exist(PARAM_IDZADANIA) Then Return New CResultError("Brak parametru: identyfikator zadania")
        If Not Parameters.Exist(PARAM_SYMBOL_EW) Then Return New CResultError("Brak parametru: symbol ewidencji")
        If Not Parameters.Exist(PARAM_OKRES_EW) Then Return New CResultError("Brak parametru: okres ewidencji")
        If Not Parameters.Exist(PARAM_USER_NAME) Then Return New CResultError("Brak parametru: nazwa użytkownika")
        If Not Parameters.Exist(PARAM_USER_PWD) Then Return New CResultError("Brak parametru: hasło")
        If Not IsNumeric(Parameters.GetValue(PARAM_IDZADANIA)) Then Return New CResultError("Zła wartość parametru: identyfikator zadania")
        If Not IsNumeric(Parameters.GetValue(PARAM_OKRES_EW)) Then Return New CResultError("Zła wartość parametru: okres ewidencji")
        Return New CResultSuccess
    End Function

    ''' <summary>
    ''' Exits without writing to the task. It is used where the task may not be loaded or the user's
    ''' login data is incomplete.
    ''' </summary>
    Private Sub ExitApp(lResultCode As EResultCode)
        If Not IsNothing(Db) Then Db.ZamknijEwidencje()
        Environment.Exit(lResultCode)
    End Sub

    Private Sub ExitApp(lResultCode As EResultCode, lResultMessage As String, lLog As String)
        'zapis do zadania
        If Not IsNothing(ZadanieKsef) Then
            ' A task with Id 0 or less is treated as not loaded and is left unchanged.
            If ZadanieKsef.Id > 0 Then
                ZadanieKsef.DataZakonczenia = Now
                ZadanieKsef.Status = CZadanieKsef.EStatus.Zakonczone
                ZadanieKsef.ResultCode = lResultCode
                ZadanieKsef.ResultMessage = lResultMessage
                ZadanieKsef.Log = lLog
                ZadanieKsef.Save()
            End If
        End If

        ' Environment.Exit does not return, so code after any ExitApp call is never reached.
        If Not IsNothing(Db) Then Db.ZamknijEwidencje()
        Environment.Exit(lResultCode)
    End Sub

    ''' <summary>
    ''' First initializes the client, then tries the stored refresh token. On success the rotated
    ''' refresh token is persisted. Otherwise it falls back to full login by token or XAdES
    ''' certificate and persists the new tokens. Invoices are fetched only once authentication
    ''' succeeds, and RetObject then carries the package result.
    ''' </summary>
    Public Async Function KsefReadAsync(lKsefParams As CKsefReadParams) As Task(Of CBaseResult)
        Dim Ret As CBaseResult = New CResultSuccess()
        Try
            Dim Ksef As New CKsef(AddressOf WriteToLog)
            Ret = Await Ksef.Initialize(lKsefParams.KsefUrl, Nothing)
            If Ret.BResult Then
                Ksef.SetRefreshToken(lKsefParams.RefreshToken.Token, lKsefParams.RefreshToken.ValidUntil)
                Ret = Await Ksef.RefreshAccessTokenIfNecessaryAsync()
                If Ret.BResult Then
                    Db.CurrentUser.KsefRefreshToken = Ksef.Tokens.RefreshToken.Token
                    Db.CurrentUser.KsefRefreshTokenValidUntil = Ksef.Tokens.RefreshToken.ValidUntil
                    Db.CurrentUser.Save()
                Else
                    Select Case lKsefParams.LoginType
                        Case CBaseKsefParams.ELoginType.Token
                            Ret = Await Ksef.AuthenticateByTokenAsync(lKsefParams.Nip, lKsefParams.LoginToken)
                        Case CBaseKsefParams.ELoginType.UserXades
                            Ret = Await Ksef.AuthenticateByNipXAdESAsync(lKsefParams.Nip, lKsefParams.X509Certificate)
                        Case Else
                            Ret = New CResultError("Nieznany typ logowania.")
                    End Select
                    ' The tokens are saved after either login method so the next run can try the
                    ' cheaper refresh path first.
                    Db.CurrentUser.KsefRefreshToken = Ksef.Tokens.RefreshToken.Token
                    Db.CurrentUser.KsefRefreshTokenValidUntil = Ksef.Tokens.RefreshToken.ValidUntil
                    Db.CurrentUser.Save()
                End If

                If Ret.BResult Then
                    Ret = Await Ksef.GetInvoicesDataAsync(lKsefParams.SubjectType, lKsefParams.DataOd, lKsefParams.DataDo)
                End If
            End If
        Catch ex As Exception
            Return New CResultError(ex)
        End Try
        Return Ret
    End Function

End Class
