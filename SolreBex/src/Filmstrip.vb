' Records a millisecond timestamp for every rendered output and later turns those timestamps into
' a numbered image sequence at a fixed frame rate. The expected order is filmstrip_init,
' filmstrip_set, filmstrip_add for each render, then filmstrip_normalize. After that,
' filmstrip_save is called once per recorded timing, in the same order, while that timing's image
' is on screen. Each save either skips the render, when the next render lies closer to the current
' frame slot, or fills skipped slots with copies of the last frame file and writes a new frame,
' tracking timing error in milliseconds.
Imports System.IO
Public Class Filmstrip
    Public Shared FilmstripFrameCount As Integer
    Public Shared FilmstripMaxError As Integer
    Public Shared FilmstripAvgError As Integer
    Private Shared FilmstripTimingsMax As Integer
    Private Shared FilmstripTimings() As Integer
    Private Shared FilmstripTimingsCount As Integer
    Private Shared FilmstripTimingsSaveCount As Integer
    Private Shared FilmstripFramePeriod As Double
    Private Shared FilmstripPrefix As String
    Private Shared FilmstripPath As String
    Private Shared FilmstripFormat As Short
    Private Shared FilmstripQuality As Short
    Private Shared FilmstripLastFrameT As Integer
    Public Shared Sub filmstrip_terminate()
        FilmstripTimingsMax = 0
        ReDim FilmstripTimings(0)
    End Sub
    Public Shared Sub filmstrip_init()
        FilmstripTimingsMax = 50000
        ReDim FilmstripTimings(FilmstripTimingsMax - 1)
        FilmstripTimingsCount = 0
        FilmstripFrameCount = 0
        FilmstripTimingsSaveCount = 0
        FilmstripMaxError = 0
        FilmstripAvgError = 0
        FilmstripLastFrameT = 0
    End Sub
    Public Shared Sub filmstrip_add()
        ' Stores the tick before checking capacity, so the array always has a free slot for the
        ' next call; it grows by 10000 entries once the count reaches capacity.
        FilmstripTimings(FilmstripTimingsCount) = API.GetTickCount()
        FilmstripTimingsCount = FilmstripTimingsCount + 1
        If FilmstripTimingsCount >= FilmstripTimingsMax Then
            FilmstripTimingsMax = FilmstripTimingsMax + 10000
            ReDim Preserve FilmstripTimings(FilmstripTimingsMax - 1)
        End If
    End Sub
    Public Shared Function filmstrip_duration() As Integer
        If FilmstripTimingsCount > 0 Then
            Return FilmstripTimings(FilmstripTimingsCount - 1)
        Else
            Return 0
        End If
    End Function
    ''' <summary>
    ''' Rebases all timings on the first one, so filmstrip_duration and filmstrip_save work in
    ''' milliseconds since the first render. With a zero count the loop does nothing.
    ''' </summary>
    Public Shared Sub filmstrip_normalize()
        Dim t0 As Integer = FilmstripTimings(0)
        For i As Integer = 0 To FilmstripTimingsCount - 1
            FilmstripTimings(i) = FilmstripTimings(i) - t0
        Next
    End Sub
    Public Shared Sub filmstrip_set(ByRef fps As Double, ByRef prefix As String, ByRef path As String, ByRef FrameFormat As Short, ByRef Quality As Short)
        FilmstripFramePeriod = 1000.0 / fps
        FilmstripPrefix = prefix
        FilmstripPath = path
        ' Ensures a trailing separator ("\" on Windows) so file names can be appended directly.
        If Right(FilmstripPath, 1) <> IO.Path.DirectorySeparatorChar Then FilmstripPath = FilmstripPath & IO.Path.DirectorySeparatorChar
        FilmstripFormat = FrameFormat
        FilmstripQuality = Quality
    End Sub
    Public Shared Sub filmstrip_fillgap(ByRef frame_t As Integer)
        Dim n1, n2 As String
        Dim nframes, i As Integer
        Dim fileest As String
        ' Subtracting 1 keeps a slot that lies exactly a whole number of periods away from being
        ' counted as a gap. With the last frame at 0, frame_t 200 and period 40, Int(199/40) gives
        ' 4 copies (slots 1 to 4), and the new frame lands in slot 5. On the first save the result
        ' is negative, so no copy happens.
        nframes = Int((frame_t - FilmstripLastFrameT - 1) / FilmstripFramePeriod)
        If FilmstripFormat = 0 Then
            fileest = ".jpg"
        Else
            fileest = ".bmp"
        End If
        n1 = FilmstripPath & FilmstripPrefix & Format(FilmstripFrameCount - 1, "000000") & fileest
        For i = 1 To nframes
            n2 = FilmstripPath & FilmstripPrefix & Format(FilmstripFrameCount, "000000") & fileest
            FileCopy(n1, n2)
            FilmstripFrameCount = FilmstripFrameCount + 1
        Next i

    End Sub
    Public Shared Sub filmstrip_save()
        Dim tframe As Integer
        Dim df1, df2 As Integer
        ' Worked case at 25 fps (period 40), with frame 0 saved at 0 and a final timing of 200:
        ' tframe 40 jumps to Int(200/40)*40 = 200. Then df1 = 0 beats df2 = MaxValue, fillgap
        ' copies frame 0 into slots 1 to 4, and the render is saved as frame 5 with zero error.
        tframe = FilmstripFramePeriod * FilmstripFrameCount
        If FilmstripTimings(FilmstripTimingsSaveCount) > tframe Then
            tframe = Int(FilmstripTimings(FilmstripTimingsSaveCount) / FilmstripFramePeriod) * FilmstripFramePeriod
        End If
        df1 = FilmstripTimings(FilmstripTimingsSaveCount) - tframe
        If FilmstripTimingsSaveCount + 1 < FilmstripTimingsCount Then
            df2 = FilmstripTimings(FilmstripTimingsSaveCount + 1) - tframe
        Else
            ' The last render has no next one to lose the slot to.
            df2 = Integer.MaxValue
        End If
        ' When the next render is at least as close to this slot, this render is skipped and the
        ' slot waits for that one; the save index still advances.
        If Math.Abs(df1) < Math.Abs(df2) Then
            ' Fill gap between last timing and this one with copies of last frame
            Call filmstrip_fillgap(tframe)
            tframe = FilmstripFramePeriod * FilmstripFrameCount
            FilmstripLastFrameT = tframe
            df1 = FilmstripTimings(FilmstripTimingsSaveCount) - tframe
            If Math.Abs(df1) > FilmstripMaxError Then FilmstripMaxError = Math.Abs(df1)
            ' Sums the signed offsets of saved frames; no division happens here.
            FilmstripAvgError = FilmstripAvgError + df1
            filmstrip_saveframe()
        End If
        FilmstripTimingsSaveCount = FilmstripTimingsSaveCount + 1
    End Sub
    Public Shared Sub filmstrip_saveframe()
        Dim fileOut, fileTemp As String
        ' Frame names use six digits, e.g. prefix "f" and count 42 give "f000042".
        fileOut = FilmstripPrefix & Format(FilmstripFrameCount, "000000")
        If FilmstripFormat = 0 Then
            'JPG - Save through temporary BMP & then delete
            fileTemp = FilmstripPath & "@@temp@@.bmp"
            ' DoEvents lets pending paints finish before capture. The Using block releases the
            ' temporary file before Kill deletes it.
            Application.DoEvents()
            If Curtain.Visible Then
                Curtain.backpicture.Image.Save(fileTemp)
            Else
                If TypeOf (OutObject) Is System.Drawing.Bitmap Then
                    CType(OutObject, Bitmap).Save(fileTemp)
                ElseIf TypeOf (OutObject) Is PictureBox Then
                    CType(OutObject, PictureBox).Refresh()
                    CType(OutObject, PictureBox).Image.Save(fileTemp)
                End If
            End If
            Using frameImage As New Bitmap(fileTemp)
                frameImage.Save(FilmstripPath & fileOut & ".jpg", System.Drawing.Imaging.ImageFormat.Jpeg)
            End Using
            Kill(fileTemp)
        Else
            If Curtain.Visible Then
                Curtain.backpicture.Image.Save(FilmstripPath & fileOut & ".bmp")
            Else
                If TypeOf (OutObject) Is System.Drawing.Bitmap Then
                    CType(OutObject, Bitmap).Save(FilmstripPath & fileOut & ".bmp")
                Else
                    CType(OutObject, PictureBox).Image.Save(FilmstripPath & fileOut & ".bmp")
                End If
            End If
        End If
        FilmstripFrameCount = FilmstripFrameCount + 1
    End Sub
End Class
