' Reads and writes single registry values under HKEY_LOCAL_MACHINE or HKEY_CURRENT_USER, the hive
' chosen once at construction and used by every call. Each method opens the subkey, reads or
' writes one value, and closes the key in Finally. GetKeyValue, GetKeyValue_ and SetKeyValue open
' the subkey with CreateSubKey, so they create a missing subkey even when only reading.
' GetKeyValueIfExist opens the subkey read-only and creates nothing. No exception leaves any
' method: reads fall back to a default or Nothing, and SetKeyValue reports errors through a CRet.
Imports Microsoft.Win32

Public Class CRegistry

    Public Enum eRegistryTree
        LocalMachine = 0
        CurrentUser = 1
    End Enum

    ''' <summary>
    ''' The constructor always overwrites this initial value.
    ''' </summary>
    Private mvarRegistryTree As eRegistryTree = eRegistryTree.CurrentUser
    Friend Sub New(lRegistryTree As eRegistryTree)
        mvarRegistryTree = lRegistryTree
    End Sub

    ''' <summary>
    ''' Returns lObjDefaultValue when the value is absent, because GetValue gives Nothing, and also
    ''' on any exception, such as being denied access when creating a LocalMachine key.
    ''' </summary>
    Friend Function GetKeyValue(lStrSubKeyName As String, lStrValueName As String, lObjDefaultValue As Object) As Object
        Dim lRegKey As RegistryKey = Nothing
        Dim lRetValue As Object = Nothing
        Try
            Select Case mvarRegistryTree
                Case eRegistryTree.LocalMachine
                    lRegKey = Registry.LocalMachine.CreateSubKey(lStrSubKeyName)
                Case eRegistryTree.CurrentUser
                    lRegKey = Registry.CurrentUser.CreateSubKey(lStrSubKeyName)
            End Select
            If Not IsNothing(lRegKey) Then
                lRetValue = lRegKey.GetValue(lStrValueName)
            End If
        Catch ex As Exception
            lRetValue = lObjDefaultValue
        Finally
            If Not IsNothing(lRegKey) Then lRegKey.Close()
            ' This also runs after a successful open, which is how a missing value becomes the
            ' default.
            If IsNothing(lRetValue) Then lRetValue = lObjDefaultValue
        End Try
        Return lRetValue
    End Function

    ''' <summary>
    ''' Does the same lookup as GetKeyValue but returns the value through ByRef and the outcome as a
    ''' CRet. A missing value still counts as success and carries the default. Only a failed open or
    ''' an exception produces a CRet with False and a message naming the value and the key.
    ''' </summary>
    Private Function GetKeyValue_(lStrSubKeyName As String, lStrValueName As String, ByRef lObjRetValue As Object, lObjDefaultValue As Object) As CRet
        Dim lRegKey As RegistryKey = Nothing
        Dim lRet As New CRet
        Try
            Select Case mvarRegistryTree
                Case eRegistryTree.LocalMachine
                    lRegKey = Registry.LocalMachine.CreateSubKey(lStrSubKeyName)
                Case eRegistryTree.CurrentUser
                    lRegKey = Registry.CurrentUser.CreateSubKey(lStrSubKeyName)
            End Select
            If Not IsNothing(lRegKey) Then
                lObjRetValue = lRegKey.GetValue(lStrValueName)
            Else
                lObjRetValue = lObjDefaultValue
                lRet = New CRet(False, "Nie można odczytać warości: '" & lStrValueName & "' z klucza: '" & lStrSubKeyName & "'")
            End If
        Catch ex As Exception
            lObjRetValue = lObjDefaultValue
            lRet = New CRet(False, "Nie można odczytać warości: '" & lStrValueName & "' z klucza: '" & lStrSubKeyName & "'")
        Finally
            If Not IsNothing(lRegKey) Then lRegKey.Close()
            If IsNothing(lObjRetValue) Then lObjRetValue = lObjDefaultValue
        End Try
        Return lRet
    End Function

    ''' <summary>
    ''' Returns Nothing when the subkey or the value is absent, or on error, so callers can tell
    ''' "not set" apart from a stored value.
    ''' </summary>
    Friend Function GetKeyValueIfExist(lStrSubKeyName As String, lStrValueName As String) As Object
        Dim lRegKey As RegistryKey = Nothing
        Dim lRetValue As Object = Nothing
        Try
            Select Case mvarRegistryTree
                Case eRegistryTree.LocalMachine
                    lRegKey = Registry.LocalMachine.OpenSubKey(lStrSubKeyName, False)
                Case eRegistryTree.CurrentUser
                    lRegKey = Registry.CurrentUser.OpenSubKey(lStrSubKeyName, False)
            End Select
            If Not IsNothing(lRegKey) Then
                lRetValue = lRegKey.GetValue(lStrValueName)
            End If
        Catch ex As Exception
            lRetValue = Nothing
        Finally
            If Not IsNothing(lRegKey) Then lRegKey.Close()
        End Try
        Return lRetValue
    End Function

    Friend Function SetKeyValue(lStrSubKeyName As String, lStrValueName As String, lObjValue As Object, Optional lValueType As RegistryValueKind = RegistryValueKind.Unknown) As CRet
        Dim lRetValue As New CRet
        Dim lRegKey As RegistryKey = Nothing
        Try
            Select Case mvarRegistryTree
                Case eRegistryTree.LocalMachine
                    lRegKey = Registry.LocalMachine.CreateSubKey(lStrSubKeyName)
                Case eRegistryTree.CurrentUser
                    lRegKey = Registry.CurrentUser.CreateSubKey(lStrSubKeyName)
            End Select
            If Not IsNothing(lRegKey) Then
                ' Only RegistryValueKind.String forces the kind. Any other lValueType, including
                ' the Unknown default, lets SetValue infer the kind from the object's type; for
                ' example, an Integer is stored as DWord.
                Select Case lValueType
                    Case RegistryValueKind.String
                        Call lRegKey.SetValue(lStrValueName, lObjValue, RegistryValueKind.String)
                    Case Else
                        Call lRegKey.SetValue(lStrValueName, lObjValue)
                End Select
            End If
        Catch ex As Exception
            ' The exception message goes into the CRet; without an exception, the CRet from the
            ' parameterless constructor is returned.
            lRetValue = New CRet(False, ex.Message)
        Finally
            If Not IsNothing(lRegKey) Then lRegKey.Close()
        End Try
        Return lRetValue
    End Function

End Class
