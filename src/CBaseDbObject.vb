' Maps one object to one row of a SQL Server table keyed by an integer Id, with creation time,
' last update time and owner columns kept for every row. Derived classes give the table name, add
' their columns in SetSqlFields and read them back in FillObjectFromDb. PrepareSqlCommand builds
' the SQL text from that field list and then binds the matching parameters. Save inserts or
' updates depending on Id and runs the Validate, BeforeUpdate and AfterUpdate hooks around the
' statement. An update succeeds only when the row still holds the UpDateTime that was loaded.
' While CDb reports an open transaction, the Fill, Save, Delete and Id helper commands join it,
' and Save keeps the prior Id for RollbackTrans.
Option Strict On
Option Explicit On

Public MustInherit Class CBaseDbObject
  Inherits CObject

  ''' <summary>
  ''' Timestamp prepared by SetSqlParams for the pending write. Save copies it into mvarUpDateTime
  ''' only after an UPDATE changes a row, so a failed update keeps the old concurrency value.
  ''' </summary>
  Private mvarNewUpDateTime As DateTime
  Private mvarId As Integer = 0
  ''' <summary>
  ''' Defaults to construction time until FillObjectFromDb or an insert overwrites it.
  ''' </summary>
  Private mvarCrDateTime As Date = Now
  Private mvarUpDateTime As Date = Now
  Private mvarOwnerId As Integer = 0

  ''' <summary>
  ''' Set by FillByParent and FillByAny to whether a row was found, and cleared after a successful
  ''' Delete. The other Fill methods leave it unchanged.
  ''' </summary>
  Private mvarIs As Boolean = False
  ''' <summary>
  ''' Id held before the last Save inside a transaction. For a new object this is its zero or
  ''' negative Id, which RollbackId puts back after a rollback.
  ''' </summary>
  Private mvarRollbackId As Integer = 0

  Private mvarUniId As Integer = 0

  ''' <summary>
  ''' Tells PVAction listeners and OnDbError which operation produced the event or error.
  ''' </summary>
  Public Enum DbAction
    DbActionAdd = 0
    DbActionUpdate
    DbActionDelete
    DbActionFill
  End Enum

  ''' <summary>
  ''' Chooses the statement shape in both SetSqlCommandText and SetSqlParams, so the text and its
  ''' parameters always come from the same case.
  ''' </summary>
  Public Enum SqlCommandType
    SqlCommandTypeInsert = 1
    SqlCommandTypeSelect = 2
    SqlCommandTypeUpdate = 3
    SqlCommandTypeDelete = 4
  End Enum

  Public Enum eUniObjectType
    None = 0
    ' Obiekty w nieruchomości
    Osiedle = 1
    Nieruchomosc = 2
    Budynek = 3
    Lokal = 4
    ' Pozostałe
    PozycjaSlownika = 7
    Sprawa = 8
    Umowa = 9
  End Enum

  Public Enum SecAction
    Add
    Edit
    View
    Delete
  End Enum

  Public Enum eValidateType
    Save
    Delete
    Other
  End Enum

  ''' <summary>
  ''' Most methods read this field directly rather than the Db property, so the parent fallback in
  ''' Db does not apply to them.
  ''' </summary>
  Protected mvarDb As CDb
  Private mvarXmlFile As String = ""

  'domyslna nazwa tabeli
  Protected MustOverride Function TableName() As String

  'przypisuje tez Db bez koniecznosci przypisanie do KAZDEGO obiektu w PozycjaSlownikaParams
  Private mvarParent As CBaseDbObject
  Public Property Parent As CBaseDbObject
    Set(ByVal value As CBaseDbObject)
      mvarParent = value
      ' Assigning Nothing clears the parent but leaves the current Db in place.
      If Not IsNothing(mvarParent) Then
        Db = mvarParent.Db
      End If
    End Set
    Get
      Return mvarParent
    End Get
  End Property

  ''' <summary>
  ''' Follows Parent recursively to the root; an object without a parent returns itself.
  ''' </summary>
  Public ReadOnly Property TopParent As CBaseDbObject
    Get
      If Not IsNothing(mvarParent) Then
        TopParent = mvarParent.TopParent
      Else
        TopParent = Me
      End If
    End Get
  End Property

  Public Sub New(lObjDb As CDb)
    MyBase.New()
    mvarDb = lObjDb
  End Sub

  Protected Sub New(lParent As CBaseDbObject)
    ' Reads lParent.Db before anything else, so lParent must not be Nothing. The Parent setter
    ' then assigns the same Db again.
    Me.New(lParent.Db)
    Me.Parent = lParent
  End Sub

  Public Event PVAction(lObjDbItem As CBaseDbObject, e As DbAction)
  Public Event Progress(lPercent As Integer, lStrStatusText As String, lStrWindowTitle As String)

  Protected Overridable Function InnerName() As String
    Return TypeName(Me)
  End Function

  Public Overridable Function FriendName() As String
    Return TypeName(Me)
  End Function

  ''' <summary>
  ''' Used by every Fill method, Save and Delete to turn an exception into a failed result. Derived
  ''' classes can override it to translate errors per action.
  ''' </summary>
  Protected Overridable Function OnDbError(lObjException As Exception, lDbAction As DbAction) As CRet
    Return New CRet(False, lObjException.Message)
  End Function

  Protected Overridable Sub OnProgress(lPercent As Integer, lStrStatusText As String, lStrWindowTitle As String)
    RaiseEvent Progress(lPercent, lStrStatusText, lStrWindowTitle)
  End Sub

  Public Overridable Property UniId As Integer
    Get
      Return mvarUniId
    End Get
    Set(ByVal value As Integer)
      mvarUniId = value
    End Set
  End Property

  Public Overridable ReadOnly Property UniObjectType As eUniObjectType
    Get
      Return eUniObjectType.None
    End Get
  End Property

  Public Overridable Function CreateDefaultValues(lObjDb As CDb) As CRet
    Return New CRet
  End Function

  ''' <summary>
  ''' The base reads only the audit columns. Overrides that add columns in SetSqlFields read them
  ''' here, and calling the base keeps the audit fields loaded. A DBNull in these columns makes the
  ''' conversion throw, which the Fill methods pass to OnDbError.
  ''' </summary>
  Protected Overridable Sub FillObjectFromDb(lObjRow As DataRow)
    mvarCrDateTime = CDate(lObjRow("CrDateTime"))
    mvarUpDateTime = CDate(lObjRow("UpDateTime"))
    mvarOwnerId = CInt(lObjRow("OwnerId"))
  End Sub

  Protected Overridable Sub SetSqlFields(ByRef lTbFields As System.Collections.Specialized.StringCollection)

    lTbFields.Add("CrDateTime")
    lTbFields.Add("UpDateTime")
    lTbFields.Add("OwnerId")
  End Sub

  Protected Sub PrepareSqlCommand(ByRef lObjCmd As Microsoft.Data.SqlClient.SqlCommand, ByVal lCommandType As SqlCommandType)
    ' Text is built before parameters; both receive the same command type.
    SetSqlCommandText(lObjCmd, lCommandType)
    SetSqlParams(lObjCmd, lCommandType)
  End Sub

  Protected Overridable Sub SetSqlCommandText(ByRef lObjCmd As Microsoft.Data.SqlClient.SqlCommand, ByVal lCommandType As SqlCommandType)
    Dim lTbFields As New System.Collections.Specialized.StringCollection
    Dim lStrFieldName As String = ""
    Dim lStrFields As String = ""
    Dim lStrValues As String = ""

    SetSqlFields(lTbFields)

    Select Case lCommandType
      Case SqlCommandType.SqlCommandTypeInsert
        For Each lStrFieldName In lTbFields
          ' Example: with CrDateTime, UpDateTime and OwnerId this gives "INSERT INTO T
          ' (CrDateTime, UpDateTime, OwnerId) VALUES (@CrDateTime, @UpDateTime, @OwnerId)".
          lStrFields = lStrFields & If(lStrFields = "", lStrFieldName, ", " & lStrFieldName)
          lStrValues = lStrValues & If(lStrValues = "", "@" & lStrFieldName, ", @" & lStrFieldName)
        Next

        lObjCmd.CommandText = "INSERT INTO " & TableName() & " (" & lStrFields & ") VALUES (" & lStrValues & ")"
      Case SqlCommandType.SqlCommandTypeUpdate
        For Each lStrFieldName In lTbFields
          lStrFields = lStrFields & If(lStrFields = "", lStrFieldName & " = @" & lStrFieldName, ", " & lStrFieldName & " = @" & lStrFieldName)
        Next

        ' Id is matched but never set. If another writer changed UpDateTime since this object
        ' loaded it, no row matches and Save reports that the element was not updated.
        lObjCmd.CommandText = "UPDATE " & TableName() & " SET " & lStrFields & " WHERE Id = @Id AND UpDateTime = @LastUpDateTime"
      Case SqlCommandType.SqlCommandTypeSelect
        ' SELECT and DELETE ignore the field list and need only @Id.
        lObjCmd.CommandText = "SELECT * FROM " & TableName() & " WHERE Id = @Id "
      Case SqlCommandType.SqlCommandTypeDelete
        lObjCmd.CommandText = "DELETE FROM " & TableName() & " WHERE Id = @Id "
    End Select
  End Sub

  Protected Overridable Sub SetSqlParams(ByRef lObjCmd As Microsoft.Data.SqlClient.SqlCommand, ByVal lCommandType As SqlCommandType)
    Select Case lCommandType
      Case SqlCommandType.SqlCommandTypeInsert
        ' On insert all three in-memory times take the same moment before the statement runs.
        mvarNewUpDateTime = Now
        mvarCrDateTime = mvarNewUpDateTime
        mvarUpDateTime = mvarNewUpDateTime
        lObjCmd.Parameters.Add(New Microsoft.Data.SqlClient.SqlParameter("@CrDateTime", mvarNewUpDateTime))
        lObjCmd.Parameters.Add(New Microsoft.Data.SqlClient.SqlParameter("@UpDateTime", mvarNewUpDateTime))
        ' The owner comes from CurrentUser, which reads mvarDb.CurrentUser.
        lObjCmd.Parameters.Add(New Microsoft.Data.SqlClient.SqlParameter("@OwnerId", CurrentUser.Id))

      Case SqlCommandType.SqlCommandTypeUpdate
        ' The new time goes only into mvarNewUpDateTime, because mvarUpDateTime must still hold
        ' the loaded value for @LastUpDateTime below.
        mvarNewUpDateTime = Now

        lObjCmd.Parameters.Add(New Microsoft.Data.SqlClient.SqlParameter("@CrDateTime", mvarCrDateTime))
        lObjCmd.Parameters.Add(New Microsoft.Data.SqlClient.SqlParameter("@UpDateTime", mvarNewUpDateTime))
        ' An update also rewrites OwnerId to the current user.
        lObjCmd.Parameters.Add(New Microsoft.Data.SqlClient.SqlParameter("@OwnerId", CurrentUser.Id))
        lObjCmd.Parameters.Add(New Microsoft.Data.SqlClient.SqlParameter("@Id", Me.Id))
        lObjCmd.Parameters.Add(New Microsoft.Data.SqlClient.SqlParameter("@LastUpDateTime", mvarUpDateTime))
      Case SqlCommandType.SqlCommandTypeSelect
        lObjCmd.Parameters.Add(New Microsoft.Data.SqlClient.SqlParameter("@Id", Me.Id))
      Case SqlCommandType.SqlCommandTypeDelete
        lObjCmd.Parameters.Add(New Microsoft.Data.SqlClient.SqlParameter("@Id", Me.Id))
    End Select
  End Sub

  ''' <summary>
  ''' A failed result here stops Save or Delete before the command is prepared. AfterUpdate runs
  ''' only after the statement has affected a row.
  ''' </summary>
  Protected Overridable Function BeforeUpdate(e As SqlCommandType) As CRet
    Return New CRet
  End Function

  Protected Overridable Function AfterUpdate(e As SqlCommandType) As CRet
    Return New CRet
  End Function

  ''' <summary>
  ''' Acts only while a transaction is open; RollbackTrans calls it before rolling back so Trans is
  ''' still true.
  ''' </summary>
  Public Overridable Sub RollbackId()
    If mvarDb.Trans Then
      mvarId = mvarRollbackId
    End If
  End Sub

  Public Property Db As CDb
    Get
      ' Uses the object's own Db first, then its parent's; with neither it returns Nothing.
      If Not IsNothing(mvarDb) Then
        Db = mvarDb
      ElseIf Not IsNothing(mvarParent) AndAlso Not IsNothing(mvarParent.Db) Then
        Db = mvarParent.Db
      Else
        Db = Nothing
      End If
    End Get
    Set(ByVal value As CDb)
      mvarDb = value
    End Set
  End Property

  'ta funkcja moze byc uzywana do ustalania tekstu w okreslonym formacie do timeline okna harmonogramu lub raportow
  Public Overridable Function GetPropertyValue(lStrPropertyName As String, Optional lData As DateTime? = Nothing) As String
    Return ""
  End Function

  ''' <summary>
  ''' Collects every name between "&lt;%" and "%&gt;" and replaces each marker with
  ''' GetPropertyValue(name, lData). Example: "Due &lt;%Date%&gt;" becomes "Due " followed by
  ''' whatever GetPropertyValue("Date") returns, which is "" in the base class.
  ''' </summary>
  Public Function ReplaceVariables(lStrText As String, Optional lData As DateTime? = Nothing) As String
    Dim lStrTextOut As String = lStrText
    Dim lTbVariables As New List(Of String)
    Dim lInt32Start As Integer = 0
    Dim lInt32Stop As Integer = 0
    Dim lInt32StartCount As Integer

    Do While lInt32StartCount > -1 AndAlso lStrText.IndexOf("<%", lInt32StartCount) > -1
      lInt32Start = lStrText.IndexOf("<%", lInt32StartCount)
      ' Searching for the closing marker from the opening one keeps a pair from matching a "%>"
      ' that lies before it.
      lInt32Stop = lStrText.IndexOf("%>", lInt32Start)

      If lInt32Start > -1 And lInt32Stop > -1 Then
        lTbVariables.Add(lStrText.Substring(lInt32Start + 2, lInt32Stop - lInt32Start - 2))
      End If

      ' The next search starts at the closing marker. If a "<%" has no closing marker, the value
      ' -1 ends the loop, and any later text is not scanned.
      lInt32StartCount = lInt32Stop
    Loop

    For Each lStrVariable As String In lTbVariables
      ' String.Replace changes every occurrence, so a repeated name is already gone by its second
      ' turn.
      If lStrText.Contains(lStrVariable) Then lStrTextOut = lStrTextOut.Replace("<%" & lStrVariable & "%>", GetPropertyValue(lStrVariable, lData))
    Next

    Return lStrTextOut
  End Function

  Public Overridable Function IsAllow(lSecAction As SecAction) As CRet
    Return New CRet
  End Function

  Public Overridable Function Validate(lValidateType As eValidateType) As CRet
    Return New CRet
  End Function

  Protected Function GetNewMaxId(ByVal lStrFieldName As String, ByVal lStrWhere As String) As Integer
    Dim lCmd As Microsoft.Data.SqlClient.SqlCommand
    Dim lInt32Result As Integer = 0

    lCmd = mvarDb.CreateCommand

    ' lStrWhere is appended as raw SQL and must bring its own WHERE keyword; an empty string scans
    ' the whole table.
    lCmd.CommandText = "SELECT ISNULL(MAX(" & lStrFieldName & "), 0) As MaxId FROM " & TableName() & " " & lStrWhere
    If mvarDb.Trans Then lCmd.Transaction = mvarDb.DbTran

    Try
      lInt32Result = CInt(lCmd.ExecuteScalar)
      ' Returns MAX+1, or 1 when the table is empty or the maximum is not positive. A failed query
      ' throws. Example: max 41 gives 42.
      If lInt32Result <= 0 Then lInt32Result = 1 Else lInt32Result = lInt32Result + 1
    Finally
      lCmd = Nothing
    End Try

    Return lInt32Result
  End Function

  Protected Function GetNewMinId(ByVal lStrFieldName As String, ByVal lStrWhere As String) As Integer
    Dim lCmd As Microsoft.Data.SqlClient.SqlCommand
    Dim lInt32Result As Integer = 0

    lCmd = mvarDb.CreateCommand

    ' Negative Ids from here still count as unsaved for Save, because it inserts whenever Id is
    ' not positive.
    lCmd.CommandText = "SELECT ISNULL(MIN(" & lStrFieldName & "), 0) As MinId FROM " & TableName() & " " & lStrWhere
    If mvarDb.Trans Then lCmd.Transaction = mvarDb.DbTran

    Try
      lInt32Result = CInt(lCmd.ExecuteScalar)
      ' Returns MIN-1, or -1 when the minimum is zero or above. A failed query throws. Example: min
      ' -3 gives -4.
      If lInt32Result >= 0 Then lInt32Result = -1 Else lInt32Result = lInt32Result - 1
    Finally
      lCmd = Nothing
    End Try

    Return lInt32Result
  End Function

  Public Function Fill(ByVal lInt32Id As Integer) As CRet
    Dim lObjDataRow As DataRow
    Dim lObjDataTable As DataTable
    Dim lObjCmd As New Microsoft.Data.SqlClient.SqlCommand

    PrepareSqlCommand(lObjCmd, SqlCommandType.SqlCommandTypeSelect)
    ' SetSqlParams bound Me.Id, so the parameter is overwritten with the requested Id.
    lObjCmd.Parameters("@Id").Value = lInt32Id

    If mvarDb.Trans Then lObjCmd.Transaction = mvarDb.DbTran

    Try
      lObjDataTable = mvarDb.GetDataTable(lObjCmd)

      ' Only the first returned row is used. When none is found, Id becomes 0 and a failed result
      ' is returned.
      If lObjDataTable.Rows.Count > 0 Then
        lObjDataRow = lObjDataTable.Rows(0)

        ' Id is set before FillObjectFromDb so overrides can already use it.
        Me.Id = CInt(lObjDataRow("Id"))

        FillObjectFromDb(lObjDataRow)

        Fill = New CRet
      Else
        Me.Id = 0
        Fill = New CRet(False, "Brak rekordu")
      End If
    Catch ex As Exception
      Fill = OnDbError(ex, DbAction.DbActionFill)
    Finally
      lObjCmd.Dispose()
      lObjCmd = Nothing
    End Try
  End Function

  Public Function FillByField(ByVal lStrFieldName As String, ByVal lObjFieldValue As Object) As CRet
    Dim lObjDataRow As DataRow
    Dim lObjDataTable As DataTable
    Dim lObjCmd As New Microsoft.Data.SqlClient.SqlCommand

    Try
      ' The field name is pasted into the SQL; only the value is sent as a parameter.
      lObjCmd.CommandText = "SELECT * FROM " & TableName() & " WHERE " & lStrFieldName & " = @FieldValue;"
      lObjCmd.Parameters.AddWithValue("@FieldValue", lObjFieldValue)

      If mvarDb.Trans Then lObjCmd.Transaction = mvarDb.DbTran

      lObjDataTable = mvarDb.GetDataTable(lObjCmd)

      If lObjDataTable.Rows.Count > 0 Then
        lObjDataRow = lObjDataTable.Rows(0)

        Me.Id = CInt(lObjDataRow("Id"))

        FillObjectFromDb(lObjDataRow)

        FillByField = New CRet
      Else
        Me.Id = 0
        FillByField = New CRet(False, "Brak rekordu")
      End If
    Catch ex As Exception
      FillByField = OnDbError(ex, DbAction.DbActionFill)
    Finally
      lObjCmd.Dispose()
      lObjCmd = Nothing
    End Try
  End Function

  Public Function FillByField(ByVal lObjDb As CDb, ByVal lStrFieldName As String, ByVal lObjFieldValue As Object) As CRet
    ' The new Db replaces the object's own for all later calls, not only this one.
    mvarDb = lObjDb

    Return FillByField(lStrFieldName, lObjFieldValue)
  End Function

  Public Function FillByFields(ByVal lFieldsNames() As String, ByVal lFieldsValues() As Object) As CRet
    Dim lObjDataRow As DataRow
    Dim lObjDataTable As DataTable
    Dim lObjCmd As New Microsoft.Data.SqlClient.SqlCommand
    Dim lStrFieldName As String
    Dim lStrWhere As String = ""
    Dim lInt32Field As Integer = 0

    Try
      For Each lStrFieldName In lFieldsNames
        lStrWhere = lStrWhere & If(lStrWhere = "", " ", " AND ") & lStrFieldName & " = @" & lStrFieldName
      Next

      lObjCmd.CommandText = "SELECT * FROM " & TableName() & " WHERE " & lStrWhere & ";"

      For lInt32Field = lFieldsNames.GetLowerBound(0) To lFieldsNames.GetUpperBound(0)
        lObjCmd.Parameters.AddWithValue("@" & lFieldsNames(lInt32Field), lFieldsValues(lInt32Field))
      Next

      If mvarDb.Trans Then lObjCmd.Transaction = mvarDb.DbTran

      lObjDataTable = mvarDb.GetDataTable(lObjCmd)

      If lObjDataTable.Rows.Count > 0 Then
        lObjDataRow = lObjDataTable.Rows(0)

        Me.Id = CInt(lObjDataRow("Id"))

        FillObjectFromDb(lObjDataRow)

        FillByFields = New CRet
      Else
        Me.Id = 0
        FillByFields = New CRet(False, "Brak rekordu")
      End If
    Catch ex As Exception
      FillByFields = OnDbError(ex, DbAction.DbActionFill)
    Finally
      lObjCmd.Dispose()
      lObjCmd = Nothing
    End Try
  End Function

  Public Function FillByFields(ByVal lObjDb As CDb, ByVal lFieldsNames() As String, ByVal lFieldsValues() As Object) As CRet
    mvarDb = lObjDb

    Return FillByFields(lFieldsNames, lFieldsValues)
  End Function

  Public Function FillByParent(lStrParentIdFieldName As String) As CRet
    Dim lObjDataRow As DataRow
    Dim lObjDataTable As DataTable
    Dim lObjCmd As New Microsoft.Data.SqlClient.SqlCommand

    Try
      lObjCmd.CommandText = "SELECT * FROM " & TableName() & " WHERE " & lStrParentIdFieldName & " = @IdParent"

      ' Reads Parent.Id, so Parent must be set; otherwise the exception is caught and passed to
      ' OnDbError.
      lObjCmd.Parameters.AddWithValue("@IdParent", Parent.Id)

      If mvarDb.Trans Then lObjCmd.Transaction = mvarDb.DbTran

      lObjDataTable = mvarDb.GetDataTable(lObjCmd)

      If lObjDataTable.Rows.Count > 0 Then
        lObjDataRow = lObjDataTable.Rows(0)

        Me.Id = CInt(lObjDataRow("Id"))

        FillObjectFromDb(lObjDataRow)

        FillByParent = New CRet
      Else
        Me.Id = 0
        FillByParent = New CRet(False, "Brak rekordu")
      End If
    Catch ex As Exception
      FillByParent = OnDbError(ex, DbAction.DbActionFill)
    Finally
      lObjCmd.Dispose()
      lObjCmd = Nothing
    End Try

    ' Unlike Fill and FillByField(s), this records in Is whether a row was loaded.
    Me.[Is] = Me.Id > 0
  End Function

  Public Function FillByParent(lObjDb As CDb, lStrParentIdFieldName As String) As CRet
    mvarDb = lObjDb

    Return FillByParent(lStrParentIdFieldName)
  End Function

  Public Function FillAny() As CRet
    ' With no ORDER BY, which positive-Id row comes first is left to the server.
    Return FillByAny("Id > 0")
  End Function

  Public Function FillAny(lObjDb As CDb) As CRet
    mvarDb = lObjDb

    Return FillByAny("Id > 0")
  End Function

  Public Function FillByAny(ByVal lStrWhere As String) As CRet
    Dim lObjDataRow As DataRow
    Dim lObjDataTable As DataTable
    Dim lObjCmd As New Microsoft.Data.SqlClient.SqlCommand

    Try
      ' lStrWhere is raw SQL without the WHERE keyword.
      lObjCmd.CommandText = "SELECT * FROM " & TableName() & " WHERE " & lStrWhere
      If mvarDb.Trans Then lObjCmd.Transaction = mvarDb.DbTran

      lObjDataTable = mvarDb.GetDataTable(lObjCmd)

      If lObjDataTable.Rows.Count > 0 Then
        lObjDataRow = lObjDataTable.Rows(0)

        Me.Id = CInt(lObjDataRow("Id"))

        FillObjectFromDb(lObjDataRow)

        FillByAny = New CRet
      Else
        Me.Id = 0
        FillByAny = New CRet(False, "Brak rekordu")
      End If
    Catch ex As Exception
      FillByAny = OnDbError(ex, DbAction.DbActionFill)
    Finally
      lObjCmd.Dispose()
      lObjCmd = Nothing
    End Try

    Me.[Is] = Me.Id > 0
  End Function

  Public Function FillByAny(lObjDb As CDb, ByVal lStrWhere As String) As CRet
    mvarDb = lObjDb

    Return FillByAny(lStrWhere)
  End Function

  Public Function BeginTrans() As Boolean
    Return mvarDb.BeginTransaction()
  End Function

  Public Function CommitTrans() As Boolean
    Return mvarDb.CommitTrans()
  End Function

  Public Function RollbackTrans() As Boolean
    ' The Id is restored first, while mvarDb.Trans still reports the open transaction.
    Me.RollbackId()
    Return mvarDb.RollbackTrans()
  End Function

  Public Overridable Function Save() As CRet
    Dim lObjCmd As Microsoft.Data.SqlClient.SqlCommand
    Dim lRet As CRet
    ' Kept so the pre-save UpDateTime can be put back if AfterUpdate fails.
    Dim lOldUpDateTime As Date = mvarUpDateTime
    Dim lSqlCommandType As SqlCommandType

    lRet = Validate(eValidateType.Save)
    If Not lRet.BResult Then
      Return lRet
    End If

    ' Recorded before an insert replaces Id.
    If mvarDb.Trans Then mvarRollbackId = Me.Id

    lObjCmd = mvarDb.CreateCommand()

    ' Zero and negative Ids insert; only positive Ids update.
    If Me.Id > 0 Then
      lSqlCommandType = SqlCommandType.SqlCommandTypeUpdate
    Else
      lSqlCommandType = SqlCommandType.SqlCommandTypeInsert
    End If

    If mvarDb.Trans Then lObjCmd.Transaction = mvarDb.DbTran

    lRet = BeforeUpdate(lSqlCommandType)

    If Not lRet.BResult Then
      lObjCmd.Dispose()
      Return lRet
    End If

    ' Ensures that only the parameters bound by SetSqlParams are on the command.
    lObjCmd.Parameters.Clear()

    PrepareSqlCommand(lObjCmd, lSqlCommandType)

    Try
      If lSqlCommandType = SqlCommandType.SqlCommandTypeInsert Then
        ' The same batch returns the identity created by the insert, so the table's Id must be an
        ' identity column. CInt converts the decimal that SCOPE_IDENTITY gives.
        lObjCmd.CommandText += ";SELECT SCOPE_IDENTITY();"
        Me.Id = CInt(lObjCmd.ExecuteScalar())
        mvarOwnerId = CurrentUser.Id
        RaiseEvent PVAction(Me, DbAction.DbActionAdd)
      Else
        ' Zero affected rows means the Id is gone or UpDateTime no longer matches. The thrown
        ' exception is caught below and reported through OnDbError as an update.
        If (lObjCmd.ExecuteNonQuery() > 0) Then
          mvarUpDateTime = mvarNewUpDateTime
          RaiseEvent PVAction(Me, DbAction.DbActionUpdate)
        Else
          Throw New Exception("Nie zaktualizowano elementu " & Me.FriendName &
                       ". Możliwe, że został usunięty lub edytowany przez innego użytkownika.")
        End If
      End If

      ' Runs after PVAction is raised, and its result becomes the result of Save.
      lRet = AfterUpdate(lSqlCommandType)
      If Not lRet.BResult Then
        mvarUpDateTime = lOldUpDateTime
      End If
    Catch ex As Exception
      If lSqlCommandType = SqlCommandType.SqlCommandTypeInsert Then
        lRet = OnDbError(ex, DbAction.DbActionAdd)
      ElseIf lSqlCommandType = SqlCommandType.SqlCommandTypeUpdate Then
        lRet = OnDbError(ex, DbAction.DbActionUpdate)
      End If
    Finally
      lObjCmd.Dispose()
      lObjCmd = Nothing
    End Try

    Return lRet
  End Function

  ''' <summary>
  ''' When Id is not positive, nothing reaches the database and the Validate result is returned. A
  ''' successful delete leaves Id unchanged.
  ''' </summary>
  Public Overridable Function Delete() As CRet
    Dim lObjCmd As Microsoft.Data.SqlClient.SqlCommand
    Dim lSqlCommandType As SqlCommandType
    Dim lRet As CRet

    lRet = Validate(eValidateType.Delete)
    If Not lRet.BResult Then
      Return lRet
    End If

    If Me.Id > 0 Then
      lObjCmd = mvarDb.CreateCommand()
      lSqlCommandType = SqlCommandType.SqlCommandTypeDelete

      If mvarDb.Trans Then lObjCmd.Transaction = mvarDb.DbTran

      lRet = BeforeUpdate(lSqlCommandType)
      If Not lRet.BResult Then
        lObjCmd.Dispose()
        Return lRet
      End If

      PrepareSqlCommand(lObjCmd, lSqlCommandType)

      Try
        If lObjCmd.ExecuteNonQuery() > 0 Then
          lRet = AfterUpdate(lSqlCommandType)

          ' PVAction is raised and Is is cleared only after AfterUpdate succeeds.
          If lRet.BResult Then
            RaiseEvent PVAction(Me, DbAction.DbActionDelete)

            mvarIs = False
          End If
        Else
          lRet = New CRet(False, "Brak rekordów do usunięcia!")
        End If
      Catch ex As Exception
        lRet = OnDbError(ex, DbAction.DbActionDelete)
      Finally
        lObjCmd.Dispose()
        lObjCmd = Nothing
      End Try
    End If

    Return lRet
  End Function

  Protected Function SaveBinaryData(lStrFieldName As String, ByRef lBinaryData() As Byte) As CRet
    ' Only Id 0 is refused, so a negative Id still reaches the UPDATE.
    If Me.Id = 0 Then
      Return New CRet(False, "Obiekt jeszcze nie jest zapisany!")
    End If

    Dim lCommand As New CSqlCommand

    lCommand.Command = "UPDATE " & TableName() & " SET " & lStrFieldName & " = @" & lStrFieldName & " WHERE Id = @Id"
    lCommand.Parameters.Add(New CSqlCommand.CSqlParameter("@Id", Me.Id))

    ' A Nothing array writes SQL NULL into the column.
    If Not IsNothing(lBinaryData) Then
      lCommand.Parameters.Add(New CSqlCommand.CSqlParameter("@" & lStrFieldName, lBinaryData))
    Else
      lCommand.Parameters.Add(New CSqlCommand.CSqlParameter("@" & lStrFieldName, System.Data.SqlTypes.SqlBinary.Null))
    End If

    Return mvarDb.ExecuteNonQuerySqlCommand(lCommand)
  End Function

  Protected Function LoadBinaryData(lStrFieldName As String, ByRef lBinaryData() As Byte) As CRet
    If Me.Id = 0 Then
      Return New CRet(False, "Obiekt jeszcze nie jest zapisany!")
    End If

    Dim lCommand As New CSqlCommand

    lCommand.Command = "SELECT " & lStrFieldName & " FROM " & TableName() & " WHERE Id = @Id"
    lCommand.Parameters.Add(New CSqlCommand.CSqlParameter("@Id", Me.Id))

    ' The array is passed ByRef to mvarDb.ExecuteScalar, which receives the column value.
    Return mvarDb.ExecuteScalar(lCommand, lBinaryData)
  End Function

  Public Property Id As Integer
    Get
      Return mvarId
    End Get
    Set(ByVal value As Integer)
      mvarId = value
    End Set
  End Property

  Public Property CrDateTime As Date
    Get
      Return mvarCrDateTime
    End Get
    Set(ByVal value As Date)
      mvarCrDateTime = value
    End Set
  End Property

  Public Property UpDateTime As Date
    Get
      Return mvarUpDateTime
    End Get
    Set(ByVal value As Date)
      mvarUpDateTime = value
    End Set
  End Property

  Public Property OwnerId As Integer
    Get
      Return mvarOwnerId
    End Get
    Set(ByVal value As Integer)
      mvarOwnerId = value
    End Set
  End Property

  Public ReadOnly Property CurrentUser As CUser
    Get
      ' Reads the field mvarDb directly, so an object without its own Db cannot reach the user
      ' through its parent here.
      Return mvarDb.CurrentUser
    End Get
  End Property

  ''' <summary>
  ''' Meaning comes from FillByParent, FillByAny and Delete, which are the only methods here that
  ''' set it.
  ''' </summary>
  Public Property [Is] As Boolean
    Get
      Return mvarIs
    End Get
    Set(ByVal value As Boolean)
      mvarIs = value
    End Set
  End Property

  Public ReadOnly Property DbTran() As Microsoft.Data.SqlClient.SqlTransaction
    Get
      Return mvarDb.DbTran
    End Get
  End Property
End Class
