' Queries WMI's Win32_Processor class for the CPU name, architecture code, maximum clock speed and
' enabled core count. Each returned processor overwrites the same result, so on a machine with
' several the last one wins.
Imports System.Management

Namespace UpgradeCheck
Public Class ProcessorInformationFromWmi
    Public Shared Function GetInfo() As ProcessorInformation
        Dim result As New ProcessorInformation With {.Name = "Unknown"}

        ' https://www.c-sharpcorner.com/code/829/get-processor-information-using-C-Sharp-and-wmi.aspx
        Dim query As String = "select * from Win32_Processor"
        ' Any failure ends the loop and keeps whatever was filled in so far; if nothing was read,
        ' Name stays "Unknown" and the numbers stay zero.
        Try
            Using mgmtObjectSearcher As New ManagementObjectSearcher(query)
                For Each proc As ManagementObject In mgmtObjectSearcher.Get
                    result.Name = proc("Name").ToString()
                    result.Architecture = Convert.ToInt16(proc("Architecture"))
                    result.MaxSpeed = Convert.ToInt32(proc("MaxClockSpeed"))
                    result.EnabledCores = Convert.ToInt16(proc("NumberOfEnabledCore"))
                Next
            End Using
        Catch
        End Try

        Return result
    End Function

    Public Class ProcessorInformation
        Public Name As String
        Public Architecture As Short
        Public EnabledCores As Short
        Public MaxSpeed As Integer
    End Class
End Class
End Namespace
