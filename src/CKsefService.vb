''' <summary>
''' Holds a fixed list of named service endpoints, each a name paired with a base URL. The list is
''' built the first time Services is read and then shared by every caller. Lookups by name or URL
''' scan it and return the first exact match, or Nothing.
''' </summary>
Public Class CKsefService

  Public ReadOnly Name As String = ""
  Public ReadOnly Url As String = ""

  Private Shared mvarServices As List(Of CKsefService) = Nothing

  Public Sub New()
  End Sub

  Public Sub New(lName As String, lUrl As String)
    Name = lName
    Url = lUrl
  End Sub

  ''' <summary>
  ''' Maps each of the three known names to a fixed description; any other value falls to "Brak".
  ''' </summary>
  Public Shared Function GetKsefServiceOpis(lName As String) As String
    Select Case lName
      Case "TEST"
        Return "Wersja testowa"
      Case "DEMO"
        Return "Wersja demonstracyjna (przedprodukcyjna)"
      Case "KSEF"
        Return "Wersja produkcyjna"
      Case Else
        Return "Brak"
    End Select
  End Function

  Public Shared Function GetKsefServiceByName(lName As String) As CKsefService
    For Each lSvc In Services
      If lSvc.Name = lName Then Return lSvc
    Next
    Return Nothing
  End Function

  Public Shared Function GetKsefServiceByUrl(lUrl As String) As CKsefService
    For Each lSvc In Services
      If lSvc.Url = lUrl Then Return lSvc
    Next
    Return Nothing
  End Function

  Public Shared ReadOnly Property Services As List(Of CKsefService)
    Get
      ' The list is filled only on first access, so later reads return the same list instance.
      If IsNothing(mvarServices) Then
        mvarServices = New List(Of CKsefService)

        mvarServices.Add(New CKsefService("TEST", "https://ksef-test.mf.gov.pl"))
        mvarServices.Add(New CKsefService("DEMO", "https://ksef-demo.mf.gov.pl"))
        mvarServices.Add(New CKsefService("KSEF", "https://ksef.mf.gov.pl"))
      End If
      Return mvarServices
    End Get
  End Property

End Class
