Imports SqlClient = Microsoft.Data.SqlClient
''' <summary>
''' A register's user in tbUsers, with the way it signs in to KSeF and the refresh token kept
''' between runs.
''' </summary>
Public Class CUser
    Inherits CBaseDbObjectItem
    ''' <summary>
    ''' FillObjectFromDb converts the stored column value back into this enum, so the numbers 0, 1
    ''' and 2 must keep these meanings.
    ''' </summary>
    Public Enum EKsefLoginType
        None = 0
        UserToken = 1
        UserXades = 2
    End Enum
    Public Haslo As String = ""
    Public KsefLoginType As EKsefLoginType = EKsefLoginType.None
    Public KsefToken As String = ""
    Public XadesPersonalCertName As String = ""
    Public KsefRefreshToken As String = ""
    ''' <summary>
    ''' A new user starts with an empty refresh token whose expiry is the moment of creation.
    ''' </summary>
    Public KsefRefreshTokenValidUntil As Date = Now
    Public Sub New(lObjDb As CDb)
        MyBase.New(lObjDb)
    End Sub
    Protected Overrides Function TableName() As String
        Return "tbUsers"
    End Function
    ''' <summary>
    ''' The certificate is looked up by the saved name in XadesPersonalCertName.
    ''' </summary>
    Public Function GetXadesCertificate() As System.Security.Cryptography.X509Certificates.X509Certificate2
        Return CKsefUtils.GetCertificateFromStore(XadesPersonalCertName)
    End Function
    ''' <summary>
    ''' Each name here matches a column and an "@" parameter of the same name added in SetSqlParams,
    ''' so a new field needs all three.
    ''' </summary>
    Protected Overrides Sub SetSqlFields(ByRef lTbFields As Specialized.StringCollection)
        MyBase.SetSqlFields(lTbFields)
        lTbFields.Add("Haslo")
        lTbFields.Add("KsefLoginType")
        lTbFields.Add("KsefToken")
        lTbFields.Add("XadesPersonalCertName")
        lTbFields.Add("KsefRefreshToken")
        lTbFields.Add("KsefRefreshTokenValidUntil")
    End Sub
    ''' <summary>
    ''' Only inserts and updates get these values; other command types carry just the base
    ''' parameters.
    ''' </summary>
    Protected Overrides Sub SetSqlParams(ByRef lObjCmd As SqlClient.SqlCommand, lCommandType As SqlCommandType)
        MyBase.SetSqlParams(lObjCmd, lCommandType)
        Select Case lCommandType
            Case SqlCommandType.SqlCommandTypeInsert, SqlCommandType.SqlCommandTypeUpdate
                lObjCmd.Parameters.Add(New SqlClient.SqlParameter("@Haslo", Haslo))
                lObjCmd.Parameters.Add(New SqlClient.SqlParameter("@KsefLoginType", KsefLoginType))
                lObjCmd.Parameters.Add(New SqlClient.SqlParameter("@KsefToken", KsefToken))
                lObjCmd.Parameters.Add(New SqlClient.SqlParameter("@XadesPersonalCertName", XadesPersonalCertName))
                lObjCmd.Parameters.Add(New SqlClient.SqlParameter("@KsefRefreshToken", KsefRefreshToken))
                lObjCmd.Parameters.Add(New SqlClient.SqlParameter("@KsefRefreshTokenValidUntil", KsefRefreshTokenValidUntil))
        End Select
    End Sub
    ''' <summary>
    ''' The columns are read without a DBNull check, so each must hold a value.
    ''' </summary>
    Protected Overrides Sub FillObjectFromDb(lObjRow As DataRow)
        MyBase.FillObjectFromDb(lObjRow)
        Me.Haslo = lObjRow("Haslo")
        Me.KsefLoginType = lObjRow("KsefLoginType")
        Me.KsefToken = lObjRow("KsefToken")
        Me.XadesPersonalCertName = lObjRow("XadesPersonalCertName")
        Me.KsefRefreshToken = lObjRow("KsefRefreshToken")
        ' Together with KsefRefreshToken, this gives the token and expiry that
        ' CKsef.SetRefreshToken takes.
        Me.KsefRefreshTokenValidUntil = lObjRow("KsefRefreshTokenValidUntil")
    End Sub
End Class
