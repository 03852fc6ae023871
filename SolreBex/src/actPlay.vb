''' <summary>
''' Plays a sound file through objPlaying when its turn comes. The file is resolved against
''' SoundPath when doFixPath is set. PrepareForPlaying opens the file ahead of time, and Exec plays
''' it, opening it on the spot if that was not done. StopPlaying and Dispose stop and release the
''' player. UpdatePlayDuration opens the file only to set the action's duration from the sound's
''' length.
''' </summary>
<Serializable()> Public Class actPlay
    Inherits actNull

    Public Const ActionName As String = "Suona"
    Public Const HasFilename As Boolean = True
    Public Const HasParms As Boolean = True
    Public Const HasDuration As Boolean = True
    Private playTrackIndex As Integer
    ''' <summary>
    ''' Not serialized, so a deserialized action has no open player until PrepareForPlaying runs.
    ''' </summary>
    <NonSerialized()> Private m_playobj As objPlaying

    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            StopPlaying()
        End If

        MyBase.Dispose(disposing)
    End Sub

    Public Shadows Sub Clone(ByRef FromObject As actPlay)
        MyBase.Clone(FromObject)
        With FromObject
            ' Reads the resolved getter, so when doFixPath is set the copy stores the resolved
            ' path.
            MyBase.Filename = .Filename
        End With
    End Sub

    Public Overrides Sub objLoad(ByRef ParmString As String)
        ' The fields are read in this order: file, two ignored fields, track index, start time,
        ' duration.
        Filename = Utilities.FirstOfList(ParmString)
        Utilities.FirstOfList(ParmString) 'scarta parametro VW
        Utilities.FirstOfList(ParmString) 'scarta parametro AL
        Me.playTrackIndex = CInt(Val(Utilities.FirstOfList(ParmString)))
        m_t0 = Val(Utilities.FirstOfList(ParmString))
        m_delta = Val(Utilities.FirstOfList(ParmString))

        m_t1 = m_t0 + m_delta
    End Sub

    Private Declare Function waveOutGetNumDevs Lib "winmm.dll" () As Integer

    Public Sub UpdatePlayDuration()
        Dim fin As String
        Dim pobj As objPlaying

        ' Same path resolution as the Filename getter.
        fin = IIf(CommonData.ProgramStatus.doFixPath, Utilities.FixPath(MyBase.Filename, CommonData.ProgramStatus.SoundPath), MyBase.Filename)
        If System.IO.File.Exists(fin) Then
            pobj = New objPlaying
            With pobj
                .FileName = fin
                .StartPlay(False)
                ' For example, a 3.5 s sound gives Delta 3500 and T1 = T0 + 3500. If the file is
                ' missing, the duration is left unchanged.
                m_delta = .GetDuration * 1000 '.GetDuration=sec -> m_delta=ms
                m_t1 = m_t0 + m_delta
                .Dispose()
            End With
            pobj = Nothing
        End If
    End Sub

    Public Sub PrepareForPlaying()
        Dim fin As String

        ' Any previous player is stopped and released first, so at most one is held.
        If Not (m_playobj Is Nothing) Then
            m_playobj.Terminate()
            m_playobj.Dispose()
            m_playobj = Nothing
        End If
        ' A player is opened only if at least one wave output device exists; otherwise Exec has
        ' nothing to play.
        If waveOutGetNumDevs() > 0 Then
            fin = IIf(CommonData.ProgramStatus.doFixPath, Utilities.FixPath(MyBase.Filename, CommonData.ProgramStatus.SoundPath), MyBase.Filename)
            If System.IO.File.Exists(fin) Then
                m_playobj = New objPlaying
                With m_playobj
                    .FileName = fin
                    .StartPlay(False)
                End With
            End If
        End If
    End Sub

    Public Sub StopPlaying()
        If Not (m_playobj Is Nothing) Then
            m_playobj.Terminate()
            m_playobj.Dispose()
            m_playobj = Nothing
        End If
    End Sub

    Public Overrides Function Exec() As Boolean
        start_timer()

        ' Plays only when a file name is set and the mode is not Test, FilmstripSave or Profile.
        ' VB's And evaluates every operand.
        If CommonData.RunMode <> CommonData.tagRunMode.Test And MyBase.Filename <> "" _
        And CommonData.RunMode <> CommonData.tagRunMode.FilmstripSave And CommonData.RunMode <> CommonData.tagRunMode.Profile Then
            If m_playobj Is Nothing Then
                PrepareForPlaying()
                ' PrepareForPlaying may leave no player, for example when there is no device or
                ' the file is missing.
                If Not (m_playobj Is Nothing) Then m_playobj.Play()
            Else
                m_playobj.Play()
            End If
        End If

        stop_timer()
        Return True
    End Function

    Public Sub New()
        m_playobj = Nothing
        MyBase.Filename = ""
    End Sub

    Public Overrides Property Filename() As String
        Get
            If MyBase.Filename = "" Then Return ""

            If CommonData.ProgramStatus.doFixPath Then
                Return Utilities.FixPath(MyBase.Filename, CommonData.ProgramStatus.SoundPath)
            Else
                Return MyBase.Filename
            End If
        End Get
        Set(ByVal Value As String)
            MyBase.Filename = Value
        End Set
    End Property

    Public Property TrackIndex() As Integer
        Get
            Return Me.playTrackIndex
        End Get
        Set(ByVal Value As Integer)
            Me.playTrackIndex = Value
        End Set
    End Property
End Class
