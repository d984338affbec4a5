''' <summary>
''' Holds the SQL Server login settings and builds connection strings from them by plain
''' concatenation, so values go in unescaped. The data source is ComputerName, a backslash and
''' ServerName; for example, HOST and INST give HOST\INST. The user string opens DatabaseName and
''' the admin string opens master; both use a 15-second connect timeout and optional encryption.
''' </summary>
Public Class CLogOnInfo

    Public UserName As String = "admin"
    Public Password As String = "admin"
    Public ServerName As String = "PV"
    Public DatabaseName As String = ""
    Public ComputerName As String = ""

    Enum eRegistryKey
        CurrentUser = 1
        LocalMachine = 2
    End Enum

    Public Sub New()

    End Sub

    Public Sub New(lServerName As String, lDatabaseName As String, lUserName As String, lPassword As String)
        Me.New()
        ServerName = lServerName
        DatabaseName = lDatabaseName

        UserName = lUserName
        Password = lPassword
    End Sub

    Friend Function GetUserConnectionString() As String
        Return "user id=" & UserName & ";password=" & Password & ";initial catalog=" & DatabaseName & ";data source=" & GetSqlServerName() & ";Connect Timeout=15;Encrypt=Optional"
    End Function

    Friend Function GetSqlServerName() As String
        Return ComputerName & "\" & ServerName
    End Function

    Friend Function GetAdminConnectionString() As String
        Return "user id=" & UserName & ";password=" & Password & ";initial catalog=master;data source=" & GetSqlServerName() & ";Connect Timeout=15;Encrypt=Optional"
    End Function

End Class
