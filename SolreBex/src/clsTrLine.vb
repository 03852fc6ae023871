''' <summary>
''' lineare: the new picture is wiped in from one edge
''' </summary>
<Serializable()> Public Class clsTrLine
    Inherits clsTransition
    Public Const HasParms = True
    Public Const TransitionName = "Lineare"

    ' 0 from the left, 1 from the right, 2 from the top, 3 from the bottom
    Private trDir As Integer

    Sub New()
        trDir = 0
    End Sub

    Public Overloads Sub Clone(ByRef FromObject As clsTrLine)
        MyBase.Clone(FromObject)
        trDir = FromObject.trDir
    End Sub

    Public Overrides Sub objSave(ByRef ff As Integer)
        Print(ff, "Lineare," & Str(MyBase.trSteps) & ",-2," & Str(MyBase.trWait(0)) & "," & Str(MyBase.trWait(1)) & "," & Str(Me.trDir))
    End Sub

    Public Overrides Sub objLoad(ByRef ParmString As String)
        load_steps_wait(ParmString)
        Me.trDir = CInt(Val(FirstOfList(ParmString, ",", "", "")))
    End Sub

    Public Overrides Function Exec(ByRef Dest As PictureBox, ByRef X As Integer, ByRef Y As Integer, ByRef W As Integer, ByRef H As Integer, ByRef Source As System.Drawing.Image, ByVal Delta As Double) As Boolean
        Dim RetVal As Boolean = False
        Dim myDest As Graphics
        Dim i As Integer, s As Integer
        Dim band As Rectangle

        myDest = Dest.CreateGraphics()
        If MyBase.trSteps < 2 Then
            myDest.DrawImage(Source, X, Y, Source.Width, Source.Height)
            myDest.Dispose()
            If RunMode = tagRunMode.FilmstripProfile Then Filmstrip.filmstrip_add()
            If RunMode = tagRunMode.FilmstripSave Then Filmstrip.filmstrip_save()
            Return transition_time_ended()
        End If

        TransitionSetT0()
        init_wait(Delta)
        For i = 1 To trSteps
            ' The uncovered band grows from its edge by W / steps (H / steps) each step. A
            ' direction outside 0 to 3 leaves s at 0, so only the final draw shows the picture.
            Select Case trDir
                Case 0 : s = W * i \ trSteps : band = New Rectangle(0, 0, s, H)
                Case 1 : s = W * i \ trSteps : band = New Rectangle(W - s, 0, s, H)
                Case 2 : s = H * i \ trSteps : band = New Rectangle(0, 0, W, s)
                Case 3 : s = H * i \ trSteps : band = New Rectangle(0, H - s, W, s)
            End Select
            If s > 0 Then myDest.DrawImage(Source, X + band.X, Y + band.Y, band, GraphicsUnit.Pixel)
            If RunMode = tagRunMode.FilmstripProfile Then Filmstrip.filmstrip_add()
            If RunMode = tagRunMode.FilmstripSave Then Filmstrip.filmstrip_save()
            If wait_step() Then Exit For
        Next
        ' immagine completa
        myDest.DrawImage(Source, X, Y, W, H)
        myDest.Dispose()
        If RunMode = tagRunMode.FilmstripProfile Then Filmstrip.filmstrip_add()
        If RunMode = tagRunMode.FilmstripSave Then Filmstrip.filmstrip_save()
        RetVal = transition_time_ended()
        Application.DoEvents()

        Return RetVal
    End Function
End Class
