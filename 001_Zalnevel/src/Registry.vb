''' <summary>
''' Values of the program's own key under the current user's registry (Mono keeps it in files).
''' </summary>
Public Class Registry

    Private Const ProgramKeyName As String = "Software\Zalnevel"

    Public Function ReadSubKeyValue(name As String) As String
        Using key = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(ProgramKeyName)
            If key Is Nothing Then Return Nothing
            Return CStr(key.GetValue(name))
        End Using
    End Function

    Public Sub WriteSubKeyValue(name As String, value As String)
        Using key = Microsoft.Win32.Registry.CurrentUser.CreateSubKey(ProgramKeyName)
            key.SetValue(name, value)
        End Using
    End Sub

    Public Function CreateMachineId() As String
        Return Guid.NewGuid().ToString("N").ToUpperInvariant()
    End Function

End Class
