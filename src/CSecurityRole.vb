' Persists one security role in tbSecurityRoles, identified by a value of
' CSecurityRoles.eRoleValue. The base item class handles storage and calls the overrides here to
' add the RoleValue column, bind it on insert and update, and read it back from a row.
Imports Microsoft.Data.SqlClient
Imports System.Collections.Specialized

Public Class CSecurityRole
  Inherits CBaseDbObjectItem

  Private mvarRoleValue As CSecurityRoles.eRoleValue = CSecurityRoles.eRoleValue.None

  Public Sub New(lObjDb As PrivaTro.CDb)
    MyBase.New(lObjDb)
  End Sub

  ''' <summary>
  ''' Sets the value first, then looks up the stored row with a matching RoleValue. If FillByField
  ''' loads a row, FillObjectFromDb replaces the field with the stored value.
  ''' </summary>
  Friend Sub New(lObjDb As PrivaTro.CDb, lRoleValue As CSecurityRoles.eRoleValue)
    MyClass.New(lObjDb)
    mvarRoleValue = lRoleValue
    FillByField("RoleValue", lRoleValue)
  End Sub

  ''' <summary>
  ''' Builds a role in memory from the given value, name and description, with no database lookup.
  ''' </summary>
  Friend Sub New(lDb As PrivaTro.CDb, lRoleValue As CSecurityRoles.eRoleValue, lStrNazwa As String, lStrOpis As String)
    MyClass.New(lDb)
    mvarRoleValue = lRoleValue
    Nazwa = lStrNazwa
    Opis = lStrOpis
  End Sub

  Friend Sub New(lObjParent As CBaseDbObject)
    MyBase.New(lObjParent)
    Parent = lObjParent
  End Sub

  Protected Overrides Function TableName() As String
    Return "tbSecurityRoles"
  End Function

  Protected Overrides Function InnerName() As String
    Return "CSecurityRole"
  End Function


  Protected Overrides Sub SetSqlFields(ByRef lTbFields As System.Collections.Specialized.StringCollection)
    MyBase.SetSqlFields(lTbFields)
    lTbFields.Add("RoleValue")
  End Sub

  Protected Overrides Sub SetSqlParams(ByRef lObjCmd As SqlCommand, lCommandType As SqlCommandType)
    MyBase.SetSqlParams(lObjCmd, lCommandType)

    Select Case lCommandType
      '!!!!!!!!!!!!!!!!!! przedrostek Param w nazwie parametru MUSI być taki sam jak w nazwie kolumny w SQL
      Case SqlCommandType.SqlCommandTypeInsert, SqlCommandType.SqlCommandTypeUpdate
        lObjCmd.Parameters.Add(New SqlParameter("@RoleValue", mvarRoleValue))
    End Select
  End Sub

  Protected Overrides Sub FillObjectFromDb(lObjRow As DataRow)
    MyBase.FillObjectFromDb(lObjRow)
    mvarRoleValue = CType(lObjRow("RoleValue"), CSecurityRoles.eRoleValue)
  End Sub

  Public Property RoleValue As CSecurityRoles.eRoleValue
    Get
      Return mvarRoleValue
    End Get
    Set(value As CSecurityRoles.eRoleValue)
      mvarRoleValue = value
    End Set
  End Property

End Class
