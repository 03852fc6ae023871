''' <summary>
''' Chains another show: Exec asks the main loop, through err.CHANGEPROGRAM, to load Filename and
''' play it. The file is resolved against ModulePath.
''' </summary>
<Serializable()> Public Class actExec
    Inherits actNull

    Public Const ActionName As String = "Esegui"
    Public Const HasFilename As Boolean = True
    Public Const HasParms As Boolean = False
    Public Const HasDuration As Boolean = False

    Public Overrides ReadOnly Property ActionParmString() As String
        Get
            ' The raw name. Filename resolves it against ModulePath when the chained show is
            ' loaded.
            Return MyBase.Filename
        End Get
    End Property

    Public Overrides Property Filename() As String
        Get
            Return fixed_filename(ProgramStatus.ModulePath)
        End Get
        Set(ByVal Value As String)
            MyBase.Filename = Value
        End Set
    End Property

    Public Shadows Sub Clone(ByRef FromObject As actExec)
        MyBase.Clone(FromObject)
    End Sub

    Public Overrides Sub objLoad(ByRef ParmString As String)
        ' t0 and delta follow the file name here as in every action, but Exec does not use the
        ' duration.
        Filename = Utilities.FirstOfList(ParmString)
        m_t0 = Val(Utilities.FirstOfList(ParmString))
        m_delta = Val(Utilities.FirstOfList(ParmString))
        m_t1 = m_t0 + m_delta
    End Sub

    Public Overrides Function Exec() As Boolean
        start_timer()
        ' Filename is not read here. Exec only sets the request code, and whatever handles
        ' err.CHANGEPROGRAM reads the file afterwards.
        ErrorCurrent = err.CHANGEPROGRAM
        stop_timer()
        Return True
    End Function

    Public Sub New()
        ' An empty name until objLoad or Filename sets one.
        MyBase.Filename = ""
    End Sub
End Class
