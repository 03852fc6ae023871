' Turns clicks and keys on the output form into the shared stop, break and button flags. Escape
' requests a break, any other key acts as a click, and a click sets FlagStopped only when
' FlagDoButtons is off.
Option Strict Off
Option Explicit On
Public Class OutputForm
    Private Sub Output_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles MyBase.Click
        If Not FlagDoButtons Then
            'If not interactive, just stop it
            FlagStopped = True
        End If
    End Sub

    Private Sub Output_KeyPress(ByVal eventSender As System.Object, ByVal eventArgs As System.Windows.Forms.KeyPressEventArgs) Handles MyBase.KeyPress
        Dim KeyAscii As Short = Asc(eventArgs.KeyChar)
        Select Case KeyAscii
            Case Keys.Escape
                FlagBreak = True
                ErrorCurrent = err.BREAK
            Case Else
                Output_Click(Me, New System.EventArgs())
        End Select
        eventArgs.KeyChar = Chr(KeyAscii)
        If KeyAscii = 0 Then
            eventArgs.Handled = True
        End If
    End Sub

    ''' <summary>
    ''' Clicks on the picture go through the form's click handler, so both surfaces behave the same.
    ''' </summary>
    Private Sub OutputPicture_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles OutputPicture.Click
        Output_Click(Me, New System.EventArgs())
    End Sub

    ''' <summary>
    ''' Only in interactive mode, passes picture-relative coordinates to
    ''' Utilities.HandleButtonPress, with True here on press and False in OutputPicture_MouseUp on
    ''' release.
    ''' </summary>
    Private Sub OutputPicture_MouseDown(ByVal eventSender As System.Object, ByVal eventArgs As System.Windows.Forms.MouseEventArgs) Handles OutputPicture.MouseDown
        Dim X As Single = eventArgs.X
        Dim Y As Single = eventArgs.Y
        If FlagDoButtons Then
            Utilities.HandleButtonPress(X, Y, True)
        End If
    End Sub

    Private Sub OutputPicture_MouseUp(ByVal eventSender As System.Object, ByVal eventArgs As System.Windows.Forms.MouseEventArgs) Handles OutputPicture.MouseUp
        Dim X As Single = eventArgs.X
        Dim Y As Single = eventArgs.Y
        If FlagDoButtons Then
            Utilities.HandleButtonPress(X, Y, False)
        End If
    End Sub
End Class
