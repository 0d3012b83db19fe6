' Stand-in for the DevExpress grid control and its grid view that the upgrade-check dialog uses,
' built on plain System.Windows.Forms with only the members the dialog calls.

Imports DevExpress.Data
Imports DevExpress.Utils
Imports DevExpress.XtraEditors.Repository
Imports DevExpress.XtraGrid.Columns
Imports DevExpress.XtraGrid.Views.Base
Imports DevExpress.XtraGrid.Views.Grid

' Stand-in for DevExpress.XtraGrid (see Utils.vb): the grid shows one row per item of its data
' source, with the main view's visible columns in VisibleIndex order.

Namespace Global.DevExpress.XtraGrid

    Public Class GridControl
        Inherits UserControl
        Implements ISupportInitialize

        Private _dataSource As Object
        Private _mainView As BaseView

        ''' <summary>The table that shows the rows.</summary>
        Friend ReadOnly Property Table As New DataGridView With {
            .Dock = DockStyle.Fill, .ReadOnly = True, .AllowUserToAddRows = False, .AllowUserToDeleteRows = False,
            .AllowUserToResizeRows = False, .RowHeadersVisible = False, .BackgroundColor = SystemColors.Window,
            .SelectionMode = DataGridViewSelectionMode.FullRowSelect, .MultiSelect = False, .BorderStyle = BorderStyle.None}

        Public ReadOnly Property ViewCollection As New List(Of BaseView)
        Public ReadOnly Property RepositoryItems As New List(Of RepositoryItem)

        Public Sub New()
            Controls.Add(Table)
        End Sub

        Public Property MainView As BaseView
            Get
                Return _mainView
            End Get
            Set(value As BaseView)
                _mainView = value
                Refill()
            End Set
        End Property

        Public Property DataSource As Object
            Get
                Return _dataSource
            End Get
            Set(value As Object)
                _dataSource = value
                Refill()
            End Set
        End Property

        ''' <summary>Rebuilds the table from the data source through the main view.</summary>
        Friend Sub Refill()
            Dim view = TryCast(_mainView, GridView)
            Table.Columns.Clear()
            If view Is Nothing Then Return
            For Each column In view.VisibleColumns
                Dim tableColumn As DataGridViewColumn
                If column.ColumnEdit IsNot Nothing AndAlso TypeOf column.ColumnEdit Is RepositoryItemPictureEdit Then
                    tableColumn = New DataGridViewImageColumn With {.ImageLayout = DataGridViewImageCellLayout.Normal}
                    tableColumn.DefaultCellStyle.NullValue = Nothing
                Else
                    tableColumn = New DataGridViewTextBoxColumn()
                End If
                tableColumn.Name = column.Name
                ' The header shows Caption even when OptionsColumn.ShowCaption is False, unlike
                ' DevExpress, which then leaves the header blank.
                tableColumn.HeaderText = column.Caption
                tableColumn.MinimumWidth = Math.Max(2, column.MinWidth)
                tableColumn.Width = Math.Max(tableColumn.MinimumWidth, column.Width)
                ' As in the view's default, columns without a maximum width share the free space.
                If column.MaxWidth = 0 Then tableColumn.AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill
                tableColumn.HeaderCell.Style.Font = column.AppearanceHeader.Font
                If column.AppearanceCell.TextOptions.HAlignment = HorzAlignment.Center Then tableColumn.DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleCenter
                If column.AppearanceHeader.TextOptions.HAlignment = HorzAlignment.Center Then tableColumn.HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleCenter
                ' Clicking a header never sorts the rows in this stub, unlike DevExpress, where a
                ' header click sorts unless the view's options turn sorting off.
                tableColumn.SortMode = DataGridViewColumnSortMode.NotSortable
                Table.Columns.Add(tableColumn)
            Next
            Table.RowHeadersVisible = view.OptionsView.ShowIndicator
            Table.RowTemplate.Height = view.RowHeight
            Table.DefaultCellStyle.BackColor = view.Appearance.Row.BackColor
            Table.DefaultCellStyle.ForeColor = view.Appearance.Row.ForeColor
            Table.DefaultCellStyle.SelectionBackColor = view.Appearance.FocusedRow.BackColor
            Table.DefaultCellStyle.SelectionForeColor = view.Appearance.FocusedRow.ForeColor
            Table.GridColor = view.Appearance.HorzLine.BackColor
            ' A DataTable is an IListSource and not an IEnumerable, so it gives no rows here,
            ' unlike DevExpress. The rows are also copied at this call and do not follow the
            ' ListChanged events of an IBindingList source, as DevExpress rows do.
            Dim rows = TryCast(_dataSource, IEnumerable)
            If rows Is Nothing Then Return
            For Each row In rows
                Table.Rows.Add(view.VisibleColumns.Select(Function(column) view.GetValue(column, row)).ToArray())
            Next
        End Sub

        Public Sub BeginInit() Implements ISupportInitialize.BeginInit
        End Sub

        Public Sub EndInit() Implements ISupportInitialize.EndInit
            Refill()
        End Sub
    End Class

End Namespace

Namespace Global.DevExpress.XtraGrid.Columns

    Public Class GridColumnOptions
        Public Property ShowCaption As Boolean = True
    End Class

    Public Class GridColumn
        Public Property Name As String
        Public Property Caption As String = String.Empty
        Public Property FieldName As String
        Public Property Visible As Boolean
        Public Property VisibleIndex As Integer = -1
        Public Property Width As Integer = 75
        Public Property MinWidth As Integer = 20
        Public Property MaxWidth As Integer
        Public Property ColumnEdit As RepositoryItem
        Public Property UnboundType As UnboundColumnType = UnboundColumnType.Bound
        Public ReadOnly Property AppearanceCell As New AppearanceObject
        Public ReadOnly Property AppearanceHeader As New AppearanceObject
        Public ReadOnly Property OptionsColumn As New GridColumnOptions
    End Class

End Namespace

Namespace Global.DevExpress.XtraGrid.Views.Base

    Public Enum ScrollVisibility
        Auto
        Always
    End Enum

    Public Enum ShowFilterPanelMode
        Never
    End Enum

    Public Enum ShowButtonModeEnum
        ShowForFocusedCell
    End Enum

    Public Class BaseView
        Inherits Component
        Implements ISupportInitialize

        Public Property Name As String

        Public Sub BeginInit() Implements ISupportInitialize.BeginInit
        End Sub

        Public Overridable Sub EndInit() Implements ISupportInitialize.EndInit
        End Sub
    End Class

    Public Class CustomColumnDataEventArgs
        Inherits EventArgs

        Public Sub New(column As GridColumn, row As Object)
            Me.Column = column
            Me.Row = row
        End Sub

        Public ReadOnly Property Column As GridColumn
        Public ReadOnly Property Row As Object
        Public Property Value As Object
    End Class

    Public Delegate Sub CustomColumnDataEventHandler(sender As Object, e As CustomColumnDataEventArgs)

End Namespace

Namespace Global.DevExpress.XtraGrid.Views.Grid

    Public Enum DrawFocusRectStyle
        RowFocus
        CellFocus
    End Enum

    Public Enum ScrollStyleFlags
        LiveVertScroll
    End Enum

    ''' <summary>The view's option groups; only ShowIndicator changes what this stand-in shows.</summary>
    Public Class GridViewOptions
        Public Property Editable As Boolean = True
        Public Property AllowAddRows As DefaultBoolean
        Public Property AutoSelectAllInEditor As Boolean
        Public Property CacheValuesOnRowUpdating As CacheRowValuesMode
        Public Property EditorShowMode As EditorShowMode
        Public Property AllowColumnMoving As Boolean
        Public Property AllowColumnResizing As Boolean
        Public Property AllowFilter As Boolean
        Public Property AllowGroup As Boolean
        Public Property AllowQuickHideColumns As Boolean
        Public Property AllowSort As Boolean
        Public Property EnableColumnMenu As Boolean
        Public Property EnableFooterMenu As Boolean
        Public Property EnableGroupPanelMenu As Boolean
        Public Property EnableAppearanceFocusedCell As Boolean
        Public Property EnableAppearanceFocusedRow As Boolean
        Public Property ShowGroupPanel As Boolean
        Public Property ShowIndicator As Boolean = True
        Public Property RowAutoHeight As Boolean
        Public Property ShowButtonMode As ShowButtonModeEnum
        Public Property ShowFilterPanelMode As ShowFilterPanelMode
        Public Property AllowExpandEmptyDetails As Boolean
        Public Property AllowOnlyOneMasterRowExpanded As Boolean
        Public Property ShowDetailTabs As Boolean
        Public Property AllowFilterEditor As Boolean
        Public Property AllowAutoFilterConditionChange As DefaultBoolean
        Public Property EnterMoveNextColumn As Boolean
        Public Property ExpandAllDetails As Boolean
        Public Property PrintDetails As Boolean
    End Class

    Public Class GridViewAppearances
        Public ReadOnly Property Row As New AppearanceObject With {.BackColor = SystemColors.Window, .ForeColor = SystemColors.WindowText}
        Public ReadOnly Property FocusedRow As New AppearanceObject With {.BackColor = SystemColors.Highlight, .ForeColor = SystemColors.HighlightText}
        Public ReadOnly Property HideSelectionRow As New AppearanceObject
        Public ReadOnly Property FocusedCell As New AppearanceObject
        Public ReadOnly Property SelectedRow As New AppearanceObject
        Public ReadOnly Property Empty As New AppearanceObject
        Public ReadOnly Property FixedLine As New AppearanceObject
        Public ReadOnly Property HorzLine As New AppearanceObject With {.BackColor = SystemColors.ControlDark}
        Public ReadOnly Property VertLine As New AppearanceObject

        Public Sub BeginUpdate()
        End Sub

        Public Sub EndUpdate()
        End Sub
    End Class

    Public Class GridView
        Inherits BaseView

        Private ReadOnly _options As New GridViewOptions

        Public Property GridControl As GridControl
        Public ReadOnly Property Columns As New List(Of GridColumn)
        Public ReadOnly Property Appearance As New GridViewAppearances
        Public Property FocusRectStyle As DrawFocusRectStyle
        Public Property RowHeight As Integer = 22
        Public Property ScrollStyle As ScrollStyleFlags
        Public Property VertScrollVisibility As ScrollVisibility
        Public ReadOnly Property IsDetailView As Boolean = False
        Public ReadOnly Property FocusedRowHandle As Integer = 0
        Public Event CustomUnboundColumnData As CustomColumnDataEventHandler

        ''' <summary>
        ''' All nine option groups return one shared object, so a setting made through one group
        ''' reads back through every other group, unlike DevExpress, where each group is a separate
        ''' object.
        ''' </summary>
        Public ReadOnly Property OptionsBehavior As GridViewOptions
            Get
                Return _options
            End Get
        End Property
        Public ReadOnly Property OptionsCustomization As GridViewOptions
            Get
                Return _options
            End Get
        End Property
        Public ReadOnly Property OptionsMenu As GridViewOptions
            Get
                Return _options
            End Get
        End Property
        Public ReadOnly Property OptionsSelection As GridViewOptions
            Get
                Return _options
            End Get
        End Property
        Public ReadOnly Property OptionsView As GridViewOptions
            Get
                Return _options
            End Get
        End Property
        Public ReadOnly Property OptionsDetail As GridViewOptions
            Get
                Return _options
            End Get
        End Property
        Public ReadOnly Property OptionsFilter As GridViewOptions
            Get
                Return _options
            End Get
        End Property
        Public ReadOnly Property OptionsNavigation As GridViewOptions
            Get
                Return _options
            End Get
        End Property
        Public ReadOnly Property OptionsPrint As GridViewOptions
            Get
                Return _options
            End Get
        End Property

        Friend ReadOnly Property VisibleColumns As IEnumerable(Of GridColumn)
            Get
                ' A column needs both Visible set to True and a VisibleIndex of 0 or more, unlike
                ' DevExpress, where setting Visible to True gives the column a visible index by
                ' itself.
                Return Columns.Where(Function(c) c.Visible AndAlso c.VisibleIndex >= 0).OrderBy(Function(c) c.VisibleIndex).ToList()
            End Get
        End Property

        ''' <summary>A bound column reads its FieldName from the row; an unbound one asks CustomUnboundColumnData.</summary>
        Friend Function GetValue(column As GridColumn, row As Object) As Object
            If column.UnboundType <> UnboundColumnType.Bound Then
                Dim e As New CustomColumnDataEventArgs(column, row)
                RaiseEvent CustomUnboundColumnData(Me, e)
                Return e.Value
            End If
            Dim value = row.GetType().GetProperty(column.FieldName)?.GetValue(row)
            ' Bound values reach the table as strings made by ToString, unlike DevExpress, which
            ' keeps the typed value and formats it for display.
            Return If(value Is Nothing, String.Empty, value.ToString())
        End Function

        Public Sub RefreshRow(rowHandle As Integer)
            ' The rowHandle is ignored and the whole table is rebuilt, unlike DevExpress, which
            ' refreshes only the given row.
            GridControl?.Refill()
        End Sub

        ''' <summary>Fits each column that has a maximum width to its content, within its minimum and maximum.</summary>
        Public Sub BestFitColumns()
            If GridControl Is Nothing Then Return
            GridControl.Refill()
            ' Columns without a maximum width keep their width here, unlike DevExpress, where
            ' BestFitColumns sizes every visible column.
            For Each column In VisibleColumns.Where(Function(c) c.MaxWidth > 0)
                Dim tableColumn = GridControl.Table.Columns(column.Name)
                Dim width = Math.Min(tableColumn.GetPreferredWidth(DataGridViewAutoSizeColumnMode.AllCells, True), column.MaxWidth)
                tableColumn.Width = Math.Max(width, tableColumn.MinimumWidth)
            Next
        End Sub

        Public Overrides Sub EndInit()
            GridControl?.Refill()
        End Sub
    End Class

End Namespace
