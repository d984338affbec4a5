Imports KSeF.Client.Core.Models.Invoices

''' <summary>
''' The register's database through the program's own classes, on MariaDB behind the SqlClient
''' stand-in.
''' </summary>
<Collection("Environment")>
Public Class DbTests
    Private ReadOnly Env As CEnvironment

    ''' <summary>
    ''' Reset runs before each test because xUnit builds a new instance every time, so documents and
    ''' tasks saved by one test never reach another.
    ''' </summary>
    Public Sub New(lEnvironment As CEnvironment)
        Env = lEnvironment
        Env.Reset()
    End Sub

    <Fact>
    Public Sub OpensRegisterOnlyWithTheUsersPassword()
        ' Opening with the settings' user name and password loads the user and the register
        ' config, including the KSeF service address that CEnvironment set to its own local
        ' service.
        Dim lDb As New CDb
        Dim lRet = lDb.OtworzEwidencje(Env.Register("SM1"), Env.Settings.UserName, Env.Settings.UserPassword)
        Assert.True(lRet.BResult, lRet.Description)
        Assert.Equal("ksiegowa", lDb.CurrentUser.Nazwa)
        Assert.Equal(CUser.EKsefLoginType.UserToken, lDb.CurrentUser.KsefLoginType)
        Assert.Equal(CApp.YesNo.Yes, lDb.Ewidencja.Config.Ksef)
        Assert.Equal(Env.KsefUrl, lDb.Ewidencja.Config.KsefService.Url)
        ' The register is closed before the second attempt, which uses a fresh CDb so that nothing
        ' carries over from the first.
        lDb.ZamknijEwidencje()

        lDb = New CDb
        lRet = lDb.OtworzEwidencje(Env.Register("SM1"), Env.Settings.UserName, "Zle-haslo")
        ' A wrong password fails with the message for a wrong user name or password and leaves
        ' CurrentUser as Nothing.
        Assert.False(lRet.BResult)
        Assert.Equal("Zła nazwa lub hasło użytkownika", lRet.Description)
        Assert.Null(lDb.CurrentUser)
    End Sub

    <Fact>
    Public Sub DocumentWithTwoThirdSubjectsSavedInATransactionIsFoundAndReadBack()
        ' Saves between BeginTrans and CommitTrans, then loads the row by Id into a new object to
        ' check that each field survives the round trip.
        Dim lDb = Env.Open("SM1")
        Dim lDoc = NewDocument(lDb, "9999999999-20261110-0000000000AA-01")
        lDoc.BeginTrans()
        Dim lRet = lDoc.Save()
        lDoc.CommitTrans()
        Assert.True(lRet.BResult, lRet.Description)
        Assert.True(CDokumentKsef.Exist(lDoc.KsefNumber, lDb))

        Dim lRead As New CDokumentKsef(lDb)
        Assert.True(lRead.Fill(lDoc.Id).BResult)
        Assert.Equal(lDoc.Guid, lRead.Guid)
        ' The +01:00 times set in NewDocument must compare equal after the save and the read.
        Assert.Equal(lDoc.InvoicingDate, lRead.InvoicingDate)
        Assert.Equal(lDoc.IssueDate, lRead.IssueDate)
        Assert.Equal(CDokumentKsef.EBuyerIdentifierType.Nip, lRead.BuyerIdentifierType)
        ' InvoiceType.Kor in the summary maps to EInvoiceType.Kor, and the buyer's Nip identifier
        ' maps to EBuyerIdentifierType.Nip.
        Assert.Equal(CDokumentKsef.EInvoiceType.Kor, lRead.InvoiceType)
        Assert.Equal(1230.5D, lRead.GrossAmount)
        Assert.True(lRead.HasAttachment)
        ' The summary names no authorised subject, and the field reads back as an empty string,
        ' not Nothing.
        Assert.Equal("", lRead.AuthorizedSubjectNip)
        Assert.Equal("<Faktura/>", lRead.Xml)
        Dim lSubjects = lRead.ThirdSubjects.Cast(Of CDokumentKsef.CThirdSubjects.CThirdSubject)().ToList()
        ' Both subjects come back in the order given, each with its identifier type and linked to
        ' the saved document by Id.
        Assert.Equal({"2222222222", "LOK-7"}, lSubjects.Select(Function(s) s.IdentifierValue))
        Assert.Equal({"Nip", "InternalId"}, lSubjects.Select(Function(s) s.IdentifierType.ToString()))
        Assert.All(lSubjects, Sub(s) Assert.Equal(lDoc.Id, s.Parent.Id))
    End Sub

    <Fact>
    Public Sub SaveIsReadInsideItsTransactionAndLeavesNoRowWhenRolledBack()
        Dim lDb = Env.Open("SM1")
        Dim lDoc = NewDocument(lDb, "9999999999-20261110-0000000000BB-02")
        ' The document is saved inside an open transaction, and FillDataTable then checks that the
        ' row can be seen before any commit.
        lDoc.BeginTrans()
        Assert.True(lDoc.Save().BResult)
        Dim lTable As DataTable = Nothing
        Dim lRet = lDb.FillDataTable(New CSqlCommand("SELECT KsefNumber", "tbDokumentyKsef", ""), lTable)
        Assert.True(lRet.BResult, lRet.Description)
        Assert.Equal(lDoc.KsefNumber, lTable.Rows(0)("KsefNumber"))
        ' Rolling back resets the document's Id to 0 and leaves no document and no third subject
        ' row in the tables.
        lDoc.RollbackTrans()
        Assert.Equal(0, lDoc.Id)
        Assert.False(CDokumentKsef.Exist(lDoc.KsefNumber, lDb))
        Assert.Equal(0, CInt(lDb.ExecuteScalar("SELECT COUNT(*) FROM tbDokumentyKsefThirdSubjects")))

        ' The array starts non-empty so that the check proves a NULL scalar replaces it with
        ' Nothing.
        Dim lBytes = New Byte() {1}
        lRet = lDb.ExecuteScalar(New CSqlCommand("SELECT NULL", "", ""), lBytes)
        Assert.True(lRet.BResult, lRet.Description)
        Assert.Null(lBytes)
    End Sub

    <Fact>
    Public Sub BuyerWithoutIdentifierValueAndThirdSubjectWithoutNameAreSaved()
        Dim lDb = Env.Open("SM1")
        Dim lDoc = NewDocument(lDb, "9999999999-20261110-0000000000DD-04")
        ' A buyer with no identifier type and a Nothing value, plus a third subject given only a
        ' role, must still save, and the missing strings read back as empty strings.
        lDoc.BuyerIdentifierType = CDokumentKsef.EBuyerIdentifierType.None
        lDoc.BuyerIdentifierValue = Nothing
        lDoc.ThirdSubjects.Add(New CDokumentKsef.CThirdSubjects.CThirdSubject(lDb) With {.Role = 1})
        Dim lRet = lDoc.Save()
        Assert.True(lRet.BResult, lRet.Description)
        Dim lRead As New CDokumentKsef(lDb)
        Assert.True(lRead.Fill(lDoc.Id).BResult)
        Assert.Equal("", lRead.BuyerIdentifierValue)
        Dim lSubject = lRead.ThirdSubjects.Cast(Of CDokumentKsef.CThirdSubjects.CThirdSubject)().Last()
        ' NewDocument supplies two subjects and this test adds one, which makes three; Last is the
        ' subject added here.
        Assert.Equal(3, lRead.ThirdSubjects.Count)
        Assert.Equal("", lSubject.IdentifierValue)
        Assert.Equal("", lSubject.Name)
    End Sub

    <Fact>
    Public Sub TaskIsInsertedThenUpdatedAndAStaleCopyIsRefused()
        Dim lDb = Env.Open("SM1")
        ' The first Save inserts the new read task, and a second object loaded straight afterwards
        ' keeps the values from before the update.
        Dim lTask = CPvSharedTools.CreateZadanieKsef(lDb, CZadanieKsef.EAction.Read, CDokumentKsef.EKontekst.Nabywca, CEnvironment.DataOd, CEnvironment.DataDo)
        Assert.True(lTask.Save().BResult)
        Dim lStale As New CZadanieKsef(lDb)
        Assert.True(lStale.Fill(lTask.Id).BResult)

        lTask.Status = CZadanieKsef.EStatus.Zakonczone
        lTask.ResultMessage = "Gotowe"
        ' Saving the same object again updates its row instead of inserting a new one.
        Dim lRet = lTask.Save()
        Assert.True(lRet.BResult, lRet.Description)
        Dim lRead As New CZadanieKsef(lDb)
        Assert.True(lRead.Fill(lTask.Id).BResult)
        Assert.Equal(CZadanieKsef.EStatus.Zakonczone, lRead.Status)
        Assert.Equal(CZadanieKsef.EAction.Read, lRead.Action)
        Assert.Equal("Gotowe", lRead.ResultMessage)
        ' DataDo, which ends one second before midnight, comes back exactly.
        Assert.Equal(CEnvironment.DataDo, lRead.DataDo)

        lStale.ResultMessage = "Nieaktualne"
        ' The stale copy, loaded before the update, is refused when saved, so the later update is
        ' not overwritten.
        Assert.False(lStale.Save().BResult)

        Dim lTemporary = CPvSharedTools.CreateZadanieKsef(lDb, CZadanieKsef.EAction.Read, CDokumentKsef.EKontekst.Nabywca, CEnvironment.DataOd, CEnvironment.DataDo)
        ' An Id of -1 still counts as new: Save inserts the row and gives it an Id above the first
        ' task's, which can then be loaded.
        lTemporary.Id = -1
        Assert.True(lTemporary.Save().BResult)
        Assert.True(lTemporary.Id > lTask.Id)
        Assert.True(New CZadanieKsef(lDb).Fill(lTemporary.Id).BResult)
    End Sub

    <Fact>
    Public Sub SecurityRolesHoldTheFixedAssetsMenuAndFindNoRoleThatIsMissing()
        ' GetAllRoles is called with Nothing; the fixed-assets menu role is found by its value,
        ' while None finds no role and gives Nothing.
        Dim lRoles = CSecurityRoles.GetAllRoles(Nothing)
        Assert.Equal(CSecurityRoles.eRoleValue.MnuSrodkiTrwale, lRoles.GetSecurityRole(CSecurityRoles.eRoleValue.MnuSrodkiTrwale).RoleValue)
        Assert.Null(lRoles.GetSecurityRole(CSecurityRoles.eRoleValue.None))
    End Sub

    ''' <summary>A corrective invoice with two third subjects, made as a download makes it.</summary>
    Private Function NewDocument(lDb As CDb, lKsefNumber As String) As CDokumentKsef
        ' A net amount of 1000.5 plus 230 VAT gives the gross of 1230.5 that the read asserts; the
        ' two third subjects carry a Nip and an InternalId identifier.
        Dim lSummary As New InvoiceSummary With {
            .KsefNumber = lKsefNumber, .InvoiceNumber = "KOR/1/2026", .InvoiceHash = "hash", .Currency = "PLN",
            .IssueDate = New DateTimeOffset(2026, 11, 10, 0, 0, 0, TimeSpan.FromHours(1)),
            .InvoicingDate = New DateTimeOffset(2026, 11, 10, 14, 30, 15, TimeSpan.FromHours(1)),
            .AcquisitionDate = New DateTimeOffset(2026, 11, 10, 14, 30, 16, TimeSpan.FromHours(1)),
            .PermanentStorageDate = New DateTimeOffset(2026, 11, 10, 14, 31, 0, TimeSpan.FromHours(1)),
            .NetAmount = 1000.5D, .VatAmount = 230D, .GrossAmount = 1230.5D, .HasAttachment = True, .InvoiceType = InvoiceType.Kor,
            .Seller = New InvoiceSummarySeller With {.Nip = "9999999999", .Name = "Sprzedawca"},
            .Buyer = New InvoiceSummaryBuyer With {.Name = "Nabywca", .Identifier = New InvoiceSummaryBuyerIdentifier With {.Type = BuyerIdentifierType.Nip, .Value = "1111111111"}},
            .FormCode = New FormCode With {.SystemCode = "FA (3)", .SchemaVersion = "1-0E", .Value = "FA"},
            .ThirdSubjects = New List(Of ThirdSubjects) From {
                New ThirdSubjects With {.Name = "Wspólnota", .Role = 2, .Identifier = New ThirdSubjectIdentifier With {.Type = ThirdSubjectIdentifierType.Nip, .Value = "2222222222"}},
                New ThirdSubjects With {.Name = "Lokal 7", .Role = 4, .Identifier = New ThirdSubjectIdentifier With {.Type = ThirdSubjectIdentifierType.InternalId, .Value = "LOK-7"}}}}
        ' Create builds the document from the summary, which carries neither a context nor XML, so
        ' both are set here.
        Dim lDoc = CDokumentKsefCreator.Create(lSummary, lDb)
        lDoc.Kontekst = CDokumentKsef.EKontekst.Nabywca
        lDoc.Xml = "<Faktura/>"
        Return lDoc
    End Function
End Class
