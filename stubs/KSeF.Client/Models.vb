' Stand-in for the KSeF.Client library: the data types that PrivaTro and the calls below use,
' sent and read as the KSeF 2.0 API's JSON.
Imports System.Runtime.CompilerServices
Imports System.Xml.Linq

Namespace KSeF.Client.Core.Models
    Public Class StatusInfo
        Public Property Code As Integer
        Public Property Description As String
    End Class

    Public Class OperationResponse
        Public Property ReferenceNumber As String
    End Class
End Namespace

Namespace KSeF.Client.Core.Models.Sessions
    Public Class EncryptionInfo
        Public Property EncryptedSymmetricKey As String
        Public Property InitializationVector As String
    End Class

    Public Class EncryptionData
        Public Property CipherKey As Byte()
        Public Property CipherIv As Byte()
        Public Property EncryptionInfo As EncryptionInfo
    End Class
End Namespace

Namespace KSeF.Client.Core.Models.Certificates
    Public Enum PublicKeyCertificateUsage
        KsefTokenEncryption
        SymmetricKeyEncryption
    End Enum

    Public Class PemCertificateInfo
        ''' <summary>Base64 of the certificate's DER.</summary>
        Public Property Certificate As String
        Public Property ValidFrom As DateTimeOffset
        Public Property ValidTo As DateTimeOffset
        Public Property Usage As ICollection(Of PublicKeyCertificateUsage)
    End Class
End Namespace

Namespace KSeF.Client.Core.Models.Authorization
    ''' <summary>
    ''' This stub has only Nip. The KSeF 2.0 context identifier also allows InternalId and NipVatUe,
    ''' and the library's enum carries those values.
    ''' </summary>
    Public Enum AuthenticationTokenContextIdentifierType
        Nip
    End Enum

    ''' <summary>
    ''' This stub has only CertificateSubject. KSeF 2.0 also allows certificateFingerprint as the
    ''' subject identifier type of a XAdES sign-in, and the library's enum includes it.
    ''' </summary>
    Public Enum AuthenticationTokenSubjectIdentifierTypeEnum
        CertificateSubject
    End Enum

    ''' <summary>No member of it is used: PrivaTro always passes Nothing (no policy).</summary>
    Public Class AuthorizationPolicy
    End Class

    Public Class AuthenticationTokenContextIdentifier
        Public Property Type As AuthenticationTokenContextIdentifierType
        Public Property Value As String
    End Class

    Public Class AuthenticationKsefTokenRequest
        Public Property Challenge As String
        Public Property ContextIdentifier As AuthenticationTokenContextIdentifier
        Public Property EncryptedToken As String
        Public Property AuthorizationPolicy As AuthorizationPolicy
    End Class

    Public Class AuthenticationTokenRequest
        Public Property Challenge As String
        Public Property ContextIdentifier As AuthenticationTokenContextIdentifier
        Public Property SubjectIdentifierType As AuthenticationTokenSubjectIdentifierTypeEnum
        Public Property AuthorizationPolicy As AuthorizationPolicy
    End Class

    Public Module AuthenticationTokenRequestSerializer
        ''' <summary>
        ''' The XML that is signed for a XAdES sign-in; enum values are written in camelCase.
        ''' </summary>
        <Extension>
        Public Function SerializeToXmlString(lRequest As AuthenticationTokenRequest) As String
            Dim lNs As XNamespace = "http://ksef.mf.gov.pl/auth/token/2.0"
            Dim lSubject = lRequest.SubjectIdentifierType.ToString()
            Dim lRoot As New XElement(lNs + "AuthTokenRequest",
                New XElement(lNs + "Challenge", lRequest.Challenge),
                New XElement(lNs + "ContextIdentifier",
                    New XElement(lNs + lRequest.ContextIdentifier.Type.ToString(), lRequest.ContextIdentifier.Value)),
                New XElement(lNs + "SubjectIdentifierType", Char.ToLowerInvariant(lSubject(0)) & lSubject.Substring(1)))
            Return New XDocument(New XDeclaration("1.0", "utf-8", Nothing), lRoot).ToString()
        End Function
    End Module

    Public Class AuthenticationChallengeResponse
        Public Property Challenge As String
        Public Property Timestamp As DateTimeOffset
    End Class

    Public Class TokenInfo
        Public Property Token As String
        Public Property ValidUntil As DateTimeOffset
    End Class

    Public Class SignatureResponse
        Public Property ReferenceNumber As String
        Public Property AuthenticationToken As TokenInfo
    End Class

    Public Class AuthStatus
        Public Property Status As KSeF.Client.Core.Models.StatusInfo
    End Class

    Public Class AuthenticationOperationStatusResponse
        Public Property AccessToken As TokenInfo
        Public Property RefreshToken As TokenInfo
    End Class

    Public Class RefreshTokenResponse
        Public Property AccessToken As TokenInfo
    End Class
End Namespace

Namespace KSeF.Client.Core.Models.Invoices
    Public Enum InvoiceSubjectType
        Subject1
        Subject2
        Subject3
        SubjectAuthorized
    End Enum

    Public Enum DateType
        Issue
        Invoicing
        PermanentStorage
    End Enum

    Public Enum BuyerIdentifierType
        None
        Other
        Nip
        VatUe
    End Enum

    Public Enum ThirdSubjectIdentifierType
        None
        Other
        Nip
        VatUe
        InternalId
    End Enum

    Public Enum InvoicingMode
        Online
        Offline
    End Enum

    Public Enum InvoiceType
        Vat
        Zal
        Kor
        Roz
        Upr
        KorZal
        KorRoz
        VatPef
        VatPefSp
        KorPef
        VatRr
        KorVatRr
    End Enum

    Public Class InvoiceSummarySeller
        Public Property Nip As String
        Public Property Name As String
    End Class

    Public Class InvoiceSummaryBuyerIdentifier
        Public Property Type As BuyerIdentifierType
        Public Property Value As String
    End Class

    Public Class InvoiceSummaryBuyer
        Public Property Identifier As InvoiceSummaryBuyerIdentifier
        Public Property Name As String
    End Class

    Public Class ThirdSubjectIdentifier
        Public Property Type As ThirdSubjectIdentifierType
        Public Property Value As String
    End Class

    Public Class ThirdSubjects
        Public Property Identifier As ThirdSubjectIdentifier
        Public Property Name As String
        Public Property Role As Integer
    End Class

    Public Class AuthorizedSubject
        Public Property Nip As String
        Public Property Name As String
        Public Property Role As Integer
    End Class

    Public Class FormCode
        Public Property SystemCode As String
        Public Property SchemaVersion As String
        Public Property Value As String
    End Class

    Public Class InvoiceSummary
        Public Property KsefNumber As String
        Public Property InvoiceNumber As String
        Public Property IssueDate As DateTimeOffset
        Public Property InvoicingDate As DateTimeOffset
        Public Property AcquisitionDate As DateTimeOffset
        Public Property PermanentStorageDate As DateTimeOffset
        Public Property Seller As InvoiceSummarySeller
        Public Property Buyer As InvoiceSummaryBuyer
        Public Property NetAmount As Decimal
        Public Property GrossAmount As Decimal
        Public Property VatAmount As Decimal
        Public Property Currency As String
        Public Property InvoicingMode As InvoicingMode
        Public Property InvoiceType As InvoiceType
        Public Property FormCode As FormCode
        Public Property IsSelfInvoicing As Boolean
        Public Property HasAttachment As Boolean
        Public Property InvoiceHash As String
        Public Property HashOfCorrectedInvoice As String
        Public Property ThirdSubjects As List(Of ThirdSubjects)
        Public Property AuthorizedSubject As AuthorizedSubject
    End Class

    ''' <summary>The _metadata.json of an export package.</summary>
    Public Class InvoicePackageMetadata
        Public Property Invoices As List(Of InvoiceSummary)
    End Class

    Public Class DateRange
        Public Property DateType As DateType
        Public Property From As DateTimeOffset
        Public Property [To] As DateTimeOffset
    End Class

    Public Class InvoiceQueryFilters
        Public Property SubjectType As InvoiceSubjectType
        Public Property DateRange As DateRange
    End Class

    Public Class InvoiceExportRequest
        Public Property Encryption As KSeF.Client.Core.Models.Sessions.EncryptionInfo
        Public Property Filters As InvoiceQueryFilters
    End Class

    Public Class InvoiceExportPackagePart
        Public Property OrdinalNumber As Integer
        Public Property Url As String
    End Class

    Public Class InvoiceExportPackage
        Public Property InvoiceCount As Integer
        Public Property Parts As ICollection(Of InvoiceExportPackagePart)
    End Class

    Public Class InvoiceExportStatusResponse
        Public Property Status As KSeF.Client.Core.Models.StatusInfo
        Public Property Package As InvoiceExportPackage
    End Class
End Namespace
