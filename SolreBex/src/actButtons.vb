''' <summary>
''' Shows its buttons and waits for one to be clicked, then jumps to that button's label; after
''' Delta ms (0 waits for ever) it jumps to the timeout label. Buttons is read 0-based.
''' </summary>
<Serializable()> Public Class actButtons
    Inherits actNull

    Public Const ActionName As String = "Bottoni"
    Public Const HasFilename As Boolean = False
    Public Const HasParms As Boolean = True
    ''' <summary>
    ''' Delta is the click timeout in Exec, in milliseconds, so this action carries a duration.
    ''' </summary>
    Public Const HasDuration As Boolean = True

    Private btnTimeoutLabel As String
    ''' <summary>
    ''' The objButton items are kept in the order their groups appear in the parameter string. Exec
    ''' reads PressedButton as a 1-based index into this list.
    ''' </summary>
    Private btnButtons As ArrayList

    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            ' Releases each button's loaded pictures before the base disposal runs.
            FreeButtons()
        End If

        MyBase.Dispose(disposing)
    End Sub

    Public Overrides ReadOnly Property ActionParmString() As String
        Get
            ' The count and the timeout label, e.g. "2 - late" for two bracketed groups with
            ' timeout label "late".
            Return String.Format("{0} - {1}", btnButtons.Count, btnTimeoutLabel)
        End Get
    End Property

    ''' <summary>
    ''' A deep copy. Each objButton is cloned into a new list, so editing the copy's buttons leaves
    ''' the source's untouched.
    ''' </summary>
    Public Shadows Sub Clone(ByRef FromObject As actButtons)
        Dim bt As objButton
        MyBase.Clone(FromObject)
        btnTimeoutLabel = FromObject.TimeoutLabelName
        btnButtons = New ArrayList
        For Each fromButton As objButton In FromObject.Buttons
            bt = New objButton
            bt.Clone(fromButton)
            btnButtons.Add(bt)
        Next
    End Sub

    ''' <summary>
    ''' Reads "timeout label, (normal, over, down, x, y, label), ..., t0, delta": one bracketed
    ''' group per button.
    ''' </summary>
    Public Overrides Sub objLoad(ByRef ParmString As String)
        Dim group As String
        Dim bt As objButton
        btnTimeoutLabel = Utilities.FirstOfList(ParmString)
        ' Clearing first means a second load replaces the buttons instead of appending to them.
        btnButtons.Clear()
        ' The loop stops at the first item that is not bracketed, and that item is read as t0.
        ' With "late, (a.bmp, b.bmp, c.bmp, 5, 6, one), (d.bmp, ...), 1000, 1500" this gives two
        ' buttons, t0 = 1000 and delta = 1500.
        Do While ParmString.StartsWith("(")
            group = Utilities.FirstOfList(ParmString)
            bt = New objButton
            ' Indexes 0, 1 and 2 hold the normal, over and down pictures. InitButtons paints index
            ' 0.
            bt(0) = Utilities.FirstOfList(group)
            bt(1) = Utilities.FirstOfList(group)
            bt(2) = Utilities.FirstOfList(group)
            ' Val yields 0 for non-numeric text, so a bad coordinate places the button at 0
            ' without an error.
            bt.X0 = CInt(Val(Utilities.FirstOfList(group)))
            bt.Y0 = CInt(Val(Utilities.FirstOfList(group)))
            bt.LabelName = Utilities.FirstOfList(group)
            btnButtons.Add(bt)
        Loop
        m_t0 = Val(Utilities.FirstOfList(ParmString))
        m_delta = Val(Utilities.FirstOfList(ParmString))
        m_t1 = m_t0 + m_delta
    End Sub

    Public Overrides Function Exec() As Boolean
        Dim ptrdefcur As Cursor
        Dim label As String
        Dim t1 As Integer

        start_timer()
        ' Only a real run waits for a click and jumps.
        If RunMode = tagRunMode.Run Then
            ' If any picture fails to load, the timer is aborted and False is returned before the
            ' wait starts.
            If Not InitButtons() Then
                abort_timer()
                Return False
            End If
            FlagDoButtons = True
            PressedButton = 0
            ButtonCommand = Me
            ' The cursor is saved here so it can be put back once the wait ends, however it ends.
            ptrdefcur = Output.Cursor
            Output.Cursor = Cursors.Hand
            Utilities.ShowCursor()
            ' HandleButtonPress clears FlagDoButtons when a pressed button is released.
            t1 = API.GetTickCount() + CInt(m_delta)
            ' Waiting goes on until a release, a break or the deadline. With delta 0 or less, the
            ' last test is always true and there is no deadline. DoEvents lets OutputForm's mouse
            ' handlers run, and Sleep(1) keeps the loop from spinning.
            Do While FlagDoButtons And Not FlagBreak And (m_delta <= 0 Or API.GetTickCount() < t1)
                Application.DoEvents()
                System.Threading.Thread.Sleep(1)
            Loop
            Output.Cursor = ptrdefcur
            Utilities.HideCursor()
            If Not FlagBreak Then
                ' If FlagDoButtons is still set, no button was released, so the wait ended on the
                ' timeout.
                If FlagDoButtons Then
                    label = btnTimeoutLabel
                Else
                    label = CType(btnButtons(PressedButton - 1), objButton).LabelName
                End If
                GotoLabel = Utilities.FindProgramLabel(label)
                ' An unknown label records BADLABEL and its name, but the action still returns
                ' True.
                If GotoLabel Is Nothing Then
                    ErrorCurrent = err.BADLABEL
                    ErrorParm = label
                End If
            End If
            ' Cleared so that clicks on OutputForm stop the show again, instead of being sent to
            ' HandleButtonPress.
            FlagDoButtons = False
            ' The pictures are freed after every run. InitButtons loads them again the next time.
            FreeButtons()
        End If
        stop_timer()
        Return True
    End Function

    ''' <summary>
    ''' Loads each button's pictures over the output picture and paints its normal image.
    ''' </summary>
    Public Function InitButtons() As Boolean
        For Each bt As objButton In btnButtons
            If Not bt.LoadImages(Output.OutputPicture) Then Return False
            bt.PaintImage(Output.OutputPicture, 0)
        Next
        Return True
    End Function

    Public Sub FreeButtons()
        For Each bt As objButton In btnButtons
            bt.FreeImages()
        Next
    End Sub

    ''' <summary>
    ''' An empty timeout label, no buttons, and a delta of 0, which means wait for ever.
    ''' </summary>
    Public Sub New()
        btnTimeoutLabel = ""
        btnButtons = New ArrayList
        m_delta = 0
    End Sub

    ''' <summary>
    ''' Returns the live list, not a copy. Clone reads the source's buttons through it.
    ''' </summary>
    Public ReadOnly Property Buttons() As ArrayList
        Get
            Return btnButtons
        End Get
    End Property

    Public ReadOnly Property TimeoutLabelName() As String
        Get
            Return btnTimeoutLabel
        End Get
    End Property
End Class
