' Served by the update test as ZalnevelFrameworkUpdate.exe: leaves a mark that it was started.
Module Program
    Sub Main()
        System.IO.File.WriteAllText("ZalnevelFrameworkUpdate.started", System.IO.Directory.GetCurrentDirectory())
    End Sub
End Module
