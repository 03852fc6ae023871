''' <summary>
''' Base class for all actions. It holds the unique key, the file name and the timing values every
''' action shares, and supplies the do-nothing behaviour that derived actions override. The planned
''' filmstrip timing (T0, T1, Delta) is kept consistent by the property setters. The measured timing
''' (RuntimeT0, RuntimeDelta, MinimumDelta) is filled by start_timer and stop_timer around each
''' Exec, with -1 meaning not measured. Derived Exec methods call start_timer first and then
''' stop_timer, or abort_timer on failure. action_time_ended tells them whether the next action is
''' already due. Actions sort by T0, then by key.
''' </summary>
<Serializable()> _
Public Class actNull
    Implements IDisposable
    Implements IComparable

    Public Const ActionName As String = "Nulla"
    Public Const HasFilename As Boolean = False
    Public Const HasParms As Boolean = False
    Public Const HasDuration As Boolean = False

    Private m_key As Integer 'chiave univoca nel memory pool (compresi undo)
    Private actFilename As String 'nome file immagine audio eccetera
    Protected timing_t0 As Long 'timer qpf al lancio di exec()
    Protected timing_delta As Long 'timer qpf al ritorno di exec()
    Protected m_t0 As Double 'inizio del lancio del comando nel filmstrip
    Protected m_t1 As Double 'fine del lancio del comando nel filmstrip
    Protected m_delta As Double 'durata del lancio del comando nel filmstrip (ms)
    Protected m_runtime_t0 As Double 'offset del comando rispetto a tempo0 di programma caricato, sempre >=0 (0=subito)
    Protected m_runtime_delta As Double 'durata esatta del comando in runtime future proof regolato su m_delta
    Protected m_minimum_delta As Double 'durata minima del comando solo in regime profile
    Protected m_preempted As Boolean 'True se tempo alloctao scaduto

    ''' <summary>
    ''' Returns raw performance-counter ticks. QPFFreq converts tick differences into time.
    ''' </summary>
    Private Declare Function QueryPerformanceCounter Lib "kernel32" (ByRef lpPerformanceCount As Long) As Integer

    Public Sub New()
        ' Each action draws its key from the shared counter, so CompareTo can always break ties
        ' between different actions.
        m_key = CommonData.UniqueID.NextID 'generazione chiave univoca
        actFilename = ""
        ' -1 marks these times as not yet measured.
        m_runtime_t0 = -1
        m_runtime_delta = -1
        m_minimum_delta = -1
        m_preempted = False
    End Sub

#Region " IDisposable Support "
    ' Do not change or add Overridable to these methods.
    ' Put cleanup code in Dispose(ByVal disposing As Boolean).
    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

    ''' <summary>
    ''' Derived actions override this and call the base version last.
    ''' </summary>
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
        End If
    End Sub
#End Region

    Public ReadOnly Property Key() As Integer
        Get
            Return m_key
        End Get
    End Property

    Public Property T0() As Double
        Get
            Return m_t0
        End Get
        Set(ByVal Value As Double)
            ' Each setter keeps T1 = T0 + Delta. With Delta 2000, setting T0 to 500 gives T1 =
            ' 2500.
            m_t0 = Value
            m_t1 = m_t0 + m_delta
        End Set
    End Property

    Public Property T1() As Double
        Get
            Return m_t1
        End Get
        Set(ByVal Value As Double)
            ' Setting T1 changes the duration, not the start: with T0 500, setting T1 to 3000
            ' gives Delta 2500.
            m_t1 = Value
            m_delta = m_t1 - m_t0
        End Set
    End Property

    Public Property Delta() As Double
        Get
            Return m_delta
        End Get
        Set(ByVal Value As Double)
            m_delta = Value
            m_t1 = m_t0 + m_delta
        End Set
    End Property

    Public Property RuntimeT0() As Double
        Get
            Return m_runtime_t0
        End Get
        Set(ByVal Value As Double)
            m_runtime_t0 = Value
        End Set
    End Property

    Public Property RuntimeDelta() As Double
        Get
            Return m_runtime_delta
        End Get
        Set(ByVal Value As Double)
            m_runtime_delta = Value
        End Set
    End Property

    Public ReadOnly Property MinimumDelta() As Double
        Get
            Return m_minimum_delta
        End Get
    End Property

    Public Sub ResetProfileTimes()
        ' Puts all measured times back to the -1 "not measured" value.
        m_runtime_t0 = -1
        m_runtime_delta = -1
        m_minimum_delta = -1
    End Sub

    ''' <summary>
    ''' Copies the measured times from a ProfileAction record; GetProfileTimes below does the
    ''' reverse.
    ''' </summary>
    Public Sub SetProfileTimes(ByRef pd As CommonData.ProfileAction)
        With pd
            m_runtime_t0 = .RuntimeT0
            m_runtime_delta = .RuntimeDelta
            m_minimum_delta = .MinimumDelta
        End With
    End Sub

    Public Sub GetProfileTimes(ByRef pd As CommonData.ProfileAction)
        With pd
            .RuntimeT0 = m_runtime_t0
            .RuntimeDelta = m_runtime_delta
            .MinimumDelta = m_minimum_delta
        End With
    End Sub

    Public Property Preempted() As Boolean
        Get
            Return m_preempted
        End Get
        Set(ByVal value As Boolean)
            m_preempted = value
        End Set
    End Property

    ''' <summary>
    ''' Orders actions by T0, then by Key. For example, two actions both at T0 1000 with keys 7 and
    ''' 9 sort with key 7 first. obj must be an actNull, otherwise the cast throws.
    ''' </summary>
    Public Overloads Function CompareTo(ByVal obj As Object) As Integer Implements System.IComparable.CompareTo
        If obj Is Me Then Return 0
        If m_t0 < CType(obj, actNull).T0 Then Return (-1)
        If m_t0 > CType(obj, actNull).T0 Then Return 1
        If m_key < CType(obj, actNull).Key Then Return (-1)
        If m_key > CType(obj, actNull).Key Then Return 1
        Return 0
    End Function

    ''' <summary>
    ''' The key is not copied, so the clone keeps its own. The file name goes through the possibly
    ''' overridden Filename getter, so it may arrive already resolved.
    ''' </summary>
    Public Overridable Sub Clone(ByRef FromObject As actNull)
        With FromObject
            m_t0 = .T0
            m_t1 = .T1
            m_delta = .Delta
            m_runtime_t0 = .RuntimeT0
            m_runtime_delta = .RuntimeDelta
            m_minimum_delta = .MinimumDelta
            m_preempted = .Preempted
            actFilename = .Filename
        End With
    End Sub

    Public Overridable Property Filename() As String
        Get
            Return actFilename
        End Get
        Set(ByVal Value As String)
            actFilename = Value
        End Set
    End Property

    ''' <summary>
    ''' The file name as the show finds it: through FixPath against path when doFixPath is set.
    ''' </summary>
    Protected Function fixed_filename(ByRef path As String) As String
        ' An empty name returns empty without calling FixPath.
        If actFilename = "" Then Return ""
        If ProgramStatus.doFixPath Then Return Utilities.FixPath(actFilename, path)
        Return actFilename
    End Function

    Public Overridable ReadOnly Property ActionParmString() As String
        Get
            Return ""
        End Get
    End Property

    Public Overridable Sub objLoad(ByRef ParmString As String)
    End Sub

    Public Overridable Function Exec() As Boolean
        start_timer()
        stop_timer()
        Return True
    End Function

    Protected Sub start_timer()
        Call QueryPerformanceCounter(timing_t0)
    End Sub

    Protected Sub stop_timer()
        Call QueryPerformanceCounter(timing_delta)
        ' In Run mode, m_runtime_t0 briefly holds the raw start count so the duration can be
        ' computed, and is then rebased to ProgramRuntimeT0. For example, with a start of 5000, an
        ' end of 5400, a program start of 1000 and QPFFreq 0.1, the duration is 40 and the start
        ' is 400.
        If RunMode = tagRunMode.Run Then
            m_runtime_t0 = timing_t0
            m_runtime_delta = (timing_delta - m_runtime_t0) * QPFFreq
            m_runtime_t0 = (m_runtime_t0 - ProgramRuntimeT0) * QPFFreq
        ElseIf RunMode = tagRunMode.Profile Then
            ' Profile mode records only the pure execution time, computed in Double.
            m_minimum_delta = (CDbl(timing_delta) - timing_t0) * QPFFreq
        End If
    End Sub

    ''' <summary>
    ''' Marks the run as not measured. MinimumDelta is left as it was.
    ''' </summary>
    Protected Sub abort_timer()
        m_runtime_t0 = -1
        m_runtime_delta = -1
    End Sub

    Protected Function action_time_ended() As Boolean
        ' Static keeps this variable alive between calls.
        Static qpcNow As Long
        If RunMode = tagRunMode.Run Then
            Call QueryPerformanceCounter(qpcNow)
            ' Only Run mode checks the clock; in every other mode the stored flag is returned
            ' unchanged.
            m_preempted = qpcNow >= ProgramNextActionT
        End If
        Return m_preempted
    End Function

End Class
