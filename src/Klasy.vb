' Sample calls run against the KSeF API client, alongside a factory for an AES engine. CTest
' creates a CKsef with a logger that does nothing and initializes it against the demo environment.
' It then signs in, either with a certificate from the user store or with a token, and fetches
' invoice metadata. Each step returns a result object that is checked before the next step runs.
' CAesCryptoEngine can only be built through Create.
Imports System.Environment
Imports KSeF.Client.Api.Services
Imports KSeF.Client.Core.Models
Imports KSeF.Client.Core.Models.Certificates
Imports KSeF.Client.Core.Models.Invoices
Imports System.Security.Cryptography.X509Certificates
Imports System.Security.Cryptography
Imports System.Text

Public Class CTest
  Dim DemoUrl As String = "https://ksef-demo.mf.gov.pl"
  Dim DemoToken As String = "<KSEF_DEMO_TOKEN>"

  Dim TestUrl As String = "https://ksef-test.mf.gov.pl"
  Dim TestToken As String = "<KSEF_TEST_TOKEN>"

  ''' <summary>
  ''' This empty logger is handed to every CKsef instance here, so their log messages are dropped.
  ''' </summary>
  Private Sub WriteToLog(lMessage As String)
  End Sub

  Private Async Sub LoginXades()
    ' The first certificate returned is used; when none is found, the method does nothing.
    Dim a = CKsefUtils.GetCertificatesFromStore(StoreLocation.CurrentUser, "Test")
    If a.Count > 0 Then
      Dim xCertyfikat = a.Item(0)
      Dim aKsef As New CKsef(AddressOf WriteToLog)
      Dim xRet = Await aKsef.Initialize("https://ksef-demo.mf.gov.pl", Nothing)
      If xRet.BResult Then
        xRet = Await aKsef.AuthenticateByNipXAdESAsync("1111111111", xCertyfikat)
      Else
        MsgBox(xRet.Description)
      End If
    End If
  End Sub

  Public Async Function LoginAndActionTest() As Task(Of CBaseResult)
    Dim aKsef As New CKsef(AddressOf WriteToLog)
    Dim xRet = Await aKsef.Initialize(DemoUrl, Nothing)

    Return xRet
  End Function

  Public Async Function LoginAndAction() As Task(Of CBaseResult)
    Dim aKsef As New CKsef(AddressOf WriteToLog)
    Dim xRet As CBaseResult

    xRet = Await aKsef.Initialize(DemoUrl, Nothing)
    If xRet.BResult Then
      ' An existing access token is refreshed first; only when that fails does the code
      ' authenticate again with the stored token.
      xRet = Await aKsef.RefreshAccessTokenIfNecessaryAsync()
      If Not xRet.BResult Then
        xRet = Await aKsef.AuthenticateByTokenAsync("1111111111", DemoToken)
      End If

      If xRet.BResult Then
        ' Asks for invoices where the company is Subject1, over a period starting ten days back.
        xRet = Await aKsef.GetInvoicesDataAsync(InvoiceSubjectType.Subject1, Now.AddDays(-10), Now.ToUniversalTime)
        If xRet.BResult Then
          Dim aPackageResult = DirectCast(xRet.RetObject, CKsef.PackageProcessingResult)
          Return New CResultSuccessWithRetObject(aPackageResult)
        End If
      End If
    Else
      Return New CResultError(xRet.Description)
    End If

    ' Reached when authentication or fetching fails, with that step's own error description.
    Return New CResultError(xRet.Description)
  End Function

  Private Async Sub BtCertyfikaty()
    Dim xRes = Await CKsef.GetCertificateList("https://ksef-demo.mf.gov.pl", AddressOf WriteToLog, 60)
    If xRes.BResult Then

      Dim aCertList As ICollection(Of PemCertificateInfo) = xRes.RetObject
    End If
  End Sub
End Class

Public Class CAesCryptoEngine
  Inherits CBaseCryptoEngine

  ''' <summary>
  ''' Both constructors are protected, so outside code obtains instances only through Create.
  ''' </summary>
  Protected Sub New(lProvider As AesCryptoServiceProvider)
    MyBase.New(lProvider)
  End Sub

  Protected Sub New(lProvider As SymmetricAlgorithm, lEncoding As Encoding)
    MyBase.New(lProvider, lEncoding)
  End Sub

  Public Shared Function Create(lParams As CCryptParams, Optional lEncoding As Encoding = Nothing) As CAesCryptoEngine
    Try
      Dim aProvider As New AesCryptoServiceProvider

      ' Key and IV arrive as Base64. The provider rejects sizes AES does not support (keys of 16,
      ' 24 or 32 bytes, an IV of 16 bytes), and that exception lands in the Catch.
      aProvider.Key = Convert.FromBase64String(lParams.Key)
      aProvider.IV = Convert.FromBase64String(lParams.IV)

      If IsNothing(lEncoding) Then
        Return New CAesCryptoEngine(aProvider)
      Else
        Return New CAesCryptoEngine(aProvider, lEncoding)
      End If
    Catch ex As System.Exception
    End Try

    ' Any failure, including malformed Base64, yields Nothing rather than an exception.
    Return Nothing
  End Function

End Class
