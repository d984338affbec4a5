Imports System.IO
Imports MainProgram

''' <summary>
''' The two actions on the example: SM1 (NIP 1111111111, KSeF on, token user) and WM2 (KSeF off).
''' </summary>
<Collection("Environment")>
Public Class ActionTests
    ''' <summary>
    ''' The Environment collection fixture shares one instance, so the KSeF service process and the
    ''' settings are made once for every test class in that collection.
    ''' </summary>
    Private ReadOnly Env As CEnvironment
    ''' <summary>
    ''' KSeF numbers that the read tests expect to find stored in SM1's database after a read.
    ''' </summary>
    Private Const BOUGHT_A As String = "3333333333-20261105-4F1A2B3C4D5E-A1"
    Private Const BOUGHT_B As String = "4444444444-20261112-7B2C3D4E5F60-B2"

    ''' <summary>
    ''' xUnit builds a new instance for each test, so each test here starts from registry values and
    ''' databases made anew by Reset.
    ''' </summary>
    Public Sub New(lEnvironment As CEnvironment)
        Env = lEnvironment
        Env.Reset()
    End Sub

    ''' <summary>
    ''' Loads each task row in Id order, one CZadanieKsef per row, so index 0 is the earliest task;
    ''' an empty table gives an empty list.
    ''' </summary>
    Private Shared Function Tasks(lDb As CDb) As List(Of CZadanieKsef)
        Dim lTasks As New List(Of CZadanieKsef)
        For Each lRow As DataRow In lDb.GetDataTableBySql("SELECT Id FROM tbZadaniaKsef ORDER BY Id").Rows
            lTasks.Add(New CZadanieKsef(lDb))
            lTasks.Last().Fill(CInt(lRow("Id")))
        Next
        Return lTasks
    End Function

    <Fact>
    Public Sub KsefReadAllEwStoresTheNewBoughtInvoicesOfEachRegisterWithKsef()
        ' The first read over the whole example range for every register; the count of 2 in the
        ' description covers only invoices not stored before.
        Dim lRet = New CKsefRead().KsefReadAllEw(2026, Env.Settings.UserName, Env.Settings.UserPassword, CDokumentKsef.EKontekst.Nabywca, CEnvironment.DataOd, CEnvironment.DataDo)
        Assert.True(lRet.BResult, lRet.Description)
        Assert.Equal("Pobrano 2 nowych dokumentów.", lRet.Description)
        ' Checks that the read leaves no server session open on WM2's database once the pools are
        ' cleared.
        Assert.Equal(0, OpenConnections("PVKsiegi_WM2_2026"))

        Dim lDb = Env.Open("SM1")
        Dim lDoc As New CDokumentKsef(lDb)
        Assert.True(lDoc.FillByField("KsefNumber", BOUGHT_B).BResult)
        Assert.Contains("<P_2>W/1187/2026</P_2>", lDoc.Xml)
        Assert.Equal(CDokumentKsef.EKontekst.Nabywca, lDoc.Kontekst)
        Assert.Equal(540D, lDoc.GrossAmount)
        ' Third subjects come back in stored order, so the sequence is compared as a whole, not as
        ' a set.
        Assert.Equal({"2222222222", "1111111111-00001"}, lDoc.ThirdSubjects.Cast(Of CDokumentKsef.CThirdSubjects.CThirdSubject)().Select(Function(s) s.IdentifierValue))
        Assert.True(CDokumentKsef.Exist(BOUGHT_A, lDb))

        ' Repeating the same read over the same range stores nothing, because both invoices
        ' already exist.
        lRet = New CKsefRead().KsefReadAllEw(2026, Env.Settings.UserName, Env.Settings.UserPassword, CDokumentKsef.EKontekst.Nabywca, CEnvironment.DataOd, CEnvironment.DataDo)
        Assert.Equal("Pobrano 0 nowych dokumentów.", lRet.Description)

        ' Each read leaves one finished task in SM1: the first reports 2 new documents and the
        ' second reports 0.
        Dim lTasks = Tasks(lDb)
        Assert.Equal({"Spółdzielnia Mieszkaniowa Słoneczna, Pobrano: 2 dokumentów. Nowych: 2.", "Spółdzielnia Mieszkaniowa Słoneczna, Pobrano: 2 dokumentów. Nowych: 0."}, lTasks.Select(Function(t) t.ResultMessage))
        Assert.All(lTasks, Sub(t)
                               Assert.Equal(CZadanieKsef.EStatus.Zakonczone, t.Status)
                               Assert.Equal(CZadanieKsef.EAction.Read, t.Action)
                               Assert.Equal(0, t.ResultCode)
                           End Sub)
        ' The task logs show that the first run logs in with the KSeF token and the second
        ' refreshes the token instead.
        Assert.Contains("Logowanie tokenem KSeF", lTasks(0).Log)
        Assert.Contains("Odświeżanie tokenu", lTasks(1).Log)
        ' No task is written to WM2's database.
        Assert.Empty(Tasks(Env.Open("WM2")))
    End Sub

    ''' <summary>
    ''' Connections to the database still open on the server once the pools have let theirs go.
    ''' </summary>
    Private Function OpenConnections(lDatabase As String) As Integer
        MySqlConnector.MySqlConnection.ClearAllPools()
        Using lCnn As New MySqlConnector.MySqlConnection(Env.Settings.AdminConnection & ";Pooling=false")
            lCnn.Open()
            Dim lCmd = New MySqlConnector.MySqlCommand("SELECT COUNT(*) FROM information_schema.PROCESSLIST WHERE DB = @Db", lCnn)
            lCmd.Parameters.AddWithValue("@Db", lDatabase)
            ' The server can still list sessions that were just closed, so the count is polled up
            ' to 20 times at 100 ms, about 2 seconds, and the last count is returned as it stands.
            For lTry = 1 To 20
                If CInt(lCmd.ExecuteScalar()) = 0 Then Exit For
                Threading.Thread.Sleep(100)
            Next
            Return CInt(lCmd.ExecuteScalar())
        End Using
    End Function

    <Fact>
    Public Sub KsefReadAllEwFailsWhenTheRegistersCannotBeListed()
        ' Sets the Database value under the program's registry key to WM2's database; the asserted
        ' message shows that the list of registers then cannot be made. The next test's Reset
        ' writes the registry values anew.
        Using lKey = Microsoft.Win32.Registry.CurrentUser.CreateSubKey(MainProgram.MainProgram.REG_PATH)
            lKey.SetValue("Database", "PVKsiegi_WM2_2026")
        End Using
        Dim lRet = New CKsefRead().KsefReadAllEw(2026, Env.Settings.UserName, Env.Settings.UserPassword, CDokumentKsef.EKontekst.Nabywca, CEnvironment.DataOd, CEnvironment.DataDo)
        Assert.False(lRet.BResult)
        Assert.Equal("Nie można utworzyć listy ewidencji.", lRet.Description)
    End Sub

    <Fact>
    Public Sub KsefReadEwCarriesOutTheQueuedTask()
        Dim lRegister = Env.Settings.Registers(0)
        ' QueueReadTask stores a read task and returns its Id, KsefReadEwArguments builds that Id
        ' into the command line for StartPrivaTro, and exit code 0 means the task ran to the end.
        Dim lId = MainProgram.MainProgram.QueueReadTask(Env.Settings, lRegister, CDokumentKsef.EKontekst.Nabywca, CEnvironment.DataOd, CEnvironment.DataDo)
        Assert.Equal(0, MainProgram.MainProgram.StartPrivaTro(MainProgram.MainProgram.KsefReadEwArguments(Env.Settings, lRegister, lId)))

        Dim lDb = Env.Open("SM1")
        Dim lTask As New CZadanieKsef(lDb)
        Assert.True(lTask.Fill(lId).BResult)
        Assert.Equal(CZadanieKsef.EStatus.Zakonczone, lTask.Status)
        Assert.Equal(0, lTask.ResultCode)
        Assert.Equal("Pobrano: 2 dokumentów. Nowych: 2.", lTask.ResultMessage)
        Assert.Contains("Liczba faktur: 2", lTask.Log)
        Assert.True(CDokumentKsef.Exist(BOUGHT_A, lDb))
        ' A successful token login leaves a refresh token saved on the user.
        Assert.NotEqual("", lDb.CurrentUser.KsefRefreshToken)
    End Sub

    <Fact>
    Public Sub KsefReadEwExitCodesNameWhatStoppedIt()
        Dim lRegister = Env.Settings.Registers(0)
        Dim lArguments = MainProgram.MainProgram.KsefReadEwArguments(Env.Settings, lRegister, 1)
        ' With the first argument dropped, the run ends with ParametersError.
        Assert.Equal(CProgram.EResultCode.ParametersError, Run(lArguments.Skip(1)))
        ' A new empty temporary folder given as HOME for that run makes it end with OpenConfig.
        Dim lHome = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString())).FullName
        Assert.Equal(CProgram.EResultCode.OpenConfig, Run(lArguments, New Dictionary(Of String, String) From {{"HOME", lHome}}))
        ' Keeps the first five arguments and appends a UserPwd holding a wrong password, encrypted
        ' and base64-coded as the program reads it, so opening the register ends with OpenEwError.
        Assert.Equal(CProgram.EResultCode.OpenEwError, Run(lArguments.Take(5).Concat({"UserPwd:" & Convert.ToBase64String(CSimpleCr.EnCrypt("Zle-haslo"))})))

        Dim lDb = Env.Open("SM1")
        ' A Write task, queued by hand and passed to the read, gives NieznanaAkcja.
        Dim lWrite = CPvSharedTools.CreateZadanieKsef(lDb, CZadanieKsef.EAction.Write, CDokumentKsef.EKontekst.Sprzedawca, CEnvironment.DataOd, CEnvironment.DataDo)
        Assert.True(lWrite.Save().BResult)
        Assert.Equal(CProgram.EResultCode.NieznanaAkcja, Run(MainProgram.MainProgram.KsefReadEwArguments(Env.Settings, lRegister, lWrite.Id)))

        ' With the user's KSeF token blanked and saved, a newly queued read ends with
        ' UserBrakTokena.
        Dim lUser = lDb.CurrentUser
        lUser.KsefToken = ""
        Assert.True(lUser.Save().BResult)
        Assert.Equal(CProgram.EResultCode.UserBrakTokena, Run(QueuedRead(lRegister)))

        ' After TOKEN_2222 is saved for the SM1 user, the run exits with KsefReadError, and the
        ' task keeps the same code and a message about a wrong token.
        lUser.KsefToken = CEnvironment.TOKEN_2222
        Assert.True(lUser.Save().BResult)
        Dim lId = MainProgram.MainProgram.QueueReadTask(Env.Settings, lRegister, CDokumentKsef.EKontekst.Nabywca, CEnvironment.DataOd, CEnvironment.DataDo)
        Assert.Equal(CProgram.EResultCode.KsefReadError, Run(MainProgram.MainProgram.KsefReadEwArguments(Env.Settings, lRegister, lId)))
        Dim lTask As New CZadanieKsef(lDb)
        lTask.Fill(lId)
        Assert.Equal(CProgram.EResultCode.KsefReadError, CType(lTask.ResultCode, CProgram.EResultCode))
        Assert.Contains("błędnego tokenu", lTask.ResultMessage)
    End Sub

    ''' <summary>
    ''' Each call queues a fresh read task, so the arguments always name a task that has not yet
    ''' run.
    ''' </summary>
    Private Function QueuedRead(lRegister As CMainSettings.CRegister) As String()
        Dim lId = MainProgram.MainProgram.QueueReadTask(Env.Settings, lRegister, CDokumentKsef.EKontekst.Nabywca, CEnvironment.DataOd, CEnvironment.DataDo)
        Return MainProgram.MainProgram.KsefReadEwArguments(Env.Settings, lRegister, lId)
    End Function

    ''' <summary>
    ''' Passes the optional environment through, with Nothing meaning none is given, and casts
    ''' StartPrivaTro's exit code to the enum so failures print by name.
    ''' </summary>
    Private Shared Function Run(lArguments As IEnumerable(Of String), Optional lEnvironment As IDictionary(Of String, String) = Nothing) As CProgram.EResultCode
        Return CType(MainProgram.MainProgram.StartPrivaTro(lArguments, lEnvironment), CProgram.EResultCode)
    End Function

    <Fact>
    Public Sub ArgumentsKeepOnlyNameValuePairsAndDecodeToEmptyTextWhenInvalid()
        ' Only arguments made of one name and a non-empty value are kept, so a:b:c and an empty
        ' UserPwd are dropped; names match without regard to case.
        Dim lParameters As New CProgram.CParameters({"Akcja:KsefReadEw", "a:b:c", "UserPwd:", "okresew:2026"})
        Assert.Equal("KsefReadEw", lParameters.GetValue("akcja"))
        Assert.Equal("2026", lParameters.GetValue("OkresEw"))
        Assert.False(lParameters.Exist("a"))
        Assert.False(lParameters.Exist("UserPwd"))

        Assert.Equal("Księgowa", CProgram.FromUTF8Base64String(Convert.ToBase64String(Text.Encoding.UTF8.GetBytes("Księgowa"))))
        ' Text that is not base64 decodes to an empty string instead of throwing, and a base64
        ' value that is not an encrypted password also gives an empty string.
        Assert.Equal("", CProgram.FromUTF8Base64String("nie base64!"))
        Assert.Equal("Hasło-1", CProgram.DecryptPwdFromBase64String(Convert.ToBase64String(CSimpleCr.EnCrypt("Hasło-1"))))
        Assert.Equal("", CProgram.DecryptPwdFromBase64String("AAAA"))
    End Sub

    <Fact>
    Public Sub ReadContextChoosesTheSubjectTypeOfTheExport()
        ' Nabywca maps to Subject2 and Sprzedawca to Subject1; Podmiot3 has no subject type, and
        ' Assert.Throws(Of Exception) passes only if exactly Exception is thrown, not a subclass.
        Assert.Equal(KSeF.Client.Core.Models.Invoices.InvoiceSubjectType.Subject2, New CKsefReadParams With {.Kontekst = CDokumentKsef.EKontekst.Nabywca}.SubjectType)
        Assert.Equal(KSeF.Client.Core.Models.Invoices.InvoiceSubjectType.Subject1, New CKsefReadParams With {.Kontekst = CDokumentKsef.EKontekst.Sprzedawca}.SubjectType)
        Assert.Throws(Of Exception)(Function() New CKsefReadParams With {.Kontekst = CDokumentKsef.EKontekst.Podmiot3}.SubjectType)
    End Sub
End Class
