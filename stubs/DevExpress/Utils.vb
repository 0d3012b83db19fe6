' Stand-in for the DevExpress WinForms controls that the upgrade-check dialog uses (DevExpress is
' not served by any registry here). Built on plain System.Windows.Forms, with only the members the
' dialog calls; settings that change nothing here are plain properties.

Namespace Global.DevExpress.Utils

    Public Enum DefaultBoolean
        [False]
    End Enum

    Public Enum WordWrap
        NoWrap
    End Enum

    Public Enum HorzAlignment
        Near
        Center
    End Enum

    Public Enum EditorShowMode
        MouseUp
    End Enum

    Public Class AppearanceOptions
        Public Property UseTextOptions As Boolean
        Public Property UseBackColor As Boolean
    End Class

    Public Class TextOptions
        Public Property WordWrap As WordWrap
        Public Property HAlignment As HorzAlignment = HorzAlignment.Near
    End Class

    Public Class AppearanceObject
        Public ReadOnly Property Options As New AppearanceOptions
        Public ReadOnly Property TextOptions As New TextOptions
        Public Property BackColor As Color
        Public Property ForeColor As Color
        Public Property Font As Font = Control.DefaultFont
    End Class

End Namespace

Namespace Global.DevExpress.Data

    Public Enum UnboundColumnType
        Bound
        [Object]
    End Enum

    Public Enum CacheRowValuesMode
        Disabled
    End Enum

End Namespace

Namespace Global.DevExpress.LookAndFeel

    Public Class UserLookAndFeel
        Public Shared ReadOnly Property [Default] As New UserLookAndFeel
        Public Property SkinName As String

        Public Sub SetSkinStyle(skinName As String)
            Me.SkinName = skinName
        End Sub
    End Class

End Namespace
