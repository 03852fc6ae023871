' Stand-in for DirectShow's QuartzTypeLib (COM, Windows only) with just what clsDShowControl uses.
' It makes no sound: RenderFile reads the RIFF/WAVE header for the duration, the position follows the
' clock while running, and Run and Stop write one line to standard error naming the file and the
' position, so that a run shows what would be heard.
Public Interface IMediaControl
    Sub RenderFile(ByVal strFilename As String)
    Sub Run()
    Sub Pause()
    Sub [Stop]()
End Interface

Public Interface IBasicAudio
    Property Volume() As Integer
    Property Balance() As Integer
End Interface

Public Interface IBasicVideo
End Interface

Public Interface IMediaEvent
    Sub WaitForCompletion(ByVal msTimeout As Integer, ByRef pEvCode As Integer)
End Interface

Public Interface IMediaPosition
    ReadOnly Property Duration() As Double
    Property CurrentPosition() As Double
    Property Rate() As Double
End Interface

Public Class FilgraphManagerClass
    Implements IMediaControl, IBasicAudio, IMediaEvent, IMediaPosition

    Private m_file As String = ""
    Private m_duration As Double
    Private m_position As Double
    Private m_rate As Double = 1.0
    Private m_clock As Diagnostics.Stopwatch = Nothing
    Private m_volume As Integer
    Private m_balance As Integer

    ' Reads the length in seconds from the "fmt " (byte rate) and "data" chunks; anything that is
    ' not a RIFF/WAVE file fails as DirectShow does.
    Public Sub RenderFile(ByVal strFilename As String) Implements IMediaControl.RenderFile
        Using r As New IO.BinaryReader(IO.File.OpenRead(strFilename))
            Dim byteRate As Integer = 0, dataSize As Integer = -1
            If New String(r.ReadChars(4)) <> "RIFF" Then Throw New IO.InvalidDataException(strFilename)
            r.ReadInt32()
            If New String(r.ReadChars(4)) <> "WAVE" Then Throw New IO.InvalidDataException(strFilename)
            Do While dataSize < 0 And r.BaseStream.Position + 8 <= r.BaseStream.Length
                Dim id As String = New String(r.ReadChars(4))
                Dim size As Integer = r.ReadInt32()
                Dim start As Long = r.BaseStream.Position
                If id = "fmt " Then
                    r.ReadBytes(8)
                    byteRate = r.ReadInt32()
                ElseIf id = "data" Then
                    dataSize = size
                End If
                r.BaseStream.Position = start + size + (size And 1)
            Loop
            If byteRate <= 0 Or dataSize < 0 Then Throw New IO.InvalidDataException(strFilename)
            m_duration = dataSize / byteRate
        End Using
        m_file = strFilename
        m_position = 0
    End Sub

    Public Sub Run() Implements IMediaControl.Run
        If m_clock Is Nothing Then m_clock = Diagnostics.Stopwatch.StartNew()
        Console.Error.WriteLine("play {0} from {1:0.000} s", m_file, m_position)
    End Sub

    Public Sub Pause() Implements IMediaControl.Pause
        m_position = CurrentPosition
        m_clock = Nothing
    End Sub

    Public Sub [Stop]() Implements IMediaControl.Stop
        Pause()
        Console.Error.WriteLine("stop {0} at {1:0.000} s", m_file, m_position)
    End Sub

    Public Property Volume() As Integer Implements IBasicAudio.Volume
        Get
            Return m_volume
        End Get
        Set(ByVal value As Integer)
            m_volume = value
        End Set
    End Property

    Public Property Balance() As Integer Implements IBasicAudio.Balance
        Get
            Return m_balance
        End Get
        Set(ByVal value As Integer)
            m_balance = value
        End Set
    End Property

    ' Waits at most msTimeout ms; EvCode becomes 1 (EC_COMPLETE) once the end is reached.
    Public Sub WaitForCompletion(ByVal msTimeout As Integer, ByRef pEvCode As Integer) Implements IMediaEvent.WaitForCompletion
        Dim limit As Diagnostics.Stopwatch = Diagnostics.Stopwatch.StartNew()
        Do While CurrentPosition < m_duration And m_clock IsNot Nothing And limit.ElapsedMilliseconds < msTimeout
            Threading.Thread.Sleep(1)
        Loop
        pEvCode = If(CurrentPosition >= m_duration, 1, 0)
    End Sub

    Public ReadOnly Property Duration() As Double Implements IMediaPosition.Duration
        Get
            Return m_duration
        End Get
    End Property

    Public Property CurrentPosition() As Double Implements IMediaPosition.CurrentPosition
        Get
            If m_clock Is Nothing Then Return m_position
            Return Math.Min(m_duration, m_position + m_clock.Elapsed.TotalSeconds * m_rate)
        End Get
        Set(ByVal value As Double)
            m_position = value
            If m_clock IsNot Nothing Then m_clock.Restart()
        End Set
    End Property

    Public Property Rate() As Double Implements IMediaPosition.Rate
        Get
            Return m_rate
        End Get
        Set(ByVal value As Double)
            m_position = CurrentPosition
            If m_clock IsNot Nothing Then m_clock.Restart()
            m_rate = value
        End Set
    End Property
End Class
