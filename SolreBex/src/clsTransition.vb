' Base class for the transitions: it holds the step count and the two step waits, parses them from
' saved records, and paces a subclass's steps against the performance counter. A subclass's Exec
' calls init_wait with the total time Delta before its loop and wait_step after each step,
' stopping once wait_step reports the action's end time. transition_time_ended makes the same
' end-time check once drawing is over. The pacing state lives in private fields that init_wait
' resets, so each Exec run starts its schedule afresh.
Imports System.Drawing
Imports System.Windows.Forms

'base transition object
<Serializable()> Public MustInherit Class clsTransition

    Public Const TransitionName As String = "Null"
    Public Const HasParms As Boolean = False

    '
    ' type
    '
    Public Enum TransitionType
        Null = 0
        Linear = 1
        Circle = 2
        Cone = 3
        Rectangle = 4
        Curtain = 5
        Fade = 6
        Push = 7
    End Enum

    '
    ' parameters
    '
    ' "steps
    Protected trSteps As Integer
    ' "wait
    Protected trWait() As Integer

    '
    ' variables for wait_to_do_step(), transition_time_ended, etc...
    '
    Dim m_Total As Double
    ''' <summary>
    ''' m_Total is the sum of all ramped waits, or -1 when the two waits are equal. m_Incr is the
    ''' change per step, m_Wait the current step's wait, and m_Acc the running sum of waits.
    ''' </summary>
    Dim m_Incr As Double
    Dim m_Wait As Double
    Dim m_Acc As Double
    Dim m_EndStepTime As Long
    Dim m_Delta As Double

    '
    ' accessors functions
    '
    '"steps
    Public Property Steps() As Integer
        Get
            Return trSteps
        End Get
        Set(ByVal Value As Integer)
            trSteps = Value
        End Set
    End Property
    '"wait
    Default Public Property Wait(ByVal Index As Integer) As Integer
        Get
            ' Index 0 is the wait of the first step and index 1 that of the last.
            Return trWait(Index)
        End Get
        Set(ByVal Value As Integer)
            trWait(Index) = Value
        End Set
    End Property

    '
    '  clone
    '
    Public Sub Clone(ByRef FromObject As clsTransition)
        With FromObject
            Me.trSteps = .Steps
            Me.trWait(0) = .Wait(0)
            Me.trWait(1) = .Wait(1)
        End With
    End Sub

    '
    '  constructor
    '
    Public Sub New()
        MyBase.New()
        ' default
        ReDim Me.trWait(1)
        Me.trSteps = 100
        Me.trWait(0) = 20 : Me.trWait(1) = 20
    End Sub

    'windows functions used to check time consumed
    Private Declare Function QueryPerformanceCounter Lib "kernel32" (ByRef lpPerformanceCount As Long) As Integer

    ' - this sub initializes the internal variables to
    '   calculate step waiting times
    Protected Sub init_wait(ByVal delta As Double)
        '
        m_Delta = delta
        ' Different waits: the step waits ramp linearly from trWait(0) to trWait(1), and each step
        ' ends at the share of the ramp's running sum in its total. For example, waits 10 and 30
        ' with 100 steps give an m_Total of 2001 and an m_Incr of 20/101.
        If trWait(1) <> trWait(0) Then
            m_Total = (trWait(1) + trWait(0)) * (trSteps / 2) + 1
            m_Incr = (trWait(1) - trWait(0)) / (trSteps + 1)
            m_Acc = trWait(0)
            m_Wait = trWait(0)
        Else
            ' Equal waits: steps are evenly spaced, each Delta/(trSteps+1) after the last; for 100
            ' steps that is Delta/101.
            m_Total = -1
            m_Wait = 0
            m_Incr = m_Delta / (trSteps + 1)
        End If
    End Sub

    ' - this function waits for the required step
    '   time (can be legato/staccato or static).
    '
    Protected Function wait_step() As Boolean
        'compute new time and increment
        If m_Total > 0 Then
            ' The deadline uses the sum before this step's wait is added, scaled by Delta, divided
            ' by QPFFreq and offset from the start count TransitionT0Counter.
            m_EndStepTime = CLng(m_Acc / m_Total * m_Delta / QPFFreq) + TransitionT0Counter
            m_Wait += m_Incr : m_Acc += m_Wait
            wait_step = transition_wait_step(m_EndStepTime, ProgramNextActionT)
            If wait_step Then Return True
        Else
            m_Wait += m_Incr
            m_EndStepTime = CLng(m_Wait / QPFFreq) + TransitionT0Counter
            wait_step = transition_wait_step(m_EndStepTime, ProgramNextActionT)
            If wait_step Then Return True
        End If
        Return False
    End Function

    ' - check if time then end!
    '
    Protected Function transition_time_ended() As Boolean
        Static counter As Long
        QueryPerformanceCounter(counter)
        '
        Return counter >= ProgramNextActionT
    End Function
    '
    Protected Function transition_wait_step(ByVal EndStepTime As Long, ByVal EndActionTime As Long) As Boolean
        Static p As Long
        '
        If RunMode = tagRunMode.Profile Then
            Return False
        End If
        '
        API.QueryPerformanceCounter(p)
        ' Busy-waits on the counter until the step deadline or the action's end time; only
        ' reaching the action's end returns True.
        While p < EndStepTime And p < EndActionTime
            API.QueryPerformanceCounter(p)
        End While
        '
        Return p >= EndActionTime
    End Function
    '
    ' - reads "steps, wait or -n, n waits" as objSave writes them
    '
    Protected Sub load_steps_wait(ByRef ParmString As String)
        Dim n As Integer
        ' Same layout that objLoad in clsTrCircle reads inline: steps, then a wait count n. When n
        ' >= 0 it is one wait for both ends; n = -2 means that two waits follow.
        trSteps = CInt(Val(FirstOfList(ParmString, ",", "", "")))
        n = CInt(Val(FirstOfList(ParmString, ",", "", "")))
        If n >= 0 Then
            trWait(0) = n : trWait(1) = n
        Else
            For i As Integer = 0 To Math.Abs(n) - 1
                trWait(i) = CInt(Val(FirstOfList(ParmString, ",", "", "")))
            Next
        End If
    End Sub
    '
    ' saving
    '
    Public MustOverride Sub objSave(ByRef ff As Integer)

    '
    ' loading
    '
    Public MustOverride Sub objLoad(ByRef ParmString As String)

    '
    ' exec transition
    '
    Public MustOverride Function Exec(ByRef Dest As PictureBox, ByRef X As Integer, ByRef Y As Integer, ByRef W As Integer, ByRef H As Integer, ByRef Source As Image, ByVal Delta As Double) As Boolean

End Class
