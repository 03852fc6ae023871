' Defines gmProgram, the program document: a sorted list of actions, labels, time markers,
' composition size, media path settings and display options. It also defines the CommonData module
' of globals that the output and curtain forms, the playback thread fields and the filmstrip
' recorder read and write. The forms raise FlagBreak, FlagStopped and ErrorCurrent from keyboard
' and mouse events. Filmstrip captures frames from Curtain or OutObject. These shared fields are
' how those parts exchange state.
Option Strict Off
Option Explicit On
<Serializable()> Public Class gmProgram
    ''' <summary>
    ''' Orders the Program list by calling CompareTo on the key itself. The call is late-bound
    ''' because Option Strict is Off, so all keys must be of one mutually comparable type. The class
    ''' is Serializable because a serialized SortedList carries its comparer with it.
    ''' </summary>
    <Serializable()> Private Class action_comparer
        Implements IComparer
        Public Function Compare(ByVal x As Object, ByVal y As Object) As Integer _
         Implements IComparer.Compare
            Return x.CompareTo(y)
        End Function
    End Class

    Public Program As SortedList = New SortedList(New action_comparer)
    Public SystemGUID As Guid = Guid.Empty
    Public ProgramGUID As Guid = Guid.Empty

    Public LabelPool As ArrayList = New ArrayList
    Public Markers As ArrayList = New ArrayList
    Public Fileversion As Integer = 200
    Public CompositionHeight As Integer = 1024
    Public CompositionWidth As Integer = 768
    Public BaseDrive As String = "C"
    Public doFixPath As Boolean = False
    Public ImagePath As String = ""
    Public SoundPath As String = ""
    Public ModulePath As String = ""
    Public SnapToGuides As Boolean = False
    Public PreloadImages As Boolean = False
    ''' <summary>
    ''' Markers are kept in insertion order, unsorted, and duplicate times are allowed.
    ''' </summary>
    Public Sub MarkerAdd(ByVal time As Double)
        Markers.Add(time)
    End Sub
    ''' <summary>
    ''' Removes the first marker strictly closer than Tollerance to time and returns True. For
    ''' example, with markers {1.0, 2.5}, time 2.45 and tolerance 0.1, it removes 2.5 (distance
    ''' 0.05). Returning right after RemoveAt keeps the For Each enumerator from advancing over the
    ''' changed list.
    ''' </summary>
    Public Function MarkerRemove(ByVal time As Double, ByVal Tollerance As Double) As Boolean
        Dim index As Integer = 0
        For Each marker As Double In Markers
            If Math.Abs(time - marker) < Tollerance Then
                Markers.RemoveAt(index)
                Return True
            End If
            index += 1
        Next
        Return False
    End Function
End Class
Public Module CommonData
    Public OutObject As Object
    Public PressedButton As Integer
    Public ProgramStatus As gmProgram = New gmProgram
    Public SystemGUID As Guid = Guid.Empty
    Public PlayActionsThread As System.Threading.Thread
    Public PlayActionsThreadStop As Boolean
    Public PlayActions As ArrayList
    Public Curtain As CurtainForm = New CurtainForm
    Public Output As OutputForm = New OutputForm
    Public BackgroundColor As Color = Color.Black
    Public ErrorCurrent As err
    Public ErrorParm As String
    Public ButtonCommand As actButtons
    Public RunMode As tagRunMode
    Public FlagDoButtons As Boolean
    Public FlagBreak As Boolean
    Public CursorVisible As Boolean
    Public GotoLabel As Object
    Public FlagStopped As Boolean
    Public UniqueID As UniqueKeyGenerator = New UniqueKeyGenerator
    Public QPFFreq As Double
    Public ProgramRuntimeT0 As Long
    Public ProgramNextActionT As Long
    Public TransitionT0Counter As Long
    Public CurtainImageLoaded As Boolean
    Public Enum tagRunMode As Short
        Run = 0
        FilmstripProfile = 1
        FilmstripSave = 2
        Test = 3
        Profile = 4
        Abort = 5
    End Enum
    ''' <summary>
    ''' BREAK is the value the output and curtain forms store on Escape.
    ''' </summary>
    Public Enum err As Integer
        NONE = 0
        BADFILE = 1
        BREAK = 2
        BADLABEL = 3
        CHANGEPROGRAM = 99
    End Enum
    Public Enum tagAPI_ROP As Integer
        SRCCOPY = &HCC0020
    End Enum
    <Serializable()> Public Class ProfileData
        Public SystemGUID As Guid = Guid.Empty
        Public ProgramGUID As Guid = Guid.Empty
        Public Profile As ArrayList = New ArrayList
    End Class
    <Serializable()> Public Class ProfileAction
        Public MinimumDelta As Double
        Public RuntimeT0 As Double
        Public RuntimeDelta As Double
    End Class
End Module
''' <summary>
''' Hands out increasing IDs starting at 1 on the first call. The counter belongs to the instance,
''' and CommonData holds one shared instance in UniqueID.
''' </summary>
Public Class UniqueKeyGenerator
    Private m_id As Integer
    Public Sub New()
        m_id = 0
    End Sub
    Public Function NextID() As Integer
        ' Increment m_id and return its value.
        m_id = m_id + 1
        NextID = m_id
    End Function
End Class
