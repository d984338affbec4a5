Imports KSeF.Client.Core.Models.Invoices

''' <summary>
''' CKsef against the KSeF service stand-in serving the example data: invoices between NIPs
''' 1111111111, 2222222222 and others, in October and November 2026.
''' </summary>
<Collection("Environment")>
Public Class KsefTests
    ''' <summary>
    ''' Env supplies the service address, tokens, the DataOd–DataDo period, databases and
    ''' certificates for every test in the collection.
    ''' </summary>
    Private ReadOnly Env As CEnvironment
    ''' <summary>
    ''' Every message CKsef reports through its callback lands here, so a test can check which steps
    ''' ran.
    ''' </summary>
    Private ReadOnly Log As New List(Of String)

    Public Sub New(lEnvironment As CEnvironment)
        Env = lEnvironment
    End Sub

    ''' <summary>
    ''' Builds a CKsef that writes to Log and initializes it against Env.KsefUrl. A false BResult
    ''' fails the test with its Description. The caller disposes the result.
    ''' </summary>
    Private Async Function Connect() As Task(Of CKsef)
        Dim lKsef As New CKsef(AddressOf Log.Add)
        Dim lRet = Await lKsef.Initialize(Env.KsefUrl, Nothing)
        Assert.True(lRet.BResult, lRet.Description)
        Return lKsef
    End Function

    ''' <summary>
    ''' Requests the DataOd–DataDo period for the given subject type and asserts success. A period
    ''' with no invoices would make the cast return Nothing, as the last test shows.
    ''' </summary>
    Private Async Function Download(lKsef As CKsef, lSubjectType As InvoiceSubjectType) As Task(Of CKsef.PackageProcessingResult)
        Dim lRet = Await lKsef.GetInvoicesDataAsync(lSubjectType, CEnvironment.DataOd, CEnvironment.DataDo)
        Assert.True(lRet.BResult, lRet.Description)
        Return DirectCast(lRet.RetObject, CKsef.PackageProcessingResult)
    End Function

    ''' <summary>
    ''' The numbers are sorted so that the assertions do not depend on the order the package lists
    ''' them in.
    ''' </summary>
    Private Shared Function Numbers(lPackage As CKsef.PackageProcessingResult) As IEnumerable(Of String)
        Return lPackage.MetadataSummaries.Select(Function(s) s.KsefNumber).OrderBy(Function(n) n)
    End Function

    <Fact>
    Public Async Function SignsInByTokenAndDownloadsThatNipsInvoicesOfThePeriod() As Task
        Using lKsef = Await Connect()
            Dim lRet = Await lKsef.AuthenticateByTokenAsync("1111111111", CEnvironment.TOKEN_1111)
            Assert.True(lRet.BResult, lRet.Description)
            ' A successful token sign-in must leave a nonempty refresh token behind.
            Assert.NotEqual("", lKsef.Tokens.RefreshToken.Token)

            Dim lBought = Await Download(lKsef, InvoiceSubjectType.Subject2)
            Assert.Equal({"3333333333-20261105-4F1A2B3C4D5E-A1", "4444444444-20261112-7B2C3D4E5F60-B2"}, Numbers(lBought))
            ' InvoiceXmlFiles is keyed by the KSeF number plus ".xml".
            Assert.Contains("<P_2>FV/2026/11/017</P_2>", lBought.InvoiceXmlFiles("3333333333-20261105-4F1A2B3C4D5E-A1.xml"))
            ' Single also proves that W/1187/2026 occurs only once in the package.
            Assert.Equal(2, lBought.MetadataSummaries.Single(Function(s) s.InvoiceNumber = "W/1187/2026").ThirdSubjects.Count)

            Dim lSold = Await Download(lKsef, InvoiceSubjectType.Subject1)
            Assert.Equal({"1111111111-20261120-9C3D4E5F6071-C3"}, Numbers(lSold))
            ' Each metadata entry must come with its XML file.
            Assert.Equal(lSold.MetadataSummaries.Count, lSold.InvoiceXmlFiles.Count)
        End Using
    End Function

    <Fact>
    Public Async Function LaterConnectionSignsInWithTheRefreshTokenAlone() As Task
        Dim lRefresh As CBaseKsefParams.CToken
        Using lFirst = Await Connect()
            Assert.True((Await lFirst.AuthenticateByTokenAsync("2222222222", CEnvironment.TOKEN_2222)).BResult)
            ' Only the refresh token outlives the first connection.
            lRefresh = lFirst.Tokens.RefreshToken
        End Using

        ' Clearing the log lets the final check see only the second connection's messages.
        Log.Clear()
        Using lLater = Await Connect()
            ' The refresh token alone must yield an access token. The final log check shows that
            ' no "Logowanie" step ran.
            lLater.SetRefreshToken(lRefresh.Token, lRefresh.ValidUntil)
            Dim lRet = Await lLater.RefreshAccessTokenIfNecessaryAsync()
            Assert.True(lRet.BResult, lRet.Description)
            Assert.Equal({"1111111111-20261120-9C3D4E5F6071-C3", "4444444444-20261115-2E5F60718293-E5"}, Numbers(Await Download(lLater, InvoiceSubjectType.Subject2)))
            ' Refreshing the access token keeps the same refresh token.
            Assert.Equal(lRefresh.Token, lLater.Tokens.RefreshToken.Token)
        End Using
        Assert.DoesNotContain(Log, Function(l) l.StartsWith("Logowanie"))
    End Function

    <Fact>
    Public Async Function PersonalCertificateFromTheStoreSignsInForItsOwnNipOnly() As Task
        Dim lDb = Env.Open("SM1")
        ' GetXadesCertificate finds the certificate under the name returned by
        ' AddPersonalCertificate for 1111111111.
        lDb.CurrentUser.XadesPersonalCertName = Env.AddPersonalCertificate("1111111111")
        Dim lCertificate = lDb.CurrentUser.GetXadesCertificate()
        Assert.True(lCertificate.HasPrivateKey)

        Using lKsef = Await Connect()
            Dim lRet = Await lKsef.AuthenticateByNipXAdESAsync("1111111111", lCertificate)
            Assert.True(lRet.BResult, lRet.Description)
            Assert.Equal(2, (Await Download(lKsef, InvoiceSubjectType.Subject2)).MetadataSummaries.Count)

            ' The same certificate offered for another NIP must fail with "(415)" in the
            ' description.
            lRet = Await lKsef.AuthenticateByNipXAdESAsync("2222222222", lCertificate)
            Assert.False(lRet.BResult)
            Assert.Contains("(415)", lRet.Description)
        End Using
    End Function

    <Fact>
    Public Async Function RefusalsComeBackAsFailedResultsAndAnEmptyPeriodAsSuccessWithoutPackage() As Task
        Using lKsef = Await Connect()
            ' With no refresh token set yet, refreshing fails.
            Dim lRet = Await lKsef.RefreshAccessTokenIfNecessaryAsync()
            Assert.False(lRet.BResult)

            ' An unknown token with a future expiry is refused by the service too, and the message
            ' names the refresh token.
            lKsef.SetRefreshToken("nieznany", Now.AddDays(1))
            lRet = Await lKsef.RefreshAccessTokenIfNecessaryAsync()
            Assert.False(lRet.BResult)
            Assert.Contains("token odświeżający", lRet.Description)

            lRet = Await lKsef.AuthenticateByTokenAsync("1111111111", CEnvironment.TOKEN_2222)
            Assert.False(lRet.BResult)
            Assert.Equal("Uwierzytelnianie zakończone niepowodzeniem z powodu błędnego tokenu (450)", lRet.Description)

            ' A failed sign-in leaves the object usable, so the correct token still works.
            Assert.True((Await lKsef.AuthenticateByTokenAsync("1111111111", CEnvironment.TOKEN_1111)).BResult)
            ' January 2026 holds no invoices, so the result is success with RetObject Nothing.
            lRet = Await lKsef.GetInvoicesDataAsync(InvoiceSubjectType.Subject2, #1/1/2026#, #1/31/2026#)
            Assert.True(lRet.BResult, lRet.Description)
            Assert.Null(lRet.RetObject)
        End Using

        ' The object is built directly because Connect would assert success, while an empty
        ' address must make Initialize fail.
        Using lKsef As New CKsef(AddressOf Log.Add)
            Assert.False((Await lKsef.Initialize("", Nothing)).BResult)
        End Using
    End Function
End Class
