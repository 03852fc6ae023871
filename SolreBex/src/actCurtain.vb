''' <summary>
''' Covers the whole screen with a picture, resolved against ImagePath; an empty file name uncovers
''' it.
''' </summary>
<Serializable()> Public Class actCurtain
    Inherits actNull

    Public Const ActionName As String = "Sipario"
    Public Const HasFilename As Boolean = True
    Public Const HasParms As Boolean = False
    Public Const HasDuration As Boolean = False

    Public Overrides ReadOnly Property ActionParmString() As String
        Get
            ' The name as stored. Filename returns it resolved against ImagePath, so the list
            ' shows "blue.bmp", not the full path.
            Return MyBase.Filename
        End Get
    End Property

    Public Overrides Property Filename() As String
        Get
            Return fixed_filename(ProgramStatus.ImagePath)
        End Get
        Set(ByVal Value As String)
            MyBase.Filename = Value
        End Set
    End Property

    Public Shadows Sub Clone(ByRef FromObject As actCurtain)
        MyBase.Clone(FromObject)
    End Sub

    Public Overrides Sub objLoad(ByRef ParmString As String)
        Filename = Utilities.FirstOfList(ParmString)
        m_t0 = Val(Utilities.FirstOfList(ParmString))
        m_delta = Val(Utilities.FirstOfList(ParmString))
        m_t1 = m_t0 + m_delta
    End Sub

    Public Overrides Function Exec() As Boolean
        start_timer()
        ' The stored name is tested, not the resolved one.
        If MyBase.Filename = "" Then
            Curtain.Hide()
        Else
            Try
                ' Any load failure records BADFILE with the resolved path, aborts the timer and
                ' returns False.
                Curtain.backpicture.Image = Image.FromFile(Filename)
            Catch ex As Exception
                ErrorCurrent = err.BADFILE
                ErrorParm = Filename
                abort_timer()
                Return False
            End Try
            CurtainImageLoaded = True
            ' CurtainForm's Paint stretches the picture over the whole form.
            Curtain.WindowState = FormWindowState.Normal
            Curtain.Show()
            ' The curtain covers only the primary screen.
            Curtain.Bounds = Screen.PrimaryScreen.Bounds
            Curtain.BringToFront()
            Curtain.Refresh()
        End If
        stop_timer()
        Return True
    End Function

    Public Sub New()
        MyBase.Filename = ""
    End Sub
End Class
