' Full-screen curtain form that paints its stored picture stretched over the whole form once
' CurtainImageLoaded is set. It turns Escape into a break request through the shared CommonData
' flags.
Option Strict Off
Option Explicit On
Public Class CurtainForm
    Private Sub Curtain_Paint(ByVal eventSender As System.Object, ByVal eventArgs As System.Windows.Forms.PaintEventArgs) Handles MyBase.Paint
        If CurtainImageLoaded Then
            eventArgs.Graphics.DrawImage(backpicture.Image, New RectangleF(0, 0, Width, Height))
        End If
    End Sub

    Private Sub Curtain_KeyPress(ByVal eventSender As System.Object, ByVal eventArgs As System.Windows.Forms.KeyPressEventArgs) Handles MyBase.KeyPress
        Dim KeyAscii As Short = Asc(eventArgs.KeyChar)
        If KeyAscii = Keys.Escape Then
            FlagBreak = True
            ErrorCurrent = err.BREAK
        End If
        eventArgs.KeyChar = Chr(KeyAscii)
        If KeyAscii = 0 Then
            eventArgs.Handled = True
        End If
    End Sub
End Class
