' Wraps a SymmetricAlgorithm supplied by a derived class to encrypt text into bytes or Base64 and
' decrypt it back, turning text into bytes with UTF-8 unless another encoding is given. The Base64
' methods convert and then delegate to the byte methods. Every public method catches exceptions
' and reports failure as a False result or an empty string instead of throwing. Each call creates
' a fresh encryptor or decryptor from the provider, so the provider's Key and IV at call time are
' used. Disposing the engine disposes the provider.
Imports System.Security.Cryptography

Public MustInherit Class CBaseCryptoEngine
    Implements IDisposable

    ''' <summary>
    ''' Pairs a key and IV as text; the two-argument constructor stores them unchanged and the
    ''' parameterless one leaves both empty.
    ''' </summary>
    Public Class CCryptParams
        Public Key As String = ""
        Public IV As String = ""
        Public Sub New()

        End Sub
        Public Sub New(lBase64Key As String, lBase64IV As String)
            Key = lBase64Key
            IV = lBase64IV
        End Sub
    End Class

#Region "MEMBERS"
    ''' <summary>
    ''' Owned by this instance and disposed in Dispose(True).
    ''' </summary>
    Private mvarProvider As SymmetricAlgorithm
    Protected mvarEncoding As Text.Encoding = Text.Encoding.UTF8
#End Region

#Region "ROUTINES"
    Protected Sub New(lProvider As SymmetricAlgorithm)
        mvarProvider = lProvider
    End Sub

    Protected Sub New(lProvider As SymmetricAlgorithm, lEncoding As Text.Encoding)
        mvarProvider = lProvider
        ' A Nothing encoding keeps the UTF-8 default instead of clearing the field.
        If Not IsNothing(lEncoding) Then mvarEncoding = lEncoding
    End Sub

    ''' <summary>
    ''' Returns True only when EncryptToBytes succeeds; on failure the ByRef output is left as the
    ''' caller passed it.
    ''' </summary>
    Public Function EncryptToBase64String(lText As String, ByRef lEncryptedBase64String As String) As Boolean
        Try
            Dim lEncryptedBytes() As Byte = Nothing
            If EncryptToBytes(lText, lEncryptedBytes) Then
                lEncryptedBase64String = Convert.ToBase64String(lEncryptedBytes)
                Return True
            End If
        Catch ex As Exception

        End Try
        Return False
    End Function

    Public Function EncryptToBytes(lText As String, ByRef lEncryptedBytes() As Byte) As Boolean
        ' Empty text returns False without encrypting, and so does Nothing because VB compares
        ' Nothing equal to "", so an empty string can never be encrypted.
        If lText <> "" Then
            Try
                Using lCryptoTransform = mvarProvider.CreateEncryptor
                    Dim lBytes = mvarEncoding.GetBytes(lText)
                    ' TransformFinalBlock processes the whole input in one call, padding included;
                    ' for example, with a 16-byte block and PKCS7 padding, 5 bytes of text come
                    ' out as 16.
                    lEncryptedBytes = lCryptoTransform.TransformFinalBlock(lBytes, 0, lBytes.Length)
                End Using
                Return True
            Catch ex As Exception

            End Try
        End If
        Return False
    End Function

    Public Function DecryptFromBytes(lBytes() As Byte, ByRef lDecryptedString As String) As Boolean
        ' An empty array returns False without creating a decryptor.
        If lBytes.Length > 0 Then
            Try
                Using lCryptoTransform = mvarProvider.CreateDecryptor
                    ' A wrong key or IV, or damaged data, typically shows up as an exception here,
                    ' which is swallowed and reported as False.
                    Dim lDecryptedBytes() As Byte = lCryptoTransform.TransformFinalBlock(lBytes, 0, lBytes.Length)
                    lDecryptedString = mvarEncoding.GetString(lDecryptedBytes)
                End Using
                Return True
            Catch ex As Exception

            End Try
        End If
        Return False
    End Function

    Public Function DecryptFromBase64String(lEncryptedBase64String As String, ByRef lDecryptedString As String) As Boolean
        Try
            ' Invalid Base64 makes FromBase64String throw; the exception is caught here, so the
            ' result is False.
            If Me.DecryptFromBytes(Convert.FromBase64String(lEncryptedBase64String), lDecryptedString) Then Return True
        Catch ex As Exception

        End Try
        Return False
    End Function

    ''' <summary>
    ''' Returns the text directly; a failure and a ciphertext that decrypts to an empty string both
    ''' give "", so callers cannot tell them apart.
    ''' </summary>
    Public Function DecryptFromBase64String(lEncryptedBase64String As String) As String
        Try
            Dim lRetValue As String = ""
            If DecryptFromBytes(Convert.FromBase64String(lEncryptedBase64String), lRetValue) Then Return lRetValue
        Catch ex As Exception

        End Try
        Return ""
    End Function
#End Region


#Region "IDisposable Support"
    Private disposedValue As Boolean ' Pour détecter les appels redondants

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        ' The flag makes repeated Dispose calls dispose the provider only once.
        If Not Me.disposedValue Then
            If disposing Then
                mvarProvider.Dispose()
            End If
            Me.disposedValue = True
        End If
    End Sub

#Region " IDisposable Support "
    ' Ce code a été ajouté par Visual Basic pour corriger l'implémentation de IDisposable.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Ne modifiez pas ce code. Insérez ci-dessus le code de nettoyage dans Dispose(disposing As Boolean).
        Dispose(True)
        ' Tells the garbage collector not to run a finalizer for this object, since cleanup has
        ' already happened.
        GC.SuppressFinalize(Me)
    End Sub
#End Region
#End Region

End Class
