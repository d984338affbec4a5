''' <summary>
''' Reads the record identified by a symbol and a year from tbEwidencje joined with
''' tbOkresyEwidencji and builds a CEwidencja from it. Create opens its own connection with the
''' caller's logon data and closes it as soon as the rows are read. It then copies the first row
''' into a new object whose LogOnInfo repeats the caller's computer, server and credentials but
''' points at the per-year database named by GetDatabaseName. Config is not set here.
''' </summary>
Public Class CEwidencja
    Public Symbol As String = ""
    Public Nazwa As String = ""
    Public Miejscowosc As String = ""
    Public Ulica As String = ""
    Public Poczta As String = ""
    Public Telefon As String = ""
    Public Email As String = ""
    Public Nip As String = ""
    Public Rok As Integer = 0
    Public LogOnInfo As CLogOnInfo
    Public Config As CGlobalConfig

    Public Shared Function Create(lLogOnInfo As CLogOnInfo, lSymbolEwidencji As String, lRok As Integer) As CEwidencja
        Dim lObjDb As New CDb
        ' Returns Nothing when the connection cannot be opened, when no row matches, or when
        ' copying a field throws.
        If lObjDb.OpenSqlConnection(lLogOnInfo).BResult Then
            Dim lObjCmd As New CSqlCommand
            lObjCmd.Command = "SELECT E.Symbol, E.Nazwa, E.Miejscowosc, E.Ulica, E.Poczta, E.Telefon, E.Email, E.Nip, OE.Rok"
            lObjCmd.From = "FROM tbEwidencje E INNER JOIN tbOkresyEwidencji OE ON E.Id = OE.IdEwidencji"
            lObjCmd.WhereItems.Add("Symbol=@Symbol")
            lObjCmd.WhereItems.Add("OE.Rok=@Rok")
            lObjCmd.Parameters.Add(New CSqlCommand.CSqlParameter("@Symbol", lSymbolEwidencji))
            lObjCmd.Parameters.Add(New CSqlCommand.CSqlParameter("@Rok", lRok))
            Dim lAdoTable As DataTable = lObjDb.GetDataTable(lObjCmd)
            lObjDb.CloseSqlConnection()
            If Not IsNothing(lAdoTable) AndAlso lAdoTable.Rows.Count > 0 Then
                Try
                    Dim lEwidencja As New CEwidencja
                    With lEwidencja
                        Dim lRow As DataRow = lAdoTable.Rows(0)
                        ' Symbol and Rok are assigned without ToString, so a NULL in either lands
                        ' in the Catch and yields Nothing; NULLs in the other columns become empty
                        ' strings.
                        .Symbol = lRow("Symbol")
                        .Nazwa = lRow("Nazwa").ToString
                        .Miejscowosc = lRow("Miejscowosc").ToString
                        .Ulica = lRow("Ulica").ToString
                        .Poczta = lRow("Poczta").ToString
                        .Telefon = lRow("Telefon").ToString
                        .Email = lRow("Email").ToString
                        .Nip = lRow("Nip").ToString
                        .Rok = lRow("Rok")
                        .LogOnInfo = New CLogOnInfo
                        With .LogOnInfo
                            .ComputerName = lLogOnInfo.ComputerName
                            .ServerName = lLogOnInfo.ServerName
                            ' GetDatabaseName reads Symbol and Rok, so it must run after both are
                            ' assigned above.
                            .DatabaseName = lEwidencja.GetDatabaseName()
                            .UserName = lLogOnInfo.UserName
                            .Password = lLogOnInfo.Password
                        End With
                    End With
                    Return lEwidencja
                Catch ex As Exception
                    lObjDb.CloseSqlConnection()
                    Return Nothing
                End Try
            End If
        End If
        Return Nothing
    End Function
    Public Function GetDatabaseName() As String
        ' Rok is zero-padded to four digits: Symbol ABC with Rok 2024 gives PVKsiegi_ABC_2024, and
        ' Rok 5 gives PVKsiegi_ABC_0005.
        Return "PVKsiegi_" & Symbol & "_" & Format(Rok, "0000")
    End Function
End Class
