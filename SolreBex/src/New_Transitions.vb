' Declares Win32 GDI, kernel32 and user32 entry points with their constants in API, plus three
' clsTransition subclasses that reveal a Source image inside the rectangle (X, Y, W, H) of a
' PictureBox. The animated Exec methods share one sequence: with fewer than 2 steps they draw at
' once; otherwise they call TransitionSetT0 and init_wait(Delta), then loop steps 0..trSteps
' drawing a partial frame. Each pass calls the filmstrip hook chosen by RunMode, then wait_step,
' which can end the loop early. They finish by drawing the whole image, freeing resources and
' returning transition_time_ended. objSave writes one comma-separated line; objLoad starts reading
' at the steps field, so the name field is not parsed here.
Imports System.Drawing
Imports System.Windows.Forms

Public Class API
    ''' <summary>
    ''' Passed ByRef to native code, so field order and Integer size must keep the Win32 RECT
    ''' layout: left, top, right, bottom.
    ''' </summary>
    Structure RECT
        Dim Left As Integer
        Dim Top As Integer
        Dim Right As Integer
        Dim Bottom As Integer
    End Structure
    Declare Function CreateBitmapIndirect Lib "gdi32" (ByRef lpBitmap As apiBITMAP) As IntPtr
    Structure POINTAPI
        Dim X As Integer
        Dim Y As Integer
    End Structure
    Declare Function CreateCompatibleDC Lib "gdi32" (ByVal hDC As IntPtr) As IntPtr
    Declare Function DeleteDC Lib "gdi32" (ByVal hDC As IntPtr) As Integer
    Declare Function CreateCompatibleBitmap Lib "gdi32" (ByVal hDC As IntPtr, ByVal nWidth As Integer, ByVal nHeight As Integer) As IntPtr
    Declare Function SelectObject Lib "gdi32" (ByVal hDC As IntPtr, ByVal hObject As IntPtr) As IntPtr
    Declare Function GetObjectType Lib "gdi32" (ByVal hgdiobj As IntPtr) As Integer
    Declare Function BitBlt Lib "gdi32" (ByVal hDestDC As IntPtr, ByVal X As Integer, ByVal Y As Integer, ByVal nWidth As Integer, ByVal nHeight As Integer, ByVal hSrcDC As IntPtr, ByVal xSrc As Integer, ByVal ySrc As Integer, ByVal dwRop As Integer) As Integer
    Declare Function DeleteObject Lib "gdi32" (ByVal hObject As IntPtr) As Integer
    Declare Function SelectClipRgn Lib "gdi32" (ByVal hDC As IntPtr, ByVal hRgn As IntPtr) As Integer
    Declare Function SelectClipPath Lib "gdi32" (ByVal hDC As IntPtr, ByVal iMode As Integer) As Integer
    Declare Function CreateEllipticRgn Lib "gdi32" (ByVal X1 As Integer, ByVal y1 As Integer, ByVal x2 As Integer, ByVal y2 As Integer) As IntPtr
    Declare Function CreateEllipticRgnIndirect Lib "gdi32" (ByRef lpRect As RECT) As IntPtr
    Declare Function CreatePolyPolygonRgn Lib "gdi32" (ByRef lpPoint As POINTAPI, ByRef lpPolyCounts As Integer, ByVal nCount As Integer, ByVal nPolyFillMode As Integer) As IntPtr
    Declare Function CreatePolygonRgn Lib "gdi32" (ByRef lpPoint As POINTAPI, ByVal nCount As Integer, ByVal nPolyFillMode As Integer) As IntPtr
    Declare Function CreateRoundRectRgn Lib "gdi32" (ByVal X1 As Integer, ByVal y1 As Integer, ByVal x2 As Integer, ByVal y2 As Integer, ByVal X3 As Integer, ByVal Y3 As Integer) As IntPtr
    Declare Function CreateRectRgn Lib "gdi32" (ByVal X1 As Integer, ByVal y1 As Integer, ByVal x2 As Integer, ByVal y2 As Integer) As IntPtr
    Declare Function CombineRgn Lib "gdi32" (ByVal hDestRgn As IntPtr, ByVal hSrcRgn1 As IntPtr, ByVal hSrcRgn2 As IntPtr, ByVal nCombineMode As Integer) As Integer
    ''' <summary>
    ''' Passed ByRef to native calls, so field order and sizes must follow the native BITMAP layout,
    ''' including the two Short fields.
    ''' </summary>
    Structure apiBITMAP
        Dim bmType As Integer
        Dim bmWidth As Integer
        Dim bmHeight As Integer
        Dim bmWidthBytes As Integer
        Dim bmPlanes As Short
        Dim bmBitsPixel As Short
        Dim bmBits As Integer
    End Structure
    Declare Function GetObjectAPI Lib "gdi32" Alias "GetObjectA" (ByVal hObject As Integer, ByVal nCount As Integer, ByRef lpObject As apiBITMAP) As Integer
    Declare Function SetBitmapBits Lib "gdi32" (ByVal hBitmap As IntPtr, ByVal dwCount As Integer, ByRef lpBits As Byte) As Integer
    Declare Function GetBitmapBits Lib "gdi32" (ByVal hBitmap As IntPtr, ByVal dwCount As Integer, ByRef lpBits As Byte) As Integer
    Declare Function GetTickCount Lib "kernel32" () As Integer
    ''' <summary>
    ''' The count comes back through the ByRef Long; QueryPerformanceFrequency gives the ticks per
    ''' second needed to turn it into time.
    ''' </summary>
    Declare Function QueryPerformanceCounter Lib "kernel32" (ByRef lpPerformanceCount As Long) As Integer
    Declare Function QueryPerformanceFrequency Lib "kernel32" (ByRef lpFrequency As Long) As Integer
    Declare Function GetSystemMetrics Lib "user32" (ByVal nIndex As Integer) As Integer
    Public Const SM_CYVTHUMB As Short = 9
    Public Const SM_CXSCREEN As Short = 0  ' Width of screen, in pixels
    Public Const SM_CYSCREEN As Short = 1  ' Height of screen, in pixels
    ''' <summary>
    ''' Raster-operation codes for BitBlt's dwRop; only SRCCOPY is used below, which copies source
    ''' pixels unchanged.
    ''' </summary>
    Public Const SRCCOPY = &HCC0020
    Public Const SRCAND = &H8800C6
    Public Const SRCERASE = &H440328
    Public Const SRCINVERT = &H660046
    Public Const SRCPAINT = &HEE0086

    ''' <summary>
    ''' Combine modes for CombineRgn's nCombineMode.
    ''' </summary>
    Public Const RGN_AND As Short = 1
    Public Const RGN_COPY As Short = 5
    Public Const RGN_DIFF As Short = 4
    Public Const RGN_MAX As Short = 5
    Public Const RGN_MIN As Short = 1
    Public Const RGN_OR As Short = 2
    Public Const RGN_XOR As Short = 3

    Public Const SIMPLEREGION As Short = 2
    'Region consists of more than one rectangle

    Public Const COMPLEXREGION As Short = 3
    'Region is empty

    Public Const NULLREGION As Short = 1

    ''' <summary>
    ''' Polygon fill modes for the nPolyFillMode argument of CreatePolygonRgn and
    ''' CreatePolyPolygonRgn.
    ''' </summary>
    Public Const ALTERNATE As Short = 1
    Public Const WINDING As Short = 2
End Class


''' <summary>
''' rettangolare
''' </summary>
<Serializable()> Public Class clsTrRect
    Inherits clsTransition
    ''' <summary>
    ''' True because objSave writes steps, waits and direction after the name.
    ''' </summary>
    Public Const HasParms = True

    Private trDir As Boolean        ' F=Dal centro al bordo
    ' T=Dal bordo al centro

    Public Const TransitionName = "Rettangolare"

    Public Property Direction() As Boolean
        Get
            Direction = trDir
        End Get
        Set(ByVal Value As Boolean)
            trDir = Value
        End Set
    End Property

    Sub New()
        trDir = False
    End Sub
    Public Overloads Sub Clone(ByRef FromObject As clsTrRect)
        MyBase.Clone(FromObject)
        trDir = FromObject.Direction


    End Sub
    Public Overrides Sub objSave(ByRef ff As Integer)
        ' The literal -2 is a wait count: objLoad's negative branch then reads exactly two wait
        ' values back. Direction is written as T or F. Str gives positive numbers a leading space,
        ' which Val ignores.
        Print(ff, "Rettangolare," & Str(MyBase.trSteps) & ",-2," & Str(MyBase.trWait(0)) & "," & Str(MyBase.trWait(1)) & "," & IIf(Me.trDir, "T", "F"))
    End Sub
    Public Overrides Sub objLoad(ByRef ParmString As String)
        Dim lenx As Integer, i As Integer
        ' Successive FirstOfList calls are relied on to yield successive fields of ParmString:
        ' steps first, then the wait count.
        MyBase.trSteps = Val(FirstOfList(ParmString, ",", "", ""))
        lenx = Val(FirstOfList(ParmString, ",", "", ""))
        ' A non-negative value is a single wait used for both slots. A value of -n means n
        ' explicit waits follow, so a saved "-2" fills trWait(0) and then trWait(1).
        If lenx >= 0 Then
            MyBase.trWait(0) = lenx
            MyBase.trWait(1) = lenx
        Else
            For i = 0 To Math.Abs(lenx) - 1
                MyBase.trWait(i) = Val(FirstOfList(ParmString, ",", "", ""))
            Next
        End If
        ' Any text other than exactly "T", including a missing field, loads as False (centre to
        ' edge).
        Me.trDir = FirstOfList(ParmString, ",", "", "") = "T"
    End Sub

    ''' <summary>
    ''' Reveals the image as a rectangular ring, one band thick per step, painted as four BitBlt
    ''' bands: top, right, bottom and left. Example for trDir False with W=200, H=100 and 10 steps:
    ''' the bands are 10 by 5 px. Step 0 paints four 11x6 blocks around (100,50). At step 1 the ring
    ''' spans x 80..121 and y 40..61. Each step grows it outward until the edges are reached.
    ''' </summary>
    Public Overrides Function Exec(ByRef Dest As PictureBox, ByRef X As Integer, ByRef Y As Integer, ByRef W As Integer, ByRef H As Integer, ByRef Source As System.Drawing.Image, ByVal Delta As Double) As Boolean
        Dim RetVal As Boolean = False
        Dim trX As Double, hBandHeight As Double, vBandHeight As Double
        Dim myDest As Graphics
        myDest = Dest.CreateGraphics()
        ' This also keeps the divisions by trSteps below from running with 0 or 1 steps.
        If MyBase.trSteps < 2 Then
            myDest.DrawImage(Source, X, Y, Source.Width, Source.Height)
            myDest.Dispose()
            If RunMode = tagRunMode.FilmstripProfile Then Filmstrip.filmstrip_add()
            If RunMode = tagRunMode.FilmstripSave Then Filmstrip.filmstrip_save()
            Return transition_time_ended()
        End If

        TransitionSetT0()
        Dim newHdc As IntPtr, newHmemDC As IntPtr, oldDCBitmap As IntPtr, hBmp As IntPtr
        ' While the HDC is held, myDest must not be used for GDI+ drawing; it is released only
        ' after all BitBlt calls.
        newHdc = myDest.GetHdc
        newHmemDC = API.CreateCompatibleDC(newHdc)
        ' GetHbitmap makes a separate GDI bitmap, which must be deleted with DeleteObject at the
        ' end. It is selected into the memory DC so BitBlt can read from it.
        hBmp = CType(Source, System.Drawing.Bitmap).GetHbitmap()
        oldDCBitmap = API.SelectObject(newHmemDC, hBmp)
        Dim hDCA As Double, vDCA As Double, hDC0 As Double, vDC0 As Double  ' x,y di partenza e di arrivo
        Dim hDCB As Double, vDCB As Double, hDC1 As Double, vDC1 As Double  ' per bitblt
        Dim delH As Double, delV As Double, lh As Double, lv As Double
        ' Band thickness per step is half the width or height divided by steps, so trSteps steps
        ' span from the centre to the edge.
        hDCA = W / (2 * trSteps) : vDCA = H / (2 * trSteps)
        init_wait(Delta)
        If trDir Then
            ' Edge-to-centre start: hDC0/vDC0 are the outer top-left and hDC1/lv the inner right
            ' and bottom. lh and vDC1 are one band in, and the loop moves all of them inward.
            hDC0 = 0 : hDC1 = W - hDCA : lh = hDCA
            vDC0 = 0 : vDC1 = vDCA : lv = H - vDCA
            trX = 1
        Else
            trX = 1
            hDC0 = W / 2 - hDCA : hDC1 = W / 2 : lh = W / 2
            vDC0 = H / 2 - vDCA : vDC1 = H / 2 : lv = H / 2
            ' The band sizes are negated so the same update lines further down move the ring
            ' outward instead of inward.
            hDCA = -hDCA : vDCA = -vDCA     ' < ha più senso
        End If
        Dim i As Integer
        ' Runs trSteps+1 passes. trX adds one pixel to every band so neighbouring bands overlap
        ' without gaps. The Double positions are converted to Integer when passed to BitBlt, so
        ' fractional band sizes round.
        For i = 0 To trSteps
            delH = hDC1 - hDC0 + trX
            delV = lh - hDC0 + trX
            hBandHeight = vDC1 - vDC0 + trX
            vBandHeight = lv - vDC0 + trX
            API.BitBlt(newHdc, X + hDC0, Y + vDC0, delH, hBandHeight, newHmemDC, hDC0, vDC0, API.SRCCOPY)
            API.BitBlt(newHdc, X + hDC1, Y + vDC0, delV, vBandHeight, newHmemDC, hDC1, vDC0, API.SRCCOPY)
            API.BitBlt(newHdc, X + lh, Y + lv, delH, hBandHeight, newHmemDC, lh, lv, API.SRCCOPY)
            API.BitBlt(newHdc, X + hDC0, Y + vDC1, delV, vBandHeight, newHmemDC, hDC0, vDC1, API.SRCCOPY)
            hDC0 = hDC0 + hDCA : hDC1 = hDC1 - hDCA : lh = lh + hDCA
            vDC0 = vDC0 + vDCA : vDC1 = vDC1 + vDCA : lv = lv - vDCA
            If RunMode = tagRunMode.FilmstripProfile Then Filmstrip.filmstrip_add()
            If RunMode = tagRunMode.FilmstripSave Then Filmstrip.filmstrip_save()
            ' Leaving early still shows the complete image, because the full-rectangle BitBlt
            ' after the loop paints everything.
            If wait_step() Then Exit For
        Next
        ' immagine completa
        API.BitBlt(newHdc, X, Y, W, H, newHmemDC, 0, 0, API.SRCCOPY)
        ' dealloca
        API.SelectObject(newHmemDC, oldDCBitmap)
        ' The original bitmap was selected back just above, so hBmp is no longer selected into the
        ' DC when it is deleted.
        API.DeleteDC(newHmemDC)
        API.DeleteObject(hBmp)
        myDest.ReleaseHdc(newHdc)
        myDest.Dispose()
        If RunMode = tagRunMode.FilmstripProfile Then Filmstrip.filmstrip_add()
        If RunMode = tagRunMode.FilmstripSave Then Filmstrip.filmstrip_save()
        RetVal = transition_time_ended()
        ' Lets the form process pending messages before control returns to the caller.
        Application.DoEvents()

        Return RetVal

    End Function

End Class

''' <summary>
''' nessuna transizione
''' </summary>
<Serializable()> Public Class clsTrNull
    Inherits clsTransition
    ''' <summary>
    ''' Only the name is saved, so objLoad has nothing to read.
    ''' </summary>
    Public Const HasParms = False
    Public Const TransitionName = "Nessuna"
    Public Overloads Sub Clone(ByRef From As clsTrNull)
        MyBase.Clone(From)
    End Sub

    Public Sub Setup()

    End Sub

    Public Overrides Sub objSave(ByRef ff As Integer)
        Print(ff, TransitionName)
    End Sub
    Public Overrides Sub objLoad(ByRef ParmString As String)
    End Sub

    ''' <summary>
    ''' Draws the source at its own pixel size at (X, Y), ignoring W and H, then runs the same
    ''' filmstrip hooks and end-time check as the animated transitions.
    ''' </summary>
    Public Overrides Function Exec(ByRef Dest As PictureBox, ByRef X As Integer, ByRef Y As Integer, ByRef W As Integer, ByRef H As Integer, ByRef Source As System.Drawing.Image, ByVal Delta As Double) As Boolean
        Dim RetVal As Boolean = False

        Dim myDest As Graphics
        myDest = Dest.CreateGraphics()
        myDest.DrawImage(Source, X, Y, Source.Width, Source.Height)

        myDest.Dispose()

        If RunMode = tagRunMode.FilmstripProfile Then Filmstrip.filmstrip_add()
        If RunMode = tagRunMode.FilmstripSave Then Filmstrip.filmstrip_save()
        RetVal = transition_time_ended()
        Application.DoEvents()

        Return RetVal
    End Function

End Class

''' <summary>
''' spinta: destra-sinistra, sopra-sotto
''' </summary>
<Serializable()> Public Class clsTrPush
    Inherits clsTransition
    Public Const HasParms = True

    ''' <summary>
    ''' Saved as its numeric value by Str and restored with Val, so the numbers must stay stable for
    ''' existing saved lines.
    ''' </summary>
    Public Enum pushDir
        curtPushLeft = 0
        curtPushRight = 1
        curtPushTop = 2
        curtPushBottom = 3
    End Enum


    Private trDir As pushDir
    Public Const TransitionName = "Spinta"

    Public Property Direction() As pushDir
        Get
            Direction = trDir
        End Get
        Set(ByVal Value As pushDir)
            trDir = Value
        End Set
    End Property

    Public Overloads Sub Clone(ByRef FromObject As clsTrPush)
        MyBase.Clone(FromObject)
        trDir = FromObject.Direction
    End Sub

    Sub New()
        trDir = pushDir.curtPushLeft
    End Sub

    Public Overrides Sub objSave(ByRef ff As Integer)
        Print(ff, "Spinta," & Str(MyBase.trSteps) & ",-2," & Str(MyBase.trWait(0)) & "," & Str(MyBase.trWait(1)) & "," & Str(Me.trDir))
    End Sub
    Public Overrides Sub objLoad(ByRef ParmString As String)
        Dim lenx As Integer, i As Integer
        MyBase.trSteps = Val(FirstOfList(ParmString, ",", "", ""))
        lenx = Val(FirstOfList(ParmString, ",", "", ""))
        If lenx >= 0 Then
            MyBase.trWait(0) = lenx
            MyBase.trWait(1) = lenx
        Else
            For i = 0 To Math.Abs(lenx) - 1
                MyBase.trWait(i) = Val(FirstOfList(ParmString, ",", "", ""))
            Next
        End If
        ' Converted from the number saved by objSave; no range check is made against the enum.
        Me.trDir = Val(FirstOfList(ParmString, ",", "", ""))
    End Sub

    ''' <summary>
    ''' Copies the destW x destH block starting at (SrcX, SrcY) in the source, in pixels and
    ''' unscaled, to (destX, destY) on the target.
    ''' </summary>
    Private Sub CopyFromDCEx(ByVal source As Image, ByVal target As Graphics, _
    ByVal destX As Integer, ByVal destY As Integer, _
    ByVal destW As Integer, ByVal destH As Integer, _
    ByVal SrcX As Integer, ByVal SrcY As Integer)

        target.DrawImage(source, destX, destY, _
        New Rectangle(SrcX, SrcY, destW, destH), _
        GraphicsUnit.Pixel)
    End Sub


    ''' <summary>
    ''' Slides the old screen content out while the new image slides in, using two offscreen
    ''' bitmaps. dImgC holds what is on screen now and dImg holds the new image. Each step redraws
    ''' both parts split at hTot or vTot.
    ''' </summary>
    Public Overrides Function Exec(ByRef Dest As PictureBox, ByRef X As Integer, ByRef Y As Integer, ByRef W As Integer, ByRef H As Integer, ByRef Source As System.Drawing.Image, ByVal Delta As Double) As Boolean
        Dim RetVal As Boolean = False

        Dim myDest As Graphics

        myDest = Dest.CreateGraphics()

        If MyBase.trSteps < 2 Then
            myDest.DrawImage(Source, X, Y, Source.Width, Source.Height)
            If RunMode = tagRunMode.FilmstripProfile Then Filmstrip.filmstrip_add()
            If RunMode = tagRunMode.FilmstripSave Then Filmstrip.filmstrip_save()
            myDest.Dispose()
            Return transition_time_ended()
        End If

        TransitionSetT0()
        Dim srcHdc As IntPtr, destHdc As IntPtr
        Dim dImgC As Bitmap, dImg As Bitmap
        Dim gC As Graphics, g As Graphics

        ' Both buffers are W x H, so step offsets computed from W and H address them directly.
        dImgC = New Bitmap(W, H)
        dImg = New Bitmap(W, H)
        gC = Graphics.FromImage(dImgC)
        g = Graphics.FromImage(dImg)

        init_wait(Delta)

        ' Drawn at the source's own size, so any part beyond W x H is clipped.
        g.DrawImage(Source, 0, 0, Source.Width, Source.Height)
        srcHdc = gC.GetHdc()
        destHdc = myDest.GetHdc()
        ' Captures the pixels currently shown in the target rectangle into dImgC: this is the old
        ' picture that gets pushed out.
        API.BitBlt(srcHdc, 0, 0, W, H, destHdc, X, Y, API.SRCCOPY)

        ' Both HDCs must be released before gC or myDest are used again for GDI+ drawing.
        gC.ReleaseHdc(srcHdc)
        myDest.ReleaseHdc(destHdc)
        Dim hpassi As Double, vpassi As Double, hTot As Double, vTot As Double
        Dim i As Integer
        Select Case trDir
            ' Example with W=200 and 4 steps, so hpassi is 50. At hTot=50 the new image's
            ' rightmost 50 px appear at X and the old image's left 150 px are shifted to X+50. The
            ' new picture enters from the left and pushes the old one right until hTot=200.
            Case pushDir.curtPushLeft
                hpassi = W / trSteps
                hTot = 0
                For i = 0 To trSteps
                    CopyFromDCEx(dImg, myDest, X, Y, hTot, H, W - hTot, 0)
                    CopyFromDCEx(dImgC, myDest, X + hTot, Y, W - hTot, H, 0, 0)

                    hTot = hTot + hpassi
                    If RunMode = tagRunMode.FilmstripProfile Then Filmstrip.filmstrip_add()
                    If RunMode = tagRunMode.FilmstripSave Then Filmstrip.filmstrip_save()
                    If wait_step() Then Exit For
                Next
            ' hTot starts at W and shrinks. At hTot=150 the old image's right 150 px sit at X and
            ' the new image's first 50 px sit at X+150, so the new picture enters from the right.
            Case pushDir.curtPushRight
                hpassi = W / trSteps
                hTot = W
                For i = 0 To trSteps
                    CopyFromDCEx(dImgC, myDest, X, Y, hTot, H, W - hTot, 0)
                    CopyFromDCEx(dImg, myDest, X + hTot, Y, W - hTot, H, 0, 0)

                    hTot = hTot - hpassi
                    If RunMode = tagRunMode.FilmstripProfile Then Filmstrip.filmstrip_add()
                    If RunMode = tagRunMode.FilmstripSave Then Filmstrip.filmstrip_save()
                    If wait_step() Then Exit For
                Next
            ' Same as the left push but vertical: the new image's bottom vTot rows appear at the
            ' top and push the old picture down.
            Case pushDir.curtPushTop
                vpassi = H / trSteps
                vTot = 0
                For i = 0 To trSteps
                    CopyFromDCEx(dImg, myDest, X, Y, W, vTot, 0, H - vTot)
                    CopyFromDCEx(dImgC, myDest, X, Y + vTot, W, H - vTot, 0, 0)

                    vTot = vTot + vpassi
                    If RunMode = tagRunMode.FilmstripProfile Then Filmstrip.filmstrip_add()
                    If RunMode = tagRunMode.FilmstripSave Then Filmstrip.filmstrip_save()
                    If wait_step() Then Exit For
                Next
            ' vTot shrinks from H: the old image's lower rows stay on top while the new image's
            ' top rows rise in from the bottom.
            Case pushDir.curtPushBottom

                vpassi = H / trSteps
                vTot = H
                For i = 0 To trSteps
                    CopyFromDCEx(dImgC, myDest, X, Y, W, vTot, 0, H - vTot)
                    CopyFromDCEx(dImg, myDest, X, Y + vTot, W, H - vTot, 0, 0)

                    vTot = vTot - vpassi
                    If RunMode = tagRunMode.FilmstripProfile Then Filmstrip.filmstrip_add()
                    If RunMode = tagRunMode.FilmstripSave Then Filmstrip.filmstrip_save()
                    If wait_step() Then Exit For
                Next

        End Select
        ' Unlike the loop and the short path, this final draw scales Source to W x H, which also
        ' covers an early exit.
        myDest.DrawImage(Source, X, Y, W, H)
        ' The Graphics objects are disposed before the bitmaps they draw on.
        gC.Dispose()
        g.Dispose()
        dImgC.Dispose()
        dImgC = Nothing
        dImg.Dispose()
        dImg = Nothing
        myDest.Dispose()
        If RunMode = tagRunMode.FilmstripProfile Then Filmstrip.filmstrip_add()
        If RunMode = tagRunMode.FilmstripSave Then Filmstrip.filmstrip_save()
        RetVal = transition_time_ended()
        Application.DoEvents()

        Return RetVal
    End Function
End Class
