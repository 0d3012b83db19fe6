' Applies a named DevExpress skin to the default look and feel and exposes colors tuned to that
' skin. The shared constructor applies the skin once, before any shared member is first used.
' Every color property switches on the same _skinName field, so the colors follow whichever skin
' that field names.
Imports DevExpress.LookAndFeel

Public NotInheritable Class SkinsHelper
    ''' <summary>
    ''' Shared state read by ReloadSkin and by each color property; it alone chooses between the
    ''' custom palette and the fallback colors.
    ''' </summary>
    Private Shared _skinName As String = "Zalnevel"

    Shared Sub New()
        ReloadSkin()
    End Sub

    ''' <summary>
    ''' Reapplies _skinName to UserLookAndFeel.Default; the shared constructor calls it, and callers
    ''' can call it again to restore the skin.
    ''' </summary>
    Public Shared Sub ReloadSkin()
        UserLookAndFeel.Default.SetSkinStyle(_skinName)
    End Sub

#Region "Skin Colors"
    Public Shared ReadOnly Property GridBorder() As Color
        Get
            Dim red, green, blue As Integer

            ' Only the "Zalnevel" skin name gets the custom palette. Any other name falls back to
            ' white.
            Select Case _skinName
                ' SETTINGS + LIST HEADER
                Case "Zalnevel"
                    red = 250
                    green = 250
                    blue = 250
                Case Else
                    red = 255
                    green = 255
                    blue = 255
            End Select

            Return Color.FromArgb(red, green, blue)
        End Get
    End Property

    Public Shared ReadOnly Property GridViewBackColor() As Color
        Get
            Dim result As Color

            Select Case _skinName
                ' SETTINGS + LIST HEADER
                Case "Zalnevel"
                    result = Color.FromArgb(250, 250, 250)
                Case Else
                    result = Color.White
            End Select

            Return result
        End Get
    End Property

    Public Shared ReadOnly Property HighlightedItem() As Color
        Get
            Dim result As Color

            Select Case _skinName
                ' SETTINGS
                Case "Zalnevel"
                    result = Color.FromArgb(252, 222, 200)
                Case Else
                    result = SystemColors.Highlight
            End Select

            Return result
        End Get
    End Property

    ''' <summary>
    ''' Returns black under every skin, unlike the other colors here.
    ''' </summary>
    Public Shared ReadOnly Property HighlightedText() As Color
        Get
            Return Color.Black
        End Get
    End Property

#End Region

End Class
