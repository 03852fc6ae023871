''' <summary>
''' Marks a named point in the action list. At run time it only records its timing. Once it has a
''' name it enters the shared ProgramStatus.LabelPool, and it leaves the pool when it is renamed or
''' disposed.
''' </summary>
<Serializable()> Public Class actLabel
    Inherits actNull

    Public Const ActionName As String = "Etichetta"
    Public Const HasFilename As Boolean = False
    Public Const HasParms As Boolean = True
    Public Const HasDuration As Boolean = False
    Public Const FileTitle As String = ""
    Public Const FileFilter As String = ""

    Private lblName As String
    Private lblRowNumber As Long

    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            ' A named label is taken out of the shared pool when it is disposed.
            If lblName <> "" Then ProgramStatus.LabelPool.Remove(lblName) 'toglie label da datastruc programstatus
        End If

        MyBase.Dispose(disposing)
    End Sub

    Public Overrides ReadOnly Property ActionParmString() As String
        Get
            Return lblName
        End Get
    End Property

    ''' <summary>
    ''' Copies only the base timing. The name is not copied, so the copy is not registered in the
    ''' pool.
    ''' </summary>
    Public Shadows Sub Clone(ByRef FromObject As actLabel)
        MyBase.Clone(FromObject)
        With FromObject
        End With
    End Sub

    Public Overrides Sub objLoad(ByRef ParmString As String)
        With Me
            ' The fields are read in this order: name, start time, duration.
            .lblName = Utilities.FirstOfList(ParmString)
            ' Registers the label in the pool as soon as it is loaded.
            ProgramStatus.LabelPool.Add(Me)
            .m_t0 = Val(Utilities.FirstOfList(ParmString))
            .m_delta = Val(Utilities.FirstOfList(ParmString))
            .m_t1 = .m_t0 + .m_delta
        End With
    End Sub

    Public Overrides Function Exec() As Boolean
        ' Does no work, but still records the timing like every other action.
        start_timer()
        stop_timer()
        Return True
    End Function

    Public Sub New()
        lblName = ""
        lblRowNumber = 0
    End Sub

    Public Property LabelName() As String
        Get
            Return lblName
        End Get
        Set(ByVal Value As String)
            ' Keeps the pool in step: the label is removed under its old name and added under the
            ' new one. An empty name means the label is not in the pool.
            If lblName <> "" Then ProgramStatus.LabelPool.Remove(Me)
            lblName = Value
            If lblName <> "" Then ProgramStatus.LabelPool.Add(Me)
        End Set
    End Property

End Class
