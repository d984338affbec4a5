' Result objects report how an operation ended through a success flag, with an optional message,
' exception, return value and log lines. Each subclass sets the flag through the constructor it
' runs: CResultError for failures, and CResultSuccess or CResultSuccessWithRetObject for successes
' that carry a value back. CCertificateFetcher gives the KSeF client a certificate collection that
' is supplied up front.
Option Strict On


Public MustInherit Class CBaseResult
    Public BResult As Boolean
    Public Description As String
    Public SourceException As System.Exception
    Public RetObject As Object
    Public LogInformations As List(Of String)

    ''' <summary>
    ''' Every other constructor chains here, so LogInformations is never Nothing after construction.
    ''' </summary>
    Public Sub New()
        BResult = True
        Me.LogInformations = New List(Of String)
    End Sub

    ''' <summary>
    ''' BResult becomes False even when lException is Nothing, and in that case Description and
    ''' SourceException stay Nothing.
    ''' </summary>
    Public Sub New(ByVal lException As Exception)
        Me.New()
        FillFromException(lException)
    End Sub

    ''' <summary>
    ''' The text is wrapped in a new Exception, so SourceException is set and Description equals the
    ''' given text.
    ''' </summary>
    Public Sub New(ByVal lDescription As String)
        Me.New()
        BResult = False
        FillFromException(New Exception(lDescription))
    End Sub

    Private Sub FillFromException(ByVal lException As Exception)
        BResult = False
        If Not IsNothing(lException) Then
            Me.Description = lException.Message
            Me.SourceException = lException
        End If
    End Sub
End Class

Public Class CResultError
    Inherits CBaseResult

    Public Sub New(ByVal lDescription As String)
        MyBase.New(lDescription)
    End Sub

    Public Sub New(ByVal lException As System.Exception)
        MyBase.New(lException)
    End Sub
End Class

Public Class CResultSuccess
    Inherits CBaseResult

    Public Sub New()
        MyBase.BResult = True
    End Sub

    Public Sub New(ByVal lDescription As String)
        MyBase.New()
        MyBase.Description = lDescription
    End Sub
End Class

Public Class CResultSuccessWithRetObject
    Inherits CBaseResult

    Public Sub New(ByVal lRetObject As Object)
        MyBase.New()
        MyBase.BResult = True
        MyBase.RetObject = lRetObject
    End Sub
End Class

Public Class CCertificateFetcher
    Implements KSeF.Client.Core.Interfaces.Services.ICertificateFetcher
    Private _CertificateList As ICollection(Of KSeF.Client.Core.Models.Certificates.PemCertificateInfo)

    Public Sub New(lCertificateList As ICollection(Of KSeF.Client.Core.Models.Certificates.PemCertificateInfo))
        _CertificateList = lCertificateList
    End Sub

    ''' <summary>
    ''' Every call returns the instance passed to the constructor, and the cancellation token is
    ''' never read.
    ''' </summary>
    Public Async Function GetCertificatesAsync(cancellationToken As System.Threading.CancellationToken) As System.Threading.Tasks.Task(Of System.Collections.Generic.ICollection(Of KSeF.Client.Core.Models.Certificates.PemCertificateInfo)) Implements KSeF.Client.Core.Interfaces.Services.ICertificateFetcher.GetCertificatesAsync
        Return _CertificateList
    End Function
End Class
