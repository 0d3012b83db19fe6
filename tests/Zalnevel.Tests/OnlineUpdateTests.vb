Imports System.Diagnostics
Imports System.Net
Imports System.Threading
Imports Zalnevel
Imports Zalnevel.MessageTypes

''' <summary>
''' Starts the online update site stand-in (stubs/OnlineUpdateSite) with a folder of update files
''' that it makes; the machine's hosts entry points www.vendor-online.example at 127.0.0.1.
''' </summary>
Public NotInheritable Class OnlineUpdateSiteFixture
    Implements IDisposable

    ''' <summary>
    ''' Each fixture gets its own temporary folder, which the constructor fills and the site process
    ''' serves.
    ''' </summary>
    Public ReadOnly Folder As String = Isolated.NewFolder()
    ''' <summary>
    ''' Collects the site's standard output: the process's reader thread writes to it and test
    ''' threads read it, so every access locks on the builder itself.
    ''' </summary>
    Public ReadOnly Output As New Text.StringBuilder()
    Private ReadOnly _site As Process

    Public Sub New()
        ' The content of each file fixes its size and CRC, and the difference test relies on both;
        ' one file sits in a subfolder.
        File.WriteAllText(Path.Combine(Folder, "Zalnevel.UI.dll"), "user interface, new build")
        File.WriteAllText(Path.Combine(Folder, "Zalnevel.Reports.dll"), "reports")
        File.WriteAllText(Path.Combine(Folder, "Zalnevel.Component.Billing.Custom.dll"), "custom component")
        Directory.CreateDirectory(Path.Combine(Folder, "Sub"))
        File.WriteAllText(Path.Combine(Folder, "Sub", "Helper.dll"), "helper")

        Dim exe = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "../../../../../stubs/OnlineUpdateSite/bin/Debug/net48/OnlineUpdateSite.exe"))
        ' Output is redirected so that the constructor can wait for the start banner and the tests
        ' can check what the site prints.
        _site = New Process With {.StartInfo = New ProcessStartInfo("mono", $"""{exe}"" ""{Folder}""") With {.UseShellExecute = False, .RedirectStandardOutput = True}}
        AddHandler _site.OutputDataReceived, Sub(sender, e) SyncLockAppend(e.Data)
        _site.Start()
        ' Asynchronous reading starts only after Start, and the handler is attached before it so
        ' that no line is missed.
        _site.BeginOutputReadLine()
        ' Polls the collected output up to 100 times, 100 ms apart, for the banner line.
        For attempt = 1 To 100
            If OutputText().Contains("Online update site stand-in") Then Return
            Thread.Sleep(100)
        Next
        Throw New InvalidOperationException("The online update site stand-in did not start.")
    End Sub

    Private Sub SyncLockAppend(line As String)
        SyncLock Output
            ' After the stream ends, e.Data is Nothing, and AppendLine then adds only a line
            ' break.
            Output.AppendLine(line)
        End SyncLock
    End Sub

    Public Function OutputText() As String
        SyncLock Output
            Return Output.ToString()
        End SyncLock
    End Function

    ''' <summary>
    ''' CRC-32 of a served file, used to build checksums on the client side that match the site's
    ''' files and to check the checksums the site returns.
    ''' </summary>
    Public Function Crc(relativePath As String) As UInteger
        Using stream = File.OpenRead(Path.Combine(Folder, relativePath))
            Return ChecksumHelper.CalculateCrc32(stream)
        End Using
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        If Not _site.HasExited Then _site.Kill()
        _site.Dispose()
    End Sub

End Class

''' <summary>
''' Through IClassFixture every test in this class receives the same site instance in its
''' constructor, so the site starts once for the class.
''' </summary>
Public Class OnlineUpdateTests
    Implements IClassFixture(Of OnlineUpdateSiteFixture)

    Private ReadOnly _site As OnlineUpdateSiteFixture

    Public Sub New(site As OnlineUpdateSiteFixture)
        _site = site
    End Sub

    <Fact>
    Public Sub UpdateLoginIsRefused()
        ' The refusal is expected as a WebException, or a type derived from it, whose message
        ' names the company and gives the reason.
        Dim ex = Assert.ThrowsAny(Of WebException)(Function() OnlineUpdate.UpdateLogin(5, 7, New Version(10, 2, 3)))
        Assert.Equal("Company 5 is not entitled to online updates: this update site grants no updates.", ex.Message)
    End Sub

    <Fact>
    Public Sub DifferencesAreChangedAndMissingFilesExceptCustomComponents()
        ' The client reports the UI file under a .zip name with a wrong checksum, the reports file
        ' with the site's own CRC, and a file the site does not have.
        Dim clientFiles As New List(Of FileList) From {
            New FileList With {.Filename = ".\ClientInstall\Zalnevel.UI.dll.zip", .Checksum = 12345UI},
            New FileList With {.Filename = ".\ClientInstall\Zalnevel.Reports.dll", .Checksum = _site.Crc("Zalnevel.Reports.dll")},
            New FileList With {.Filename = ".\ClientInstall\Only.On.Client.dll", .Checksum = 1UI}}

        Dim differences = OnlineUpdate.GetUpdateFileDifferences(clientFiles)

        ' The keys are sorted before comparing, so dictionary order does not matter; the matching
        ' reports file, the client-only file and the custom component are all expected to be
        ' absent.
        Assert.Equal({"Sub\Helper.dll", "Zalnevel.UI.dll"}, differences.Keys.OrderBy(Function(k) k))
        Dim changed = differences("Zalnevel.UI.dll")
        Assert.Equal(_site.Crc("Zalnevel.UI.dll"), changed.Crc32)
        ' The text is ASCII, so its 25 characters are 25 bytes, and that is the size the UI entry
        ' is expected to report.
        Assert.Equal(CUInt("user interface, new build".Length), changed.DeploymentSize)
        Assert.Equal("Sub\Helper.dll", differences("Sub\Helper.dll").DeploymentPath)
    End Sub

    <Fact>
    Public Sub UpdateFinishedNoticeIsPosted()
        ' The site prints each notice it receives, so the test looks for it in the collected
        ' output.
        OnlineUpdate.MarkUpdateFinished(41, 5, "10.2.4")
        Assert.Contains("Update finished: HID=41 BID=5 VER=10.2.4", _site.OutputText())
        ' Form values are encoded, so a version with build metadata arrives whole.
        OnlineUpdate.MarkUpdateFinished(42, 5, "10.2.5+7")
        Assert.Contains("Update finished: HID=42 BID=5 VER=10.2.5+7", _site.OutputText())
    End Sub

End Class
