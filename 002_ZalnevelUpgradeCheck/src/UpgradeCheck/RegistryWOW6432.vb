Imports System.Runtime.InteropServices
Imports System.Text

Namespace UpgradeCheck
Friend Class RegistryWOW6432
    <DllImportAttribute("Advapi32.dll")>
    Private Shared Function RegOpenKeyEx(ByVal hKey As UIntPtr, ByVal subKey As String, ByVal ulOptions As UInteger, ByVal samDesired As Integer, ByRef hkResult As Integer) As UInteger
    End Function
    <DllImportAttribute("Advapi32.dll")>
    Private Shared Function RegCloseKey(ByVal hKey As Integer) As UInteger
    End Function
    <DllImportAttribute("advapi32.dll")>
    Private Shared Function RegQueryValueEx(ByVal hKey As Integer, ByVal lpValueName As String, ByVal lpReserved As Integer, ByRef lpType As UInteger, ByVal lpData As StringBuilder, ByRef lpcbData As UInteger) As Integer

    End Function

    ''' <summary>
    ''' Predefined root key handles passed to the Win32 registry functions.
    ''' </summary>
    Friend Shared HKEY_LOCAL_MACHINE As New UIntPtr(&H80000002UI)
    Friend Shared HKEY_CURRENT_USER As New UIntPtr(&H80000001UI)

    ' This enumeration tells the RegOpenKeyEx method to open a
    ' specific part of the registry (32-Bit or 64-Bit). Used on
    ' 64-bit OS only.  Has no effect on the 32-bit OS.
    Friend Enum RegSAM
        ' This list is not comprehensive, just the ones I use.
        QueryValue = &H1
        SetValue = &H2
        CreateSubKey = &H4
        EnumerateSubKeys = &H8
        Notify = &H10
        CreateLink = &H20
        ''' <summary>
        ''' These flags choose the 64-bit or 32-bit registry view. They are combined with QueryValue
        ''' when the key is opened.
        ''' </summary>
        WOW64_32Key = &H200
        WOW64_64Key = &H100
        WOW64_Res = &H300
        Read = &H20019
        Write = &H20006
        Execute = &H20019
        AllAccess = &HF003F
    End Enum

    ' Method to read the value of a registry key out of the given hive in the
    ' 64 bit view.  Must be passed the key name and the property name.
    ' Works the same as
    ' Registry.GetValue(@"HKEY_LOCAL_MACHINE\" + inKeyName, inPropertyName, null) for the HKLM hive
    ' except it is in the 64 bit view.
    Friend Shared Function GetRegKey64(ByVal inHive As UIntPtr, ByVal inKeyName As String, ByVal inPropertyName As String) As String
        ' Reads through the 64-bit view.
        GetRegKey64 = GetRegKey64(inHive, inKeyName, RegSAM.WOW64_64Key, inPropertyName)
    End Function

    ' Method to read the value of a registry key out of the given hive in the
    ' 32 bit view.  Must be passed the key name and the property name.
    ' Works the same as
    ' Registry.GetValue(@"HKEY_LOCAL_MACHINE\" + inKeyName, inPropertyName, null) for the HKLM hive
    ' except it is in the 32 bit view.
    Friend Shared Function GetRegKey32(ByVal inHive As UIntPtr, ByVal inKeyName As String, ByVal inPropertyName As String) As String
        ' Calls the four-argument GetRegKey64 with WOW64_32Key, so this overload reads the 32-bit
        ' view despite the worker's name.
        GetRegKey32 = GetRegKey64(inHive, inKeyName, RegSAM.WOW64_32Key, inPropertyName)
    End Function

    ' Handles the calls to read registry keys, depending on the passed
    ' WOW value.
    Friend Shared Function GetRegKey64(ByVal inHive As UIntPtr, ByVal inKeyName As String, ByVal in32Or64Key As RegSAM, ByVal inPropertyName As String) As String
        ' Stays 0 if the open fails, so Finally closes only a handle that was actually opened.
        Dim hkResult As Integer = 0
        Try
            ' Open the 32 bit area of the registry (on 32-bit Windows, this will just be a normal open
            Dim result As UInteger = RegOpenKeyEx(inHive, inKeyName, 0, &H1 Or in32Or64Key, hkResult)
            ' Check the result
            If (result <> 0) Then
                ' Failure to find key
                Return Nothing
            End If
            ' Prepare for the value reads
            Dim lpType As UInteger = 0
            ' RegQueryValueEx takes this size in bytes, while the StringBuilder capacity is in
            ' characters.
            Dim lpcbData As UInteger = 1024
            ' Read into a big string builder.
            ' If you are expecting a value longer than 1024 characters,
            ' redim these and the StringBuilder!
            Dim lpvalue As New StringBuilder(1024)
            ' Read the value
            RegQueryValueEx(hkResult, inPropertyName, 0, lpType, lpvalue, lpcbData)
            ' Return the result
            Return lpvalue.ToString
        Finally
            ' Runs on every exit, including the early Return Nothing.
            If (hkResult <> 0) Then RegCloseKey(hkResult)
        End Try
    End Function
End Class
End Namespace
