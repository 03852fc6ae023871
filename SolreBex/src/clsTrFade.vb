''' <summary>
''' dissolvenza: the new picture fades in over what is on the screen
''' </summary>
<Serializable()> Public Class clsTrFade
    Inherits clsTransition
    Public Const HasParms = True
    Public Const TransitionName = "Dissolvenza"

    Public Overloads Sub Clone(ByRef FromObject As clsTrFade)
        MyBase.Clone(FromObject)
    End Sub

    Public Overrides Sub objSave(ByRef ff As Integer)
        ' Str puts a space before non-negative numbers, so 12 steps and waits of 3 and 4 print as
        ' "Dissolvenza, 12,-2, 3, 4".
        Print(ff, "Dissolvenza," & Str(MyBase.trSteps) & ",-2," & Str(MyBase.trWait(0)) & "," & Str(MyBase.trWait(1)))
    End Sub

    Public Overrides Sub objLoad(ByRef ParmString As String)
        load_steps_wait(ParmString)
    End Sub

    Public Overrides Function Exec(ByRef Dest As PictureBox, ByRef X As Integer, ByRef Y As Integer, ByRef W As Integer, ByRef H As Integer, ByRef Source As System.Drawing.Image, ByVal Delta As Double) As Boolean
        Dim RetVal As Boolean = False
        Dim myDest As Graphics
        Dim fade As New Imaging.ColorMatrix
        Dim attributes As New Imaging.ImageAttributes

        myDest = Dest.CreateGraphics()
        ' With fewer than two steps there is nothing to fade. The picture is drawn once at its own
        ' size and the frame is recorded.
        If MyBase.trSteps < 2 Then
            myDest.DrawImage(Source, X, Y, Source.Width, Source.Height)
            myDest.Dispose()
            If RunMode = tagRunMode.FilmstripProfile Then Filmstrip.filmstrip_add()
            If RunMode = tagRunMode.FilmstripSave Then Filmstrip.filmstrip_save()
            Return transition_time_ended()
        End If

        TransitionSetT0()
        init_wait(Delta)
        For i As Integer = 1 To trSteps
            ' Drawn over what the step before left, an opacity of 1 / (steps - i + 1) leaves
            ' i / steps of the new picture on the screen.
            fade.Matrix33 = 1 / (trSteps - i + 1)
            ' With 4 steps the opacities are 1/4, 1/3, 1/2 and 1, and the new picture's share
            ' grows to 1/4, 1/2, 3/4 and then all of it.
            attributes.SetColorMatrix(fade)
            myDest.DrawImage(Source, New Rectangle(X, Y, W, H), 0, 0, W, H, GraphicsUnit.Pixel, attributes)
            If RunMode = tagRunMode.FilmstripProfile Then Filmstrip.filmstrip_add()
            If RunMode = tagRunMode.FilmstripSave Then Filmstrip.filmstrip_save()
            ' wait_step returning True ends the steps early. The full draw below still completes
            ' the picture.
            If wait_step() Then Exit For
        Next
        attributes.Dispose()
        ' immagine completa
        myDest.DrawImage(Source, X, Y, W, H)
        myDest.Dispose()
        If RunMode = tagRunMode.FilmstripProfile Then Filmstrip.filmstrip_add()
        If RunMode = tagRunMode.FilmstripSave Then Filmstrip.filmstrip_save()
        ' The transition's result is whatever transition_time_ended reports, taken after the last
        ' frame is recorded.
        RetVal = transition_time_ended()
        Application.DoEvents()

        Return RetVal
    End Function
End Class
