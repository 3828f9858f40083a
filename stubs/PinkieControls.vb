' Stand-in for PinkieControls.ButtonXP, an XP-style button, which can't be had here: a plain
' WinForms button that keeps its scheme settings and allows the transparent back colour it is given.
Namespace PinkieControls

    Public Class ButtonXP
        Inherits Button

        Public Enum Schemes
            Silver
        End Enum

        Public Property DefaultScheme As Boolean
        Public Property Hint As String
        Public Property Scheme As Schemes

        Public Sub New()
            SetStyle(ControlStyles.SupportsTransparentBackColor, True)
        End Sub
    End Class

End Namespace
