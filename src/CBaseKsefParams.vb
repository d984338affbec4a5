Imports System.Security.Cryptography.X509Certificates
Public MustInherit Class CBaseKsefParams

    Public Nip As String = ""
    ''' <summary>
    ''' Defaults to Token; the enum has no 0 member, so this initializer keeps the field on a
    ''' defined value.
    ''' </summary>
    Public LoginType As ELoginType = ELoginType.Token
    Public KsefUrl As String = ""
    Public LoginToken As String = ""
    Public RefreshToken As CToken
    ''' <summary>
    ''' No constructor sets the certificate; it stays Nothing until assigned directly.
    ''' </summary>
    Public X509Certificate As X509Certificate2

    Public Sub New()

    End Sub

    ''' <summary>
    ''' The login token and refresh token are optional; when omitted they are an empty string and
    ''' Nothing.
    ''' </summary>
    Public Sub New(lNip As String, lLoginType As ELoginType, lUrl As String, Optional lLoginToken As String = "", Optional lRefreshToken As CToken = Nothing)
        Me.New()
        Nip = lNip
        LoginType = lLoginType
        KsefUrl = lUrl
        LoginToken = lLoginToken
        RefreshToken = lRefreshToken
    End Sub

    Public Enum ELoginType
        Token = 1
        UserXades = 2
    End Enum

    Public Class CToken
        Public Token As String = ""
        ''' <summary>
        ''' A token made with the parameterless constructor gets its own creation time here.
        ''' </summary>
        Public ValidUntil As DateTime = Now()

        Public Sub New()

        End Sub

        Public Sub New(lToken As String, lValidUntil As DateTime)
            Me.New()
            Token = lToken
            ValidUntil = lValidUntil
        End Sub
    End Class

End Class
