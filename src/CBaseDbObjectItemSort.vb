Imports Microsoft.Data.SqlClient
Public MustInherit Class CBaseDbObjectItemSort
    Inherits CBaseDbObjectItem
    Private mvarSort As Integer = 0

    Public Sub New(lObjDb As CDb)
        MyBase.New(lObjDb)
    End Sub

    ''' <summary>
    ''' Friend, so code outside this assembly can build a sorted item only from a CDb.
    ''' </summary>
    Friend Sub New(lObjParent As CBaseDbObject)
        MyBase.New(lObjParent)
    End Sub

    Public Property Sort As Integer
        Get
            Return mvarSort
        End Get
        Set(value As Integer)
            mvarSort = value
        End Set
    End Property

    ''' <summary>
    ''' Runs after the chain in CBaseDbObjectItem, so the field list ends Nazwa, Opis, Sort.
    ''' </summary>
    Protected Overrides Sub SetSqlFields(ByRef lTbFields As Specialized.StringCollection)
        MyBase.SetSqlFields(lTbFields)
        lTbFields.Add("Sort")
    End Sub

    Protected Overrides Sub SetSqlParams(ByRef lObjCmd As SqlCommand, lCommandType As SqlCommandType)
        MyBase.SetSqlParams(lObjCmd, lCommandType)
        Select Case lCommandType
            Case SqlCommandType.SqlCommandTypeInsert, SqlCommandType.SqlCommandTypeUpdate
                lObjCmd.Parameters.Add(New SqlParameter("@Sort", mvarSort))
        End Select
    End Sub

    ''' <summary>
    ''' The Sort column must hold a value that converts to Integer.
    ''' </summary>
    Protected Overrides Sub FillObjectFromDb(lObjRow As DataRow)
        MyBase.FillObjectFromDb(lObjRow)
        mvarSort = lObjRow("Sort")
    End Sub

End Class
