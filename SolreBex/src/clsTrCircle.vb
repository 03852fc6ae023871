' Reveals a new image on a picture box through a growing or shrinking circle, one ring per step,
' using the timing helpers of clsTransition. Exec works out a radius range from the centre (X0,
' Y0) to the corners and edges of the drawing area. On each step it clips the screen DC to the
' ring between the previous and the current circle, then blits the source bitmap held in a memory
' DC. objSave and objLoad write and read the centre, step count, waits and direction as one
' comma-separated record. Exec calls init_wait before its loop so that wait_step can pace each
' step.
Imports System.Drawing
Imports System.Windows.Forms

<Serializable()> _
Public Class clsTrCircle

    Inherits clsTransition

    ''' <summary>
    ''' These hide the base constants of the same name, so code that reads them through clsTrCircle
    ''' sees the circle's name and that it has parameters.
    ''' </summary>
    Public Const HasParms As Boolean = True
    Public Const TransitionName As String = "Circolare"

    '
    ' parameters
    '
    Private trDir As Boolean
    ''' <summary>
    ''' Centre of the circle, relative to the top-left of the W by H area that Exec draws into; it
    ''' may lie outside that area, and Exec handles that case separately.
    ''' </summary>
    Protected trX0 As Integer
    Protected trY0 As Integer

    'constructor:
    Public Sub New()
        MyBase.New()
        ' False by default, which makes Exec grow the circle outward from the centre.
        trDir = False
    End Sub

    '
    ' accessors functions
    '
    '"x0 of circle
    Public Property X0() As Integer
        Get
            Return trX0
        End Get
        Set(ByVal Value As Integer)
            trX0 = Value
        End Set
    End Property
    '"y0 of circle
    Public Property Y0() As Integer
        Get
            Return trY0
        End Get
        Set(ByVal Value As Integer)
            trY0 = Value
        End Set
    End Property
    '"direction = true-> out , false -> in
    Public Property Direction() As Boolean
        Get
            Return trDir
        End Get
        Set(ByVal Value As Boolean)
            trDir = Value
        End Set
    End Property

    '
    'clone
    '
    Public Sub Clone(ByRef FromObject As clsTrCircle)
        ' copy base class stuff
        MyBase.Clone(FromObject)
        ' Base fields are copied first; these three are the only circle-specific state.
        With FromObject
            trX0 = .X0
            trY0 = .Y0
            trDir = .Direction
        End With
    End Sub

    '
    ' saving
    '
    Public Overrides Sub objSave(ByRef ff As Integer)
        ' The record holds the name, X0, Y0, steps, -2, both waits and T or F. The -2 tells
        ' objLoad that two wait values follow. Str gives non-negative numbers a leading space,
        ' which Val skips.
        ' save all non-default stuff
        Print(ff, "Circolare," & _
           Str(trX0) & "," & _
           Str(trY0) & "," & _
           Str(trSteps) & ",-2," & _
           Str(trWait(0)) & "," & _
           Str(trWait(1)) & "," & _
           IIf(trDir, "T", "F"))
    End Sub

    '
    ' loading
    '
    Public Overrides Sub objLoad(ByRef ParmString As String)
        '
        Me.trX0 = Val(FirstOfList(ParmString, ",", "", ""))
        Me.trY0 = Val(FirstOfList(ParmString, ",", "", ""))
        Me.trSteps = Val(FirstOfList(ParmString, ",", "", ""))
        ' A non-negative value is a single wait used for both ends; a negative value -k says that
        ' k wait values follow. For example, "...,-2,30,10,T" sets trWait(0) to 30 and trWait(1)
        ' to 10. The last field sets Direction only when it is exactly T.
        Dim n As Integer = Val(FirstOfList(ParmString, ",", "", ""))
        If n >= 0 Then
            Me.trWait(0) = n : Me.trWait(1) = n
        Else
            Dim i As Integer
            For i = 0 To Math.Abs(n) - 1
                Me.trWait(i) = Val(FirstOfList(ParmString, ",", "", ""))
            Next i
        End If
        '
        Me.trDir = FirstOfList(ParmString, ",", "", "") = "T"
    End Sub

    '
    ' exec transition
    '
    Public Overrides Function Exec(ByRef Dest As PictureBox, ByRef X0 As Integer, ByRef Y0 As Integer, ByRef W As Integer, ByRef H As Integer, ByRef Source As Image, ByVal Delta As Double) As Boolean
        Dim hrgn2 As IntPtr
        Dim stepRadius As Double
        Dim stepAcc, stepAccFinal, stepIncr As Double
        Dim xc, yc As Integer
        Dim RetVal As Boolean = False
        Dim g As Drawing.Graphics
        '
        g = Dest.CreateGraphics
        ' With fewer than two steps there is no ring to animate, and trSteps - 1 below would be
        ' zero or less. So the whole image is drawn at once, and the call returns whether the
        ' action's time is already over.
        If trSteps < 2 Then
            g.DrawImage(Source, X0, Y0, Source.Width, Source.Height)
            g.Dispose()
            If RunMode = tagRunMode.FilmstripProfile Then Filmstrip.filmstrip_add()
            If RunMode = tagRunMode.FilmstripSave Then Filmstrip.filmstrip_save()
            Return transition_time_ended()
        End If
        '
        Dim hdc As IntPtr, hdccmp As IntPtr, hbm As IntPtr, holdbm As IntPtr
        '
        TransitionSetT0()
        ' select source bitmap in memory dc
        hdc = g.GetHdc
        ' The source bitmap is selected into a memory DC compatible with the screen DC, so that
        ' BitBlt can copy from it; the bitmap it displaces is kept in holdbm for cleanup.
        hdccmp = CreateCompatibleDC(hdc)
        hbm = DirectCast(Source, Bitmap).GetHbitmap
        holdbm = SelectObject(hdccmp, hbm)
        '
        init_wait(Delta)
        '
        ' calc "step" increment and final delta
        '
        If (trX0 >= 0 And trX0 <= W And trY0 >= 0 And trY0 <= H) Then
            ' Centre inside the area: the circle starts from radius 0 and must reach the farthest
            ' corner to cover everything.
            stepAccFinal = 0
            stepRadius = Dist(0, 0, trX0, trY0)
            stepRadius = Max(stepRadius, Dist(W, 0, trX0, trY0))
            stepRadius = Max(stepRadius, Dist(W, H, trX0, trY0))
            stepRadius = Max(stepRadius, Dist(0, H, trX0, trY0))
        Else
            ' Centre outside the area: the smallest useful radius is the distance to the nearest
            ' point of the area, taken first as the nearest corner.
            stepAccFinal = Dist(0, 0, trX0, trY0)
            stepAccFinal = Min(stepAccFinal, Dist(W, 0, trX0, trY0))
            stepAccFinal = Min(stepAccFinal, Dist(W, H, trX0, trY0))
            stepAccFinal = Min(stepAccFinal, Dist(0, H, trX0, trY0))
            ' "greyzone"
            If ((trX0 >= 0 And trX0 < W)) Then
                stepAccFinal = Min(stepAccFinal, Math.Abs(trY0))
                stepAccFinal = Min(stepAccFinal, Math.Abs(H - trY0))
            ElseIf ((trY0 >= 0 And trY0 < H)) Then
                stepAccFinal = Min(stepAccFinal, Math.Abs(trX0))
                stepAccFinal = Min(stepAccFinal, Math.Abs(W - trX0))
            End If
            stepRadius = Dist(0, 0, trX0, trY0)
            stepRadius = Max(stepRadius, Dist(W, 0, trX0, trY0))
            stepRadius = Max(stepRadius, Dist(W, H, trX0, trY0))
            stepRadius = Max(stepRadius, Dist(0, H, trX0, trY0))
        End If
        ' Centre in Dest coordinates.
        xc = trX0 + X0 : yc = trY0 + Y0
        ' Radius change per step. For example, stepRadius 100, stepAccFinal 0 and trSteps 101 give
        ' 1 per step.
        stepIncr = (stepRadius - stepAccFinal) / (trSteps - 1)
        ' With trDir True the radius starts at stepAccFinal + trSteps * stepIncr and the increment
        ' is negated, so the circle shrinks: in the example it starts at 101 and the loop visits
        ' 100 down to 0. With trDir False it starts one step below stepAccFinal (but not below
        ' it), so the loop visits 1 up to 101.
        If trDir Then
            stepAcc = stepAccFinal + trSteps * stepIncr
        Else
            If stepAccFinal > stepIncr Then
                stepAcc = stepAccFinal - stepIncr
            Else
                stepAcc = stepAccFinal
            End If
        End If
        If trDir Then
            stepIncr = -stepIncr
        End If

        '
        ' init test region
        '
        hrgn2 = CreateRectRgn(xc - stepAcc, yc - stepAcc, xc + stepAcc, yc + stepAcc)
        '
        ' great loop!!!
        '
        Dim hrgn As IntPtr
        Dim i As Integer
        ' The starting region is a square of half-side stepAcc around the centre. For a shrinking
        ' circle it encloses the first circle, so the first ring is everything outside that
        ' circle. For a growing circle it is the square of the previous radius, which is
        ' subtracted from the first circle.
        For i = 1 To trSteps
            stepAcc += stepIncr
            ' create region
            hrgn = CreateEllipticRgn(xc - CInt(stepAcc), yc - CInt(stepAcc), xc + CInt(stepAcc), yc + CInt(stepAcc))
            If trDir Then
                ' Each step keeps only the ring between the old and new circles, so pixels
                ' already copied are not blitted again.
                CombineRgn(hrgn2, hrgn2, hrgn, RGN_DIFF)
            Else
                ' Growing circle: the new circle minus the old region, which is the ring just
                ' uncovered on the outside.
                CombineRgn(hrgn2, hrgn, hrgn2, RGN_DIFF)
            End If
            ' select region and clear delta
            SelectClipRgn(hdc, hrgn2)
            '
            BitBlt(hdc, X0, Y0, X0 + W, Y0 + H, hdccmp, 0, 0, SRCCOPY)
            SelectClipRgn(hdc, IntPtr.Zero)
            ' The previous region is freed, and the current circle becomes the edge of the next
            ' ring.
            DeleteObject(hrgn2) : hrgn2 = hrgn
            '
            If RunMode = tagRunMode.FilmstripProfile Then Filmstrip.filmstrip_add()
            If RunMode = tagRunMode.FilmstripSave Then Filmstrip.filmstrip_save()
            ' wait_step holds the step to the schedule set by init_wait and returns True once the
            ' action's end time is reached, which cuts the animation short.
            If wait_step() Then Exit For
        Next
        '
        DeleteObject(hrgn)
        ' copy new background (resets delta offset)
        BitBlt(hdc, X0, Y0, X0 + W, Y0 + H, hdccmp, 0, 0, SRCCOPY)
        '
        SelectObject(hdccmp, holdbm)
        ' The unclipped blit above copies the whole image, so the result is complete even when the
        ' loop ended early. Cleanup then reverses the setup: the original bitmap is put back
        ' first, then the memory DC and the bitmap are deleted, and the screen DC is released
        ' before the Graphics is disposed.
        DeleteDC(hdccmp)
        DeleteObject(hbm)
        g.ReleaseHdc(hdc)
        g.Dispose()
        '
        If RunMode = tagRunMode.FilmstripProfile Then Filmstrip.filmstrip_add()
        If RunMode = tagRunMode.FilmstripSave Then Filmstrip.filmstrip_save()
        RetVal = transition_time_ended()
        ' Lets the form process pending messages before returning the end-of-time flag computed
        ' just above.
        System.Windows.Forms.Application.DoEvents()
        '
        Return RetVal
        '
    End Function

End Class
