''' <summary>
''' Jumps to a label: Exec hands the label to the main loop through GotoLabel.
''' </summary>
<Serializable()> Public Class actGoto
    Inherits actNull

    Public Const ActionName As String = "Vai a"
    Public Const HasFilename As Boolean = False
    Public Const HasParms As Boolean = True
    Public Const HasDuration As Boolean = False

    Private gotoLabelName As String

    Public Overrides ReadOnly Property ActionParmString() As String
        Get
            Return gotoLabelName
        End Get
    End Property

    Public Shadows Sub Clone(ByRef FromObject As actGoto)
        MyBase.Clone(FromObject)
        ' Unlike a label's copy, the copy of a jump keeps the target name.
        gotoLabelName = FromObject.gotoLabelName
    End Sub

    Public Overrides Sub objLoad(ByRef ParmString As String)
        ' The name is stored as written. It is looked up only when Exec runs, so a missing label
        ' shows up at run time, not at load time.
        gotoLabelName = Utilities.FirstOfList(ParmString)
        m_t0 = Val(Utilities.FirstOfList(ParmString))
        m_delta = Val(Utilities.FirstOfList(ParmString))
        m_t1 = m_t0 + m_delta
    End Sub

    Public Overrides Function Exec() As Boolean
        start_timer()
        GotoLabel = Utilities.FindProgramLabel(gotoLabelName)
        ' GotoLabel stays Nothing and the error names the label, but Exec still returns True.
        If GotoLabel Is Nothing Then
            ErrorCurrent = err.BADLABEL
            ErrorParm = gotoLabelName
        End If
        stop_timer()
        Return True
    End Function

    Public Sub New()
        gotoLabelName = ""
    End Sub
End Class
