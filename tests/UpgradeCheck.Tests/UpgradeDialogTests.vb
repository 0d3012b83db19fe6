Imports System.Threading
Imports Zalnevel.UpgradeCheck
Imports Zalnevel.UpgradeCheck.UpgradeCheck
Imports CheckDialog = Zalnevel.UpgradeCheck.Forms.UpgradeCheck

''' <summary>The "Check Upgrade Compatibility" dialog and its update path, through the real forms.</summary>
Public Class UpgradeDialogTests

    ''' <summary>A rule of the caller's own, for a requirement this machine cannot produce.</summary>
    Private Class FixedRule
        Implements IVersionCheckRule
        ''' <summary>
        ''' Returned unchanged by every CheckVersion call, so a test can set any name, minimum and
        ''' installed versions.
        ''' </summary>
        Public Result As VersionCheckResult
        Public Function CheckVersion() As VersionCheckResult Implements IVersionCheckRule.CheckVersion
            Return Result
        End Function
    End Class

    Private Shared Function Versions(ParamArray values As String()) As Dictionary(Of String, Version)
        ' The keys are positional placeholders: Versions("4.7.2") gives {"v0": 4.7.2}.
        Return values.Select(Function(v, i) New KeyValuePair(Of String, Version)("v" & i, New Version(v))).ToDictionary(Function(p) p.Key, Function(p) p.Value)
    End Function

    Private Shared Function Check(ParamArray rules As IVersionCheckRule()) As UpgradeCheckResult
        ' Runs the real checker over the rules in the order given and returns its combined result,
        ' or Nothing when there are no rules.
        Return New UpgradeRequirementChecker(rules).CheckUpgradeRequirements()
    End Function

    ''' <summary>
    ''' The names follow the outcome the tests expect for each rule: its tile is green, amber or
    ''' red, and the overall status follows too.
    ''' </summary>
    Private Shared ReadOnly Pass As IVersionCheckRule = New DotNetVersionCheck(Versions("4.7.2"))
    ''' <summary>
    ''' Installed 11.0.2100 is below the 11.3.6500 that the dialog shows as required, which gives
    ''' the amber warning.
    ''' </summary>
    Private Shared ReadOnly Warn As IVersionCheckRule = New SqlNativeClientVersionCheck(Versions("11.0.2100"))
    Private Shared ReadOnly Fail As IVersionCheckRule = New CrystalRuntimeVersionCheck(Versions("13.0.20.2343"))
    ''' <summary>
    ''' Expected colours of pixel (2, 2) in the result images, compared with alpha 255.
    ''' </summary>
    Private Shared ReadOnly Green As Color = Color.FromArgb(40, 160, 60)
    Private Shared ReadOnly Amber As Color = Color.FromArgb(230, 170, 20)
    Private Shared ReadOnly Red As Color = Color.FromArgb(200, 40, 40)

    Private Shared Function Tile(image As Object) As Color
        ' Samples a pixel just inside the corner. Rebuilding the colour from R, G and B forces
        ' alpha to 255, so it compares equal to the constants above whatever the image's alpha is.
        Dim pixel = DirectCast(image, Bitmap).GetPixel(2, 2)
        Return Color.FromArgb(pixel.R, pixel.G, pixel.B)
    End Function

    <Fact>
    Public Sub DialogListsEachRequirementWithItsImage()
        Dim driver As New DialogDriver()
        Using dialog As New CheckDialog(Check(Pass, Warn, Fail))
            driver.ShowDialog(dialog,
                Sub()
                    ' "Grid1" is a container, and the table is its only direct DataGridView child.
                    Dim table = DialogDriver.Find(Of Control)(dialog, "Grid1").Controls.OfType(Of DataGridView)().Single()
                    Assert.Equal({"Name", "Installed", "Required", "Pass"}, table.Columns.Cast(Of DataGridViewColumn)().Select(Function(c) c.HeaderText))
                    Assert.True(table.Columns(0).HeaderCell.Style.Font.Bold)
                    Dim rows = table.Rows.Cast(Of DataGridViewRow)().ToList()
                    ' Only Name, Installed and Required are compared as text. The fourth cell
                    ' holds an image, which is checked by colour below.
                    Assert.Equal({".NET Framework", "4.7.2", "4.7.2"}, rows(0).Cells.Cast(Of DataGridViewCell)().Take(3).Select(Function(c) c.Value))
                    Assert.Equal({"SQL Native Client", "11.0.2100", "11.3.6500"}, rows(1).Cells.Cast(Of DataGridViewCell)().Take(3).Select(Function(c) c.Value))
                    ' One row per rule, in the order the rules were passed.
                    Assert.Equal({Green, Amber, Red}, rows.Select(Function(r) Tile(r.Cells(3).Value)))

                    ' A single failing rule makes the whole status "Fail!", even with a passing
                    ' rule listed first.
                    Assert.Equal("Fail!", DialogDriver.Find(Of Control)(dialog, "lblStatus").Text)
                    Assert.Equal(Red, Tile(DialogDriver.Find(Of PictureBox)(dialog, "PictureBox1").Image))
                    Dim architecture = DialogDriver.Find(Of DevExpress.XtraEditors.LabelControl)(dialog, "lblArchitecture")
                    ' The expected text depends on the machine running the test.
                    Assert.Equal("Operating System Architecture: " & If(Environment.Is64BitOperatingSystem, "x64 (64 bit)", "x86 (32 bit)"), architecture.DisplayText)
                    ' Escape is delivered through the protected OnKeyDown. The dialog must close
                    ' itself on it, or ShowDialog never returns and the Visible check that follows
                    ' cannot run.
                    DialogDriver.Raise(dialog, "OnKeyDown", New KeyEventArgs(Keys.Escape))
                End Sub)
            Assert.False(dialog.Visible)
        End Using
        ' Showing and closing the dialog raised no message box.
        Assert.Empty(driver.Messages)
    End Sub

    <Fact>
    Public Sub StatusFollowsTheOverallResultAndExitCloses()
        ' The last case is built by hand with no requirements and an Information result. It shows
        ' "Fail!" too, so only Success and Warning get their own text.
        Dim cases = {Tuple.Create("Pass!", Check(Pass)), Tuple.Create("Warning!", Check(Pass, Warn)), Tuple.Create("Fail!", Check(Warn, Fail)),
                     Tuple.Create("Fail!", New UpgradeCheckResult With {.Requirements = New List(Of VersionCheckResult), .OverallResult = UpgradeOverallResult.Information})}
        For Each item In cases
            Using dialog As New CheckDialog(item.Item2)
                Dim status As String = Nothing
                ' The status is captured inside the steps because the form is gone once they end.
                Call New DialogDriver().ShowDialog(dialog,
                    Sub()
                        status = DialogDriver.Find(Of Control)(dialog, "lblStatus").Text
                        ' Exit is what closes the dialog here. Without it ShowDialog would not
                        ' return.
                        DialogDriver.Find(Of Button)(dialog, "btnExit").PerformClick()
                    End Sub)
                Assert.Equal(item.Item1, status)
            End Using
        Next
    End Sub

    <Fact>
    Public Sub NotificationsAskOnLoadUnlessTheResultIsSuccess()
        ' "No" answers the notification's question. The message is recorded before the answer is
        ' clicked.
        Dim driver As New DialogDriver With {.Answer = "No"}
        Using dialog As New CheckDialog(Check(Warn), enableStage1Notifications:=True)
            ' The steps close the dialog at once, so any recorded message comes from the dialog's
            ' own start-up code.
            driver.ShowDialog(dialog, AddressOf dialog.Close)
        End Using
        Assert.StartsWith("Important Updates Required: Due to upcoming Microsoft security updates", Assert.Single(driver.Messages))

        driver.Messages.Clear()
        Using dialog As New CheckDialog(Check(Fail), True, True)
            Dim back As Color
            driver.ShowDialog(dialog, Sub()
                                          back = dialog.BackColor
                                          dialog.Close()
                                      End Sub)
            ' With a failing result and both flags on, the form's back colour is (180, 90, 85)
            ' while it is shown.
            Assert.Equal(Color.FromArgb(180, 90, 85), back)
        End Using
        Assert.StartsWith("Critical Updates Required: As a result of mandatory", Assert.Single(driver.Messages))

        driver.Messages.Clear()
        Using dialog As New CheckDialog(Check(Pass), True, True)
            driver.ShowDialog(dialog, AddressOf dialog.Close)
        End Using
        ' A passing result raises no notification even with notifications enabled.
        Assert.Empty(driver.Messages)
    End Sub

    <Fact>
    Public Sub HelpLinkOpensTheSupportAddress()
        Using dialog As New CheckDialog(Check(Pass))
            Dim opened As Object = Nothing
            Call New DialogDriver().ShowDialog(dialog,
                Sub()
                    Dim link = DialogDriver.Find(Of DevExpress.XtraEditors.HyperLinkEdit)(dialog, "hyperlinkHelp")
                    Assert.Equal("Click here for more information or help understanding results", link.Text)
                    ' Setting Handled stops the edit from opening the address itself and captures
                    ' it instead.
                    AddHandler link.OpenLink, Sub(sender, e)
                                                  opened = e.EditValue
                                                  e.Handled = True
                                              End Sub
                    ' The click goes through the protected OnLinkClicked with the control's first
                    ' link.
                    DialogDriver.Raise(link, "OnLinkClicked", New LinkLabelLinkClickedEventArgs(link.Links(0)))
                    dialog.Close()
                End Sub)
            Assert.StartsWith("http://support.example/compatibility-check-10-3", CStr(opened))
        End Using
    End Sub

    <Fact>
    Public Sub UpdateExplainsWhenNoDownloadIsNeeded()
        ' Installed 6.1.7600 is below the 6.1.7601 minimum, so this rule fails. Its name appears
        ' in the second message.
        Dim windows As New FixedRule With {.Result = New VersionCheckResult With {.Name = "Windows 7", .MinimumRequiredVersion = New Version(6, 1, 7601),
                                                                                  .InstalledVersions = Versions("6.1.7600")}}
        Dim driver As New DialogDriver()
        ' Both results are driven through Update: one that passes, and one that also holds the
        ' Windows and Crystal rules. Each leads to a "No Update Required" box rather than a
        ' download.
        For Each result In {Check(Pass), Check(Pass, windows, Fail)}
            Using dialog As New CheckDialog(result)
                driver.ShowDialog(dialog, Sub()
                                              DialogDriver.Find(Of Button)(dialog, "btnUpdate").PerformClick()
                                              dialog.Close()
                                          End Sub)
            End Using
        Next
        ' Exactly one message for each of the two dialogs.
        Assert.Equal(2, driver.Messages.Count)
        Assert.Equal("No Update Required: All framework requirements are currently met.", driver.Messages(0))
        Assert.StartsWith("No Update Required: Future Zalnevel updates will require Windows 7 Service Pack 1", driver.Messages(1))
    End Sub

    <Fact>
    Public Sub UpdateDownloadsAndStartsTheUpdater()
        ' Reads the executable built by the UpdaterProbe project, four folders up from this test's
        ' output folder, so that project must be built in Debug for net48 first.
        Dim probe = File.ReadAllBytes(Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "../../../../UpdaterProbe/bin/Debug/net48/UpdaterProbe.exe")))
        ' A fresh folder for each run, so files from an earlier run cannot already be there.
        Dim folder = Path.Combine(Path.GetTempPath(), "upgrade-tests", Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(folder)
        Dim previous = Directory.GetCurrentDirectory()
        ' Port 5095 must be free. Every /updates/ path returns the probe bytes.
        Using server As New FileServer(5095, probe)
            File.WriteAllBytes(Path.Combine(folder, "Zalnevel.exe"), New Byte() {})
            File.WriteAllText(Path.Combine(folder, "Zalnevel.exe.config"),
                              $"<?xml version=""1.0""?><configuration><appSettings><add key=""FrameworkInstallerAddress"" value=""{server.Url}/"" /></appSettings></configuration>")
            ' The download lands here, and the probe writes its mark into its own current
            ' directory. Finally restores the old directory so that later tests do not run inside
            ' this folder.
            Directory.SetCurrentDirectory(folder)
            Try
                Dim driver As New DialogDriver()
                Using dialog As New CheckDialog(Check(Pass, Fail))
                    ' The steps do not close the dialog, so clicking Update with a failing result
                    ' must close it.
                    driver.ShowDialog(dialog, Sub() DialogDriver.Find(Of Button)(dialog, "btnUpdate").PerformClick())
                    Assert.False(dialog.Visible)
                End Using
                Assert.Empty(driver.Messages)
            Finally
                Directory.SetCurrentDirectory(previous)
            End Try
            ' Exactly one download request reached the server.
            Assert.Equal(1, server.Requests)
        End Using
        Assert.Equal(probe, File.ReadAllBytes(Path.Combine(folder, "ZalnevelFrameworkUpdate.exe")))
        Dim started = Path.Combine(folder, "ZalnevelFrameworkUpdate.started")
        ' The probe runs as its own process, so its mark may appear after the dialog has closed.
        ' This waits up to 100 × 100 ms, that is 10 seconds.
        For attempt = 1 To 100
            If File.Exists(started) Then Exit For
            Thread.Sleep(100)
        Next
        Assert.True(File.Exists(started))

        ' A task that fails in the wait window reaches the caller, whose handler shows it.
        Dim failure = Assert.Throws(Of InvalidOperationException)(Sub() Forms.WaitForm.ShowDialog("Downloading...", "Download Progress", Sub() Throw New InvalidOperationException("download failed")))
        ' The exception keeps its own type and message when it reaches the caller.
        Assert.Equal("download failed", failure.Message)
    End Sub

    <Fact>
    Public Sub DownloadHelperKeepsOrReplacesAnExistingFile()
        ' A random name in the temp folder, so no file exists there before the first download.
        Dim target = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N") & ".exe")
        Using server As New FileServer(5096, New Byte() {1, 2, 3})
            Dim helper As New FileDownloadHelper()
            Assert.Equal(FileDownloadHelper.FileDownloadResult.Success, helper.Download(server.Url & "/file.exe", target))
            Assert.Equal(New Byte() {1, 2, 3}, File.ReadAllBytes(target))

            File.WriteAllBytes(target, New Byte() {9})
            ' An existing file is kept without contacting the server: Requests stays at 1.
            Assert.Equal(FileDownloadHelper.FileDownloadResult.FileAlreadyExists, helper.Download(server.Url & "/file.exe", target))
            Assert.Equal(New Byte() {9}, File.ReadAllBytes(target))
            Assert.Equal(1, server.Requests)

            helper.Overwrite = True
            ' With Overwrite set, the same target is replaced by the served bytes.
            Assert.Equal(FileDownloadHelper.FileDownloadResult.Success, helper.Download(server.Url & "/file.exe", target))
            Assert.Equal(New Byte() {1, 2, 3}, File.ReadAllBytes(target))
        End Using
        ' With the server gone the download fails, and says so.
        Assert.Equal(FileDownloadHelper.FileDownloadResult.DownloadError, New FileDownloadHelper().Download("http://127.0.0.1:5096/updates/file.exe", target & ".new"))
        ' After the server is disposed the port no longer answers, and the failed download leaves
        ' no file at its target.
        Assert.False(File.Exists(target & ".new"))
    End Sub

End Class
