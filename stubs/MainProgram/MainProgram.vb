' Stand-in for the main accounting program's part that PrivaTro needs: it writes the connection
' values that PrivaTro reads from the registry, creates the MariaDB login and the databases (from
' ../db) with registers, periods, a user and the KSeF settings, queues read tasks and starts
' PrivaTro.exe with each action's arguments. Usage:
'   mono MainProgram.exe setup <settings.json>
'   mono MainProgram.exe KsefReadAllEw <settings.json> <year> <dateFrom> <dateTo>
'   mono MainProgram.exe KsefReadEw <settings.json> <symbol> <year> <dateFrom> <dateTo>
Imports System.Globalization
Imports System.IO
Imports System.Text
Imports Microsoft.Win32
Imports MySqlConnector
Imports Newtonsoft.Json
Imports PrivaTro

Public Class CMainSettings
    Public Computer As String
    Public Server As String
    Public Database As String
    Public UserId As String
    Public Password As String
    Public AdminConnection As String
    Public KsefServiceName As String
    Public KsefServiceUrl As String
    Public UserName As String
    Public UserPassword As String
    Public Registers As New List(Of CRegister)

    Public Class CRegister
        Public Symbol As String
        Public Nazwa As String = ""
        Public Miejscowosc As String = ""
        Public Nip As String = ""
        Public Rok As Integer
        Public Ksef As CApp.YesNo
        Public KsefLoginType As CUser.EKsefLoginType
        Public KsefToken As String = ""
        Public XadesPersonalCertName As String = ""

        Public Function DatabaseName() As String
            Return New CEwidencja With {.Symbol = Symbol, .Rok = Rok}.GetDatabaseName()
        End Function
    End Class

    Public Shared Function Load(lPath As String) As CMainSettings
        Return JsonConvert.DeserializeObject(Of CMainSettings)(File.ReadAllText(lPath))
    End Function
End Class

Public Module MainProgram

    Public Const REG_PATH As String = "SOFTWARE\AlreTra\AlreTra Księgowość SM/WM\MainConfig"

    Function Main(args As String()) As Integer
        If args.Length >= 2 Then
            Dim lSettings = CMainSettings.Load(args(1))
            If args(0) = "setup" AndAlso args.Length = 2 Then
                Setup(lSettings)
                Console.WriteLine("Gotowe: rejestr, login, baza " & lSettings.Database & " i " & lSettings.Registers.Count & " ewidencje.")
                Return 0
            ElseIf args(0) = "KsefReadAllEw" AndAlso args.Length = 5 Then
                Return Report(StartPrivaTro(KsefReadAllEwArguments(lSettings, CInt(args(2)), args(3), args(4))))
            ElseIf args(0) = "KsefReadEw" AndAlso args.Length = 6 Then
                Dim lRegister = lSettings.Registers.Find(Function(r) r.Symbol = args(2) AndAlso r.Rok = CInt(args(3)))
                Dim lId = QueueReadTask(lSettings, lRegister, CDokumentKsef.EKontekst.Nabywca, ParseDate(args(4)), ParseDate(args(5)))
                Console.WriteLine("Zadanie " & lId & " w " & lRegister.DatabaseName())
                Return Report(StartPrivaTro(KsefReadEwArguments(lSettings, lRegister, lId)))
            End If
        End If
        Console.Error.WriteLine("Użycie: MainProgram.exe setup|KsefReadAllEw|KsefReadEw <settings.json> ...")
        Return 2
    End Function

    Private Function Report(lExitCode As Integer) As Integer
        Console.WriteLine("PrivaTro zakończył pracę z kodem: " & lExitCode)
        Return lExitCode
    End Function

    Private Function ParseDate(lText As String) As Date
        Return Date.Parse(lText, CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' Registry values, the MariaDB login, the main database and every register's database, each
    ''' made anew.
    ''' </summary>
    Public Sub Setup(lSettings As CMainSettings)
        Using lKey = Registry.CurrentUser.CreateSubKey(REG_PATH)
            lKey.SetValue("Computer", lSettings.Computer)
            lKey.SetValue("Server", lSettings.Server)
            lKey.SetValue("Database", lSettings.Database)
            lKey.SetValue("UserId", lSettings.UserId)
            lKey.SetValue("Password", CSimpleCr.EncryptString(lSettings.Password))
        End Using

        Using lCnn As New MySqlConnection(lSettings.AdminConnection)
            lCnn.Open()
            Execute(lCnn, "CREATE USER IF NOT EXISTS @User IDENTIFIED BY @Password; ALTER USER @User IDENTIFIED BY @Password",
                    "@User", lSettings.UserId, "@Password", lSettings.Password)
            CreateDatabase(lCnn, lSettings, lSettings.Database, "main.sql")
            For Each lRegister In lSettings.Registers
                Dim lIdEwidencji = Execute(lCnn, "INSERT INTO `" & lSettings.Database & "`.tbEwidencje (Symbol, Nazwa, Miejscowosc, Nip) VALUES (@Symbol, @Nazwa, @Miejscowosc, @Nip); SELECT LAST_INSERT_ID()",
                    "@Symbol", lRegister.Symbol, "@Nazwa", lRegister.Nazwa, "@Miejscowosc", lRegister.Miejscowosc, "@Nip", lRegister.Nip)
                Execute(lCnn, "INSERT INTO `" & lSettings.Database & "`.tbOkresyEwidencji (IdEwidencji, Rok) VALUES (@Id, @Rok)", "@Id", lIdEwidencji, "@Rok", lRegister.Rok)

                Dim lDb = lRegister.DatabaseName()
                CreateDatabase(lCnn, lSettings, lDb, "ewidencja.sql")
                Execute(lCnn, "INSERT INTO `" & lDb & "`.tbUsers (CrDateTime, UpDateTime, Nazwa, Haslo, KsefLoginType, KsefToken, XadesPersonalCertName, KsefRefreshToken, KsefRefreshTokenValidUntil) " &
                        "VALUES (NOW(6), NOW(6), @Nazwa, @Haslo, @LoginType, @Token, @CertName, '', NOW(6))",
                        "@Nazwa", lSettings.UserName, "@Haslo", lSettings.UserPassword, "@LoginType", lRegister.KsefLoginType, "@Token", lRegister.KsefToken, "@CertName", lRegister.XadesPersonalCertName)
                Execute(lCnn, "INSERT INTO `" & lDb & "`.tbGlobalConfig (CrDateTime, UpDateTime, DbVersion, FirmaNazwa, FirmaNip, Ksef, KsefServiceName, KsefServiceUrl) " &
                        "VALUES (NOW(6), NOW(6), '1', @Nazwa, @Nip, @Ksef, @ServiceName, @ServiceUrl)",
                        "@Nazwa", lRegister.Nazwa, "@Nip", lRegister.Nip, "@Ksef", lRegister.Ksef, "@ServiceName", lSettings.KsefServiceName, "@ServiceUrl", lSettings.KsefServiceUrl)
            Next
        End Using
    End Sub

    Private Sub CreateDatabase(lCnn As MySqlConnection, lSettings As CMainSettings, lName As String, lScript As String)
        Execute(lCnn, "DROP DATABASE IF EXISTS `" & lName & "`; CREATE DATABASE `" & lName & "` CHARACTER SET utf8mb4 COLLATE utf8mb4_polish_ci; " &
                "GRANT ALL PRIVILEGES ON `" & lName & "`.* TO @User; USE `" & lName & "`; " &
                File.ReadAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "db", lScript)), "@User", lSettings.UserId)
    End Sub

    ''' <summary>
    ''' A read task as the main program queues it (tbZadaniaKsef, Status Zaplanowane); returns its Id.
    ''' </summary>
    Public Function QueueReadTask(lSettings As CMainSettings, lRegister As CMainSettings.CRegister, lKontekst As CDokumentKsef.EKontekst, lDataOd As Date, lDataDo As Date) As Integer
        Using lCnn As New MySqlConnection(lSettings.AdminConnection)
            lCnn.Open()
            Return Execute(lCnn, "INSERT INTO `" & lRegister.DatabaseName() & "`.tbZadaniaKsef (CrDateTime, UpDateTime, Data, DataRozpoczecia, DataZakonczenia, Status, ResultMessage, Log, UserName, Action, KontekstOdczyt, DataOd, DataDo) " &
                           "VALUES (NOW(6), NOW(6), NOW(6), NOW(6), NOW(6), @Status, '', '', @UserName, @Action, @Kontekst, @DataOd, @DataDo); SELECT LAST_INSERT_ID()",
                           "@Status", CZadanieKsef.EStatus.Zaplanowane, "@UserName", lSettings.UserName, "@Action", CZadanieKsef.EAction.Read,
                           "@Kontekst", lKontekst, "@DataOd", lDataOd, "@DataDo", lDataDo)
        End Using
    End Function

    Private Function Execute(lCnn As MySqlConnection, lSql As String, ParamArray lParameters As Object()) As Integer
        Using lCmd As New MySqlCommand(lSql, lCnn)
            For i = 0 To lParameters.Length - 1 Step 2
                lCmd.Parameters.AddWithValue(CStr(lParameters(i)), lParameters(i + 1))
            Next
            Return CInt(If(lCmd.ExecuteScalar(), 0))
        End Using
    End Function

    ''' <summary>
    ''' UserName, DataOd and DataDo as base64 of their UTF-8 text, UserPwd as base64 of
    ''' CSimpleCr.EnCrypt.
    ''' </summary>
    Public Function KsefReadAllEwArguments(lSettings As CMainSettings, lRok As Integer, lDataOd As String, lDataDo As String) As String()
        Return {"Akcja:KsefReadAllEw", "OkresEw:" & lRok, "UserName:" & ToBase64(lSettings.UserName), "UserPwd:" & Convert.ToBase64String(CSimpleCr.EnCrypt(lSettings.UserPassword)),
                "DataOd:" & ToBase64(lDataOd), "DataDo:" & ToBase64(lDataDo)}
    End Function

    Public Function KsefReadEwArguments(lSettings As CMainSettings, lRegister As CMainSettings.CRegister, lIdZadania As Integer) As String()
        Return {"Akcja:KsefReadEw", "IdZadania:" & lIdZadania, "SymbolEw:" & lRegister.Symbol, "OkresEw:" & lRegister.Rok,
                "UserName:" & lSettings.UserName, "UserPwd:" & Convert.ToBase64String(CSimpleCr.EnCrypt(lSettings.UserPassword))}
    End Function

    Private Function ToBase64(lText As String) As String
        Return Convert.ToBase64String(Encoding.UTF8.GetBytes(lText))
    End Function

    ''' <summary>
    ''' Runs PrivaTro.exe (beside this program) under Mono and returns its exit code.
    ''' </summary>
    Public Function StartPrivaTro(lArguments As IEnumerable(Of String), Optional lEnvironment As IDictionary(Of String, String) = Nothing) As Integer
        Dim lStart As New Diagnostics.ProcessStartInfo("mono") With {.UseShellExecute = False}
        lStart.Arguments = """" & Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "PrivaTro.exe") & """ " & String.Join(" ", lArguments.Select(Function(a) """" & a & """"))
        If lEnvironment IsNot Nothing Then
            For Each lPair In lEnvironment
                lStart.EnvironmentVariables(lPair.Key) = lPair.Value
            Next
        End If
        Using lProcess = Diagnostics.Process.Start(lStart)
            lProcess.WaitForExit()
            Return lProcess.ExitCode
        End Using
    End Function

End Module
