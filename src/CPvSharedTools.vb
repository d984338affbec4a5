' Shared helpers connect the KSeF download flow to the local database and to the accounting
' databases. CreateZadanieKsef builds a task object from its arguments. SaveToDokumentyKsef stores
' each downloaded invoice that is not already recorded and counts what it handled. GetLogOnInfo
' reads connection credentials from the current user's registry. GetEwidencja and
' GetListaEwidencji use those credentials to open one ledger, or to list every ledger for a year,
' and each listed ledger gets its own credential copy pointing at its own database.
Imports KSeF.Client.Core.Models.Invoices

Public Class CPvSharedTools
  ''' <summary>
  ''' Returns a new task filled from the arguments; the date range is used as given, with no check
  ''' that DataOd comes before DataDo.
  ''' </summary>
  Public Shared Function CreateZadanieKsef(lDb As CDb, lAction As CZadanieKsef.EAction _
                                           , lKontekst As CDokumentKsef.EKontekst _
                                           , lDataOd As Date, lDataDo As Date) As CZadanieKsef
    Dim r As New CZadanieKsef(lDb) With {
     .Action = lAction _
     , .KontekstOdczyt = lKontekst _
     , .DataOd = lDataOd _
     , .DataDo = lDataDo
    }

    Return r
  End Function

  Public Shared Function SaveToDokumentyKsef(lDb As CDb, lKsefReadParams As CKsefReadParams, lPackageResult As CKsef.PackageProcessingResult) As CBaseResult
    Dim aKsefReadResult = New CProgram.CKsefReadResult

    ' Ilosc counts every summary and IloscNowych only those inserted. With 5 summaries, 2 of them
    ' already stored, the result is Ilosc 5 and IloscNowych 3.
    For Each xInvoiceSummary In lPackageResult.MetadataSummaries
      Try
        Dim aDokumentKsef As CDokumentKsef = CDokumentKsefCreator.Create(xInvoiceSummary, lDb)

        ' Duplicates are detected by KSeF number, so downloading an overlapping period again does
        ' not create second copies.
        If Not CDokumentKsef.Exist(aDokumentKsef.KsefNumber, lDb) Then
          '--- do dalszego przetwarzania
          aDokumentKsef.StatusWew = CDokumentKsef.EStatusWew.Brak
          aDokumentKsef.Kontekst = lKsefReadParams.Kontekst
          aDokumentKsef.DataWyslaniaOdebrania = Now
          ' The package's XML files are keyed by the KSeF number plus the .xml extension.
          aDokumentKsef.Xml = lPackageResult.InvoiceXmlFiles(xInvoiceSummary.KsefNumber & ".xml")
          aDokumentKsef.HtmlPreview = ""

          ' Each document gets its own transaction, so a failed save rolls back only that
          ' document.
          aDokumentKsef.BeginTrans()
          Dim xRet = aDokumentKsef.Save
          If Not xRet.BResult Then
            aDokumentKsef.RollbackTrans()
            Throw New Exception(xRet.Description & ". (lDokumentKsef.Save())")
          End If
          aDokumentKsef.CommitTrans()

          aKsefReadResult.IloscNowych += 1
        End If
        aKsefReadResult.Ilosc += 1
      Catch ex As Exception
        Return New CResultError(ex)
      End Try
    Next

    Return New CResultSuccessWithRetObject(aKsefReadResult)
  End Function

  Public Shared Function GetEwidencja(lSymbol As String, lRok As Integer) As CEwidencja
    Dim aLogOnInfo As New CLogOnInfo
    ' When the credentials cannot be read, Nothing is returned instead of an error, so callers
    ' must check for Nothing.
    If GetLogOnInfo(aLogOnInfo).BResult Then
      Return CEwidencja.Create(aLogOnInfo, lSymbol, lRok)
    End If
    Return Nothing
  End Function

  ''' <summary>
  ''' Fills the passed object in place; after a failure it may already hold some of the values read.
  ''' </summary>
  Public Shared Function GetLogOnInfo(ByRef lLogOnInfo As CLogOnInfo) As CBaseResult
    Dim xSubKey = "SOFTWARE\AlreTra\AlreTra Księgowość SM/WM\MainConfig"

    Dim aRegistry = New CRegistry(CRegistry.eRegistryTree.CurrentUser)
    Try
      lLogOnInfo.ComputerName = aRegistry.GetKeyValueIfExist(xSubKey, "Computer")
      lLogOnInfo.ServerName = aRegistry.GetKeyValueIfExist(xSubKey, "Server")
      lLogOnInfo.DatabaseName = aRegistry.GetKeyValueIfExist(xSubKey, "Database")
      lLogOnInfo.UserName = aRegistry.GetKeyValueIfExist(xSubKey, "UserId")
      ' The stored password is decrypted before use; an exception from reading or decrypting
      ' becomes an error result in the Catch.
      lLogOnInfo.Password = CSimpleCr.DecryptString(aRegistry.GetKeyValueIfExist(xSubKey, "Password"))

      ' A single value missing from the registry fails the whole read.
      If IsNothing(lLogOnInfo.ComputerName) Or IsNothing(lLogOnInfo.ServerName) Or IsNothing(lLogOnInfo.DatabaseName) Or IsNothing(lLogOnInfo.UserName) Or IsNothing(lLogOnInfo.Password) Then
        Return New CResultError($"Brak informacji do logowania.")
      End If
    Catch Ex As Exception
      Return New CResultError(Ex)
    End Try

    Return New CResultSuccess
  End Function

  Public Shared Function GetListaEwidencji(lLogOnInfo As CLogOnInfo, lRok As Integer) As CBaseResult
    Dim aColEwidencje As New List(Of CEwidencja)

    Dim aDb As New CDb
    Dim xRet = aDb.OpenSqlConnection(lLogOnInfo)
    If xRet.BResult Then
      Dim aCmd = New CSqlCommand
      aCmd.Command = "SELECT E.Symbol, E.Nazwa, E.Miejscowosc, E.Ulica, E.Poczta, E.Telefon, E.Email, E.Nip, OE.Rok"
      aCmd.From = "FROM tbEwidencje E INNER JOIN tbOkresyEwidencji OE ON E.Id = OE.IdEwidencji"
      aCmd.OrderBy = "ORDER BY E.Symbol"
      aCmd.WhereItems.Add("OE.Rok=@Rok")
      aCmd.Parameters.Add(New CSqlCommand.CSqlParameter("@Rok", lRok))

      Dim xTable = aDb.GetDataTable(aCmd)
      ' The connection is closed right after the query, before the rows are mapped.
      aDb.CloseSqlConnection()

      If Not IsNothing(xTable) Then
        For Each xRow As DataRow In xTable.Rows
          Dim aEwidencja As New CEwidencja

          ' A row that fails to map, for example a null Symbol or Rok that cannot be converted, is
          ' skipped without notice, so the list can be shorter than the query result.
          Try
            aEwidencja.Symbol = xRow.Item("Symbol")
            aEwidencja.Nazwa = xRow.Item("Nazwa").ToString
            aEwidencja.Miejscowosc = xRow.Item("Miejscowosc").ToString
            aEwidencja.Ulica = xRow.Item("Ulica").ToString
            aEwidencja.Poczta = xRow.Item("Poczta").ToString
            aEwidencja.Telefon = xRow.Item("Telefon").ToString
            aEwidencja.Email = xRow.Item("Email").ToString
            aEwidencja.Nip = xRow.Item("Nip").ToString
            aEwidencja.Rok = xRow.Item("Rok")

            aEwidencja.LogOnInfo = New CLogOnInfo
            With aEwidencja.LogOnInfo
              .ComputerName = lLogOnInfo.ComputerName
              .ServerName = lLogOnInfo.ServerName
              ' Server, computer, user and password come from the caller, but the database name
              ' comes from the ledger itself, so each entry connects to its own database.
              .DatabaseName = aEwidencja.GetDatabaseName
              .UserName = lLogOnInfo.UserName
              .Password = lLogOnInfo.Password
            End With

            aColEwidencje.Add(aEwidencja)
          Catch ex As Exception
          End Try
        Next
      Else
        ' A null table counts as a failed query and discards the whole list.
        Return New CResultError("Nie można utworzyć listy ewidencji.")
      End If
    Else
      Return New CResultError(xRet.Description)
    End If

    Return New CResultSuccessWithRetObject(aColEwidencje)
  End Function
End Class
