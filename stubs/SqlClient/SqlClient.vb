' Stand-in for Microsoft.Data.SqlClient. No SQL Server runs here, so these types hand each call
' on to MySqlConnector against MariaDB. Only the members that PrivaTro calls are here.
Imports MySqlConnector

Namespace Microsoft.Data.SqlClient

    Public NotInheritable Class SqlConnection
        Implements IDisposable

        Friend ReadOnly Inner As New MySqlConnection
        Private mvarConnectionString As String = ""

        ''' <summary>
        ''' Takes SQL Server's "user id, password, initial catalog, data source=Computer\Server";
        ''' the MariaDB host is the part of the data source before the backslash.
        ''' </summary>
        Public Property ConnectionString As String
            Get
                Return mvarConnectionString
            End Get
            Set(value As String)
                mvarConnectionString = value
                ' Only data source, user id, password, initial catalog and connect timeout reach
                ' MySqlConnector, and any other keyword in the string is dropped, whereas the real
                ' SqlConnection applies every SQL Server keyword it knows.
                Dim lIn As New Common.DbConnectionStringBuilder With {.ConnectionString = value}
                Dim lOut As New MySqlConnectionStringBuilder With {
                    .Server = CStr(lIn("data source")).Split("\"c)(0),
                    .UserID = lIn("user id"),
                    .Password = lIn("password"),
                    .Database = lIn("initial catalog")}
                If lIn.ContainsKey("connect timeout") Then lOut.ConnectionTimeout = CUInt(lIn("connect timeout"))
                Inner.ConnectionString = lOut.ConnectionString
            End Set
        End Property

        Public ReadOnly Property State As ConnectionState
            Get
                Return Inner.State
            End Get
        End Property

        ''' <summary>
        ''' The session keeps TIMESTAMP columns in UTC, as the DateTimeOffset values are written.
        ''' </summary>
        Public Sub Open()
            Inner.Open()
            Using lCmd = Inner.CreateCommand()
                lCmd.CommandText = "SET time_zone = '+00:00'"
                lCmd.ExecuteNonQuery()
            End Using
        End Sub

        Public Sub Close()
            Inner.Close()
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Inner.Dispose()
        End Sub

        Public Function BeginTransaction(lIsolationLevel As IsolationLevel) As SqlTransaction
            Return New SqlTransaction(Inner.BeginTransaction(lIsolationLevel))
        End Function

        Public Function CreateCommand() As SqlCommand
            Return New SqlCommand With {.Connection = Me}
        End Function
    End Class

    Public NotInheritable Class SqlTransaction
        Friend ReadOnly Inner As MySqlTransaction

        Friend Sub New(lInner As MySqlTransaction)
            Inner = lInner
        End Sub

        Public Sub Commit()
            Inner.Commit()
        End Sub

        Public Sub Rollback()
            Inner.Rollback()
        End Sub
    End Class

    Public NotInheritable Class SqlParameter
        Public Property ParameterName As String
        Public Property Value As Object

        Public Sub New(lName As String, lValue As Object)
            ParameterName = lName
            Value = lValue
        End Sub
    End Class

    Public NotInheritable Class SqlParameterCollection
        Friend ReadOnly Items As New List(Of SqlParameter)

        Public Function Add(lParameter As SqlParameter) As SqlParameter
            Items.Add(lParameter)
            Return lParameter
        End Function

        Public Function AddWithValue(lName As String, lValue As Object) As SqlParameter
            Return Add(New SqlParameter(lName, lValue))
        End Function

        Public Sub Clear()
            Items.Clear()
        End Sub

        Default Public ReadOnly Property Item(lName As String) As SqlParameter
            Get
                ' A name that is not in the list gives Nothing in this stub, unlike the real
                ' SqlParameterCollection, which throws IndexOutOfRangeException.
                Return Items.Find(Function(p) String.Equals(p.ParameterName, lName, StringComparison.OrdinalIgnoreCase))
            End Get
        End Property
    End Class

    Public NotInheritable Class SqlCommand
        Implements IDisposable

        Public Property CommandText As String = ""
        Public Property Connection As SqlConnection
        Public Property Transaction As SqlTransaction
        Public Property CommandTimeout As Integer = 30
        Public ReadOnly Property Parameters As New SqlParameterCollection

        ''' <summary>
        ''' SQL Server's SCOPE_IDENTITY() is MariaDB's LAST_INSERT_ID().
        ''' </summary>
        Friend Function ToMariaDb() As MySqlCommand
            Dim lCmd = Connection.Inner.CreateCommand()
            lCmd.CommandText = CommandText.Replace("SCOPE_IDENTITY()", "LAST_INSERT_ID()")
            lCmd.CommandTimeout = CommandTimeout
            If Transaction IsNot Nothing Then lCmd.Transaction = Transaction.Inner
            For Each lParameter In Parameters.Items
                lCmd.Parameters.AddWithValue(lParameter.ParameterName, lParameter.Value)
            Next
            Return lCmd
        End Function

        Public Function ExecuteScalar() As Object
            Using lCmd = ToMariaDb()
                Return lCmd.ExecuteScalar()
            End Using
        End Function

        Public Function ExecuteNonQuery() As Integer
            Using lCmd = ToMariaDb()
                Return lCmd.ExecuteNonQuery()
            End Using
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    Public NotInheritable Class SqlDataAdapter
        Implements IDisposable

        Public Property SelectCommand As SqlCommand

        ''' <summary>
        ''' TIMESTAMP columns, SQL Server's datetimeoffset in this schema, come back as DateTimeOffset.
        ''' </summary>
        Public Function Fill(lTable As DataTable) As Integer
            Using lCmd = SelectCommand.ToMariaDb(), lReader = lCmd.ExecuteReader()
                For lCol = 0 To lReader.FieldCount - 1
                    Dim lType = If(IsOffset(lReader, lCol), GetType(DateTimeOffset), lReader.GetFieldType(lCol))
                    If Not lTable.Columns.Contains(lReader.GetName(lCol)) Then lTable.Columns.Add(lReader.GetName(lCol), lType)
                Next
                Dim lCount = 0
                While lReader.Read()
                    Dim lRow = lTable.NewRow()
                    For lCol = 0 To lReader.FieldCount - 1
                        If lReader.IsDBNull(lCol) Then
                            lRow(lReader.GetName(lCol)) = DBNull.Value
                        ElseIf IsOffset(lReader, lCol) Then
                            lRow(lReader.GetName(lCol)) = New DateTimeOffset(DateTime.SpecifyKind(lReader.GetDateTime(lCol), DateTimeKind.Utc))
                        Else
                            lRow(lReader.GetName(lCol)) = lReader.GetValue(lCol)
                        End If
                    Next
                    lTable.Rows.Add(lRow)
                    lCount += 1
                End While
                Return lCount
            End Using
        End Function

        Private Shared Function IsOffset(lReader As MySqlDataReader, lCol As Integer) As Boolean
            Return lReader.GetDataTypeName(lCol) = "TIMESTAMP"
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

End Namespace
