' Stand-in for the KSeF.Client library: the HTTP clients of the KSeF 2.0 API (/api/v2/...).
Imports System.Net
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports System.Text
Imports KSeF.Client.Core.Models
Imports KSeF.Client.Core.Models.Authorization
Imports KSeF.Client.Core.Models.Certificates
Imports KSeF.Client.Core.Models.Invoices
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Converters
Imports Newtonsoft.Json.Linq
Imports Newtonsoft.Json.Serialization

Namespace KSeF.Client.Core.Exceptions
    ''' <summary>
    ''' An HTTP 4xx/5xx answer of the service; the message is the service's own description.
    ''' </summary>
    Public Class KsefApiException
        Inherits Exception

        Public ReadOnly Property StatusCode As HttpStatusCode

        Public Sub New(lStatusCode As HttpStatusCode, lBody As String)
            MyBase.New(Describe(lStatusCode, lBody))
            StatusCode = lStatusCode
        End Sub

        Private Shared Function Describe(lStatusCode As HttpStatusCode, lBody As String) As String
            Try
                Dim lDetails = JObject.Parse(lBody)("exception")("exceptionDetailList")
                Return String.Join("; ", lDetails.Select(Function(d) CStr(d("exceptionDescription")) & " (" & CStr(d("exceptionCode")) & ")"))
            Catch ex As Exception
                Return "HTTP " & CInt(lStatusCode) & ": " & lBody
            End Try
        End Function
    End Class
End Namespace

Namespace KSeF.Client.Http
    ''' <summary>
    ''' JSON over HTTP: camelCase names, enums as their names, dates ISO 8601.
    ''' </summary>
    Public Class RestClient
        ''' <summary>
        ''' Serialization here goes through Newtonsoft.Json, while the KSeF.Client library uses
        ''' System.Text.Json. These settings are meant to give the same wire format: camelCase
        ''' names, enums as their names and null members left out.
        ''' </summary>
        Friend Shared ReadOnly JsonSettings As New JsonSerializerSettings With {
            .ContractResolver = New CamelCasePropertyNamesContractResolver(),
            .Converters = New List(Of JsonConverter) From {New StringEnumConverter()},
            .NullValueHandling = NullValueHandling.Ignore,
            .DateParseHandling = DateParseHandling.DateTimeOffset}

        Private ReadOnly mvarHttpClient As HttpClient

        Public Sub New(lHttpClient As HttpClient)
            mvarHttpClient = lHttpClient
        End Sub

        ''' <summary>
        ''' A String body is sent as XML, any other as JSON.
        ''' </summary>
        Friend Async Function SendAsync(Of T)(lMethod As HttpMethod, lPath As String, Optional lBody As Object = Nothing, Optional lBearer As String = Nothing) As Task(Of T)
            Using lRequest As New HttpRequestMessage(lMethod, lPath)
                If lBearer IsNot Nothing Then lRequest.Headers.Authorization = New AuthenticationHeaderValue("Bearer", lBearer)
                If TypeOf lBody Is String Then
                    lRequest.Content = New StringContent(CStr(lBody), Encoding.UTF8, "application/xml")
                ElseIf lBody IsNot Nothing Then
                    lRequest.Content = New StringContent(JsonConvert.SerializeObject(lBody, JsonSettings), Encoding.UTF8, "application/json")
                End If
                Using lResponse = Await mvarHttpClient.SendAsync(lRequest)
                    Dim lText = Await lResponse.Content.ReadAsStringAsync()
                    If Not lResponse.IsSuccessStatusCode Then Throw New KSeF.Client.Core.Exceptions.KsefApiException(lResponse.StatusCode, lText)
                    Return JsonConvert.DeserializeObject(Of T)(lText, JsonSettings)
                End Using
            End Using
        End Function
    End Class
End Namespace

Namespace KSeF.Client.Clients
    ''' <summary>
    ''' The methods of this stub take no CancellationToken. The library's client methods accept one
    ''' as an optional last argument.
    ''' </summary>
    Public Class KSeFClient
        Private ReadOnly mvarRest As KSeF.Client.Http.RestClient

        Public Sub New(lRestClient As KSeF.Client.Http.RestClient)
            mvarRest = lRestClient
        End Sub

        Public Function GetAuthChallengeAsync() As Task(Of AuthenticationChallengeResponse)
            Return mvarRest.SendAsync(Of AuthenticationChallengeResponse)(HttpMethod.Post, "/api/v2/auth/challenge")
        End Function

        Public Function SubmitKsefTokenAuthRequestAsync(lRequest As AuthenticationKsefTokenRequest) As Task(Of SignatureResponse)
            Return mvarRest.SendAsync(Of SignatureResponse)(HttpMethod.Post, "/api/v2/auth/ksef-token", lRequest)
        End Function

        Public Function SubmitXadesAuthRequestAsync(lSignedXml As String, lVerifyCertificateChain As Boolean) As Task(Of SignatureResponse)
            Return mvarRest.SendAsync(Of SignatureResponse)(HttpMethod.Post, "/api/v2/auth/xades-signature?verifyCertificateChain=" & lVerifyCertificateChain.ToString().ToLowerInvariant(), lSignedXml)
        End Function

        Public Function GetAuthStatusAsync(lReferenceNumber As String, lAuthenticationToken As String) As Task(Of AuthStatus)
            Return mvarRest.SendAsync(Of AuthStatus)(HttpMethod.Get, "/api/v2/auth/" & lReferenceNumber, Nothing, lAuthenticationToken)
        End Function

        Public Function GetAccessTokenAsync(lAuthenticationToken As String) As Task(Of AuthenticationOperationStatusResponse)
            Return mvarRest.SendAsync(Of AuthenticationOperationStatusResponse)(HttpMethod.Post, "/api/v2/auth/token/redeem", Nothing, lAuthenticationToken)
        End Function

        Public Function RefreshAccessTokenAsync(lRefreshToken As String) As Task(Of RefreshTokenResponse)
            Return mvarRest.SendAsync(Of RefreshTokenResponse)(HttpMethod.Post, "/api/v2/auth/token/refresh", Nothing, lRefreshToken)
        End Function

        Public Function ExportInvoicesAsync(lRequest As InvoiceExportRequest, lAccessToken As String) As Task(Of OperationResponse)
            Return mvarRest.SendAsync(Of OperationResponse)(HttpMethod.Post, "/api/v2/invoices/exports", lRequest, lAccessToken)
        End Function

        Public Function GetInvoiceExportStatusAsync(lReferenceNumber As String, lAccessToken As String) As Task(Of InvoiceExportStatusResponse)
            Return mvarRest.SendAsync(Of InvoiceExportStatusResponse)(HttpMethod.Get, "/api/v2/invoices/exports/" & lReferenceNumber, Nothing, lAccessToken)
        End Function
    End Class

    Public Class CryptographyClient
        Private ReadOnly mvarRest As KSeF.Client.Http.RestClient

        Public Sub New(lRestClient As KSeF.Client.Http.RestClient)
            mvarRest = lRestClient
        End Sub

        Public Async Function GetPublicCertificatesAsync() As Task(Of ICollection(Of PemCertificateInfo))
            Return Await mvarRest.SendAsync(Of List(Of PemCertificateInfo))(HttpMethod.Get, "/api/v2/security/public-key-certificates")
        End Function
    End Class
End Namespace
