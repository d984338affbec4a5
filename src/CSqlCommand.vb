''' <summary>
''' Builds a SQL statement from its separate parts and loads it into a SqlClient command. A caller
''' sets Command, From, GroupBy, Having and OrderBy, adds conditions to WhereItems and values to
''' Parameters, and then calls PrepareSqlCommand. GetSqlCommandText joins the parts, adding a clause
''' keyword only where it is missing, and the where conditions are joined with AND.
''' PrepareSqlCommand adds a closing semicolon and copies the parameters across, and the nested
''' parameter collection keeps names unique and prefixed with "@".
''' </summary>
Public Class CSqlCommand
    ''' <summary>
    ''' Each text part starts as an empty string from its field initializer, so until parts are set
    ''' the statement text is just Command.
    ''' </summary>
    Friend Sub New()

    End Sub

    Friend Sub New(lStrCommand As String, lStrFrom As String, lStrOrderBy As String)
        mvarCommand = lStrCommand
        mvarFrom = lStrFrom
        mvarOrderBy = lStrOrderBy
    End Sub

    ''' <summary>
    ''' Any exception is caught and returned as CRet(False, message), so callers must check the
    ''' result rather than rely on an exception.
    ''' </summary>
    Friend Function PrepareSqlCommand(lObjCmd As Microsoft.Data.SqlClient.SqlCommand) As CRet
        Dim lObjRet As New CRet
        Dim lObjSqlParameter As CSqlParameter
        Dim lStrCmdText As String

        Try
            lStrCmdText = GetSqlCommandText()
            ' Adds the closing semicolon: "SELECT a FROM t" becomes "SELECT a FROM t;". Empty text
            ' gives ";" because Right of "" is not ";".
            If Right(Trim(lStrCmdText), 1) <> ";" Then
                lObjCmd.CommandText = Trim(lStrCmdText) & ";"
            Else
                lObjCmd.CommandText = Trim(lStrCmdText)
            End If

            ' Parameters are copied only when the text contains "@", and otherwise the command's
            ' existing parameters stay as they are. Clearing first means repeated calls on the
            ' same SqlCommand do not add duplicates.
            If InStr(lObjCmd.CommandText, "@") > 0 Then
                lObjCmd.Parameters.Clear()
                For Each lObjSqlParameter In Me.Parameters
                    lObjCmd.Parameters.Add(New Microsoft.Data.SqlClient.SqlParameter(lObjSqlParameter.Name, lObjSqlParameter.Value))
                Next
            End If

        Catch ex As Exception
            lObjRet = New CRet(False, ex.Message)
        End Try

        Return lObjRet
    End Function

    Friend Function GetSqlCommandText() As String
        Dim lStrCmd As String = Command
        If Trim(From) <> "" Then
            ' The check is a case-insensitive substring test, so "FROM" appearing anywhere in the
            ' text, even inside a name, stops the keyword from being added.
            If InStr(UCase(From), "FROM") = 0 Then
                lStrCmd += " FROM " + Trim(From)
            Else
                lStrCmd += " " + From
            End If
        End If
        ' Where is appended even when it is empty. The trailing space this leaves is removed by
        ' the final Trim only when no later clause follows.
        lStrCmd += " " + Where
        If Trim(GroupBy) <> "" Then
            If InStr(UCase(GroupBy), "GROUP BY") = 0 Then
                lStrCmd += " GROUP BY " + Trim(GroupBy)
            Else
                lStrCmd += " " + Trim(GroupBy)
            End If
        End If

        If Trim(Having) <> "" Then
            If InStr(UCase(Having), "HAVING") = 0 Then
                lStrCmd += " HAVING " + Trim(Having)
            Else
                lStrCmd += " " + Trim(Having)
            End If
        End If

        If Trim(OrderBy) <> "" Then
            If InStr(UCase(OrderBy), "ORDER BY") = 0 Then
                lStrCmd += " ORDER BY " + Trim(OrderBy)
            Else
                lStrCmd += " " + Trim(OrderBy)
            End If
        End If

        Return Trim(lStrCmd)
    End Function

    Private mvarCommand As String = ""
    Friend Property Command As String
        Get
            Return mvarCommand
        End Get
        Set(value As String)
            mvarCommand = value
        End Set
    End Property

    Private mvarFrom As String = ""
    Friend Property From As String
        Get
            Return mvarFrom
        End Get
        Set(value As String)
            mvarFrom = value
        End Set
    End Property

    ''' <summary>
    ''' Items are joined in insertion order, so {"a=1", "b=2"} gives " WHERE a=1 AND b=2". An item
    ''' that follows a blank first item gets no AND, and with no items the result is an empty
    ''' string.
    ''' </summary>
    Friend ReadOnly Property Where As String
        Get
            Dim lStrWhere As String = "", lStrWhereItem As String

            If Me.WhereItems.Count > 0 Then
                For Each lStrWhereItem In Me.WhereItems
                    If Trim(lStrWhere) = "" Then
                        lStrWhere += lStrWhereItem
                    Else
                        lStrWhere += " AND " + lStrWhereItem
                    End If
                Next
                lStrWhere = " WHERE " + lStrWhere
            End If

            Return lStrWhere
        End Get
    End Property

    Private mvarGroupBy As String = ""
    Friend Property GroupBy As String
        Get
            Return mvarGroupBy
        End Get
        Set(value As String)
            mvarGroupBy = value
        End Set
    End Property

    Private mvarOrderBy As String = ""
    Friend Property OrderBy As String
        Get
            Return mvarOrderBy
        End Get
        Set(value As String)
            mvarOrderBy = value
        End Set
    End Property

    Private mvarHaving As String = ""
    Friend Property Having As String
        Get
            Return mvarHaving
        End Get
        Set(value As String)
            mvarHaving = value
        End Set
    End Property

    Private mvarParameters As New CSqlParameters
    Friend ReadOnly Property Parameters As CSqlParameters
        Get
            Return mvarParameters
        End Get
    End Property

    Private mvarWhereItems As New CWhereItems
    Friend ReadOnly Property WhereItems As CWhereItems
        Get
            Return mvarWhereItems
        End Get
    End Property

    Private mvarTableName As String = ""
    Friend Property TableName As String
        Get
            Return mvarTableName
        End Get
        Set(value As String)
            mvarTableName = value
        End Set
    End Property

#Region "PODKLASY"

    ''' <summary>
    ''' Insertion order is kept and duplicates are allowed; Add returns the index of the new item.
    ''' </summary>
    Friend Class CWhereItems
        Inherits CollectionBase

        Public Function Add(lStrWhereItem As String) As Integer
            Return List.Add(lStrWhereItem)
        End Function

        Public Default Property Item(Index As Integer) As String
            Get
                Return List(Index)
            End Get
            Set(value As String)
                List(Index) = value
            End Set
        End Property
    End Class

    ''' <summary>
    ''' Add rejects a name that is already present, returning -1 and leaving the list unchanged.
    ''' </summary>
    Friend Class CSqlParameters
        Inherits CollectionBase

        Friend Function Add(lObjSqlParameter As CSqlParameter) As Integer
            If Me.GetIndex(lObjSqlParameter.Name) = -1 Then
                Return List.Add(lObjSqlParameter)
            Else
                Return -1
            End If
        End Function

        Friend Default ReadOnly Property Item(lStrName As String) As CSqlParameter
            Get
                Dim lIdx As Integer
                lIdx = GetIndex(lStrName)

                If lIdx >= 0 Then
                    Return List(lIdx)
                Else
                    Return Nothing
                End If
            End Get
        End Property

        ''' <summary>
        ''' A linear, case-sensitive scan that returns the first matching index, or -1 if none
        ''' matches.
        ''' </summary>
        Private Function GetIndex(lStrName As String) As Integer
            Dim lInt As Integer

            For lInt = 0 To Me.List.Count - 1
                If CType(List(lInt), CSqlParameter).Name = lStrName Then
                    Return lInt
                End If
            Next

            Return -1
        End Function
    End Class

    Friend Class CSqlParameter
        Friend Sub New(lStrName As String)
            ' The name is trimmed and prefixed with "@" once: " Id " and "@Id" both become "@Id",
            ' and a blank name becomes "@".
            mvarName = If(Left(Trim(lStrName), 1) <> "@", "@", "") + Trim(lStrName)
        End Sub

        Friend Sub New(lStrName As String, lObjValue As Object)
            Me.New(lStrName)
            mvarValue = lObjValue
        End Sub


        Private mvarName As String = ""
        Friend Property Name As String
            Get
                Return mvarName
            End Get
            Set(value As String)
                ' The setter applies the same rule, but uniqueness is checked only in
                ' CSqlParameters.Add, so renaming an added parameter can create a second entry
                ' with the same name.
                mvarName = If(Left(Trim(value), 1) <> "@", "@", "") + Trim(value)
            End Set
        End Property

        Private mvarValue As Object = Nothing
        ''' <summary>
        ''' Passed as is to the SqlParameter constructor, which infers the database type from this
        ''' value.
        ''' </summary>
        Friend Property Value As Object
            Get
                Return mvarValue
            End Get
            Set(value As Object)
                mvarValue = value
            End Set
        End Property
    End Class
#End Region
End Class
