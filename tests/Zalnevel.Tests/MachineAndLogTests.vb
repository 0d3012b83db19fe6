Imports Microsoft.VisualBasic.ApplicationServices
Imports Zalnevel

Public Class MachineAndLogTests

    <Fact>
    Public Sub MachineIdIsStoredAndKept()
        ' Two separate MachineInfo instances are expected to return the same non-empty ID, and
        ' that ID is expected to sit in the registry value CID.
        Dim first = New MachineInfo().CheckMachineID()
        Assert.False(String.IsNullOrEmpty(first))
        Assert.Equal(first, New MachineInfo().CheckMachineID())
        Assert.Equal(first, New Zalnevel.Registry().ReadSubKeyValue("CID"))
    End Sub

    <Fact>
    Public Sub LoggerWritesOnlyWhenEnabled()
        ' The log file lives in LogFiles under the application directory, and every run shares it.
        Dim logFile = Path.Combine(New ApplicationBase().Info.DirectoryPath, "LogFiles", "LicensingClient.log")
        ' A fresh GUID keeps this run's lines apart from text that earlier runs left in the same
        ' file.
        Dim marker = Guid.NewGuid().ToString()
        Using logger As New Logger(False)
            logger.WriteToLog("off " & marker)
        End Using
        Using logger As New Logger(True)
            logger.WriteToLog("on " & marker)
        End Using
        ' The file is read only after both Using blocks have ended, so both loggers have been
        ' disposed.
        Dim text = File.ReadAllText(logFile)
        Assert.Contains("on " & marker, text)
        Assert.DoesNotContain("off " & marker, text)
    End Sub

End Class
