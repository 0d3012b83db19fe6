Imports DevExpress.XtraEditors
Imports DevExpress.XtraGrid
Imports DevExpress.XtraGrid.Views
Imports DevExpress.XtraGrid.Views.Grid
Imports DevExpress.XtraGrid.Views.Base
Imports System.ComponentModel
Imports System.Configuration
Imports Zalnevel.UpgradeCheck.UpgradeCheck

Namespace Forms
''' <summary>
''' Shows the outcome of a framework requirement check in a grid, and can download and start an
''' updater when the requirements are not met. The constructor stores the check result and, for a
''' non-success result, picks a notification stage and its prompt text. The Load handler binds the
''' requirements to the grid, styles it with the shared grid helpers, sets the status icon and, at
''' stage 1 or 2, asks whether to update. Updating goes through btnUpdate_Click. It downloads the
''' updater inside a wait dialog using DownloadFrameworkInstallPackage and GetDownloadUrl, and
''' starts it only if the download set the shared _canRun flag.
''' </summary>
Public NotInheritable Class UpgradeCheck
    ''' <summary>
    ''' Set only by DownloadFrameworkInstallPackage after a successful or already-present download,
    ''' and read by btnUpdate_Click to decide whether to start the updater. It is reset there in
    ''' Finally, so each click needs a fresh download result.
    ''' </summary>
    Private _canRun As Boolean = False
    ''' <summary>
    ''' Relative file name used both as the download target and as the file passed to Process.Start,
    ''' so both resolve against the same current directory.
    ''' </summary>
    Private Const FRAMEWORK_UPDATE_FILE As String = "ZalnevelFrameworkUpdate.exe"
    ''' <summary>
    ''' These ReadOnly fields can still be assigned in the constructor; they stay Disabled and empty
    ''' when the check succeeded or no stage flag was passed.
    ''' </summary>
    Private ReadOnly CurrentNotificationStage As NotificationStage = NotificationStage.Disabled
    Private ReadOnly UpgradeNotificationTitle As String = String.Empty
    Private ReadOnly UpgradeNotificationMessage As String = String.Empty
    ''' <summary>
    ''' Applied to the form and the help hyperlink only at stage 2.
    ''' </summary>
    Private ReadOnly CriticalBackColor As Color = Color.FromArgb(180, 90, 85)

    Private _Result As UpgradeCheckResult
    Private ReadOnly Property Result As UpgradeCheckResult
        Get
            Return _Result
        End Get
    End Property

    ''' <summary>
    ''' Starts as Failure, but the constructor always overwrites it with the result's own overall
    ''' value.
    ''' </summary>
    Private _OverallResult As UpgradeOverallResult = UpgradeOverallResult.Failure
    Public ReadOnly Property OverallResult As UpgradeOverallResult
        Get
            Return _OverallResult
        End Get
    End Property

    Private Const SupportLink = "http://support.example/compatibility-check-10-3?utm_source=App&utm_medium=InApp&utm_campaign=CompatibilityCheck"

    ''' <summary>
    ''' Both flags are ignored when the result is Success. If both are True, the stage 2 block runs
    ''' last, and its title, message and stage replace the stage 1 values.
    ''' </summary>
    Public Sub New(ByVal result As UpgradeCheckResult, Optional enableStage1Notifications As Boolean = False, Optional enableStage2Notifications As Boolean = False)
        Me._Result = result
        Me._OverallResult = result.OverallResult

        If (result.OverallResult <> UpgradeOverallResult.Success) Then
            If (enableStage1Notifications) Then
                UpgradeNotificationTitle = "Important Updates Required"
                UpgradeNotificationMessage = $"Due to upcoming Microsoft security updates, all Zalnevel computers must be running a current and fully-updated version of Microsoft Windows. Computers running Windows XP or Vista will no longer be compatible with Zalnevel and will need to be replaced. Window 7, 8, and 10 can be updated and brought into compliance. Please update your computer now. Thank you.{Environment.NewLine}{Environment.NewLine}Please note, this may take several minutes to complete.{Environment.NewLine}{Environment.NewLine}Would you like to Update Now?"
                CurrentNotificationStage = NotificationStage.Stage1
            End If
            If (enableStage2Notifications) Then
                UpgradeNotificationTitle = "Critical Updates Required"
                UpgradeNotificationMessage = $"As a result of mandatory Microsoft and Zalnevel security requirements, we have identified some components on this computer that must be updated to continue running Zalnevel. Please update your computer now. Thank you.{Environment.NewLine}{Environment.NewLine}Please note, this may take several minutes to complete.{Environment.NewLine}{Environment.NewLine}Would you like to Update Now?"
                CurrentNotificationStage = NotificationStage.Stage2
            End If
        End If
        ' This call is required by the designer.
        InitializeComponent()

        ' Images are assigned after InitializeComponent because the buttons do not exist before it
        ' runs.
        btnExit.Image = My.Resources.ExitForm_24
        btnUpdate.Image = My.Resources.Download_from_Web_24_h_p
        ' Add any initialization after the InitializeComponent() call.

    End Sub

    ''' <summary>
    ''' Any exception while filling the form is shown with its full text, and the form is closed
    ''' rather than left partly built.
    ''' </summary>
    Private Sub UpgradeCheck_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Try
            Grid1.DataSource = Result.Requirements
            ' Only Warning and Success have their own icon and text; Failure or any other value
            ' falls to the red Fail! state.
            Select Case OverallResult
                Case UpgradeOverallResult.Warning
                    PictureBox1.Image = My.Resources.AlertOrWarning1_48
                    lblStatus.Text = "Warning!"
                Case UpgradeOverallResult.Success
                    PictureBox1.Image = My.Resources.GreenCheckmark_48
                    lblStatus.Text = "Pass!"
                Case Else
                    PictureBox1.Image = My.Resources.RedDelete_48
                    lblStatus.Text = "Fail!"
            End Select

            ' Order matters here. SetupGridControl first applies the shared look, including a
            ' plain focused-row colour and a row focus rectangle. The lines after it switch
            ' GridView1 to a cell focus rectangle, and HighlightFocusedRow then repaints the
            ' focused row in the highlight colours.
            SetupGridControl(Grid1)

            Me.GridView1.OptionsSelection.EnableAppearanceFocusedCell = False
            Me.GridView1.OptionsSelection.EnableAppearanceFocusedRow = True
            Me.GridView1.FocusRectStyle = DrawFocusRectStyle.CellFocus
            Me.GridView1.OptionsView.ShowIndicator = False

            HighlightFocusedRow(GridView1)

            ' Defaults to 32-bit and switches only when the helper reports a 64-bit operating
            ' system.
            Dim currentString As String = "x86 (32 bit)"
            Dim systemArchitecture As New OperatingSystemArchitecture()
            If systemArchitecture.Is64BitOperatingSystem Then
                currentString = "x64 (64 bit)"
            End If

            ' HTML strings must be enabled for the bold tags in the text to render as bold instead
            ' of appearing literally.
            lblArchitecture.AllowHtmlString = True
            lblArchitecture.Text = $"Operating System Architecture: <b>{currentString}</b>"

            ' Columns are sized before the prompt, so the grid is already laid out behind the
            ' modal question.
            GridView1.BestFitColumns()
            ' Both stages ask the same Yes/No question; stage 2 also recolours the form. Answering
            ' Yes calls btnUpdate_Click directly, so a started updater can close the form from
            ' inside Load through btnExit.PerformClick.
            Select Case CurrentNotificationStage
                Case NotificationStage.Stage1
                    Dim answer As DialogResult = MessageBox.Show(UpgradeNotificationMessage, UpgradeNotificationTitle, MessageBoxButtons.YesNo, MessageBoxIcon.Question)
                    If (answer = DialogResult.Yes) Then
                        btnUpdate_Click(Me, e)
                    End If
                Case NotificationStage.Stage2
                    Me.BackColor = CriticalBackColor
                    hyperlinkHelp.BackColor = CriticalBackColor
                    Dim answer As DialogResult = MessageBox.Show(UpgradeNotificationMessage, UpgradeNotificationTitle, MessageBoxButtons.YesNo, MessageBoxIcon.Question)
                    If (answer = DialogResult.Yes) Then
                        btnUpdate_Click(Me, e)
                    End If
                Case NotificationStage.Disabled
                    ' Do nothing
            End Select
        Catch ex As Exception
            Dim message As String = ex.ToString()
            MessageBox.Show($"An unexpected error occurred.{Environment.NewLine}{Environment.NewLine}{message}", "Unexpected Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Me.Close()
        End Try
    End Sub

    Private Sub UpgradeCheck_KeyDown(sender As Object, e As KeyEventArgs) Handles MyBase.KeyDown
        If (e.KeyCode = Keys.Escape) Then
            Me.Close()
        End If
    End Sub

    Private Sub btnExit_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnExit.Click
        Me.Close()
    End Sub

    ''' <summary>
    ''' Supplies the image for the unbound status column, row by row. Met requirements get a check
    ''' mark; unmet ones get a warning icon when flagged to be treated as warnings, otherwise a red
    ''' cross. A null row leaves the cell empty, and other columns are untouched.
    ''' </summary>
    Private Sub GridView1_CustomUnboundColumnData(ByVal sender As Object, ByVal e As DevExpress.XtraGrid.Views.Base.CustomColumnDataEventArgs) Handles GridView1.CustomUnboundColumnData
        If e.Column Is Me.colStatus Then
            Dim item = CType(e.Row, VersionCheckResult)
            If item IsNot Nothing Then
                If item.MeetsRequirement Then
                    e.Value = My.Resources.GreenCheckmark_16
                Else
                    If item.TreatFailureAsWarning Then
                        e.Value = My.Resources.AlertOrWarning1_16
                    Else
                        e.Value = My.Resources.RedDelete_16
                    End If
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Replaces the value the hyperlink would open with the support address constant, so the
    ''' displayed link text does not decide the target.
    ''' </summary>
    Private Sub hyperlinkHelp_OpenLink(sender As Object, e As DevExpress.XtraEditors.Controls.OpenLinkEventArgs) Handles hyperlinkHelp.OpenLink
        If e IsNot Nothing Then
            e.EditValue = SupportLink
        End If
    End Sub

    ''' <summary>
    ''' Checks run in order. A Success result only informs the user. Any unmet requirement whose
    ''' name contains Windows shows a message and returns without downloading. Only after both
    ''' checks is the download attempted.
    ''' </summary>
    Private Sub btnUpdate_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnUpdate.Click
        If (OverallResult = UpgradeOverallResult.Success) Then
            XtraMessageBox.Show(Me, "All framework requirements are currently met.", "No Update Required", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If
        For Each item In Result.Requirements
            If item.Name.Contains("Windows") AndAlso Not item.MeetsRequirement Then
                XtraMessageBox.Show(Me, "Future Zalnevel updates will require Windows 7 Service Pack 1 or Windows 8.1 (or higher), or Windows Server 2008 R2 Service Pack 1 (or higher). Click link for more information.", "No Update Required", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                Return
            End If
        Next
        Dim closeDialog As Boolean = False
        Try
            ' Both buttons are disabled during the modal download and re-enabled in Finally,
            ' whether the download, the process start or anything else fails.
            btnUpdate.Enabled = False
            btnExit.Enabled = False
            ' WaitForm.ShowDialog runs DownloadFrameworkInstallPackage while showing the progress
            ' caption; its outcome reaches this method only through _canRun.
            WaitForm.ShowDialog("Downloading framework updater...", "Download Progress", AddressOf DownloadFrameworkInstallPackage)
            If _canRun Then
                Process.Start(FRAMEWORK_UPDATE_FILE)
                closeDialog = True
            End If
        Catch ex As Exception
            XtraMessageBox.Show("An unexpected error was encountered: " & ex.Message, "btnUpdate_Click", MessageBoxButtons.OK, MessageBoxIcon.Error)
        Finally
            _canRun = False
            btnUpdate.Enabled = True
            btnExit.Enabled = True
        End Try
        ' Finally has already re-enabled btnExit, so once the updater process has started, this
        ' closes the form through the exit button.
        If closeDialog AndAlso btnExit.Enabled Then
            btnExit.PerformClick()
        End If
    End Sub

    ''' <summary>
    ''' Builds the updater address from the configured base, trimming all trailing slashes so
    ''' exactly one separates base and file name. For example, bases "a/b", "a/b/" and "a/b//" all
    ''' give "a/b/" followed by the file name.
    ''' </summary>
    Private Sub DownloadFrameworkInstallPackage()
        Dim url As String = $"{GetDownloadUrl().TrimEnd("/"c)}/{FRAMEWORK_UPDATE_FILE}"
        Dim helper As New FileDownloadHelper()

        ' DoEvents lets pending window messages be processed before the download call.
        Application.DoEvents()
        ' Errors are reported inside this method and leave _canRun False, so btnUpdate_Click will
        ' not start anything. A file that already exists is accepted as runnable, just like a
        ' fresh download.
        Try
            Dim result As FileDownloadHelper.FileDownloadResult = helper.Download(url, FRAMEWORK_UPDATE_FILE)
            If result = FileDownloadHelper.FileDownloadResult.FileAlreadyExists OrElse result = FileDownloadHelper.FileDownloadResult.Success Then
                _canRun = True
            End If
        Catch ex As Exception
            XtraMessageBox.Show("An unexpected error was encountered: " + ex.Message, "frmUpgradeCheck.DownloadFrameworkInstallPackage", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Returns the built-in default address unless an app setting named FrameworkInstallerAddress
    ''' is found. The configuration comes from the named executable in the current directory when
    ''' that file exists, otherwise from the running application's own configuration. Any failure
    ''' while opening or reading it is swallowed, and the default is returned.
    ''' </summary>
    Private Function GetDownloadUrl() As String
        Dim defaultUpdateUrl As String = "http://cdn.example/v10Deployment/10-3-Upgrade"

        Try
            Dim config As System.Configuration.Configuration
            Dim zalnevelConfigPath As String = System.IO.Path.Combine(System.IO.Directory.GetCurrentDirectory(), "Zalnevel.exe")
            If (System.IO.File.Exists(zalnevelConfigPath)) Then
                ' get the configuration file app.config for Zalnevel.exe
                config = System.Configuration.ConfigurationManager.OpenExeConfiguration(zalnevelConfigPath)
            Else
                ' get the configuration file app.config for application running Zalnevel.exe
                config = System.Configuration.ConfigurationManager.OpenExeConfiguration(System.Configuration.ConfigurationUserLevel.None)
            End If
            If config IsNot Nothing Then
                Dim setting As KeyValueConfigurationElement = config.AppSettings.Settings("FrameworkInstallerAddress")
                If setting IsNot Nothing Then
                    defaultUpdateUrl = setting.Value
                End If
            End If
        Catch
        End Try
        Return defaultUpdateUrl
    End Function

    ''' <summary>
    ''' Disabled is the default. Stage1 shows a plain prompt; Stage2 shows the prompt plus the
    ''' critical background colour.
    ''' </summary>
    Public Enum NotificationStage
        Disabled = 0
        Stage1 = 1
        Stage2 = 2
    End Enum

    ''' <summary>
    ''' Applies SetupGridView to every view registered in the grid, so master and detail views share
    ''' one look; a null grid throws ArgumentNullException.
    ''' </summary>
    Public Shared Sub SetupGridControl(ByVal grid As GridControl)
        If (grid Is Nothing) Then
            Throw New ArgumentNullException("grid")
        End If

        For Each view As Grid.GridView In grid.ViewCollection
            SetupGridView(view)
        Next view
    End Sub

    ''' <summary>
    ''' Sets fixed behaviour and colours on one view. Column moving, filtering, grouping, sorting,
    ''' resizing and menus are all turned off. Row states share the skin background, so the focused
    ''' row stands out only if HighlightFocusedRow is called afterwards.
    ''' </summary>
    Private Shared Sub SetupGridView(ByVal view As GridView)
        If (view Is Nothing) Then
            Throw New ArgumentOutOfRangeException("view")
        End If

        view.FocusRectStyle = Grid.DrawFocusRectStyle.RowFocus
        view.RowHeight = 22

        view.OptionsView.ShowButtonMode = ShowButtonModeEnum.ShowForFocusedCell
        view.ScrollStyle = Grid.ScrollStyleFlags.LiveVertScroll

        view.VertScrollVisibility = Base.ScrollVisibility.Always
        view.OptionsBehavior.AutoSelectAllInEditor = False

        view.OptionsBehavior.CacheValuesOnRowUpdating = DevExpress.Data.CacheRowValuesMode.Disabled

        view.OptionsCustomization.AllowColumnMoving = False
        view.OptionsCustomization.AllowFilter = False
        view.OptionsCustomization.AllowGroup = False
        view.OptionsCustomization.AllowSort = False
        view.OptionsCustomization.AllowColumnResizing = False

        ' Detail views keep an always-visible vertical scroll bar and allow one expanded master
        ' row at a time; top-level views show the scroll bar only when needed and hide detail
        ' tabs.
        If view.IsDetailView Then
            view.OptionsDetail.AllowExpandEmptyDetails = True
            view.OptionsDetail.AllowOnlyOneMasterRowExpanded = True
        Else
            view.OptionsDetail.ShowDetailTabs = False
            view.VertScrollVisibility = DevExpress.XtraGrid.Views.Base.ScrollVisibility.Auto
        End If

        view.OptionsFilter.AllowFilterEditor = False
        view.OptionsFilter.AllowAutoFilterConditionChange = DevExpress.Utils.DefaultBoolean.False

        view.OptionsMenu.EnableColumnMenu = False
        view.OptionsMenu.EnableFooterMenu = False
        view.OptionsMenu.EnableGroupPanelMenu = False

        view.OptionsNavigation.EnterMoveNextColumn = True

        view.OptionsPrint.ExpandAllDetails = True
        view.OptionsPrint.PrintDetails = True

        view.OptionsView.RowAutoHeight = True
        view.OptionsView.ShowFilterPanelMode = Base.ShowFilterPanelMode.Never
        view.OptionsView.ShowGroupPanel = False

        view.Appearance.Row.BackColor = SkinsHelper.GridViewBackColor
        view.Appearance.FocusedRow.BackColor = SkinsHelper.GridViewBackColor
        view.Appearance.HideSelectionRow.BackColor = SkinsHelper.GridViewBackColor
        view.Appearance.FocusedCell.BackColor = SkinsHelper.GridViewBackColor
        view.Appearance.Empty.BackColor = SkinsHelper.GridViewBackColor

        view.Appearance.Row.ForeColor = Color.Black
        view.Appearance.FocusedRow.ForeColor = Color.Black
        view.Appearance.SelectedRow.ForeColor = Color.Black
        view.Appearance.FocusedCell.ForeColor = Color.Black
        view.Appearance.HideSelectionRow.ForeColor = Color.Black

        view.Appearance.FixedLine.BackColor = SkinsHelper.GridBorder
        view.Appearance.HorzLine.BackColor = SkinsHelper.GridBorder
        view.Appearance.VertLine.BackColor = SkinsHelper.GridBorder

        Dim containsSpinEdit As Boolean = False

        ' Each header font is replaced with a bold copy of itself, and a blank caption hides that
        ' column's header text.
        For index As Integer = 0 To view.Columns.Count - 1
            Dim font As Font = view.Columns(index).AppearanceHeader.Font
            view.Columns(index).AppearanceHeader.Font = New Font(font, FontStyle.Bold)

            If view.Columns(index).Caption = String.Empty Then
                view.Columns(index).OptionsColumn.ShowCaption = False
            End If

            ' Once one spin editor column is found, the check stops; editors for the whole view
            ' then open on mouse-up.
            If Not containsSpinEdit AndAlso view.Columns(index).ColumnEdit IsNot Nothing AndAlso TypeOf view.Columns(index).ColumnEdit Is Repository.RepositoryItemBaseSpinEdit Then
                containsSpinEdit = True
            End If
        Next index

        If containsSpinEdit Then
            view.OptionsBehavior.EditorShowMode = DevExpress.Utils.EditorShowMode.MouseUp
        End If

    End Sub

    ''' <summary>
    ''' Gives the focused, selected and hide-selection rows and the focused cell the skin highlight
    ''' colours, then redraws the focused row. BeginUpdate and EndUpdate wrap the changes so they
    ''' apply together, and EndUpdate sits in Finally so the update lock is released even if a
    ''' setter throws. A null view throws ArgumentNullException.
    ''' </summary>
    Public Shared Sub HighlightFocusedRow(ByVal gridView As DevExpress.XtraGrid.Views.Grid.GridView)
        If gridView Is Nothing Then
            Throw New ArgumentNullException("gridView")
        End If

        Dim rowBackColor As Color = SkinsHelper.HighlightedItem

        ' format the appearance
        gridView.Appearance.BeginUpdate()

        Try
            ' Specifies the focus row and hide selection row's appearance background color
            gridView.Appearance.FocusedRow.BackColor = rowBackColor
            gridView.Appearance.HideSelectionRow.BackColor = rowBackColor
            gridView.Appearance.FocusedCell.BackColor = rowBackColor
            gridView.Appearance.SelectedRow.BackColor = rowBackColor

            If rowBackColor = SkinsHelper.HighlightedItem Then
                gridView.Appearance.FocusedRow.ForeColor = SkinsHelper.HighlightedText
                gridView.Appearance.HideSelectionRow.ForeColor = SkinsHelper.HighlightedText
                gridView.Appearance.FocusedCell.ForeColor = SkinsHelper.HighlightedText
                gridView.Appearance.SelectedRow.ForeColor = SkinsHelper.HighlightedText
            Else
                gridView.Appearance.FocusedRow.ForeColor = Color.Black
                gridView.Appearance.HideSelectionRow.ForeColor = Color.Black
                gridView.Appearance.FocusedCell.ForeColor = Color.Black
                gridView.Appearance.SelectedRow.ForeColor = Color.Black
            End If

            ' redraw the focused row
            gridView.RefreshRow(gridView.FocusedRowHandle)
        Finally
            gridView.Appearance.EndUpdate()
        End Try

    End Sub


End Class
End Namespace
