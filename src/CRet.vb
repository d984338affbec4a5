''' <summary>
''' Result of an operation. A new CRet means success, with Number 0 and an empty Description, and
''' the constructors set BResult, Description and Number to report a failure. Info items are
''' collected alongside and never change BResult.
''' </summary>
Public Class CRet
    Public InfoItems As New List(Of String)
    Public Number As Integer = 0
    Public Description As String = ""
    Public BResult As Boolean = True

    Public Sub New()

    End Sub

    Public Sub New(lBResult As Boolean)
        BResult = lBResult
    End Sub

    Public Sub New(lBResult As Boolean, lStrDescription As String)
        Description = lStrDescription
        BResult = lBResult
    End Sub

    Public Sub New(lBResult As Boolean, lDescription As String, lNumber As Integer)
        Number = lNumber
        Description = lDescription
        BResult = lBResult
    End Sub

    Public Sub AddInfoItem(lDescription As String)
        InfoItems.Add(lDescription)
    End Sub

End Class
