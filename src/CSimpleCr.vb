Imports System.Text
Imports System.Security.Cryptography

Public Class CSimpleCr
    ''' <summary>
    ''' Overwritten with GetKey(8) at the start of every EnCrypt and DeCrypt call, so both
    ''' directions use the same 8-byte DES key.
    ''' </summary>
    Private Shared mvarKey As Byte()
    ''' <summary>
    ''' Fixed 8-byte initialization vector, one DES block long, shared by both directions.
    ''' </summary>
    Private Shared mvarVector() As Byte = New Byte() {9, 8, 8, 7, 34, 36, 74, 67}

    Friend Sub New()

    End Sub

    ''' <summary>
    ''' Encodes the text as UTF-16, two bytes per character, and runs DES with its default CBC mode
    ''' and PKCS7 padding. "abc" gives 6 bytes, padded to one 8-byte block. "abcd" gives exactly 8,
    ''' so a full padding block makes 16. An empty string returns Nothing.
    ''' </summary>
    Public Shared Function EnCrypt(ByVal lSrcString As String) As Byte()
        Dim lByteOut() As Byte = Nothing
        If (lSrcString <> "") Then

            Dim lDes As DES = DES.Create()

            '... creates a new encryption about the information
            '... contained in the "source" string
            '... and places the new encryption within the array
            '... of bytes "Byte_Out"

            Dim byteInput() As Byte = New UnicodeEncoding().GetBytes(lSrcString)

            mvarKey = CSimpleCr.GetKey(8)

            Dim transform As ICryptoTransform = lDes.CreateEncryptor(mvarKey, mvarVector)

            lByteOut = transform.TransformFinalBlock(byteInput, 0, byteInput.Length)

            lDes.Dispose()
        End If
        Return lByteOut
    End Function

    ''' <summary>
    ''' Reverses EnCrypt with the same key and vector. An empty array gives "", and bad padding
    ''' raises CryptographicException.
    ''' </summary>
    Public Shared Function DeCrypt(ByVal lSrcData() As Byte) As String
        Dim lStrOutput As String
        Dim lByteOrg() As Byte

        lStrOutput = ""

        Dim lDes As DES = DES.Create()

        If (lSrcData.Length > 0) _
        Then
            mvarKey = CSimpleCr.GetKey(8)

            Dim transform As ICryptoTransform = lDes.CreateDecryptor(mvarKey, mvarVector)

            lByteOrg = transform.TransformFinalBlock(lSrcData, 0, lSrcData.Length)

            lStrOutput = New UnicodeEncoding().GetString(lByteOrg)
        End If

        lDes.Dispose()
        Return lStrOutput
    End Function

    ''' <summary>
    ''' Returns an array of the given length whose byte i equals i, so every call with 8 yields the
    ''' same key.
    ''' </summary>
    Private Shared Function GetKey(ByVal lIntLength As Integer) As Byte()
        Dim lIntPos As Integer
        ReDim GetKey(lIntLength - 1)

        Dim ub As Integer = GetKey.GetUpperBound(0)
        For lIntPos = 0 To ub

            GetKey.SetValue(CByte(lIntPos), lIntPos)

        Next
    End Function

    ''' <summary>
    ''' Any exception yields "". An empty input makes EnCrypt return Nothing, which
    ''' Convert.ToBase64String rejects.
    ''' </summary>
    Public Shared Function EncryptString(ByVal lStr As String) As String
        Dim lStrOut As String = ""
        Try
            lStrOut = Convert.ToBase64String(EnCrypt(lStr))
        Catch ex As Exception

        End Try
        Return lStrOut
    End Function

    ''' <summary>
    ''' Input that is not valid Base64, or that fails decryption, also yields "", the same result as
    ''' an empty input.
    ''' </summary>
    Public Shared Function DecryptString(ByVal lStr As String) As String
        Dim lStrOut As String = ""
        Try
            lStrOut = CSimpleCr.DeCrypt(Convert.FromBase64String(lStr))
        Catch ex As Exception

        End Try
        Return lStrOut

    End Function

End Class
