Option Explicit On
Imports Microsoft.VisualBasic
Imports System.Drawing
''' <summary>
''' Sweeps the new image in as a rotating wedge from (X0, Y0). Each step paints one triangle between
''' the previous ray and the next one, so the area already painted grows like a beam turning.
''' </summary>
<Serializable()> Public Class clsTrCone
  Inherits clsTransition
  Private trDir As Boolean
  Private trAngle As Double = 0
  Protected trX0 As Integer
  Protected trY0 As Integer

  Public Const HasParms As Boolean = True
  Public Const TransitionName As String = "Conica"

  ''' <summary>
  ''' Defaults are Direction False, X0 = Y0 = 0 and Angle 0.
  ''' </summary>
  Public Sub New()
    trDir = False
  End Sub

  ''' X coordinate of starting point of beam
  Public Property X0() As Integer
    Get
      Return trX0
    End Get
    Set(ByVal Value As Integer)
      trX0 = Value
    End Set
  End Property

  ''' Y coordinate of starting point of beam
  Public Property Y0() As Integer
    Get
      Return trY0
    End Get
    Set(ByVal Value As Integer)
      trY0 = Value
    End Set
  End Property

  ''' Angle (in degrees) of beam starting direction
  Public Property Angle() As Double
    Get
      Return trAngle
    End Get
    Set(ByVal Value As Double)
      trAngle = Value
    End Set
  End Property

  ''' Rotation direction :<br></br>
  ''' <b>True</b> reverses the sweep of the beam
  Public Property Direction() As Boolean
    Get
      Return trDir
    End Get
    Set(ByVal Value As Boolean)
      trDir = Value
    End Set
  End Property

  Public Sub Clone(ByRef FromObject As clsTrCone)
    MyBase.Clone(FromObject)
    With FromObject
      trX0 = .X0
      trY0 = .Y0
      trAngle = .Angle
      trDir = .Direction
    End With
  End Sub

  ''' Save transition parameters on files in slide show;
  ''' will use next format : NAME,Value1,Value2,....
  ''' <param name="ff">File number where data will be saved</param>
  ''' <remarks>Inherited class will override this Function</remarks>
  Public Overrides Sub objSave(ByRef ff As Integer)
    ' The field order here must match the order objLoad reads. The -2 tells objLoad that two
    ' separate wait values follow.
    Print(ff, "Conica," & Str(trX0) & "," & Str(trY0) & "," & Str(trSteps) & ",-2," & Str(trWait(0)) & "," & Str(trWait(1)) & "," & Str(trAngle) & "," & IIf(trDir, "T", "F"))
  End Sub

  ''' Load transition parameters from string read from slide show file;
  ''' will load data as saved from "objSave" function
  ''' <param name="ParmString">String (variable size) from where data were loaded</param>
  ''' <remarks>Inherited class will override this Function</remarks>
  Public Overrides Sub objLoad(ByRef ParmString As String)
    ' ParmString starts after the name, so the first field read is X0.
    trX0 = CInt(Val(Utilities.FirstOfList(ParmString, ",", "", "")))
    trY0 = CInt(Val(Utilities.FirstOfList(ParmString, ",", "", "")))
    trSteps = CInt(Val(Utilities.FirstOfList(ParmString, ",", "", "")))
    Dim tmpWait As Integer
    ' A wait value of zero or more is used for both waits. A negative value -n means n wait fields
    ' follow. A non-numeric field reads as 0.
    tmpWait = CInt(Val(Utilities.FirstOfList(ParmString, ",", "", "")))
    If tmpWait >= 0 Then
      trWait(0) = tmpWait
      trWait(1) = tmpWait
    Else
      For i As Integer = 0 To (System.Math.Abs(tmpWait) - 1)
        trWait(i) = CInt(Val(Utilities.FirstOfList(ParmString, ",", "", "")))
      Next
    End If
    trAngle = Val(Utilities.FirstOfList(ParmString, ",", "", ""))
    ' Only an exact "T" turns the direction on. Any other text, or an empty field, gives False.
    trDir = (Utilities.FirstOfList(ParmString, ",", "", "") = "T")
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
    Dim X1 As Integer, Y1 As Integer
    Dim DestGraph As Graphics
    Dim hSourceDC As IntPtr, hDestDC As IntPtr, MyRgn As IntPtr
    Dim hSourceBitmap As IntPtr, hOldSourceBitmap As IntPtr
    Dim dAngle As Double, dRadius As Double, Angle As Double
    Dim MinVal As Double, MaxVal As Double
    Dim AngleStep As Double
    Dim sPoint(2) As API.POINTAPI
    ' the poligon used to define an lasso as API will accept it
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

    ' ok, let's do something with these API !
    Utilities.TransitionSetT0()
    ' While the HDC is held, GDI+ drawing on DestGraph is not allowed. It is released only after
    ' all GDI objects are freed.
    hDestDC = DestGraph.GetHdc()
    hSourceDC = API.CreateCompatibleDC(hDestDC)
    ' The cast throws if Source is not a Bitmap. GetHbitmap makes a new GDI bitmap that must be
    ' freed with DeleteObject.
    hSourceBitmap = CType(Source, Bitmap).GetHbitmap()
    hOldSourceBitmap = API.SelectObject(hSourceDC, hSourceBitmap)
    ' store minimal value from user data
    Angle = IIf(trAngle >= 0, trAngle, 360 + trAngle)
    init_wait(Delta)
    ' pre set boundaries for algoritm depending if starting point inside/outside image
    If trX0 >= 0 And trX0 <= W And trY0 >= 0 And trY0 <= H Then
      ' starting point is inside image; to be sure thet the source image will be
      ' totally erased the radius to use will be the mazimum distance between
      ' starting point to 4 corners of image
      dAngle = Utilities.Deg2Rad(Angle)
      ' Example: W=400, H=300 and start (100,100) give corner distances 141.4, 316.2, 360.6 and
      ' 223.6, so the radius is 360.6 and every corner is reached.
      MaxVal = dAngle + 2 * Math.PI
      dRadius = Utilities.Max(Utilities.Dist(0, 0, trX0, trY0), Utilities.Dist(W, 0, trX0, trY0))
      dRadius = Utilities.Max(dRadius, Utilities.Dist(W, H, trX0, trY0))
      dRadius = Utilities.Max(dRadius, Utilities.Dist(0, H, trX0, trY0))
    Else
      ' starting point is outside the image; the exact boundaries of source image
      ' in respect to starting point will be computed, then convert this boundaries
      ' from degrees to radiants to use as Min and Max border for our algoritm
      dRadius = Utilities.Max(Utilities.Dist(0, 0, trX0, trY0), Utilities.Dist(W, 0, trX0, trY0))
      dRadius = Utilities.Max(dRadius, Utilities.Dist(W, H, trX0, trY0))
      dRadius = Utilities.Max(dRadius, Utilities.Dist(0, H, trX0, trY0))
      ' test special cases
      If (trX0 > W) And (trY0 > 0) And (trY0 < H) Then
        ' Y0 aligned with image
        dAngle = Utilities.Alpha(trX0, trY0, W, H)
        MaxVal = 2 * Math.PI + Utilities.Alpha(trX0, trY0, W, 0)
      Else
        ' Here all the four points of image will tested to find exact boundary:
        dAngle = Utilities.Alpha(trX0, trY0, 0, 0)
        ' MinVal is only a temporary here. The smallest and largest corner angles bound the sweep
        ' that covers the image.
        MaxVal = dAngle
        MinVal = Utilities.Alpha(trX0, trY0, W, 0)
        dAngle = Utilities.Min(dAngle, MinVal)
        MaxVal = Utilities.Max(MaxVal, MinVal)
        MinVal = Utilities.Alpha(trX0, trY0, W, H)
        dAngle = Utilities.Min(dAngle, MinVal)
        MaxVal = Utilities.Max(MaxVal, MinVal)
        MinVal = Utilities.Alpha(trX0, trY0, 0, H)
        dAngle = Utilities.Min(dAngle, MinVal)
        MaxVal = Utilities.Max(MaxVal, MinVal)
      End If
    End If
    ' Swapping the bounds reverses the sweep and makes the step size negative. AngleStep is used
    ' as the temporary for the swap.
    If trDir Then
      AngleStep = dAngle
      dAngle = MaxVal
      MaxVal = AngleStep
    End If
    ' Starting points (shifted to relocate to correct position)
    X1 = trX0 + X
    Y1 = trY0 + Y
    ' last lasso pre create fo startup of loop
    AngleStep = dAngle
    ' make the first point of lasso (the false extreme of trans. bounds)
    sPoint(0).x = X1
    sPoint(0).y = Y1
    ' make the second point of lasso (the true extreme of trans. bounds)
    sPoint(1).x = CInt(X1 + (Math.Cos(AngleStep) * dRadius))
    sPoint(1).y = CInt(Y1 + (Math.Sin(AngleStep) * dRadius))
    ' start the loop for next points
    Dim AngleStepSize As Double = (MaxVal - dAngle) / trSteps
    For AngleStep = 1 To trSteps
      dAngle += AngleStepSize
      sPoint(2).x = CInt(X1 + (Math.Cos(dAngle) * dRadius))
      sPoint(2).y = CInt(Y1 + (Math.Sin(dAngle) * dRadius))
      ' Three points. The region can be deleted right after it is selected because SelectClipRgn
      ' keeps its own copy.
      MyRgn = API.CreatePolygonRgn(sPoint(0), 3, API.ALTERNATE)
      API.SelectClipRgn(hDestDC, MyRgn)
      API.BitBlt(hDestDC, X, Y, X + W, Y + H, hSourceDC, 0, 0, CommonData.tagAPI_ROP.SRCCOPY)
      API.DeleteObject(MyRgn)
      sPoint(1).x = sPoint(2).x
      sPoint(1).y = sPoint(2).y
      If CommonData.RunMode = CommonData.tagRunMode.FilmstripProfile Then Filmstrip.filmstrip_add()
      If CommonData.RunMode = CommonData.tagRunMode.FilmstripSave Then Filmstrip.filmstrip_save()
      ' If the time runs out the loop stops early, and the full paint below completes the image.
      If wait_step() Then Exit For
    Next
    ' Paints complete source image on destination to prevent any difference
    ' due compute error
    API.SelectClipRgn(hDestDC, IntPtr.Zero)
    API.BitBlt(hDestDC, X, Y, X + W, Y + H, hSourceDC, 0, 0, CommonData.tagAPI_ROP.SRCCOPY)
    ' we will erase all API stuffs to clean memory
    API.SelectObject(hSourceDC, hOldSourceBitmap)
    API.DeleteDC(hSourceDC)
    API.DeleteObject(hSourceBitmap)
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
