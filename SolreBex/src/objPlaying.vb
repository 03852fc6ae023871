' Wraps clsDShowControl to play one media file at a time. m_playing records whether playback was
' started and has not yet been paused, finished or stopped. StartPlay builds a fresh control for
' the file, replacing any earlier one, and the wait and query methods then poll it while pumping
' window messages. Most members return at once when no control exists or m_playing is False, so
' the wait methods do nothing on a paused or unstarted instance.
Imports System.Windows.Forms

'
' DirectX interface, shared between Player and EditInterval
' ----------------------------------------------------------
Public Class objPlaying
    Implements IDisposable

    Private m_Filename As String = ""
    Private m_clDShow As clsDShowControl = Nothing
    Private m_playing As Boolean = False
    '
    Public Shared AbortPlaying As Boolean
    ' 
    Protected Overridable Overloads Sub Dispose(ByVal disposing As Boolean)
        ' Stops and removes the control even when it is paused, which Terminate does not do.
        If disposing Then
            If Not m_clDShow Is Nothing Then
                m_clDShow.DS_Stop()
                m_clDShow.DS_Remove()
                m_clDShow = Nothing
            End If
            m_playing = False
            m_Filename = ""
        End If
    End Sub

    '
    ' - implements the dispose methods required by the IDisposable interface
    '
    Public Overloads Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

    ' filename to read
    Public Property FileName() As String
        Get
            Return m_Filename
        End Get
        Set(ByVal Value As String)
            m_Filename = Value
        End Set
    End Property

    Public Sub StartPlay(ByRef go As Boolean)
        ' Returns silently, leaving any current control in place, when there is no file name, no
        ' audio output device, or no such file.
        If m_Filename = "" Then Exit Sub
        If waveOutGetNumDevs() <= 0 Then Exit Sub
        If Not System.IO.File.Exists(m_Filename) Then Exit Sub
        '
        If Not m_clDShow Is Nothing Then
            m_clDShow.DS_Stop()
            m_clDShow.DS_Remove()
            m_clDShow = Nothing
        End If
        '
        m_clDShow = New clsDShowControl
        m_clDShow.DS_OpenFile(m_Filename)
        If go Then m_clDShow.DS_Play()
        m_playing = go
    End Sub

    Public Sub WaitForComplete()
        If m_clDShow Is Nothing Then Exit Sub
        If Not m_playing Then Exit Sub
        ' Blocks the caller while keeping the UI responsive; once playback ends DS_Remove is
        ' called, but the control object is kept.
        Do While m_clDShow.DS_StillPlaying(0)
            Application.DoEvents()
        Loop
        '
        m_clDShow.DS_Remove()
        m_playing = False
    End Sub

    ''' <summary>
    ''' Non-blocking counterpart of WaitForComplete: it reports True when nothing is playing and
    ''' does the same cleanup once playback ends.
    ''' </summary>
    Public Function IsComplete() As Boolean
        If m_clDShow Is Nothing Then Return True
        If Not m_playing Then Return True
        '
        If m_clDShow.DS_StillPlaying(0) Then Return False
        '
        m_clDShow.DS_Remove()
        m_playing = False
        Return True
    End Function

    Public Sub Pause()
        If m_clDShow Is Nothing Then Exit Sub
        '
        m_clDShow.DS_Pause()
        ' Clearing m_playing makes the wait methods and Terminate return at once until Play is
        ' called.
        m_playing = False
    End Sub

    Public Sub Play()
        If m_clDShow Is Nothing Then Exit Sub
        '
        m_clDShow.DS_Play()
        m_playing = True
    End Sub

    Public Sub Terminate()
        If m_clDShow Is Nothing Then Exit Sub
        If Not m_playing Then Exit Sub
        '
        m_clDShow.DS_Stop()
        m_clDShow.DS_Remove()
        m_playing = False
    End Sub

    Public Sub WaitFor(ByRef Time_ms As Double)
        '
        If m_clDShow Is Nothing Then Exit Sub
        If Not m_playing Then Exit Sub
        '
        Do While m_clDShow.DS_StillPlaying(0)
            ' Returns with playback still running once the position reaches Time_ms; the control
            ' is removed only when playback ends first.
            If m_clDShow.DS_GetPosition() >= Time_ms Then Exit Sub
            Application.DoEvents()
        Loop
        '
        m_clDShow.DS_Remove()
        m_playing = False
    End Sub

    Public Sub GotoTime(ByRef Time_ms As Double)
        If m_clDShow Is Nothing Then Exit Sub
        '
        If Not m_playing Then StartPlay(True)
        If m_playing Then
            m_clDShow.DS_SetPosition(Time_ms)
            m_clDShow.DS_Play()
        End If
    End Sub

    Public Function GetDuration() As Double
        ' Zero when no control exists.
        If m_clDShow Is Nothing Then Return 0
        Return m_clDShow.DS_GetDuration()
    End Function

    Public Function GetPosition() As Double
        If m_clDShow Is Nothing Then Return 0
        Return m_clDShow.DS_GetPosition()
    End Function

    ' windows functions for sound
    Private Declare Function waveOutGetNumDevs Lib "winmm.dll" () As Integer

End Class
