Option Explicit On
Imports Microsoft.VisualBasic
Imports System.Drawing
'the following numbers represent trDir values !!
<Serializable()> Public Class clsTrCurtain
  Inherits clsTransition
  Private trDir As curtainDir
  Public Const HasParms As Boolean = True
  Public Const TransitionName As String = "Sipario"

  ''' <summary>
  ''' These numbers are written to and read from show files, so renumbering them breaks saved shows.
  ''' </summary>
  Public Enum curtainDir
    curtHorOut = 0
    curtHorIn = 1
    curtVertOut = 2
    curtVertIn = 3
  End Enum

  ''' Curtain movement direction
  ''' <remarks>Horizontal curtain (2 values) and Vertical curtain (2 values)</remarks>
  Public Property Direction() As clsTrCurtain.curtainDir
    Get
      Return trDir
    End Get
    Set(ByVal Value As clsTrCurtain.curtainDir)
      trDir = Value
    End Set
  End Property

  Public Sub New()
    trDir = curtainDir.curtHorOut  ' Just a random value
  End Sub

  Sub Clone(ByRef FromObject As clsTrCurtain)
    MyBase.Clone(FromObject)
    trDir = FromObject.Direction
  End Sub

  ''' Save transition parameters on files in slide show;
  ''' will use next format : NAME,Value1,Value2,....
  ''' <param name="ff">File number where data will be saved</param>
  ''' <remarks>Inherited class will override this Function</remarks>
  Public Overrides Sub objSave(ByRef ff As Integer)
    ' The field order here must match objLoad. The -2 says two wait values follow, and the
    ' direction is saved as its enum number.
    Print(ff, "Sipario," & Str(trSteps) & ",-2," & Str(trWait(0)) & "," & Str(trWait(1)) & "," & Str(trDir))
  End Sub

  ''' Load transition parameters from string read from slide show file;
  ''' will load data as saved from "objSave" function
  ''' <param name="ParmString">String (variable size) from where data were loaded</param>
  ''' <remarks>Inherited class will override this Function</remarks>
  Public Overrides Sub objLoad(ByRef ParmString As String)
    ' ParmString starts after the name, so the first field read is Steps.
    trSteps = CInt(Val(Utilities.FirstOfList(ParmString, ",", "", "")))
    Dim tmpWait As Integer
    tmpWait = CInt(Val(Utilities.FirstOfList(ParmString, ",", "", "")))
    ' A wait value of zero or more sets both waits. A negative value -n means n wait fields
    ' follow.
    If tmpWait >= 0 Then
      trWait(0) = tmpWait
      trWait(1) = tmpWait
    Else
      For i As Integer = 0 To (System.Math.Abs(tmpWait) - 1)
        trWait(i) = CInt(Val(Utilities.FirstOfList(ParmString, ",", "", "")))
      Next
    End If
    ' The number is not checked. A value outside 0–3 matches no Case in Exec, so only the final
    ' full paint happens.
    trDir = CType(CInt(Val(Utilities.FirstOfList(ParmString, ",", "", ""))), curtainDir)
  End Sub

  ''' Executes an effect from what is on Dest to what is on Source.
  ''' <param name="Dest">Destination PictureBox.</param>
  ''' <param name="Source">Source Image.</param>
  ''' <param name="X">X coordinate in Dest of subimage.</param>
  ''' <param name="Y">Y coordinate in Dest of subimage.</param>
  ''' <param name="W">Width of subimage.</param>
  ''' <param name="H">Height of subimage.</param>
  ''' <param name="Delta">Skip time.</param>
  Public Overrides Function Exec( _
                  ByRef Dest As System.Windows.Forms.PictureBox, _
                  ByRef X As Integer, _
                  ByRef Y As Integer, _
                  ByRef W As Integer, _
                  ByRef H As Integer, _
                  ByRef Source As System.Drawing.Image, _
                  ByVal Delta As Double) As Boolean
    Dim StStep As Double, StCurt As Double, EndCurt As Double, X2 As Double, Y2 As Double
    Dim DestGraph As Graphics
    Dim hSourceDC As IntPtr, hDestDC As IntPtr
    Dim hSourceBitmap As IntPtr, hOldSourceBitmap As IntPtr
    Dim res As Boolean = False
    DestGraph = Dest.CreateGraphics
    ' only one step does come from user input "Steps=0",
    ' or user invented direction (angle) does not make sense
    ' save as is till now and nothing more
    If trSteps < 2 Then
      DestGraph.DrawImage(Source, X, Y, Source.Width, Source.Height)
      DestGraph.Dispose()
      If CommonData.RunMode = CommonData.tagRunMode.FilmstripProfile Then Filmstrip.filmstrip_add()
      If CommonData.RunMode = CommonData.tagRunMode.FilmstripSave Then Filmstrip.filmstrip_save()
      Return transition_time_ended()
    End If

    ' ok, let's do something with these API !!
    Utilities.TransitionSetT0()
    hDestDC = DestGraph.GetHdc()
    hSourceDC = API.CreateCompatibleDC(hDestDC)
    ' The cast throws if Source is not a Bitmap. GetHbitmap makes a GDI bitmap that is freed after
    ' the loop.
    hSourceBitmap = CType(Source, Bitmap).GetHbitmap()
    hOldSourceBitmap = API.SelectObject(hSourceDC, hSourceBitmap)
    init_wait(Delta)
    ' Each strip is drawn one pixel wider or one pixel earlier. Neighbouring strips rounded by
    ' CInt then overlap instead of leaving seams.
    StStep = 1
    ' The following Select Cases are devoted to handle 4 diffent type
    ' of pull curtain direction
    Select Case trDir
      'Horizontal opposite curtain
      Case curtainDir.curtHorOut
        ' Example: W=400 and 20 steps give 10-pixel strips. The first strips start at 190 and 200
        ' and then move outward. The loop runs trSteps+1 times.
        StCurt = W / (2 * trSteps)
        X2 = W / 2 - StCurt            ' Minus
        EndCurt = W / 2            ' Plus
        For i As Integer = 0 To trSteps
          API.BitBlt(hDestDC, CInt(X + X2), Y, CInt(StCurt + StStep), H, hSourceDC, CInt(X2), 0, CommonData.tagAPI_ROP.SRCCOPY)
          API.BitBlt(hDestDC, CInt(X + EndCurt - StStep), Y, CInt(StCurt + StStep), H, hSourceDC, CInt(EndCurt - StStep), 0, CommonData.tagAPI_ROP.SRCCOPY)
          X2 -= StCurt
          EndCurt += StCurt
          If CommonData.RunMode = CommonData.tagRunMode.FilmstripProfile Then Filmstrip.filmstrip_add()
          If CommonData.RunMode = CommonData.tagRunMode.FilmstripSave Then Filmstrip.filmstrip_save()
          If wait_step() Then Exit For
        Next i
        'Horizontal directed curtain
      Case curtainDir.curtHorIn
        ' Here the strips start at both edges and move toward the middle.
        StCurt = W / (2 * trSteps)
        X2 = 0            ' Minus
        EndCurt = W - StCurt      ' Plus
        For i As Integer = 0 To trSteps
          API.BitBlt(hDestDC, CInt(X + X2 - StStep), Y, CInt(StCurt + StStep), H, hSourceDC, CInt(X2 - StStep), 0, CommonData.tagAPI_ROP.SRCCOPY)
          API.BitBlt(hDestDC, CInt(X + EndCurt), Y, CInt(StCurt + StStep), H, hSourceDC, CInt(EndCurt), 0, CommonData.tagAPI_ROP.SRCCOPY)
          X2 += StCurt
          EndCurt -= StCurt
          If CommonData.RunMode = CommonData.tagRunMode.FilmstripProfile Then Filmstrip.filmstrip_add()
          If CommonData.RunMode = CommonData.tagRunMode.FilmstripSave Then Filmstrip.filmstrip_save()
          If wait_step() Then Exit For
        Next i
        'Vertical centered curtain
      Case curtainDir.curtVertOut
        ' Same as the horizontal case but on rows. Example: H=300 and 15 steps give 10-row strips
        ' starting at 140 and 150.
        StCurt = H / (2 * trSteps)
        Y2 = H / 2 - StCurt            ' Minus
        EndCurt = H / 2            ' Plus
        For i As Integer = 0 To trSteps
          API.BitBlt(hDestDC, X, CInt(Y + Y2), W, CInt(StCurt + StStep), hSourceDC, 0, CInt(Y2), CommonData.tagAPI_ROP.SRCCOPY)
          API.BitBlt(hDestDC, X, CInt(Y + EndCurt - StStep), W, CInt(StCurt + StStep), hSourceDC, 0, CInt(EndCurt - StStep), CommonData.tagAPI_ROP.SRCCOPY)
          Y2 -= StCurt
          EndCurt += StCurt
          If CommonData.RunMode = CommonData.tagRunMode.FilmstripProfile Then Filmstrip.filmstrip_add()
          If CommonData.RunMode = CommonData.tagRunMode.FilmstripSave Then Filmstrip.filmstrip_save()
          If wait_step() Then Exit For
        Next i
        'Vertical directed curtain
      Case curtainDir.curtVertIn
        ' This case uses no one-pixel overlap. Each strip is exactly CInt(StCurt) rows tall.
        StStep = 0
        StCurt = H / (2 * trSteps)
        Y2 = 0            ' Minus
        EndCurt = H - StCurt      ' Plus
        For i As Integer = 0 To trSteps
          API.BitBlt(hDestDC, X, CInt(Y + Y2 - StStep), W, CInt(StCurt), hSourceDC, 0, CInt(Y2 - StStep), CommonData.tagAPI_ROP.SRCCOPY)
          API.BitBlt(hDestDC, X, CInt(Y + EndCurt + StStep), W, CInt(StCurt), hSourceDC, 0, CInt(EndCurt), CommonData.tagAPI_ROP.SRCCOPY)
          Y2 += StCurt
          EndCurt -= StCurt
          If CommonData.RunMode = CommonData.tagRunMode.FilmstripProfile Then Filmstrip.filmstrip_add()
          If CommonData.RunMode = CommonData.tagRunMode.FilmstripSave Then Filmstrip.filmstrip_save()
          If wait_step() Then Exit For
        Next i
    End Select
    ' Paints complete source image on destination to prevent any difference
    ' due compute error
    API.BitBlt(hDestDC, X, Y, W, H, hSourceDC, 0, 0, CommonData.tagAPI_ROP.SRCCOPY)
    ' we will erase all API stuffs to clean memory
    API.SelectObject(hSourceDC, hOldSourceBitmap)
    API.DeleteDC(hSourceDC)
    API.DeleteObject(hSourceBitmap)
    ' The HDC must be released before the Graphics is disposed.
    DestGraph.ReleaseHdc(hDestDC)
    DestGraph.Dispose()
    If CommonData.RunMode = CommonData.tagRunMode.FilmstripProfile Then Filmstrip.filmstrip_add()
    If CommonData.RunMode = CommonData.tagRunMode.FilmstripSave Then Filmstrip.filmstrip_save()
    res = transition_time_ended()
    ' In case that user start another transit (re-edited file loading for instance)
    ' during another execution the "Doevents" forced to be sure that this execution
    ' will be completed before allowing next to put other command
    System.Windows.Forms.Application.DoEvents()
    Return res
  End Function
End Class
