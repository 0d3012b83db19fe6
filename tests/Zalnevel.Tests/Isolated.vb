Imports System.Threading

' Licensing reads Zalnevel.exe.config from the working folder once per application domain, so
' each settings case runs in a fresh domain with the working folder set to a host folder.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public NotInheritable Class Isolated

    ''' <summary>Makes a folder holding an empty Zalnevel.exe and a Zalnevel.exe.config with these appSettings.</summary>
    Public Shared Function HostFolder(ParamArray settings As String()) As String
        Dim folder = NewFolder()
        File.WriteAllBytes(Path.Combine(folder, "Zalnevel.exe"), New Byte() {})
        Dim entries = String.Join("", Enumerable.Range(0, settings.Length \ 2).Select(Function(i) $"<add key=""{settings(2 * i)}"" value=""{settings(2 * i + 1)}"" />"))
        File.WriteAllText(Path.Combine(folder, "Zalnevel.exe.config"), $"<?xml version=""1.0""?><configuration><appSettings>{entries}</appSettings></configuration>")
        Return folder
    End Function

    Public Shared Function NewFolder() As String
        Dim folder = Path.Combine(Path.GetTempPath(), "zalnevel-tests", Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(folder)
        Return folder
    End Function

    ''' <summary>Runs a Shared test body in a new application domain with the working folder set to folder.</summary>
    Public Shared Sub Run(folder As String, body As CrossAppDomainDelegate)
        Dim previous = Directory.GetCurrentDirectory()
        Directory.SetCurrentDirectory(folder)
        Dim domain = AppDomain.CreateDomain("isolated-" & Path.GetFileName(folder), Nothing, AppDomain.CurrentDomain.SetupInformation)
        Try
            domain.DoCallBack(AddressOf New Runner With {.Body = body}.Invoke)
        Finally
            AppDomain.Unload(domain)
            Directory.SetCurrentDirectory(previous)
        End Try
    End Sub

    ' Test failures are not serializable, so they cross back as their text.
    <Serializable>
    Private NotInheritable Class Runner
        Public Body As CrossAppDomainDelegate

        Public Sub Invoke()
            Try
                Body()
            Catch ex As Exception
                Throw New Exception(ex.ToString())
            End Try
        End Sub
    End Class

    ''' <summary>Runs a body with the working folder set to folder, in this domain.</summary>
    Public Shared Sub InFolder(folder As String, body As Action)
        Dim previous = Directory.GetCurrentDirectory()
        Directory.SetCurrentDirectory(folder)
        Try
            body()
        Finally
            Directory.SetCurrentDirectory(previous)
        End Try
    End Sub

End Class
