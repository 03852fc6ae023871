Public Class SplashForm
    ''' <summary>
    ''' The splash hides itself after a short time or on a click; do_splash waits until it is no
    ''' longer Visible.
    ''' </summary>
    Private Sub HideSplash(ByVal sender As Object, ByVal e As EventArgs) Handles HideTimer.Tick, Message.Click, MyBase.Click
        HideTimer.Stop()
        Hide()
    End Sub
End Class
