' Pauses the show for Delta milliseconds, and can optionally end the pause on a click. objLoad
' reads the duration, the click flag and the start time. Exec busy-waits on GetTickCount, but only
' outside Test, FilmstripSave and Profile modes; in those modes the action passes straight through
' and only its timing is recorded.
Imports System.Windows.Forms

<Serializable()> Public Class actWait
    Inherits actNull

    ''' <summary>
    ''' When set, a click (seen through CommonData.FlagStopped) can end the wait early.
    ''' </summary>
    Private wStopOnClick As Boolean
    Public Const ActionName As String = "Attesa"
    Public Const HasFilename As Boolean = False
    Public Const HasParms As Boolean = True
    Public Const HasDuration As Boolean = True

    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
        End If

        MyBase.Dispose(disposing)
    End Sub

    Public Overrides ReadOnly Property ActionParmString() As String
        Get
            ' For example, a 1500 ms wait that stops on click shows as "1500 (click)".
            Return String.Format("{0:#####0}{1}", m_delta, IIf(wStopOnClick, " (click)", ""))
        End Get
    End Property

    Public Shadows Sub Clone(ByRef FromObject As actWait)
        MyBase.Clone(FromObject)
        wStopOnClick = FromObject.StopOnClick
    End Sub

    Public Overrides Sub objLoad(ByRef ParmString As String)
        With Me
            ' CInt rounds the duration to a whole number of milliseconds.
            .m_delta = CInt(Val(Utilities.FirstOfList(ParmString)))
            ' The flag field is read only for a non-negative duration, and only "T" means true.
            ' With a negative duration no flag field is consumed, so the next field read is the
            ' start time.
            If m_delta >= 0 Then
                .wStopOnClick = Utilities.FirstOfList(ParmString) = "T"
            Else
                'assurdo parmtroStopOnClick=1 se simulazione
                wStopOnClick = False
            End If
            ' The start time is the last field; the end time is derived from it.
            .m_t0 = Val(Utilities.FirstOfList(ParmString))
            m_t1 = m_t0 + m_delta
        End With
    End Sub

    Public Overrides Function Exec() As Boolean
        Dim ptrdefcur As System.Windows.Forms.Cursor = System.Windows.Forms.Cursors.Default

        start_timer()
        If CommonData.RunMode <> CommonData.tagRunMode.Test _
            And CommonData.RunMode <> CommonData.tagRunMode.FilmstripSave And CommonData.RunMode <> CommonData.tagRunMode.Profile Then
            Dim t1 As Integer
            Dim t2 As Integer
            Dim t3 As Integer
            ' Cleared before waiting, so a click from earlier cannot end this pause.
            CommonData.FlagStopped = False
            If wStopOnClick Then
                ' Remembers the current cursor and shows a hand while a click can end the wait.
                ptrdefcur = CommonData.Output.Cursor
                CommonData.Output.Cursor = System.Windows.Forms.Cursors.Hand
                Utilities.ShowCursor()
            End If
            t1 = API.GetTickCount()
            ' Deadline in GetTickCount milliseconds.
            t2 = t1 + CInt(m_delta)
            ' Long waits let window messages run roughly every 200 ms. With 1000 ms this happens
            ' near 200, 400, 600 and 800 ms, and a click can end the loop only at those checks.
            If m_delta > 200 Then
                t3 = t1 + 200
                Do While API.GetTickCount() < t2
                    If API.GetTickCount() > t3 Then
                        t3 = API.GetTickCount() + 200
                        Application.DoEvents()
                        If (wStopOnClick And CommonData.FlagStopped) Then
                            Exit Do
                        End If
                    End If
                Loop
            Else
                ' Waits of 200 ms or less spin without DoEvents, so clicks are not seen and the
                ' window does not respond until the wait ends.
                Do While API.GetTickCount() < t2
                    'respira
                Loop
            End If
            If wStopOnClick Then
                ' Puts back the cursor that was saved before the wait.
                CommonData.Output.Cursor = ptrdefcur
                Utilities.HideCursor()
            End If
        End If
        stop_timer()
        Return True
    End Function

    Public Sub New()
        ' New waits default to one second.
        m_delta = 1000
        wStopOnClick = False
    End Sub

    Public Property StopOnClick() As Boolean
        Get
            Return wStopOnClick
        End Get
        Set(ByVal Value As Boolean)
            wStopOnClick = Value
        End Set
    End Property
End Class
