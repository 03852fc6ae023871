''' <summary>
''' Sets the background colour, a VB colour number (&amp;H00BBGGRR), and fills the output with it.
''' </summary>
<Serializable()> Public Class actBackground
    Inherits actNull

    Public Const ActionName As String = "Sfondo"
    Public Const HasFilename As Boolean = False
    Public Const HasParms As Boolean = True
    Public Const HasDuration As Boolean = False

    Private bgColor As Integer

    Public Overrides ReadOnly Property ActionParmString() As String
        Get
            Return "&H" & Hex(bgColor)
        End Get
    End Property

    Public Shadows Sub Clone(ByRef FromObject As actBackground)
        MyBase.Clone(FromObject)
        bgColor = FromObject.bgColor
    End Sub

    Public Overrides Sub objLoad(ByRef ParmString As String)
        ' Val reads "&H" numbers, so the colour can be written in hex.
        bgColor = CInt(Val(Utilities.FirstOfList(ParmString)))
        m_t0 = Val(Utilities.FirstOfList(ParmString))
        m_delta = Val(Utilities.FirstOfList(ParmString))
        m_t1 = m_t0 + m_delta
    End Sub

    Public Overrides Function Exec() As Boolean
        Dim g As Graphics
        start_timer()
        BackgroundColor = ColorTranslator.FromOle(bgColor)
        Output.BackColor = BackgroundColor
        Output.OutputPicture.BackColor = BackgroundColor
        ' OutObject is an off-screen Bitmap or the output picture box.
        If TypeOf OutObject Is Bitmap Then
            g = Graphics.FromImage(CType(OutObject, Bitmap))
        Else
            g = CType(OutObject, PictureBox).CreateGraphics()
        End If
        g.Clear(BackgroundColor)
        g.Dispose()
        stop_timer()
        Return True
    End Function

    Public Sub New()
        bgColor = 0
    End Sub
End Class
