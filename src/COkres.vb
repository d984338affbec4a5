' Represents an accounting period in tbOkresy, identified by year and month. The base item class
' drives loading and saving through the overrides here: column names, insert and update
' parameters, and filling from a row. Setting Rok or Miesiac rebuilds the inherited Nazwa. MinDate
' and MaxDate turn the period into a date range.
Imports Microsoft.Data.SqlClient
Imports System.Collections.Specialized

Public Class COkres
  Inherits CBaseDbObjectItem

  Public Enum StatusOkresu
    Otwarty
    Zamkniety
  End Enum

  Private mvarRok As Int16 = 0
  Private mvarMiesiac As Int16 = 0
  Private mvarStatus As StatusOkresu = StatusOkresu.Otwarty

  Public Sub New(lDb As CDb)
    MyBase.New(lDb)
  End Sub

  Public Function FillRokMiesiac(lRokMiesiac As Integer) As CRet
    Return FillByField("RokMiesiac", lRokMiesiac)
  End Function

  Protected Overrides Function TableName() As String
    Return "tbOkresy"
  End Function

  Public Overrides Function FriendName() As String
    Return "Okres księgowy"
  End Function

  Protected Overrides Sub SetSqlFields(ByRef lTbFields As System.Collections.Specialized.StringCollection)
    MyBase.SetSqlFields(lTbFields)

    lTbFields.Add("Rok")
    lTbFields.Add("Miesiac")
    lTbFields.Add("RokMiesiac")
    lTbFields.Add("Status")

  End Sub

  Protected Overrides Sub SetSqlParams(ByRef lObjCmd As SqlCommand, lCommandType As SqlCommandType)
    MyBase.SetSqlParams(lObjCmd, lCommandType)
    Select Case lCommandType
      '!!!!!!!!!!!!!!!!!! przedrostek Param w nazwie parametru MUSI być taki sam jak w nazwie kolumny w SQL
      Case SqlCommandType.SqlCommandTypeInsert, SqlCommandType.SqlCommandTypeUpdate
        lObjCmd.Parameters.Add(New SqlParameter("@Rok", mvarRok))
        lObjCmd.Parameters.Add(New SqlParameter("@Miesiac", mvarMiesiac))
        ' RokMiesiac has no field of its own and is recomputed from year and month, padded to four
        ' and two digits. For example, year 12 and month 3 give "001203", stored as 1203, the same
        ' value the RokMiesiac property returns.
        lObjCmd.Parameters.Add(New SqlParameter("@RokMiesiac", CLng(Format(mvarRok, "0000") & Format(mvarMiesiac, "00"))))
        lObjCmd.Parameters.Add(New SqlParameter("@Status", mvarStatus))
    End Select
  End Sub

  Protected Overrides Sub FillObjectFromDb(lObjRow As DataRow)
    MyBase.FillObjectFromDb(lObjRow)

    ' Fields are written directly rather than through the setters, so SetNazwa is not called while
    ' filling from a row.
    mvarRok = CShort(lObjRow("Rok"))
    mvarMiesiac = CShort(lObjRow("Miesiac"))
    mvarStatus = CType(lObjRow("Status"), StatusOkresu)

  End Sub

  Private Sub SetNazwa()
    ' Month zero names the opening balance, so year 12 gives "12/BO". Other months are
    ' zero-padded, so month 3 gives "12/03".
    If mvarMiesiac = 0 Then
      Nazwa = mvarRok & "/" & "BO"  'Bilans otwarcia
    Else
      Nazwa = mvarRok & "/" & Format(mvarMiesiac, "00")
    End If
  End Sub

  Friend Function MinDate() As Date
    Return New Date(Rok, If(Miesiac <= 0, 1, Miesiac), 1, 0, 0, 0)
  End Function

  ''' <summary>
  ''' Starts from the first day of the month, adds one month and steps back one second. Month 4
  ''' gives the 30th at 23:59:59, and month zero is treated as January.
  ''' </summary>
  Friend Function MaxDate() As Date
    Dim lDate As Date = New Date(Rok, If(Miesiac <= 0, 1, Miesiac), 1, 0, 0, 0)
    lDate = lDate.AddMonths(1)
    lDate = lDate.AddSeconds(-1)
    Return lDate
  End Function

  Friend Property Rok() As Int16
    Get
      Return mvarRok
    End Get
    Set(ByVal value As Int16)
      mvarRok = value
      SetNazwa()
    End Set
  End Property

  Friend Property Miesiac() As Int16
    Get
      Return mvarMiesiac
    End Get
    Set(ByVal value As Int16)
      mvarMiesiac = value
      SetNazwa()
    End Set
  End Property

  Public ReadOnly Property Kwartal() As Int16
    Get
      ' Any month outside 1 to 9, including 0 and values above 12, falls into quarter 4.
      Select Case Miesiac
        Case 1, 2, 3 : Kwartal = 1
        Case 4, 5, 6 : Kwartal = 2
        Case 7, 8, 9 : Kwartal = 3
        Case Else : Kwartal = 4
      End Select
    End Get
  End Property

  Friend ReadOnly Property RokMiesiac() As Integer
    Get
      Return CInt(Format(mvarRok, "0000") & Format(mvarMiesiac, "00"))
    End Get
  End Property

  Friend Property Status() As StatusOkresu
    Get
      Return mvarStatus
    End Get
    Set(ByVal value As StatusOkresu)
      mvarStatus = value
    End Set
  End Property

  Friend ReadOnly Property StatusAsText() As String
    Get
      Return If(Status = StatusOkresu.Otwarty, "Otwarty", "Zamknięty")
    End Get
  End Property

End Class
