Imports Microsoft.Data.SqlClient
Public MustInherit Class CBaseDbObjectItem
    Inherits CBaseDbObject

    Private mvarNazwa As String = ""
    Private mvarOpis As String = ""

    Public Sub New(lObjDb As CDb)
        MyBase.New(lObjDb)
    End Sub

    ''' <summary>
    ''' Takes only the parent's Db connection object; the parent itself is not stored here.
    ''' </summary>
    Public Sub New(lObjParent As CBaseDbObject)
        Me.New(lObjParent.Db)
    End Sub

    Public Overridable Property Nazwa As String
        Get
            Return mvarNazwa
        End Get
        Set(value As String)
            mvarNazwa = value
        End Set
    End Property

    Public Property Opis As String
        Get
            Return mvarOpis
        End Get
        Set(value As String)
            mvarOpis = value
        End Set
    End Property

    ''' <summary>
    ''' Base columns are read first, then Nazwa and Opis; the row must contain both columns and hold
    ''' values that convert to String.
    ''' </summary>
    Protected Overrides Sub FillObjectFromDb(lObjRow As DataRow)
        MyBase.FillObjectFromDb(lObjRow)
        mvarNazwa = lObjRow("Nazwa")
        mvarOpis = lObjRow("Opis")
    End Sub

    Protected Overrides Sub SetSqlParams(ByRef lObjCmd As SqlCommand, lCommandType As SqlCommandType)
        MyBase.SetSqlParams(lObjCmd, lCommandType)
        Select Case lCommandType
            ' Only insert and update commands get @Nazwa and @Opis; any other command type keeps
            ' just the parameters added by the base class.
            Case SqlCommandType.SqlCommandTypeInsert, SqlCommandType.SqlCommandTypeUpdate
                lObjCmd.Parameters.Add(New SqlParameter("@Nazwa", mvarNazwa))
                lObjCmd.Parameters.Add(New SqlParameter("@Opis", mvarOpis))
        End Select
    End Sub

    ''' <summary>
    ''' Appends after the base class's fields, so the list grows with the base fields first, then
    ''' Nazwa, then Opis.
    ''' </summary>
    Protected Overrides Sub SetSqlFields(ByRef lTbFields As Specialized.StringCollection)
        MyBase.SetSqlFields(lTbFields)
        lTbFields.Add("Nazwa")
        lTbFields.Add("Opis")
    End Sub

    Public Overrides Function ToText() As String
        Return Nazwa
    End Function

End Class
