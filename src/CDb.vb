Imports Microsoft.Data.SqlClient
Public Class CDb

    ''' <summary>
    ''' Created with the object but given no connection string until OpenSqlConnection.
    ''' CloseSqlConnection disposes it and sets it to Nothing, and the next OpenSqlConnection makes
    ''' a new one.
    ''' </summary>
    Private mvarCnn As New SqlConnection
    Private mvarCurrentUser As CUser
    Private mvarEwidencja As CEwidencja
    ''' <summary>
    ''' mvarTrans decides whether each command is enlisted in mvarDbTran; BeginTransaction sets
    ''' both, while commit and rollback clear only the flag.
    ''' </summary>
    Private mvarTrans As Boolean = False
    Private mvarDbTran As SqlTransaction
    Private mvarLogOnInfo As CLogOnInfo

    Public Enum DbConnectionState
        Closed = 0
        Open = 1
    End Enum

    Public Sub New()

    End Sub

    ''' <summary>
    ''' An already open connection is closed first, so calling this again switches the same CDb to
    ''' the new login settings. Any failure, including a bad connection string, comes back as a CRet
    ''' with BResult False and the exception message; a default CRet means success.
    ''' </summary>
    Friend Function OpenSqlConnection(lObjLogOnInfo As CLogOnInfo) As CRet
        Dim lobjRet As New CRet

        Try
            If IsNothing(mvarCnn) Then
                mvarCnn = New SqlConnection
            End If
            If mvarCnn.State = ConnectionState.Open Then
                mvarCnn.Close()
            End If
            mvarCnn.ConnectionString = lObjLogOnInfo.GetUserConnectionString
            mvarCnn.Open()

        Catch ex2 As Exception
            lobjRet = New CRet(False, ex2.Message)
        End Try

        Return lobjRet
    End Function

    Friend Function CloseSqlConnection() As CRet
        Dim lObjRet As New CRet

        Try
            If Not IsNothing(mvarCnn) AndAlso mvarCnn.State = ConnectionState.Open Then
                ' Switches the session's current database to master before closing, so the
                ' connection no longer has the user database as its context.
                ExecuteNonQuerySqlCommand("USE master")
                mvarCnn.Close()
            End If

        Catch ex As Exception
            lObjRet = New CRet(False, ex.Message)

        Finally
            ' This cleanup runs even when closing failed: the connection is disposed and the
            ' transaction state is dropped, so the object has no connection until
            ' OpenSqlConnection runs again.
            If Not IsNothing(mvarCnn) Then
                mvarCnn.Dispose()
            End If
            mvarCnn = Nothing
            mvarTrans = False
            mvarDbTran = Nothing
        End Try

        Return lObjRet
    End Function

    ''' <summary>
    ''' Opens the connection from the CEwidencja's LogOnInfo, loads the user whose Nazwa matches,
    ''' compares Haslo with the given password, then loads the global config. The CEwidencja is
    ''' stored only when every step succeeds. Each failure after the connection opens clears the
    ''' user, closes the connection and returns the same wrong-name-or-password message, so a
    ''' missing user, a wrong password and a failed config load look alike to the caller.
    ''' </summary>
    Friend Function OtworzEwidencje(lEwidencja As CEwidencja, lUserName As String, lPassword As String) As CRet
        Dim lObjRet As New CRet
        Dim lObjUser As CUser

        ' Cleared first, so after any failed attempt Ewidencja is Nothing even if one was open
        ' before.
        mvarEwidencja = Nothing

        Try
            lObjRet = OpenSqlConnection(lEwidencja.LogOnInfo)
            If lObjRet.BResult Then
                lObjUser = New CUser(Me)
                If lObjUser.FillByField("Nazwa", lUserName).BResult Then
                    If lObjUser.Haslo = lPassword Then

                        ' The user is set before the config is loaded and cleared again if that
                        ' load fails.
                        mvarCurrentUser = lObjUser
                        lEwidencja.Config = New CGlobalConfig(Me)
                        lObjRet = lEwidencja.Config.FillByAny("Id<>-1")
                        If lObjRet.BResult Then
                            mvarEwidencja = lEwidencja
                        Else
                            mvarCurrentUser = Nothing
                            mvarEwidencja = Nothing
                            CloseSqlConnection()
                            lObjRet = New CRet(False, "Zła nazwa lub hasło użytkownika")
                        End If
                    Else
                        mvarCurrentUser = Nothing
                        mvarEwidencja = Nothing
                        CloseSqlConnection()
                        lObjRet = New CRet(False, "Zła nazwa lub hasło użytkownika")
                    End If
                Else
                    mvarCurrentUser = Nothing
                    mvarEwidencja = Nothing
                    CloseSqlConnection()
                    lObjRet = New CRet(False, "Zła nazwa lub hasło użytkownika")
                End If
            Else
                ' The connection failed to open; its error message is returned as is after the
                ' cleanup.
                CloseSqlConnection()
            End If

        Catch ex2 As Exception
            lObjRet = New CRet(False, ex2.Message)
        End Try

        Return lObjRet
    End Function

    ''' <summary>
    ''' CloseSqlConnection catches its own errors and its CRet is not passed on. Ewidencja is
    ''' cleared after the Try, so it is cleared in any case.
    ''' </summary>
    Friend Function ZamknijEwidencje() As CRet
        Dim lObjRet As New CRet

        Try
            CloseSqlConnection()
            mvarCurrentUser = Nothing

        Catch ex As Exception
            lObjRet = New CRet(False, ex.Message)
        End Try

        mvarEwidencja = Nothing

        Return lObjRet
    End Function

    Public ReadOnly Property Ewidencja As CEwidencja
        Get
            Return mvarEwidencja
        End Get
    End Property

    Friend ReadOnly Property Cnn As SqlConnection
        Get
            Return mvarCnn
        End Get
    End Property

    Friend ReadOnly Property Connected As Boolean
        Get
            If Not IsNothing(mvarCnn) Then
                Return mvarCnn.State = ConnectionState.Open
            Else
                Return False
            End If
        End Get
    End Property

    Public ReadOnly Property CurrentUser As CUser
        Get
            Return mvarCurrentUser
        End Get
    End Property

    ''' <summary>
    ''' A connection that was closed on entry is opened for this call and closed again afterwards,
    ''' so the caller's connection state is kept. An active transaction is attached, a missing
    ''' trailing semicolon is added, and the rows go into a new table. Once the adapter is set up
    ''' the command is disposed, so callers must not reuse it. Any failure, including one on open,
    ''' yields Nothing.
    ''' </summary>
    Friend Function GetDataTable(lObjCmd As SqlCommand) As DataTable
        Dim lDtbl As DataTable = Nothing
        Dim lSqlDtAdp As SqlDataAdapter
        Dim lcnnClose As Boolean = False

        Try
            If mvarCnn.State <> ConnectionState.Open Then
                mvarCnn.Open()
                lcnnClose = True
            End If
            Try
                If Trans Then
                    lObjCmd.Transaction = DbTran
                End If

                lSqlDtAdp = New SqlDataAdapter
                lObjCmd.Connection = mvarCnn
                ' The check runs on trimmed text, so text that already ends in a semicolon
                ' followed by spaces is not given a second one.
                If Right(Trim(lObjCmd.CommandText), 1) <> ";" Then
                    lObjCmd.CommandText = lObjCmd.CommandText + ";"
                End If
                lSqlDtAdp.SelectCommand = lObjCmd
                Try
                    If lSqlDtAdp.SelectCommand.Connection.State = ConnectionState.Closed Then
                        mvarCnn.Open()
                    End If
                    lDtbl = New DataTable
                    lSqlDtAdp.Fill(lDtbl)

                Catch ex As Exception
                    lDtbl = Nothing
                Finally
                    lSqlDtAdp.Dispose()
                    lObjCmd.Dispose()
                End Try

            Catch ex2 As Exception

            Finally
                If lcnnClose Then
                    mvarCnn.Close()
                End If
            End Try

        Catch ex As Exception
        End Try

        Return lDtbl

    End Function

    ''' <summary>
    ''' The command comes from CreateCommand, so it is already bound to this connection before
    ''' PrepareSqlCommand fills it.
    ''' </summary>
    Friend Function GetDataTable(lObjSqlCommand As CSqlCommand) As DataTable
        Dim lObjSqlCmd As SqlCommand
        Dim lDtbl As DataTable


        lObjSqlCmd = CreateCommand()
        lObjSqlCommand.PrepareSqlCommand(lObjSqlCmd)
        ' Nothing when the query fails, so callers tell a failure from an empty result.
        lDtbl = GetDataTable(lObjSqlCmd)
        Return lDtbl
    End Function

    ''' <summary>
    ''' Runs the text as is, with no parameters; failures yield Nothing, as in the SqlCommand
    ''' overload.
    ''' </summary>
    Friend Function GetDataTableBySql(lStrSqlCommand As String) As DataTable
        Dim lDTbl As DataTable = Nothing
        Dim lCmd As SqlCommand = CreateCommand()

        lCmd.CommandText = lStrSqlCommand
        Try
            lDTbl = GetDataTable(lCmd)

        Catch ex As Exception

        Finally
            lCmd.Dispose()
            lCmd = Nothing
        End Try

        Return lDTbl
    End Function

    ''' <summary>
    ''' TOP(1) caps the result at one row, so this returns 1 when any row matches and 0 otherwise;
    ''' for example, 50 matching rows give 1. lWhere is appended after a space and must carry its
    ''' own WHERE keyword, or be empty. After a failed query GetDataTable returns Nothing, the Rows
    ''' access throws, and the catch falls through to 0.
    ''' </summary>
    Friend Function DataTableRowsCount(lTableName As String, lWhere As String) As Integer
        Dim lTextSql As String
        Dim lCommand As SqlCommand

        lTextSql = "SELECT TOP(1) * FROM " & lTableName & " " & lWhere

        lCommand = CreateCommand()
        lCommand.CommandText = lTextSql
        Try
            Return GetDataTable(lCommand).Rows.Count

        Catch ex As Exception

        Finally
            lCommand.Dispose()
            lCommand = Nothing
        End Try

        Return 0
    End Function

    ''' <summary>
    ''' Only the searched text is a parameter; table and field names go into the SQL text directly,
    ''' and null text is searched as an empty string. No match or a NULL Id gives 0, and with
    ''' several matches the Id of the first row returned is used. Errors are not caught and reach
    ''' the caller, and the connection must already be open.
    ''' </summary>
    Friend Function GetIdByStringField(lStrTableName As String, lStrFieldName As String, lStrTekst As String) As Integer
        Dim lIdRet As Integer = 0
        Dim lStrSql As String
        Dim lIdx As Object
        Dim lObjCmd As SqlCommand = Nothing

        lStrSql = "SELECT Id FROM " & lStrTableName & " WHERE " & lStrFieldName & " = @Tekst"

        Try
            lObjCmd = CreateCommand()
            lObjCmd.CommandText = lStrSql & ";"
            lObjCmd.Parameters.Add(New SqlParameter("@Tekst", If(lStrTekst, "")))
            If mvarTrans Then
                lObjCmd.Transaction = mvarDbTran
            End If
            lIdx = lObjCmd.ExecuteScalar

            If IsDBNull(lIdx) Then
                lIdx = Nothing
            End If

        Finally
            If Not IsNothing(lObjCmd) Then
                lObjCmd.Dispose()
            End If
            lObjCmd = Nothing
        End Try

        If Not IsNothing(lIdx) Then
            lIdRet = lIdx
        End If

        Return lIdRet
    End Function

    Friend Function FillDataTable(lObjSqlCommand As CSqlCommand, ByRef lObjDataTable As DataTable) As CRet
        Dim lObjSqlCmd As SqlCommand

        lObjSqlCmd = CreateCommand()
        lObjSqlCommand.PrepareSqlCommand(lObjSqlCmd)

        Return FillDataTable(lObjSqlCmd, lObjDataTable)
    End Function

    ''' <summary>
    ''' Opens and closes the connection the same way as GetDataTable, but reports errors through the
    ''' CRet instead of a Nothing table. A table passed in is filled as is, so rows are added to
    ''' those it already holds; for Nothing, a new table is returned through the ByRef argument. The
    ''' command is disposed afterwards.
    ''' </summary>
    Friend Function FillDataTable(lObjCmd As SqlCommand, ByRef lObjDataTable As DataTable) As CRet
        Dim lSqlDtAdp As SqlDataAdapter
        Dim lcnnClose As Boolean = False
        Dim lObjRet As New CRet


        Try
            If IsNothing(lObjDataTable) Then
                lObjDataTable = New DataTable
            End If

            If mvarCnn.State <> ConnectionState.Open Then
                mvarCnn.Open()
                lcnnClose = True
            End If

            Try
                If Trans Then
                    lObjCmd.Transaction = DbTran
                End If

                lSqlDtAdp = New SqlDataAdapter
                lObjCmd.Connection = mvarCnn
                If Right(Trim(lObjCmd.CommandText), 1) <> ";" Then
                    lObjCmd.CommandText = lObjCmd.CommandText + ";"
                End If
                lSqlDtAdp.SelectCommand = lObjCmd
                Try
                    If lSqlDtAdp.SelectCommand.Connection.State = ConnectionState.Closed Then
                        mvarCnn.Open()
                    End If
                    lSqlDtAdp.Fill(lObjDataTable)
                Catch ex As Exception
                    lObjRet = New CRet(False, ex.Message)
                Finally
                    lSqlDtAdp.Dispose()
                    lObjCmd.Dispose()
                End Try


            Catch ex2 As Exception
                lObjRet = New CRet(False, ex2.Message)
            Finally
                If lcnnClose Then
                    mvarCnn.Close()
                End If
            End Try

        Catch ex As Exception
            lObjRet = New CRet(False, ex.Message)
        End Try

        Return lObjRet
    End Function

    ''' <summary>
    ''' Needs an open connection. It returns Nothing on an error, on a NULL value and when no row
    ''' comes back, so those cases cannot be told apart.
    ''' </summary>
    Friend Function ExecuteScalar(lStrSqlCommand As String) As Object
        Dim lObjCommand As SqlCommand = Nothing
        Dim lRetObject As Object

        Try
            lObjCommand = CreateCommand()
            lObjCommand.CommandText = lStrSqlCommand & ";"
            If mvarTrans Then
                lObjCommand.Transaction = mvarDbTran
            End If
            lRetObject = lObjCommand.ExecuteScalar

            If IsDBNull(lRetObject) Then
                lRetObject = Nothing
            End If

        Catch ex As Exception
            lRetObject = Nothing
        Finally
            lObjCommand.Dispose()
            lObjCommand = Nothing
        End Try

        Return lRetObject
    End Function

    ''' <summary>
    ''' The value is converted to a byte array. A NULL gives Nothing with success, while a value of
    ''' another type fails the conversion and comes back as BResult False.
    ''' </summary>
    Friend Function ExecuteScalar(lObjSqlCommand As CSqlCommand, ByRef lRetObject As Byte()) As CRet
        Dim lObjCmd As SqlCommand = Nothing
        Dim lObjRet As New CRet

        Try
            lObjCmd = CreateCommand()
            lObjSqlCommand.PrepareSqlCommand(lObjCmd)
            If mvarTrans Then
                lObjCmd.Transaction = mvarDbTran
            End If
            Dim lValue As Object = lObjCmd.ExecuteScalar

            If IsDBNull(lValue) Then
                lRetObject = Nothing
            Else
                lRetObject = lValue
            End If

        Catch ex As Exception
            lRetObject = Nothing
            lObjRet = New CRet(False, ex.Message)
        Finally
            lObjCmd.Dispose()
            lObjCmd = Nothing
        End Try

        Return lObjRet
    End Function

    ''' <summary>
    ''' Works like the string overload, but the command is built by PrepareSqlCommand; errors and
    ''' NULL both give Nothing.
    ''' </summary>
    Friend Function ExecuteScalarBySqlCommand(lObjSqlCommand As CSqlCommand) As Object
        Dim lObjCmd As SqlCommand = Nothing
        Dim lRetObject As Object

        Try
            lObjCmd = CreateCommand()
            lObjSqlCommand.PrepareSqlCommand(lObjCmd)
            If mvarTrans Then
                lObjCmd.Transaction = mvarDbTran
            End If
            lRetObject = lObjCmd.ExecuteScalar

            If IsDBNull(lRetObject) Then
                lRetObject = Nothing
            End If

        Catch ex As Exception
            lRetObject = Nothing
        Finally
            lObjCmd.Dispose()
            lObjCmd = Nothing
        End Try

        Return lRetObject
    End Function

    Friend Function ExecuteNonQuerySqlCommand(lStrSqlCommand As String) As CRet
        Dim lCommand As SqlCommand = Nothing

        Try
            lCommand = CreateCommand()
            lCommand.CommandText = lStrSqlCommand & ";"
            If mvarTrans Then
                lCommand.Transaction = mvarDbTran
            End If
            lCommand.ExecuteNonQuery()
            Return New CRet

        Catch ex As Exception
            ' The message is prefixed with the exception source, unlike the CRet built by
            ' OpenSqlConnection.
            Return New CRet(False, ex.Source & ": " & ex.Message)
        Finally
            lCommand.Dispose()
            lCommand = Nothing
        End Try

    End Function

    ''' <summary>
    ''' lRecordsUpdated is zeroed first, so it reads 0 after a failure. On success it holds the
    ''' affected-row count, which SqlCommand reports as -1 for statements other than INSERT, UPDATE
    ''' and DELETE.
    ''' </summary>
    Friend Function ExecuteNonQuerySqlCommand(lStrSqlCommand As String, ByRef lRecordsUpdated As Integer) As CRet
        Dim lCommand As SqlCommand = Nothing
        lRecordsUpdated = 0

        Try
            lCommand = CreateCommand()
            lCommand.CommandText = lStrSqlCommand & ";"
            If mvarTrans Then
                lCommand.Transaction = mvarDbTran
            End If
            lRecordsUpdated = lCommand.ExecuteNonQuery()
            Return New CRet

        Catch ex As Exception
            Return New CRet(False, ex.Source & ": " & ex.Message)
        Finally
            lCommand.Dispose()
            lCommand = Nothing
        End Try

    End Function

    ''' <summary>
    ''' The command is used as given: it is neither bound to the connection nor disposed here, so
    ''' the caller owns it and must have set its connection.
    ''' </summary>
    Friend Function ExecuteNonQuerySqlCommand(lObjCmd As SqlCommand) As CRet
        Try
            If mvarTrans Then
                lObjCmd.Transaction = mvarDbTran
            End If
            lObjCmd.ExecuteNonQuery()
            Return New CRet

        Catch ex As Exception
            Return New CRet(False, ex.Source & ": " & ex.Message)
        End Try

    End Function

    Friend Function ExecuteNonQuerySqlCommand(lObjSqlCommand As CSqlCommand) As CRet
        Dim lObjCmd As SqlCommand = Nothing
        Dim lObjRet As New CRet

        Try
            lObjCmd = CreateCommand()
            lObjSqlCommand.PrepareSqlCommand(lObjCmd)
            If mvarTrans Then
                lObjCmd.Transaction = mvarDbTran
            End If
            ' Zero affected rows counts as a failure, and the message carries the command text;
            ' for example, an UPDATE whose WHERE matches no Id returns BResult False. A count of
            ' -1 still counts as success.
            If lObjCmd.ExecuteNonQuery() = 0 Then
                lObjRet = New CRet(False, "Zaktualizowano 0 rekordów! (" & lObjCmd.CommandText & ")")
            End If

        Catch ex As Exception
            lObjRet = New CRet(False, ex.Message)
        Finally
            lObjCmd.Dispose()
            lObjCmd = Nothing
        End Try
        Return lObjRet

    End Function

    ''' <summary>
    ''' Returns the first row, or Nothing when there are no rows or the query fails, because a
    ''' Nothing table makes the Rows access throw, which is caught. The row stays attached to its
    ''' DataTable.
    ''' </summary>
    Friend Function GetDataTableRow(lStrSqlCommand As String, lBTrans As Boolean) As DataRow
        Dim lCommand As SqlCommand = Nothing
        Dim ldtbl As DataTable

        Try
            lCommand = CreateCommand()
            lCommand.CommandText = lStrSqlCommand & ";"
            If lBTrans AndAlso mvarTrans Then
                lCommand.Transaction = mvarDbTran
            End If
            ldtbl = GetDataTable(lCommand)
            If ldtbl.Rows.Count > 0 Then
                Return ldtbl.Rows(0)
            Else
                Return Nothing
            End If

        Catch ex As Exception
            Return Nothing
        Finally
            lCommand.Dispose()
            lCommand = Nothing
        End Try
    End Function

    Friend Function ExecuteInsertSqlCommandAndRetIdentity(lObjCmd As SqlCommand) As Integer
        Dim lCNewId As Integer

        Try
            lCNewId = lObjCmd.ExecuteNonQuery()
            lObjCmd.CommandText = "SELECT @@IDENTITY"
            lCNewId = lObjCmd.ExecuteScalar

        Catch ex As Exception
            lCNewId = -1
        End Try

        Return lCNewId
    End Function

    ''' <summary>
    ''' sp_helpdb raises an error for an unknown name, which makes GetDataTable return Nothing and
    ''' this method return BResult False. An empty name is passed as NULL, for which sp_helpdb lists
    ''' every database, so the result is success whenever any database exists.
    ''' </summary>
    Friend Function ExistSqlDatabase(lStrDatabaseName As String) As CRet
        Dim lCmd As SqlCommand = CreateCommand()
        lCmd.CommandText = "EXEC sp_helpdb @dbname"
        lCmd.Parameters.Add(New SqlParameter("@dbname", If(String.IsNullOrEmpty(lStrDatabaseName), CObj(DBNull.Value), lStrDatabaseName)))
        Dim ldb As DataTable = GetDataTable(lCmd)

        If Not IsNothing(ldb) AndAlso ldb.Rows.Count > 0 Then
            Return New CRet
        Else
            Return New CRet(False)
        End If
    End Function

    ''' <summary>
    ''' Starts a transaction only when none is active, so a nested call joins the existing one and
    ''' returns True. Read-uncommitted isolation lets reads see other sessions' uncommitted changes.
    ''' The connection must be open, and a failure to begin is not caught.
    ''' </summary>
    Friend Function BeginTransaction() As Boolean
        If Not mvarTrans Then
            mvarDbTran = mvarCnn.BeginTransaction(IsolationLevel.ReadUncommitted)
            mvarTrans = True
        End If
        Return mvarTrans
    End Function

    Friend Function CommitTrans() As Boolean
        If mvarTrans Then
            ' An exception from Commit is not caught and leaves mvarTrans True.
            mvarDbTran.Commit()
            mvarTrans = False
            Return True
        Else
            Return False
        End If
    End Function

    Friend Function RollbackTrans() As Boolean
        Try
            If mvarTrans Then
                mvarDbTran.Rollback()
                mvarTrans = False
                Return True
            Else
                Return False
            End If

        Catch ex As Exception
            ' A failed rollback returns False, like the no-transaction case, and leaves mvarTrans
            ' True.
            Return False
        End Try
    End Function

    Friend Function CreateCommand() As SqlCommand
        Dim lCommand As SqlCommand

        lCommand = mvarCnn.CreateCommand
        ' 300 seconds, ten times the SqlCommand default of 30, for every command made here.
        lCommand.CommandTimeout = 300

        Return lCommand
    End Function

    Friend ReadOnly Property Trans As Boolean
        Get
            Return mvarTrans
        End Get
    End Property

    ''' <summary>
    ''' Still returns the last transaction after a commit or rollback; check Trans before using it.
    ''' </summary>
    Friend ReadOnly Property DbTran As SqlTransaction
        Get
            Return mvarDbTran
        End Get
    End Property

    Friend ReadOnly Property LogOnInfo As CLogOnInfo
        Get
            Return mvarLogOnInfo
        End Get
    End Property

End Class
