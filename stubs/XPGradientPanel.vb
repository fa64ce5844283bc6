' Stand-in for the third-party mdobler XPCommonControls library (not served): the one control the
' form uses, a Panel that paints StartColor to EndColor in the Gradient direction.
Imports System.Drawing.Drawing2D

Namespace Global.mdobler.XPCommonControls
    Public Class XPGradientPanel
        Inherits Panel
        Public Property StartColor As Color = Color.White
        Public Property EndColor As Color = Color.White
        Public Property Gradient As LinearGradientMode = LinearGradientMode.Vertical

        Protected Overrides Sub OnPaintBackground(ByVal e As PaintEventArgs)
            If ClientRectangle.Width = 0 OrElse ClientRectangle.Height = 0 Then Return
            Using b As New LinearGradientBrush(ClientRectangle, StartColor, EndColor, Gradient)
                e.Graphics.FillRectangle(b, ClientRectangle)
            End Using
        End Sub
    End Class
End Namespace
