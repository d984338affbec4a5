' Maps a KSeF task row and its child document rows onto objects that persist through the
' CBaseDbObject and CBaseDbCollection base classes. The task lists its columns in SetSqlFields,
' binds matching @ parameters for insert and update in SetSqlParams, and reads them back in
' FillObjectFromDb. Child documents are held in a nested collection, which links rows to their
' task through IdZadania. The children are saved after the task row is inserted or updated, and
' they are cleared before the task row is deleted.
Imports Microsoft.Data

Public Class CZadanieKsef
    Inherits CBaseDbObject
    ''' <summary>
    ''' Each Date field is set to Now when the object is constructed, so a new task whose dates are
    ''' never assigned is saved with its creation time in all five date columns.
    ''' </summary>
    Public Data As Date = Now
    Public DataRozpoczecia As Date = Now
    Public DataZakonczenia As Date = Now
    Public Status As EStatus = EStatus.Zaplanowane
    Public ResultCode As Integer = 0
    Public ResultMessage As String = ""
    Public Log As String = ""
    Public Silent As Boolean = True
    Public UserName As String = ""
    Public Action As EAction = EAction.None
    Public KontekstOdczyt As CDokumentKsef.EKontekst = CDokumentKsef.EKontekst.Nabywca
    Public DataOd As Date = Now
    Public DataDo As Date = Now
    ''' <summary>
    ''' Created bound to this task so that items get it as their parent; FillObjectFromDb replaces
    ''' it with an empty collection after a load.
    ''' </summary>
    Public Dokumenty As New CDokumentyZadaniaKsef(Me)

    Public Sub New(lDb As CDb)
        MyBase.New(lDb)
    End Sub

    Public Enum EStatus
        Zaplanowane = 0
        Zakonczone = 1
    End Enum
    Public Enum EAction
        None = 0
        Read = 1
        Write = 2
    End Enum

    ''' <summary>
    ''' Prepares the task as a read job for the given user, context and date range. Status, Silent
    ''' and the result fields keep their current values, so a fresh task stays Zaplanowane.
    ''' </summary>
    Public Sub InitializeActionRead(lUserName As String, lKontekstOdczyt As CDokumentKsef.EKontekst, lDataOd As Date, lDataDo As Date)
        Me.UserName = lUserName
        Me.Action = EAction.Read
        Me.KontekstOdczyt = lKontekstOdczyt
        Me.DataOd = lDataOd
        Me.DataDo = lDataDo
    End Sub

    Protected Overrides Function TableName() As String
        Return TB_ZADANIA_KSEF
    End Function

    Public Overrides Function FriendName() As String
        Return "Zadanie Ksef"
    End Function

    Protected Overrides Sub SetSqlFields(ByRef lTbFields As Specialized.StringCollection)
        MyBase.SetSqlFields(lTbFields)
        ' Each column name added here has a parameter with the same name and an @ prefix in
        ' SetSqlParams, and a matching read in FillObjectFromDb; adding a column means changing
        ' all three.
        lTbFields.Add("Data")
        lTbFields.Add("DataRozpoczecia")
        lTbFields.Add("DataZakonczenia")
        lTbFields.Add("Status")
        lTbFields.Add("ResultCode")
        lTbFields.Add("ResultMessage")
        lTbFields.Add("Log")
        lTbFields.Add("Silent")
        lTbFields.Add("UserName")
        lTbFields.Add("Action")
        lTbFields.Add("KontekstOdczyt")
        lTbFields.Add("DataOd")
        lTbFields.Add("DataDo")
    End Sub

    Protected Overrides Sub FillObjectFromDb(lObjRow As DataRow)
        MyBase.FillObjectFromDb(lObjRow)
        ' Values are assigned straight from the row with implicit conversion, so a DBNull in any
        ' of these columns throws instead of falling back to the field default.
        Me.Data = lObjRow("Data")
        Me.DataRozpoczecia = lObjRow("DataRozpoczecia")
        Me.DataZakonczenia = lObjRow("DataZakonczenia")

        Me.Status = lObjRow("Status")
        Me.ResultCode = lObjRow("ResultCode")
        Me.ResultMessage = lObjRow("ResultMessage")
        Me.Log = lObjRow("Log")
        Me.Silent = lObjRow("Silent")
        Me.UserName = lObjRow("UserName")
        Me.Action = lObjRow("Action")
        Me.KontekstOdczyt = lObjRow("KontekstOdczyt")
        Me.DataOd = lObjRow("DataOd")
        Me.DataDo = lObjRow("DataDo")
        ' A fresh collection is attached after loading, so any document items added or deleted in
        ' memory before the load are dropped.
        Me.Dokumenty = New CDokumentyZadaniaKsef(Me)
    End Sub

    Protected Overrides Sub SetSqlParams(ByRef lObjCmd As SqlClient.SqlCommand, lCommandType As SqlCommandType)
        MyBase.SetSqlParams(lObjCmd, lCommandType)
        ' A delete command gets no task parameters here; only insert and update bind the task
        ' columns.
        Select Case lCommandType
            Case SqlCommandType.SqlCommandTypeInsert, SqlCommandType.SqlCommandTypeUpdate
                lObjCmd.Parameters.Add(New SqlClient.SqlParameter("@Data", Me.Data))
                lObjCmd.Parameters.Add(New SqlClient.SqlParameter("@DataRozpoczecia", Me.DataRozpoczecia))
                lObjCmd.Parameters.Add(New SqlClient.SqlParameter("@DataZakonczenia", Me.DataZakonczenia))
                lObjCmd.Parameters.Add(New SqlClient.SqlParameter("@Status", Me.Status))
                lObjCmd.Parameters.Add(New SqlClient.SqlParameter("@ResultCode", Me.ResultCode))
                lObjCmd.Parameters.Add(New SqlClient.SqlParameter("@ResultMessage", Me.ResultMessage))
                lObjCmd.Parameters.Add(New SqlClient.SqlParameter("@Log", Me.Log))
                lObjCmd.Parameters.Add(New SqlClient.SqlParameter("@Silent", Me.Silent))
                lObjCmd.Parameters.Add(New SqlClient.SqlParameter("@UserName", Me.UserName))
                lObjCmd.Parameters.Add(New SqlClient.SqlParameter("@Action", Me.Action))
                lObjCmd.Parameters.Add(New SqlClient.SqlParameter("@KontekstOdczyt", Me.KontekstOdczyt))
                lObjCmd.Parameters.Add(New SqlClient.SqlParameter("@DataOd", Me.DataOd))
                lObjCmd.Parameters.Add(New SqlClient.SqlParameter("@DataDo", Me.DataDo))
        End Select
    End Sub
    ''' <summary>
    ''' On delete, and only if the base check succeeded, all document items are cleared and the
    ''' collection is saved before the task row goes, so the child rows that refer to this task are
    ''' removed first. The result of that save replaces the base result.
    ''' </summary>
    Protected Overrides Function BeforeUpdate(e As SqlCommandType) As CRet
        Dim lRet = MyBase.BeforeUpdate(e)
        Select Case e
            Case SqlCommandType.SqlCommandTypeDelete
                If lRet.BResult Then
                    Me.Dokumenty.Clear()
                    lRet = Me.Dokumenty.Save
                End If
        End Select
        Return lRet
    End Function

    Protected Overrides Function AfterUpdate(e As SqlCommandType) As CRet
        Dim lRet = MyBase.AfterUpdate(e)
        Select Case e
            Case SqlCommandType.SqlCommandTypeInsert
                ' Children are saved only after the task row has been written, so their @IdZadania
                ' can take this task's Id. The save is skipped when there are no items and no
                ' pending deletions, so a task that never had documents does no child work.
                If lRet.BResult AndAlso (Me.Dokumenty.Count > 0 Or Me.Dokumenty.DeletedItems.Count > 0) Then
                    ' Parent is set again before saving so that each item's Parent.Id resolves to
                    ' this task when its parameters are bound.
                    Me.Dokumenty.Parent = Me
                    lRet = Me.Dokumenty.Save
                End If
            Case SqlCommandType.SqlCommandTypeUpdate
                If lRet.BResult AndAlso (Me.Dokumenty.Count > 0 Or Me.Dokumenty.DeletedItems.Count > 0) Then
                    Me.Dokumenty.Parent = Me
                    lRet = Me.Dokumenty.Save
                End If
        End Select
        Return lRet
    End Function

    Public Class CDokumentyZadaniaKsef
        Inherits CBaseDbCollection

        Friend Sub New(lObjParent As CZadanieKsef)
            MyBase.New(lObjParent)
        End Sub

        ''' <summary>
        ''' Column in the document table that holds the owning task's Id, used to tie items to their
        ''' parent.
        ''' </summary>
        Protected Overrides ReadOnly Property ParentFieldName() As String
            Get
                Return "IdZadania"
            End Get
        End Property
        Protected Overrides Function TableName() As String
            Return TB_DOKUMENTY_ZADANIA_KSEF
        End Function

        ''' <summary>
        ''' Builds an item that is already attached to the parent and then loads it by Id. Because
        ''' the parent is set first, FillObjectFromDb skips reloading the task whenever the row's
        ''' IdZadania equals the parent's Id.
        ''' </summary>
        Protected Overrides Function GetDbObjectItem(lIntId As Integer, lObjParent As CBaseDbObject) As CBaseDbObject
            Dim lRet As New CDokumentZadaniaKsef(lObjParent)
            lRet.Fill(lIntId)
            Return lRet
        End Function

        Public Class CDokumentZadaniaKsef
            Inherits CBaseDbObject
            Public RodzajDokumentu As ERodzajDokumentu = ERodzajDokumentu.None
            Public IdDokumentu As Integer = -1
            Public Xml As String = ""

            Public Sub New(lDb As CDb)
                MyBase.New(lDb)
            End Sub
            Friend Sub New(lObjParent As CBaseDbObject)
                MyBase.New(lObjParent)
            End Sub

            Public Enum ERodzajDokumentu
                None = 0
                DokumentCzynszowy = 1
                DokumentSprzedazy = 2
            End Enum
            Protected Overrides Function TableName() As String
                Return TB_DOKUMENTY_ZADANIA_KSEF
            End Function

            Public Overrides Function FriendName() As String
                Return "Zadanie Ksef"
            End Function

            Protected Overrides Sub SetSqlFields(ByRef lTbFields As Specialized.StringCollection)
                MyBase.SetSqlFields(lTbFields)
                lTbFields.Add("IdZadania")
                lTbFields.Add("RodzajDokumentu")
                lTbFields.Add("IdDokumentu")
                lTbFields.Add("Xml")
            End Sub

            Protected Overrides Sub SetSqlParams(ByRef lObjCmd As SqlClient.SqlCommand, lCommandType As SqlCommandType)
                MyBase.SetSqlParams(lObjCmd, lCommandType)
                Select Case lCommandType
                    Case SqlCommandType.SqlCommandTypeInsert, SqlCommandType.SqlCommandTypeUpdate
                        ' IdZadania is not stored on the item; it is read from the parent when
                        ' parameters are bound, so Parent must be set before an insert or update.
                        lObjCmd.Parameters.Add(New SqlClient.SqlParameter("@IdZadania", Me.Parent.Id))
                        lObjCmd.Parameters.Add(New SqlClient.SqlParameter("@RodzajDokumentu", Me.RodzajDokumentu))
                        lObjCmd.Parameters.Add(New SqlClient.SqlParameter("@IdDokumentu", Me.IdDokumentu))
                        lObjCmd.Parameters.Add(New SqlClient.SqlParameter("@Xml", Me.Xml))
                End Select
            End Sub

            Protected Overrides Sub FillObjectFromDb(lObjRow As DataRow)
                MyBase.FillObjectFromDb(lObjRow)
                ' Reloads the owning task only when there is none or it belongs to a different
                ' task. With Parent.Id 7 and a row IdZadania of 7, the existing parent is kept; a
                ' row IdZadania of 9 replaces it with task 9 read from the database.
                If IsNothing(Me.Parent) OrElse Me.Parent.Id <> CInt(lObjRow("IdZadania")) Then
                    Me.Parent = New CZadanieKsef(Me.Db)
                    Me.Parent.Fill(lObjRow("IdZadania"))
                End If
                RodzajDokumentu = lObjRow("RodzajDokumentu")
                IdDokumentu = lObjRow("IdDokumentu")
                Xml = lObjRow("Xml")
            End Sub
        End Class
    End Class
    
End Class
