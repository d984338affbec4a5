''' <summary>
''' The rows of a table that belong to one parent object (ParentFieldName holds the parent's Id),
''' or all its rows when ParentFieldName is empty. Cleared items wait in DeletedItems until Save.
''' </summary>
Public MustInherit Class CBaseDbCollection
    Inherits CBaseDbObject
    Implements IEnumerable

    Private mvarItems As New List(Of CBaseDbObject)
    Private mvarDeletedItems As New List(Of CBaseDbObject)
    Private mvarFilled As Boolean = False

    Public Sub New(lObjDb As CDb)
        MyBase.New(lObjDb)
    End Sub

    Public Sub New(lObjParent As CBaseDbObject)
        MyBase.New(lObjParent)
    End Sub

    Protected Overridable ReadOnly Property ParentFieldName As String
        Get
            Return ""
        End Get
    End Property

    Protected MustOverride Function GetDbObjectItem(lIntId As Integer, lObjParent As CBaseDbObject) As CBaseDbObject

    Public Sub Add(lObjItem As CBaseDbObject)
        mvarItems.Add(lObjItem)
    End Sub

    Public ReadOnly Property Count As Integer
        Get
            Return mvarItems.Count
        End Get
    End Property

    Public Sub Clear()
        mvarDeletedItems.AddRange(mvarItems)
        mvarItems.Clear()
    End Sub

    Public ReadOnly Property DeletedItems As List(Of CBaseDbObject)
        Get
            Return mvarDeletedItems
        End Get
    End Property

    Public ReadOnly Property Filled As Boolean
        Get
            Return mvarFilled
        End Get
    End Property

    ''' <summary>
    ''' lBTrans says whether the read joins the open transaction, as in CDb.GetDataTableRow.
    ''' </summary>
    Public Function FillCollection(lBTrans As Boolean) As CRet
        Dim lCmd As Microsoft.Data.SqlClient.SqlCommand = Db.CreateCommand()
        lCmd.CommandText = "SELECT Id FROM " & TableName()
        If ParentFieldName <> "" Then
            lCmd.CommandText &= " WHERE " & ParentFieldName & " = @IdParent"
            lCmd.Parameters.Add(New Microsoft.Data.SqlClient.SqlParameter("@IdParent", Parent.Id))
        End If
        lCmd.CommandText &= " ORDER BY Id"
        If lBTrans AndAlso Db.Trans Then lCmd.Transaction = Db.DbTran

        Dim lTable As DataTable = Db.GetDataTable(lCmd)
        If IsNothing(lTable) Then Return New CRet(False, "Nie można odczytać: " & FriendName())

        mvarItems.Clear()
        For Each lRow As DataRow In lTable.Rows
            mvarItems.Add(GetDbObjectItem(CInt(lRow("Id")), Parent))
        Next
        mvarFilled = True
        Return New CRet
    End Function

    ''' <summary>
    ''' Deletes the cleared items, then saves each item under the collection's Parent, so a child
    ''' row takes the Id its parent has just been given. Stops at the first failure.
    ''' </summary>
    Public Overrides Function Save() As CRet
        Dim lRet As New CRet
        Do While mvarDeletedItems.Count > 0
            lRet = mvarDeletedItems(0).Delete()
            If Not lRet.BResult Then Return lRet
            mvarDeletedItems.RemoveAt(0)
        Loop
        For Each lItem In mvarItems
            lItem.Parent = Parent
            lRet = lItem.Save()
            If Not lRet.BResult Then Return lRet
        Next
        Return lRet
    End Function

    Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
        Return mvarItems.GetEnumerator()
    End Function

End Class
