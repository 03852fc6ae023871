' Wraps one DirectShow filter graph from QuartzTypeLib. DS_OpenFile renders a file into a new
' FilgraphManagerClass and keeps that same object under its control, audio, event and position
' interfaces. Every other method checks the interface it uses for Nothing, so before a file is
' opened they do nothing and getters return 0 or False. Positions and durations are in seconds;
' volume runs from -10000 to 0 and balance from -10000 to 10000.
Option Strict Off
Option Explicit On

Imports QuartzTypeLib

Friend Class clsDShowControl


    ' Private Objects to access DirectX media control
    Private m_objBasicAudio As IBasicAudio
    Private m_objBasicVideo As IBasicVideo
    Private m_objMediaEvent As IMediaEvent
    Private m_objMediaControl As IMediaControl
    Private m_objMediaPosition As IMediaPosition

    ' Other Objects
    Private Const WS_VISIBLE As Integer = &H10000000

    ''' <summary>
    ''' Stops playback and drops all five interface references. Errors from a graph in a bad state
    ''' are swallowed, so DS_OpenFile can call this first without failing.
    ''' </summary>
    Public Sub DS_Remove()

        Try
            ' Stop media if playing
            If Not (m_objMediaControl Is Nothing) Then m_objMediaControl.Stop()

            ' Clear global variables
            If Not (m_objBasicAudio Is Nothing) Then m_objBasicAudio = Nothing
            If Not (m_objBasicVideo Is Nothing) Then m_objBasicVideo = Nothing
            If Not (m_objMediaEvent Is Nothing) Then m_objMediaEvent = Nothing
            If Not (m_objMediaControl Is Nothing) Then m_objMediaControl = Nothing
            If Not (m_objMediaPosition Is Nothing) Then m_objMediaPosition = Nothing
        Catch ex As Exception
            'OK
        End Try

    End Sub
    ''' <summary>
    ''' Any failure, including an unrenderable file, is swallowed, leaving whichever interfaces were
    ''' set before the failure.
    ''' </summary>
    Public Sub DS_OpenFile(ByRef Filename As String)
        ' Tear down old Media (if exists)
        Try
            'Tear down the old
            DS_Remove()

            'Create new MediaControl Object
            m_objMediaControl = New FilgraphManagerClass
            m_objMediaControl.RenderFile(Filename)

            ' Get the new audio control
            m_objBasicAudio = m_objMediaControl
            ' Volume 0 is full level and balance 0 is centred, so a newly opened file starts at
            ' full volume, centred, at normal rate.
            m_objBasicAudio.Volume = 0
            m_objBasicAudio.Balance = 0

            ' Create new MediaEvent Object
            m_objMediaEvent = m_objMediaControl

            ' Create new MediaPosition Object
            m_objMediaPosition = m_objMediaControl
            m_objMediaPosition.Rate = 1.0#

        Catch ex As Exception
        End Try
    End Sub
    Public Sub DS_Play()
        If Not (m_objMediaPosition Is Nothing) Then
            ' Rewinds first when the position is at the end, compared after CInt rounding to whole
            ' seconds. For example, position 9.6 and duration 10.2 both round to 10, so play
            ' restarts from 0.
            If CInt(m_objMediaPosition.CurrentPosition) = CInt(m_objMediaPosition.Duration) Then
                m_objMediaPosition.CurrentPosition = 0.0#
            End If
            m_objMediaControl.Run()
        End If
    End Sub
    Public Sub DS_Pause()
        If Not (m_objMediaControl Is Nothing) Then m_objMediaControl.Pause()
    End Sub
    Public Sub DS_Stop()
        If Not (m_objMediaControl Is Nothing) And Not (m_objMediaPosition Is Nothing) Then
            m_objMediaControl.Stop()
            m_objMediaPosition.CurrentPosition = 0.0#
        End If
    End Sub
    Public Sub DS_Seek(ByRef Amount As Double)
        If Not (m_objMediaPosition Is Nothing) Then
            ' Relative seek clamped to [0, Duration]; position 3 with Amount -5 goes to 0.
            If (m_objMediaPosition.CurrentPosition + Amount) < 0 Then
                m_objMediaPosition.CurrentPosition = 0.0#
            ElseIf (m_objMediaPosition.CurrentPosition + Amount > m_objMediaPosition.Duration) Then
                m_objMediaPosition.CurrentPosition = m_objMediaPosition.Duration
            Else
                m_objMediaPosition.CurrentPosition = m_objMediaPosition.CurrentPosition + Amount
            End If
        End If
    End Sub
    ''' <summary>
    ''' On timeout, WaitForCompletion leaves the event code at 0 and surfaces through interop as an
    ''' exception, which is caught. True therefore means no completion event arrived within
    ''' msTimeout ms. False is returned when an event code arrived or no file is open.
    ''' </summary>
    Public Function DS_StillPlaying(ByRef msTimeout As Integer) As Boolean
        Dim TimeoutValue As Integer = 0
        If Not (m_objMediaEvent Is Nothing) Then
            Try
                m_objMediaEvent.WaitForCompletion(msTimeout, TimeoutValue)
            Catch ex As Exception
                'Timeout value is set
            End Try
            If TimeoutValue = 0 Then
                DS_StillPlaying = True
            Else
                DS_StillPlaying = False
            End If
        End If
    End Function
    Public Function DS_GetRate() As Double
        If Not m_objMediaPosition Is Nothing Then
            DS_GetRate = m_objMediaPosition.Rate
        End If
    End Function
    ''' <summary>
    ''' The parameter is ByRef, so the clamped value is written back to the caller's variable; a
    ''' rate of zero or less becomes 0.1.
    ''' </summary>
    Public Sub DS_SetRate(ByRef newRate As Double)
        If (newRate <= 0) Then newRate = 0.1#
        If Not m_objMediaPosition Is Nothing Then m_objMediaPosition.Rate = newRate
    End Sub
    Public Function DS_GetDuration() As Double
        If Not (m_objMediaPosition Is Nothing) Then
            DS_GetDuration = m_objMediaPosition.Duration
        End If
    End Function
    Public Function DS_GetPosition() As Double
        If Not m_objMediaPosition Is Nothing Then
            DS_GetPosition = m_objMediaPosition.CurrentPosition
        End If
    End Function
    Public Sub DS_SetPosition(ByRef newPosition As Double)
        If Not m_objMediaPosition Is Nothing Then
            If newPosition < 0 Then newPosition = 0.0#
            If (newPosition > m_objMediaPosition.Duration) Then newPosition = m_objMediaPosition.Duration
            m_objMediaPosition.CurrentPosition = newPosition
        End If
    End Sub
    Public Function DS_GetVolume() As Integer
        If Not m_objBasicAudio Is Nothing Then
            DS_GetVolume = m_objBasicAudio.Volume
        End If
    End Function
    ''' <summary>
    ''' Clamped to -10000 (silent) through 0 (full volume); as in the other setters, the clamped
    ''' value returns through the ByRef parameter.
    ''' </summary>
    Public Sub DS_SetVolume(ByRef newVolume As Integer)
        If newVolume > 0 Then newVolume = 0
        If newVolume < -10000 Then newVolume = -10000
        If Not m_objBasicAudio Is Nothing Then m_objBasicAudio.Volume = newVolume
    End Sub
    Public Function DS_GetBalance() As Integer
        If Not m_objBasicAudio Is Nothing Then DS_GetBalance = m_objBasicAudio.Balance
    End Function
    Public Sub DS_SetBalance(ByRef newBalance As Integer)
        If newBalance < -10000 Then newBalance = -10000
        If newBalance > 10000 Then newBalance = 10000
        If Not m_objBasicAudio Is Nothing Then m_objBasicAudio.Balance = newBalance
    End Sub

End Class
