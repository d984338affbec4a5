' Maps a row of tbGlobalConfig that holds company data, a database version and the Ksef settings,
' persisted through the CBaseDbObject methods SetSqlFields, SetSqlParams and FillObjectFromDb. The
' service settings live in two columns, KsefServiceName and KsefServiceUrl, which are combined
' into one CKsefService object on load and split back into two parameters on save.
Imports SqlClient = Microsoft.Data.SqlClient
Public Class CGlobalConfig
    Inherits CBaseDbObject
    Public DbVersion As String = ""
    Public FirmaNazwa As String = ""
    Public FirmaNip As String = ""
    Public Ksef As CApp.YesNo = CApp.YesNo.No
    ''' <summary>
    ''' Starts as a default CKsefService so SetSqlParams can read Name and Url even on an object
    ''' that was never filled.
    ''' </summary>
    Public KsefService As New CKsefService
    Public KsefApp As String = ""
    Public Sub New(lObjDb As CDb)
        MyBase.New(lObjDb)
    End Sub
    Protected Overrides Function TableName() As String
        Return "tbGlobalConfig"
    End Function
    Protected Overrides Function InnerName() As String
        Return "CGlobalConfig"
    End Function
    Protected Overrides Sub SetSqlFields(ByRef lTbFields As Specialized.StringCollection)
        MyBase.SetSqlFields(lTbFields)
        lTbFields.Add("DbVersion")
        lTbFields.Add("FirmaNazwa")
        lTbFields.Add("FirmaNip")
        lTbFields.Add("Ksef")
        lTbFields.Add("KsefServiceName")
        lTbFields.Add("KsefServiceUrl")
        lTbFields.Add("KsefApp")
    End Sub
    Protected Overrides Sub SetSqlParams(ByRef lObjCmd As SqlClient.SqlCommand, lCommandType As SqlCommandType)
        MyBase.SetSqlParams(lObjCmd, lCommandType)
        Select Case lCommandType
            Case SqlCommandType.SqlCommandTypeInsert, SqlCommandType.SqlCommandTypeUpdate
                lObjCmd.Parameters.Add(New SqlClient.SqlParameter("@DbVersion", DbVersion))
                lObjCmd.Parameters.Add(New SqlClient.SqlParameter("@FirmaNazwa", FirmaNazwa))
                lObjCmd.Parameters.Add(New SqlClient.SqlParameter("@FirmaNip", FirmaNip))
                lObjCmd.Parameters.Add(New SqlClient.SqlParameter("@Ksef", Ksef))
                lObjCmd.Parameters.Add(New SqlClient.SqlParameter("@KsefServiceName", KsefService.Name))
                lObjCmd.Parameters.Add(New SqlClient.SqlParameter("@KsefServiceUrl", KsefService.Url))
                lObjCmd.Parameters.Add(New SqlClient.SqlParameter("@KsefApp", KsefApp))
        End Select
    End Sub
    Protected Overrides Sub FillObjectFromDb(lObjRow As DataRow)
        MyBase.FillObjectFromDb(lObjRow)
        Me.DbVersion = lObjRow("DbVersion")
        Me.FirmaNazwa = lObjRow("FirmaNazwa")
        Me.FirmaNip = lObjRow("FirmaNip")
        Me.Ksef = lObjRow("Ksef")
        ' The stored name and URL are used only when Ksef is Yes; otherwise a default CKsefService
        ' replaces them, so a later save writes the default's Name and Url over the stored
        ' columns. When Ksef is Yes, CStr requires both columns to be non-NULL.
        If Me.Ksef = CApp.YesNo.Yes Then
            Me.KsefService = New CKsefService(CStr(lObjRow("KsefServiceName")), CStr(lObjRow("KsefServiceUrl")))
        Else
            Me.KsefService = New CKsefService
        End If
        Me.KsefApp = lObjRow("KsefApp")
    End Sub
End Class
