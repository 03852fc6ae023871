' A clickable image button drawn straight onto a PictureBox. It keeps three image file names
' (normal, over, down), loads them as bitmaps, and saves what was on screen under the button so
' the button can be wiped later. LoadImages must run before PaintImage or CheckHit give meaningful
' results. It loads the files, sets the hit rectangle from the first image's size, and copies the
' screen area under the button into a fourth bitmap. FreeImages paints that saved area back and
' disposes all the bitmaps; only names, position and label are serialized.
Imports System.Drawing
Imports System.Windows.Forms

'bottoni
'-------
<Serializable()>
Public Class objButton

    ' images
    '  0: normal
    '  1: over
    '  2: down/moved
    '  3: composite of 0
    Dim imgName(2) As String
    ''' <summary>
    ''' Top-left corner (imgX0, imgY0) and bottom-right corner (imgX1, imgY1) in output coordinates;
    ''' the bottom-right corner is set only by LoadImages.
    ''' </summary>
    Dim imgX0, imgY0, imgX1, imgY1 As Integer
    ''' <summary>
    ''' Not serialized, so this array is Nothing after deserialization and LoadImages recreates it.
    ''' Index 3 holds the screen area captured under the button.
    ''' </summary>
    <NonSerialized> Dim imgImages(3) As Bitmap
    <NonSerialized> Dim imgOutput As PictureBox
    'label associata all'immagine normale 0
    Dim lblName As String

    Private Const SRCCOPY As Integer = &HCC0020
    Private Declare Function BitBlt Lib "gdi32" (ByVal hDestDC As IntPtr, ByVal X As Integer, ByVal Y As Integer, ByVal nWidth As Integer, ByVal nHeight As Integer, ByVal hSrcDC As IntPtr, ByVal xSrc As Integer, ByVal ySrc As Integer, ByVal dwRop As Integer) As Integer

    ' costruttore
    '------------
    Public Sub New()
        Dim a As Short
        For a = 0 To 2
            imgName(a) = ""
            imgImages(a) = Nothing
        Next a
        ' After the loop a is 3, so this clears the fourth slot.
        imgImages(a) = Nothing
        imgOutput = Nothing
        lblName = ""
        imgX0 = 0 : imgY0 = 0
        imgX1 = 0 : imgY1 = 0
    End Sub

    ' conversione oggetti in display
    '-------------------------------
    Public Sub Clone(ByRef FromObject As objButton)
        Dim n As Short
        ' values
        ' Images and the hit corners are not copied, so LoadImages must run on the copy before
        ' painting or hit tests.
        Me.imgX0 = FromObject.X0
        Me.imgY0 = FromObject.Y0
        Me.lblName = FromObject.LabelName
        ' images
        For n = 0 To 2
            ' FromObject(n) goes through the Filename getter, so with doFixPath set the copy stores
            ' the path already passed through FixPath.
            Me.imgName(n) = FromObject(n)
        Next n
    End Sub

    ' X0
    '---
    Public Property X0() As Integer
        Get
            Return imgX0
        End Get
        Set(ByVal Value As Integer)
            imgX0 = Value
        End Set
    End Property

    ' Y0
    '---
    Public Property Y0() As Integer
        Get
            Return imgY0
        End Get
        Set(ByVal Value As Integer)
            imgY0 = Value
        End Set
    End Property

    ' label name
    '-----------
    Public Property LabelName() As String
        Get
            Return lblName
        End Get
        Set(ByVal Value As String)
            lblName = Value
        End Set
    End Property

    ' filenames
    '----------
    Default Public Property [Filename](ByVal Index As Integer) As String
        Get
            ' Out-of-range indexes read as an empty name, and writes to them are ignored.
            If Index < 0 Or Index > 2 Then Return ""
            ' With doFixPath set, the name is returned after passing through FixPath with the
            ' image path; the stored value itself is unchanged.
            Return IIf(ProgramStatus.doFixPath, FixPath(imgName(Index), ProgramStatus.ImagePath), imgName(Index))
        End Get
        Set(ByVal Value As String)
            If Index < 0 Or Index > 2 Then Exit Property
            imgName(Index) = Value
        End Set
    End Property

    ' load images from files
    ' -----------------------
    Public Function LoadImages(ByRef Output As PictureBox) As Boolean
        '
        If imgImages Is Nothing Then
            ReDim imgImages(3)
        End If
        '
        Dim a As Short
        For a = 0 To 2
            Try
                ' An empty name frees any bitmap left in that slot from an earlier load.
                If imgName(a) <> "" Then
                    imgImages(a) = Image.FromFile(IIf(ProgramStatus.doFixPath, FixPath(imgName(a), ProgramStatus.ImagePath), imgName(a)))
                ElseIf Not imgImages(a) Is Nothing Then
                    imgImages(a).Dispose()
                    imgImages(a) = Nothing
                End If
            Catch ex As System.Exception
                ' The first file that fails to load ends the call with BADFILE and that file's
                ' name; images loaded before it stay in place.
                ErrorCurrent = err.BADFILE : ErrorParm = imgName(a)
                Return False
            End Try
        Next a
        ' button corners
        imgX1 = imgX0 + imgImages(0).Width
        imgY1 = imgY0 + imgImages(0).Height
        ' costruisce le maschere e la composite
        imgImages(3) = New Bitmap(imgImages(0).Width, imgImages(0).Height)
        Dim g1 As Drawing.Graphics = Drawing.Graphics.FromImage(imgImages(3)), g2 As Drawing.Graphics = Output.CreateGraphics()
        Dim hdc1 As IntPtr = g1.GetHdc(), hdc2 As IntPtr = g2.GetHdc()
        ' Copies the screen area the button will cover into image 3 before anything is painted
        ' there, which is why LoadImages must come before the first PaintImage.
        BitBlt(hdc1, 0, 0, imgImages(3).Width, imgImages(3).Height, hdc2, imgX0, imgY0, SRCCOPY)
        ' release screen hdc
        g2.ReleaseHdc(hdc2) : g1.ReleaseHdc(hdc1)
        g2.Dispose() : g1.Dispose()
        '
        imgOutput = Output
        Return True
    End Function

    ' free loaded images
    ' ------------------
    Public Sub FreeImages()
        If Not imgImages Is Nothing Then
            Dim a As Short, g As Drawing.Graphics
            '
            If Not imgImages(3) Is Nothing Then
                ' Painting image 3 back at the button position restores what was under the button.
                g = imgOutput.CreateGraphics()
                g.DrawImage(imgImages(3), New Point(imgX0, imgY0))
                g.Dispose()
            End If
            '
            For a = 0 To 3
                ' After this the images are disposed, and LoadImages must run again before
                ' painting.
                If Not imgImages(a) Is Nothing Then imgImages(a).Dispose()
                imgImages(a) = Nothing
            Next a
        End If
        imgOutput = Nothing
    End Sub

    ' plot image to screen
    ' --------------------
    Public Sub PaintImage(ByRef Output As Object, ByRef Index As Short)
        ' Index runs from 0 to 3; painting slot 3 shows the saved area.
        If imgImages(Index) Is Nothing Then Exit Sub
        Dim g As Drawing.Graphics = DirectCast(Output, PictureBox).CreateGraphics()
        g.DrawImage(imgImages(Index), imgX0, imgY0, imgImages(Index).Width, imgImages(Index).Height)
        g.Dispose()
    End Sub

    ' check if x,y is inside button rectangle
    ' ---------------------------------------
    Public Function CheckHit(ByRef x As Integer, ByRef y As Integer) As Boolean
        Dim hit As Boolean = True
        ' With no normal image loaded, every point counts as a hit. Otherwise the bounds are
        ' inclusive, so in the 50 by 20 example x = 60 still hits.
        If Not imgImages(0) Is Nothing Then
            hit = ((x >= imgX0) And (x <= imgX1) And (y >= imgY0) And (y <= imgY1))
        End If
        Return hit
    End Function

End Class
