' Stand-in for PinkieControls.ButtonXP, an XP-style button, which can't be had here: a WinForms
' button that draws a plain face and its text itself, keeps its scheme settings and allows the
' transparent back colour it is given.
Imports System.Drawing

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
            SetStyle(ControlStyles.SupportsTransparentBackColor Or ControlStyles.UserPaint, True)
        End Sub

        ''' <summary>A light face with a border, and the text centred on it, grey when disabled.</summary>
        Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
            Dim face As New Rectangle(0, 0, Width - 1, Height - 1)
            Using brush As New Drawing2D.LinearGradientBrush(ClientRectangle, Color.White, Color.Gainsboro, 90.0F)
                e.Graphics.FillRectangle(brush, face)
            End Using
            e.Graphics.DrawRectangle(If(Focused, SystemPens.Highlight, SystemPens.ControlDark), face)
            TextRenderer.DrawText(e.Graphics, Text, Font, ClientRectangle, If(Enabled, ForeColor, SystemColors.GrayText),
                TextFormatFlags.HorizontalCenter Or TextFormatFlags.VerticalCenter Or TextFormatFlags.SingleLine)
        End Sub
    End Class

End Namespace
