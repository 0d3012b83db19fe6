' Stand-in for the DevExpress forms, editors and repository items that the upgrade-check dialog uses,
' built on plain System.Windows.Forms with only the members the dialog calls.

Imports System.Diagnostics
Imports System.Text.RegularExpressions
Imports DevExpress.Utils
Imports DevExpress.XtraEditors.Controls
Imports DevExpress.XtraEditors.Repository

' Stand-in for DevExpress.XtraEditors (see Utils.vb).

Namespace Global.DevExpress.XtraEditors

    Public Enum ImageLocation
        [Default]
        MiddleCenter
    End Enum

    Public Enum LabelAutoSizeMode
        [Default]
        None
        Vertical
    End Enum

    Public Enum HighlightStyle
        Skinned
    End Enum

    Public Class FormIconOptions
        Private ReadOnly _form As Form

        Friend Sub New(form As Form)
            _form = form
        End Sub

        Public Property ShowIcon As Boolean
            Get
                Return _form.ShowIcon
            End Get
            Set(value As Boolean)
                _form.ShowIcon = value
            End Set
        End Property
    End Class

    Public Class XtraForm
        Inherits Form

        Public Sub New()
            IconOptions = New FormIconOptions(Me)
        End Sub

        Public ReadOnly Property IconOptions As FormIconOptions
    End Class

    Public Class SimpleButtonImageOptions
        Private ReadOnly _button As SimpleButton

        Friend Sub New(button As SimpleButton)
            _button = button
        End Sub

        Public Property Image As Image
            Get
                Return _button.Image
            End Get
            Set(value As Image)
                _button.Image = value
            End Set
        End Property

        ''' <summary>MiddleCenter shows the image alone; the text still gives the mnemonic.</summary>
        Public Property Location As ImageLocation
            Get
                Return _button.IconOnly
            End Get
            Set(value As ImageLocation)
                _button.IconOnly = value
            End Set
        End Property
    End Class

    Public Class SimpleButton
        Inherits Button

        Private _text As String = String.Empty
        Private _iconOnly As ImageLocation

        Public Sub New()
            ImageOptions = New SimpleButtonImageOptions(Me)
        End Sub

        Public ReadOnly Property ImageOptions As SimpleButtonImageOptions
        Public ReadOnly Property Appearance As New AppearanceObject

        Friend Property IconOnly As ImageLocation
            Get
                Return _iconOnly
            End Get
            Set(value As ImageLocation)
                _iconOnly = value
                Text = _text
            End Set
        End Property

        ''' <summary>Empty while the image is shown alone; the caption is kept for the mnemonic.</summary>
        Public Overrides Property Text As String
            Get
                Return MyBase.Text
            End Get
            Set(value As String)
                _text = If(value, String.Empty)
                ' With MiddleCenter this stub sets the base Text to an empty string, so the Text
                ' getter then returns an empty string, unlike DevExpress, where Text keeps the
                ' caption and only its drawing is skipped.
                MyBase.Text = If(_iconOnly = ImageLocation.MiddleCenter, String.Empty, _text)
            End Set
        End Property

        Protected Overrides Function ProcessMnemonic(charCode As Char) As Boolean
            If CanSelect AndAlso IsMnemonic(charCode, _text) Then
                PerformClick()
                Return True
            End If
            Return False
        End Function
    End Class

    ''' <summary>
    ''' A label that draws its own text: aligned as Appearance says and, with AllowHtmlString,
    ''' with the parts in &lt;b&gt; tags in bold and no tags shown.
    ''' </summary>
    Public Class LabelControl
        Inherits Label

        Private _autoSizeMode As LabelAutoSizeMode
        Private _allowHtmlString As Boolean

        Public ReadOnly Property Appearance As New AppearanceObject

        Public Property AllowHtmlString As Boolean
            Get
                Return _allowHtmlString
            End Get
            Set(value As Boolean)
                _allowHtmlString = value
                Invalidate()
            End Set
        End Property

        Public Shadows Property AutoSizeMode As LabelAutoSizeMode
            Get
                Return _autoSizeMode
            End Get
            Set(value As LabelAutoSizeMode)
                _autoSizeMode = value
                ' Every mode turns AutoSize off in this stub, so Default leaves the label at its
                ' set size, unlike DevExpress, where the Default mode lets the label grow
                ' horizontally with its text.
                AutoSize = False
                FitHeight()
            End Set
        End Property

        ''' <summary>The text as shown: without markup when HTML is allowed.</summary>
        Public ReadOnly Property DisplayText As String
            Get
                Return If(_allowHtmlString, Regex.Replace(Text, "</?b>", String.Empty, RegexOptions.IgnoreCase), Text)
            End Get
        End Property

        Protected Overrides Sub OnTextChanged(e As EventArgs)
            MyBase.OnTextChanged(e)
            FitHeight()
            Invalidate()
        End Sub

        Private Sub FitHeight()
            If _autoSizeMode = LabelAutoSizeMode.Vertical AndAlso Width > 0 Then
                Height = TextRenderer.MeasureText(DisplayText, Font, New Size(Width, 0), TextFormatFlags.WordBreak).Height
            End If
        End Sub

        Protected Overrides Sub OnPaint(e As PaintEventArgs)
            ' Only b tags are split out here; any other tag is drawn as typed, unlike DevExpress,
            ' whose HTML text also supports tags such as i, u and color.
            Dim parts = If(_allowHtmlString, Regex.Split(Text, "(</?b>)", RegexOptions.IgnoreCase), {Text})
            Using bold As New Font(Font, FontStyle.Bold), format = CType(StringFormat.GenericTypographic.Clone(), StringFormat), brush As New SolidBrush(ForeColor)
                format.FormatFlags = format.FormatFlags Or StringFormatFlags.MeasureTrailingSpaces
                Dim segments As New List(Of Tuple(Of String, Font))
                Dim isBold = False
                For Each part In parts
                    If part.Equals("<b>", StringComparison.OrdinalIgnoreCase) Then
                        isBold = True
                    ElseIf part.Equals("</b>", StringComparison.OrdinalIgnoreCase) Then
                        isBold = False
                    ElseIf part.Length > 0 Then
                        segments.Add(Tuple.Create(part, If(isBold, bold, Font)))
                    End If
                Next
                If segments.Count = 1 Then
                    ' One run wraps within the label.
                    e.Graphics.DrawString(segments(0).Item1, segments(0).Item2, brush, ClientRectangle,
                                          New StringFormat With {.Alignment = If(Appearance.TextOptions.HAlignment = HorzAlignment.Center, StringAlignment.Center, StringAlignment.Near)})
                    Return
                End If
                ' Several runs are drawn side by side on one line from the top, without wrapping,
                ' so text wider than the label is clipped, unlike a DevExpress label sized
                ' Vertical, which wraps HTML text too.
                Dim total = segments.Sum(Function(s) e.Graphics.MeasureString(s.Item1, s.Item2, PointF.Empty, format).Width)
                Dim x = If(Appearance.TextOptions.HAlignment = HorzAlignment.Center, Math.Max(0, (Width - total) / 2), 0)
                For Each segment In segments
                    e.Graphics.DrawString(segment.Item1, segment.Item2, brush, x, 0, format)
                    x += e.Graphics.MeasureString(segment.Item1, segment.Item2, PointF.Empty, format).Width
                Next
            End Using
        End Sub
    End Class

    Public Delegate Sub OpenLinkEventHandler(sender As Object, e As OpenLinkEventArgs)

    ''' <summary>
    ''' Shows EditValue as a link. A click raises OpenLink and then opens the EditValue that the
    ''' handlers leave, unless one of them set Handled.
    ''' </summary>
    Public Class HyperLinkEdit
        Inherits LinkLabel

        Private _editValue As Object

        Public ReadOnly Property Properties As New RepositoryItemHyperLinkEdit
        Public Event OpenLink As OpenLinkEventHandler

        Public Property EditValue As Object
            Get
                Return _editValue
            End Get
            Set(value As Object)
                _editValue = value
                Text = If(value Is Nothing, String.Empty, value.ToString())
            End Set
        End Property

        Protected Overrides Sub OnLinkClicked(e As LinkLabelLinkClickedEventArgs)
            MyBase.OnLinkClicked(e)
            Dim args As New OpenLinkEventArgs(EditValue)
            RaiseEvent OpenLink(Me, args)
            If Not args.Handled AndAlso args.EditValue IsNot Nothing Then Process.Start(args.EditValue.ToString())
        End Sub
    End Class

    Public Class MarqueeProgressBarControl
        Inherits ProgressBar

        Public Sub New()
            Style = ProgressBarStyle.Marquee
        End Sub

        Public Property EditValue As Object
        Public ReadOnly Property Properties As New RepositoryItemMarqueeProgressBar
    End Class

    Public Class PictureEdit
        Inherits PictureBox

        Private _editValue As Object

        Public Sub New()
            SizeMode = PictureBoxSizeMode.Zoom
        End Sub

        Public ReadOnly Property Properties As New RepositoryItemPictureEdit

        Public Property EditValue As Object
            Get
                Return _editValue
            End Get
            Set(value As Object)
                _editValue = value
                ' Only an Image value is shown, so any other value, such as a byte array, leaves
                ' the picture empty in this stub, unlike DevExpress, which also loads images from
                ' byte arrays.
                Image = TryCast(value, Image)
            End Set
        End Property
    End Class

    Public NotInheritable Class XtraMessageBox

        Public Shared Function Show(owner As IWin32Window, text As String, caption As String, buttons As MessageBoxButtons, icon As MessageBoxIcon) As DialogResult
            ' Shows the plain Windows message box rather than the skinned DevExpress one.
            Return MessageBox.Show(owner, text, caption, buttons, icon)
        End Function

        Public Shared Function Show(text As String, caption As String, buttons As MessageBoxButtons, icon As MessageBoxIcon) As DialogResult
            Return MessageBox.Show(text, caption, buttons, icon)
        End Function
    End Class

End Namespace

Namespace Global.DevExpress.XtraEditors.Controls

    Public Class OpenLinkEventArgs
        Inherits EventArgs

        Public Sub New(editValue As Object)
            Me.EditValue = editValue
        End Sub

        Public Property EditValue As Object
        Public Property Handled As Boolean
    End Class

    Public Enum ButtonPredefines
        Combo
    End Enum

    Public Enum BorderStyles
        [Default]
        NoBorder
    End Enum

    Public Class EditorButton
        Public Sub New()
        End Sub

        Public Sub New(kind As ButtonPredefines)
            Me.Kind = kind
        End Sub

        Public Property Kind As ButtonPredefines
    End Class

End Namespace

Namespace Global.DevExpress.XtraEditors.Mask

    Public Enum MaskType
        None
        Numeric
    End Enum

    Public Class MaskProperties
        Public Property UseMaskAsDisplayFormat As Boolean
        Public Property EditMask As String
        Public Property MaskType As MaskType
    End Class

End Namespace

Namespace Global.DevExpress.XtraEditors.Repository

    ''' <summary>Editor settings; none of them changes what this stand-in shows.</summary>
    Public Class RepositoryItem
        Inherits Component
        Implements ISupportInitialize

        Public Property Name As String
        Public Property AutoHeight As Boolean = True
        Public Property [ReadOnly] As Boolean
        Public Property BorderStyle As BorderStyles
        Public ReadOnly Property Appearance As New AppearanceObject
        Public ReadOnly Property Buttons As New List(Of EditorButton)

        Public Sub BeginInit() Implements ISupportInitialize.BeginInit
        End Sub

        Public Sub EndInit() Implements ISupportInitialize.EndInit
        End Sub
    End Class

    Public Class RepositoryItemPictureEdit
        Inherits RepositoryItem
        Public Property AllowFocused As Boolean = True
        Public Property ShowMenu As Boolean = True
    End Class

    Public Class RepositoryItemTextEdit
        Inherits RepositoryItem
        Public Property AllowNullInput As DefaultBoolean
        Public ReadOnly Property Mask As New Mask.MaskProperties
    End Class

    Public Class RepositoryItemCheckEdit
        Inherits RepositoryItem
        Public Property Caption As String
        Public Property GlyphAlignment As HorzAlignment
    End Class

    Public Class RepositoryItemDateEdit
        Inherits RepositoryItem
        Public ReadOnly Property CalendarTimeProperties As New RepositoryItem
    End Class

    Public Class RepositoryItemMemoEdit
        Inherits RepositoryItem
        Public Property AcceptsReturn As Boolean
        Public Property MaxLength As Integer
        Public Property ScrollBars As ScrollBars
    End Class

    Public Class RepositoryItemImageComboBox
        Inherits RepositoryItem
        Public Property HighlightedItemStyle As HighlightStyle
    End Class

    Public Class RepositoryItemBaseSpinEdit
        Inherits RepositoryItem
    End Class

    Public Class RepositoryItemHyperLinkEdit
        Inherits RepositoryItem
    End Class

    Public Class RepositoryItemMarqueeProgressBar
        Inherits RepositoryItem
    End Class

End Namespace
