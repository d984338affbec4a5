' Maps one row of the TB_DOKUMENTY_KSEF table to a CDokumentKsef and keeps its child rows in
' TB_DOKUMENTY_KSEF_THIRD_SUBJECTS through the nested CThirdSubjects collection. The base class
' drives persistence: SetSqlFields lists the columns, SetSqlParams binds field values for insert
' and update, and FillObjectFromDb copies a loaded DataRow back into the fields. The child
' collection is created with the object and loaded lazily by the ThirdSubjects property.
' AfterUpdate saves it once an insert or update of the parent has succeeded, and BeforeUpdate
' clears and saves it ahead of a delete. Each child row points back to its document through the
' IdDokumentuKsef column.
Imports SqlClient = Microsoft.Data.SqlClient
Public Class CDokumentKsef
    Inherits CBaseDbObject
    ''' <summary>
    ''' The numeric values of this and the other enums here are what FillObjectFromDb reads back
    ''' into the enum fields, so renumbering a member changes the meaning of rows already stored.
    ''' </summary>
    Public Enum EStatusWew
        Brak = 0
        Zatwierdzono = 1
        Zablokowano = 2
    End Enum
    Public Enum EInvoiceType
        Vat = 0
        Zal = 1
        Kor = 2
        Roz = 3
        Upr = 4
        KorZal = 5
        KorRoz = 6
        VatPef = 7
        VatPefSp = 8
        KorPef = 9
        VatRr = 10
        KorVatRr = 11
    End Enum
    Public Enum EInvoicingMode
        Online = 0
        Offline = 1
    End Enum
    Public Enum EKontekst
        Nabywca = 1
        Sprzedawca = 2
        Podmiot3 = 3
    End Enum
    Public Enum EBuyerIdentifierType
        None = 0
        Other = 1
        Nip = 2
        VatUe = 3
    End Enum
    ''' <summary>
    ''' Each new instance gets a fresh GUID; FillObjectFromDb overwrites it with the stored one, so
    ''' the generated value survives only for objects that are inserted.
    ''' </summary>
    Public Guid As System.Guid = System.Guid.NewGuid
    Public StatusWew As EStatusWew = EStatusWew.Brak
    Public Kontekst As EKontekst
    ''' <summary>
    ''' Defaults to the local time at construction, so an object inserted without setting it records
    ''' when it was created.
    ''' </summary>
    Public DataWyslaniaOdebrania As Date = Now
    Public Xml As String = ""
    Public HtmlPreview As String = ""
    Public BuyerIdentifierType As EBuyerIdentifierType
    Public BuyerIdentifierValue As String = ""
    Public BuyerName As String = ""
    Public SellerNip As String = ""
    Public SellerName As String = ""
    ''' <summary>
    ''' DateTimeOffset fields start at DateTimeOffset.MinValue unless assigned, and that value is
    ''' what SetSqlParams sends for any left unset.
    ''' </summary>
    Public AcquisitionDate As DateTimeOffset
    Public AuthorizedSubjectNip As String = ""
    Public AuthorizedSubjectName As String = ""
    Public AuthorizedSubjectRole As Integer = 0
    Public Currency As String = ""
    Public FormCodeSchemaVersion As String = ""
    Public FormCodeSystemCode As String = ""
    Public FormCodeValue As String = ""
    Public GrossAmount As Decimal = 0D
    Public HasAttachment As Boolean
    Public HashOfCorrectedInvoice As String = ""
    Public InvoiceHash As String = ""
    Public InvoiceNumber As String = ""
    Public InvoiceType As EInvoiceType
    Public InvoicingDate As DateTimeOffset
    Public InvoicingMode As EInvoicingMode
    Public IsSelfInvoicing As Boolean
    Public IssueDate As DateTimeOffset
    Public KsefNumber As String = ""
    Public NetAmount As Decimal = 0D
    Public PermanentStorageDate As DateTimeOffset
    Public VatAmount As Decimal = 0D
    ''' <summary>
    ''' Backing store for ThirdSubjects; the constructor and FillObjectFromDb each assign a new
    ''' collection bound to this object.
    ''' </summary>
    Private mvarThirdSubjects As CThirdSubjects
    Public Sub New(lDb As CDb)
        MyBase.New(lDb)
        mvarThirdSubjects = New CThirdSubjects(Me)
    End Sub
    Public Overrides Function FriendName() As String
        Return "Dokument Ksef"
    End Function

    Protected Overrides Function TableName() As String
        Return TB_DOKUMENTY_KSEF
    End Function

    ''' <summary>
    ''' Each name here has a matching @-parameter in SetSqlParams and a matching column read in
    ''' FillObjectFromDb; keep the three lists in step when adding or renaming a field.
    ''' </summary>
    Protected Overrides Sub SetSqlFields(ByRef lTbFields As Specialized.StringCollection)
        MyBase.SetSqlFields(lTbFields)
        lTbFields.Add("Guid")
        lTbFields.Add("StatusWew")
        lTbFields.Add("Kontekst")
        lTbFields.Add("DataWyslaniaOdebrania")
        lTbFields.Add("Xml")
        lTbFields.Add("HtmlPreview")
        lTbFields.Add("BuyerIdentifierType")
        lTbFields.Add("BuyerIdentifierValue")
        lTbFields.Add("BuyerName")
        lTbFields.Add("SellerNip")
        lTbFields.Add("SellerName")
        lTbFields.Add("AcquisitionDate")
        lTbFields.Add("AuthorizedSubjectNip")
        lTbFields.Add("AuthorizedSubjectName")
        lTbFields.Add("AuthorizedSubjectRole")
        lTbFields.Add("Currency")
        lTbFields.Add("FormCodeSchemaVersion")
        lTbFields.Add("FormCodeSystemCode")
        lTbFields.Add("FormCodeValue")
        lTbFields.Add("GrossAmount")
        lTbFields.Add("HasAttachment")
        lTbFields.Add("HashOfCorrectedInvoice")
        lTbFields.Add("InvoiceHash")
        lTbFields.Add("InvoiceNumber")
        lTbFields.Add("InvoiceType")
        lTbFields.Add("InvoicingDate")
        lTbFields.Add("InvoicingMode")
        lTbFields.Add("IsSelfInvoicing")
        lTbFields.Add("IssueDate")
        lTbFields.Add("KsefNumber")
        lTbFields.Add("NetAmount")
        lTbFields.Add("PermanentStorageDate")
        lTbFields.Add("VatAmount")
    End Sub
    Protected Overrides Sub FillObjectFromDb(lObjRow As DataRow)
        MyBase.FillObjectFromDb(lObjRow)
        ' Apart from HashOfCorrectedInvoice, every column is assigned without a DBNull check, so
        ' these columns must hold non-null values or the implicit conversion throws an
        ' InvalidCastException.
        Me.Guid = lObjRow("Guid")
        Me.StatusWew = lObjRow("StatusWew")
        Me.Kontekst = lObjRow("Kontekst")
        Me.DataWyslaniaOdebrania = lObjRow("DataWyslaniaOdebrania")
        Me.Xml = lObjRow("Xml")
        Me.HtmlPreview = lObjRow("HtmlPreview")
        Me.BuyerIdentifierType = lObjRow("BuyerIdentifierType")
        Me.BuyerIdentifierValue = lObjRow("BuyerIdentifierValue")
        Me.BuyerName = lObjRow("BuyerName")
        Me.SellerNip = lObjRow("SellerNip")
        Me.SellerName = lObjRow("SellerName")
        Me.AcquisitionDate = lObjRow("AcquisitionDate")
        Me.AuthorizedSubjectNip = lObjRow("AuthorizedSubjectNip")
        Me.AuthorizedSubjectName = lObjRow("AuthorizedSubjectName")
        Me.AuthorizedSubjectRole = lObjRow("AuthorizedSubjectRole")
        Me.Currency = lObjRow("Currency")
        Me.FormCodeSchemaVersion = lObjRow("FormCodeSchemaVersion")
        Me.FormCodeSystemCode = lObjRow("FormCodeSystemCode")
        Me.FormCodeValue = lObjRow("FormCodeValue")
        Me.GrossAmount = lObjRow("GrossAmount")
        Me.HasAttachment = lObjRow("HasAttachment")
        ' A NULL hash is mapped to an empty string, the same value SetSqlParams writes when the
        ' field is Nothing, so both representations round-trip as empty.
        If Not IsDBNull(lObjRow("HashOfCorrectedInvoice")) Then
            Me.HashOfCorrectedInvoice = lObjRow("HashOfCorrectedInvoice")
        Else
            Me.HashOfCorrectedInvoice = ""
        End If
        Me.InvoiceHash = lObjRow("InvoiceHash")
        Me.InvoiceNumber = lObjRow("InvoiceNumber")
        Me.InvoiceType = lObjRow("InvoiceType")
        Me.InvoicingDate = lObjRow("InvoicingDate")
        Me.InvoicingMode = lObjRow("InvoicingMode")
        Me.IsSelfInvoicing = lObjRow("IsSelfInvoicing")
        Me.IssueDate = lObjRow("IssueDate")
        Me.KsefNumber = lObjRow("KsefNumber")
        Me.NetAmount = lObjRow("NetAmount")
        Me.PermanentStorageDate = lObjRow("PermanentStorageDate")
        Me.VatAmount = lObjRow("VatAmount")
        ' A fresh collection replaces any loaded or edited third subjects, so after a reload the
        ' ThirdSubjects getter starts from the new collection and fills it from the database if it
        ' reports not filled.
        mvarThirdSubjects = New CThirdSubjects(Me)
    End Sub
    ''' <summary>
    ''' Parameters are added only for insert and update; for any other command type only what the
    ''' base class adds is bound.
    ''' </summary>
    Protected Overrides Sub SetSqlParams(ByRef lObjCmd As SqlClient.SqlCommand, lCommandType As SqlCommandType)
        MyBase.SetSqlParams(lObjCmd, lCommandType)
        Select Case lCommandType
            Case SqlCommandType.SqlCommandTypeInsert, SqlCommandType.SqlCommandTypeUpdate
                lObjCmd.Parameters.Add(New SqlClient.SqlParameter("@Guid", Guid))
                lObjCmd.Parameters.Add(New SqlClient.SqlParameter("@StatusWew", StatusWew))
                lObjCmd.Parameters.Add(New SqlClient.SqlParameter("@Kontekst", Kontekst))
                lObjCmd.Parameters.Add(New SqlClient.SqlParameter("@DataWyslaniaOdebrania", DataWyslaniaOdebrania))
                lObjCmd.Parameters.Add(New SqlClient.SqlParameter("@Xml", Xml))
                lObjCmd.Parameters.Add(New SqlClient.SqlParameter("@HtmlPreview", HtmlPreview))
                lObjCmd.Parameters.Add(New SqlClient.SqlParameter("@BuyerIdentifierType", BuyerIdentifierType))
                ' If() turns a Nothing value into an empty string, so this parameter always
                ' carries a string.
                lObjCmd.Parameters.Add(New SqlClient.SqlParameter("@BuyerIdentifierValue", If(BuyerIdentifierValue, "")))
                lObjCmd.Parameters.Add(New SqlClient.SqlParameter("@BuyerName", BuyerName))
                lObjCmd.Parameters.Add(New SqlClient.SqlParameter("@SellerNip", SellerNip))
                lObjCmd.Parameters.Add(New SqlClient.SqlParameter("@SellerName", SellerName))
                lObjCmd.Parameters.Add(New SqlClient.SqlParameter("@AcquisitionDate", AcquisitionDate))
                ' When AuthorizedSubjectNip is Nothing, all three authorized-subject parameters
                ' fall back to defaults, so an AuthorizedSubjectName or AuthorizedSubjectRole set
                ' alongside a Nothing NIP is not written.
                If Not IsNothing(AuthorizedSubjectNip) Then
                    lObjCmd.Parameters.Add(New SqlClient.SqlParameter("@AuthorizedSubjectNip", AuthorizedSubjectNip))
                    lObjCmd.Parameters.Add(New SqlClient.SqlParameter("@AuthorizedSubjectName", AuthorizedSubjectName))
                    lObjCmd.Parameters.Add(New SqlClient.SqlParameter("@AuthorizedSubjectRole", AuthorizedSubjectRole))
                Else
                    lObjCmd.Parameters.Add(New SqlClient.SqlParameter("@AuthorizedSubjectNip", ""))
                    lObjCmd.Parameters.Add(New SqlClient.SqlParameter("@AuthorizedSubjectName", ""))
                    ' CObj is needed: with a bare literal 0 the SqlParameter(String, SqlDbType)
                    ' constructor would be chosen, because 0 converts to an enum, giving a
                    ' parameter with no value instead of the value 0.
                    lObjCmd.Parameters.Add(New SqlClient.SqlParameter("@AuthorizedSubjectRole", CObj(0)))
                End If
                lObjCmd.Parameters.Add(New SqlClient.SqlParameter("@Currency", Currency))
                lObjCmd.Parameters.Add(New SqlClient.SqlParameter("@FormCodeSchemaVersion", FormCodeSchemaVersion))
                lObjCmd.Parameters.Add(New SqlClient.SqlParameter("@FormCodeSystemCode", FormCodeSystemCode))
                lObjCmd.Parameters.Add(New SqlClient.SqlParameter("@FormCodeValue", FormCodeValue))
                lObjCmd.Parameters.Add(New SqlClient.SqlParameter("@GrossAmount", GrossAmount))
                lObjCmd.Parameters.Add(New SqlClient.SqlParameter("@HasAttachment", HasAttachment))
                If Not IsNothing(HashOfCorrectedInvoice) Then
                    lObjCmd.Parameters.Add(New SqlClient.SqlParameter("@HashOfCorrectedInvoice", HashOfCorrectedInvoice))
                Else
                    lObjCmd.Parameters.Add(New SqlClient.SqlParameter("@HashOfCorrectedInvoice", ""))
                End If
                lObjCmd.Parameters.Add(New SqlClient.SqlParameter("@InvoiceHash", InvoiceHash))
                lObjCmd.Parameters.Add(New SqlClient.SqlParameter("@InvoiceNumber", InvoiceNumber))
                lObjCmd.Parameters.Add(New SqlClient.SqlParameter("@InvoiceType", InvoiceType))
                lObjCmd.Parameters.Add(New SqlClient.SqlParameter("@InvoicingDate", InvoicingDate))
                lObjCmd.Parameters.Add(New SqlClient.SqlParameter("@InvoicingMode", InvoicingMode))
                lObjCmd.Parameters.Add(New SqlClient.SqlParameter("@IsSelfInvoicing", IsSelfInvoicing))
                lObjCmd.Parameters.Add(New SqlClient.SqlParameter("@IssueDate", IssueDate))
                lObjCmd.Parameters.Add(New SqlClient.SqlParameter("@KsefNumber", KsefNumber))
                lObjCmd.Parameters.Add(New SqlClient.SqlParameter("@NetAmount", NetAmount))
                lObjCmd.Parameters.Add(New SqlClient.SqlParameter("@PermanentStorageDate", PermanentStorageDate))
                lObjCmd.Parameters.Add(New SqlClient.SqlParameter("@VatAmount", VatAmount))
        End Select
    End Sub
    ''' <summary>
    ''' Acts only on delete and only when the base check succeeded; the result of saving the emptied
    ''' collection replaces the base result, so a failure while removing child rows is what the
    ''' caller sees.
    ''' </summary>
    Protected Overrides Function BeforeUpdate(e As SqlCommandType) As CRet
        Dim lRet As CRet = MyBase.BeforeUpdate(e)
        Select Case e
            Case SqlCommandType.SqlCommandTypeDelete
                If lRet.BResult Then
                    ' Reading ThirdSubjects first loads the stored children if the collection is
                    ' not yet filled, which gives Clear the existing rows to remove before Save.
                    Me.ThirdSubjects.Clear()
                    lRet = Me.ThirdSubjects.Save
                End If
        End Select
        Return lRet
    End Function
    ''' <summary>
    ''' Children are saved only after the parent row has been written, because
    ''' CThirdSubject.SetSqlParams reads Parent.Id for IdDokumentuKsef. Save is skipped when there
    ''' are neither items nor pending deletions, and Parent is reset to Me so the collection is
    ''' bound to this instance.
    ''' </summary>
    Protected Overrides Function AfterUpdate(e As SqlCommandType) As CRet
        Dim lRet As CRet = MyBase.AfterUpdate(e)
        Select Case e
            Case SqlCommandType.SqlCommandTypeInsert
                ' Example: a new document with two added subjects passes the base insert, Count is
                ' 2, and Save writes both rows carrying this document's Id.
                If lRet.BResult AndAlso (Me.ThirdSubjects.Count > 0 Or Me.ThirdSubjects.DeletedItems.Count > 0) Then
                    Me.ThirdSubjects.Parent = Me
                    lRet = Me.ThirdSubjects.Save()
                End If
            Case SqlCommandType.SqlCommandTypeUpdate
                If lRet.BResult AndAlso (Me.ThirdSubjects.Count > 0 Or Me.ThirdSubjects.DeletedItems.Count > 0) Then
                    Me.ThirdSubjects.Parent = Me
                    lRet = Me.ThirdSubjects.Save()
                End If
        End Select
        Return lRet
    End Function
    ''' <summary>
    ''' Loads a throwaway CDokumentKsef by KsefNumber and returns True when FillByField reports
    ''' success, False otherwise; the loaded object is discarded.
    ''' </summary>
    Public Shared Function Exist(lKsefNumber As String, lDb As CDb) As Boolean
        Dim lDokumentKsef As New CDokumentKsef(lDb)
        Dim lRet As CRet = lDokumentKsef.FillByField("KsefNumber", lKsefNumber)
        Return lRet.BResult
    End Function
    ''' <summary>
    ''' Holds the third-subject rows of one CDokumentKsef; its constructor is Friend, so only code
    ''' in this assembly, such as CDokumentKsef, creates it.
    ''' </summary>
    Public Class CThirdSubjects
        Inherits CBaseDbCollection
        Friend Sub New(lObjParent As CDokumentKsef)
            MyBase.New(lObjParent)
        End Sub
        ''' <summary>
        ''' Names the child-table column holding the parent document's Id, the same column
        ''' CThirdSubject writes from Parent.Id.
        ''' </summary>
        Protected Overrides ReadOnly Property ParentFieldName As String
            Get
                Return "IdDokumentuKsef"
            End Get
        End Property
        Protected Overrides Function TableName() As String
            Return TB_DOKUMENTY_KSEF_THIRD_SUBJECTS
        End Function
        ''' <summary>
        ''' Creates each item with the passed parent already attached and fills it by Id, so
        ''' CThirdSubject.FillObjectFromDb finds a matching Parent and does not load the document
        ''' again.
        ''' </summary>
        Protected Overrides Function GetDbObjectItem(lIntId As Integer, lObjParent As CBaseDbObject) As CBaseDbObject
            Dim lItem As New CThirdSubject(lObjParent)
            lItem.Fill(lIntId)
            Return lItem
        End Function
        Public Class CThirdSubject
            Inherits CBaseDbObject
            Public Enum EThirdSubjectIdentifierType
                None = 0
                Other = 1
                Nip = 2
                VatUe = 3
                InternalId = 4
            End Enum
            Public IdentifierType As EThirdSubjectIdentifierType
            ''' <summary>
            ''' IdentifierValue and Name start as Nothing; SetSqlParams sends Nothing as an empty
            ''' string.
            ''' </summary>
            Public IdentifierValue As String
            Public Name As String
            Public Role As Integer
            ''' <summary>
            ''' Parent must be assigned before saving an item built here, since SetSqlParams reads
            ''' Parent.Id.
            ''' </summary>
            Public Sub New(lDb As CDb)
                MyBase.New(lDb)
            End Sub
            Friend Sub New(lObjParent As CBaseDbObject)
                MyBase.New(lObjParent)
            End Sub
            Protected Overrides Function TableName() As String
                Return TB_DOKUMENTY_KSEF_THIRD_SUBJECTS
            End Function

            Protected Overrides Sub SetSqlFields(ByRef lTbFields As Specialized.StringCollection)
                MyBase.SetSqlFields(lTbFields)
                lTbFields.Add("IdDokumentuKsef")
                lTbFields.Add("IdentifierType")
                lTbFields.Add("IdentifierValue")
                lTbFields.Add("Name")
                lTbFields.Add("Role")
            End Sub
            Protected Overrides Sub FillObjectFromDb(lObjRow As DataRow)
                MyBase.FillObjectFromDb(lObjRow)
                ' Example: an item whose row has IdDokumentuKsef 7 keeps a Parent with Id 7; if
                ' Parent is Nothing or has Id 9, document 7 is loaded with one extra query and
                ' assigned as Parent.
                If IsNothing(Me.Parent) OrElse Me.Parent.Id <> CInt(lObjRow("IdDokumentuKsef")) Then
                    Me.Parent = New CDokumentKsef(Me.Db)
                    Me.Parent.Fill(CInt(lObjRow("IdDokumentuKsef")))
                End If
                Me.IdentifierType = lObjRow("IdentifierType")
                Me.IdentifierValue = lObjRow("IdentifierValue")
                Me.Name = lObjRow("Name")
                Me.Role = lObjRow("Role")
            End Sub
            Protected Overrides Sub SetSqlParams(ByRef lObjCmd As SqlClient.SqlCommand, lCommandType As SqlCommandType)
                MyBase.SetSqlParams(lObjCmd, lCommandType)
                Select Case lCommandType
                    Case SqlCommandType.SqlCommandTypeInsert, SqlCommandType.SqlCommandTypeUpdate
                        ' Parent.Id must already be the stored document's Id, which is why
                        ' CDokumentKsef saves this collection in AfterUpdate rather than before
                        ' the insert.
                        lObjCmd.Parameters.Add(New SqlClient.SqlParameter("@IdDokumentuKsef", Me.Parent.Id))
                        lObjCmd.Parameters.Add(New SqlClient.SqlParameter("@IdentifierType", Me.IdentifierType))
                        lObjCmd.Parameters.Add(New SqlClient.SqlParameter("@IdentifierValue", If(Me.IdentifierValue, "")))
                        lObjCmd.Parameters.Add(New SqlClient.SqlParameter("@Name", If(Me.Name, "")))
                        lObjCmd.Parameters.Add(New SqlClient.SqlParameter("@Role", Me.Role))
                End Select
            End Sub
        End Class
    End Class
    ''' <summary>
    ''' Fills the collection from the database on read while its Filled flag is false; the setter
    ''' rebinds the given collection to this document, so value must not be Nothing.
    ''' </summary>
    Public Property ThirdSubjects() As CThirdSubjects
        Get
            If Not mvarThirdSubjects.Filled Then
                mvarThirdSubjects.FillCollection(False)
            End If
            Return mvarThirdSubjects
        End Get
        Set(value As CThirdSubjects)
            mvarThirdSubjects = value
            mvarThirdSubjects.Parent = Me
        End Set
    End Property
End Class
