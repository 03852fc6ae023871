''' <summary>
''' The player's jobs, each started as its users start it (see Player).
''' </summary>
Public Class PlayerTests
    ''' <summary>
    ''' Six colours as Colors reports them: the pixel just outside the top-left corner reads 0, and
    ''' the four corners and the centre of the 200x150 area are all red.
    ''' </summary>
    Private Const Whole As String = "0 FF0000 FF0000 FF0000 FF0000 FF0000"
    ''' <summary>
    ''' Each of these shows that is loaded from text yields one message that starts with this
    ''' prefix, so tests compare only the prefix.
    ''' </summary>
    Private Const Converted As String = "Attenzione, il programma caricato è stato salvato in" & vbCrLf

    ''' <summary>
    ''' Each 50 ms tick may call this, but it notes only once: on the first tick where the current
    ''' action is a wait and nothing has been seen yet. Seen therefore holds a single snapshot,
    ''' prefixed by whether Output fills the primary screen.
    ''' </summary>
    Private Shared Sub SeeOutput(ByVal sender As Object, ByVal e As EventArgs)
        If TypeOf Current() Is actWait And AppDomain.CurrentDomain.GetData("seen") Is Nothing Then
            Note(If(Output.Visible And Output.Bounds = Screen.PrimaryScreen.Bounds, "full screen: ", "window: ") & Colors(10, 10, 200, 150))
        End If
    End Sub

    <Fact> Public Sub PlaysAShowNamedOnTheCommandLine()
        ' The show's own text is not used here; the call only writes the pictures and the sound
        ' into Folder.
        Show("unused.txt")
        ' This sets ProgramStatus in the test's own domain only to save it as a file; the player's
        ' domain starts with Shared state of its own and loads the file.
        ProgramStatus = New gmProgram With {.CompositionWidth = 800, .CompositionHeight = 600}
        Dim image As New actImage, wait As New actWait
        image.objLoad("red.bmp, 10, 10, 0, Nessuna, 0, 300")
        wait.objLoad("300, F, 400")
        ProgramStatus.Program.Add(image, image)
        ProgramStatus.Program.Add(wait, wait)
        SaveProgram(IO.Path.Combine(Folder, "show.gm2"))

        Dim r As Result = Run({"show.gm2"}, hook:=AddressOf SeeOutput)

        Assert.Empty(r.Messages)
        ' The image starts at 0 and the wait at 400, as their load strings give.
        Assert.Equal({0.0, 400.0}, r.Starts)
        Assert.All(r.Times, Sub(t) Assert.True(t >= 0))
        Assert.Equal("full screen: " & Whole, r.Seen)
    End Sub

    <Fact> Public Sub ConvertsAnOlderTextShowAndLaysOutItsTimesBelowVersion131()
        Show("old.txt", "#versione 120", "compositionwidth, 800", "compositionheight, 600",
             "immagine, red.bmp, 10, 10, 0, Nessuna", "attesa, 300, F", "etichetta, fine, 3000, 0")

        Dim r As Result = Run({"old.txt"}, hook:=AddressOf SeeOutput)

        ' Single also requires that exactly one message was shown.
        Assert.Equal(Converted, r.Messages.Single().Substring(0, Converted.Length))
        ' an image lasts 2000 ms; each action starts 100 ms after the one before ends; a time
        ' that is given stays
        Assert.Equal({0.0, 2100.0, 3000.0}, r.Starts)
        Assert.All(r.Times, Sub(t) Assert.True(t >= 0))
        Assert.Equal("full screen: " & Whole, r.Seen)
    End Sub

    ''' <summary>
    ''' Waits for the splash to go, then chooses the show in the open dialog, or cancels it.
    ''' </summary>
    Private Shared Sub ChooseShow(ByVal sender As Object, ByVal e As EventArgs)
        ' Application.OpenForms is copied first, because closing the dialog inside the loop would
        ' change the collection being walked.
        For Each f As Form In New ArrayList(Application.OpenForms)
            ' The splash is noted only while Seen is still empty, so it is recorded once and
            ' before the dialog.
            If f.Visible And TypeOf f Is SplashForm And AppDomain.CurrentDomain.GetData("seen") Is Nothing Then Note("splash ")
            ' The Tag marks the dialog as handled, so later ticks leave it alone.
            If f.Visible And f.Text = "Cyvatec 2.0 - Composizione da riprodurre" And f.Tag Is Nothing Then
                f.Tag = "chosen"
                Note("dialog ")
                Dim name As String = AppDomain.CurrentDomain.GetData("data")
                ' An empty Data cancels the dialog instead of choosing a show.
                If name = "" Then f.Close() : Exit Sub
                ' Only a box whose type is exactly ComboBox and whose text is empty is taken as
                ' the file-name box; it gets the full path in Folder.
                f.Controls.OfType(Of ComboBox)().First(Function(c) c.GetType() Is GetType(ComboBox) And c.Text = "").Text = IO.Path.Combine(Folder, name)
                f.Controls.OfType(Of Button)().First(Function(b) b.Text = "Open").PerformClick()
            End If
        Next
    End Sub

    <Fact> Public Sub WithoutAFileShowsTheSplashThenPlaysTheChosenShowOrEndsOnCancel()
        Show("chosen.txt", "#versione 140", "compositionwidth, 800", "compositionheight, 600",
             "immagine, red.bmp, 10, 10, 0, Nessuna, 0, 200", "attesa, 200, F, 300")
        Dim r As Result = Run({}, hook:=AddressOf ChooseShow, data:="chosen.txt")

        ' The order "splash dialog " shows the splash was seen before the open dialog.
        Assert.Equal("splash dialog ", r.Seen)
        Assert.Equal({0.0, 300.0}, r.Starts)
        Assert.All(r.Times, Sub(t) Assert.True(t >= 0))

        ' Data defaults to an empty string here, so ChooseShow cancels the dialog, and no show is
        ' loaded or played.
        r = Run({}, hook:=AddressOf ChooseShow)
        Assert.Contains("dialog", r.Seen)
        Assert.Empty(r.Messages)
        Assert.Empty(r.Starts)
    End Sub

    <Fact> Public Sub RefusesBadInputWithThePlayersMessages()
        Dim r As Result = Run({"missing.gm2"})
        Assert.Equal({"Il file missing.gm2 non esiste."}, r.Messages)
        Assert.Empty(r.Starts)

        ' Text that is no show gets the unknown-version message and then the load error.
        IO.File.WriteAllText(IO.Path.Combine(Folder, "broken.gm2"), "not a show")
        r = Run({"broken.gm2"})
        Assert.Equal({"Attenzione è in una versione non riconosciuta.", "Errore di caricamento file: broken.gm2"}, r.Messages)
        Assert.Empty(r.Starts)

        ' a show file builds the show's own types and no other
        ProgramStatus = New gmProgram
        ProgramStatus.Markers.Add(New Point(1, 2))
        SaveProgram(IO.Path.Combine(Folder, "foreign.gm2"))
        r = Run({"foreign.gm2"})
        ' A Point in Markers is refused with the same two messages as text that is no show.
        Assert.Equal({"Attenzione è in una versione non riconosciuta.", "Errore di caricamento file: foreign.gm2"}, r.Messages)

        Show("bad.txt", "#versione 140", "compositionwidth, 800", "compositionheight, 600",
             "volume, 3", "immagine, gone.bmp, 10, 10, 0, Nessuna, 0, 100", "attesa, 100, F, 200")
        r = Run({"bad.txt"})
        ' Messages(0) is the conversion prefix message; the unsupported command leaves just two
        ' actions.
        Assert.Equal("Comando: volume non supportato.", r.Messages(1))
        Assert.Equal("Errore di accesso al file: " & vbCrLf & "gone.bmp" & vbCrLf & vbCrLf &
                     "Azione: Immagine" & vbCrLf & "Posizione: 0.000", r.Messages(2))
        ' A run time of -1 marks an action that never ran; neither the image nor the wait ran
        ' after the missing picture.
        Assert.Equal({-1.0, -1.0}, r.Times)

        Show("label.txt", "#versione 140", "compositionwidth, 800", "compositionheight, 600",
             "vai_a, nowhere, 0, 0", "attesa, 100, F, 100")
        r = Run({"label.txt"})
        Assert.StartsWith("Etichetta non trovata: " & vbCrLf & "nowhere", r.Messages(1))
        ' The wait after the failed jump, Times(1), never runs.
        Assert.Equal(-1.0, r.Times(1))
    End Sub

    ''' <summary>
    ''' Like SeeOutput, this takes one snapshot on the first wait, without the screen mode.
    ''' </summary>
    Private Shared Sub SeePicture(ByVal sender As Object, ByVal e As EventArgs)
        If TypeOf Current() Is actWait And AppDomain.CurrentDomain.GetData("seen") Is Nothing Then Note(Colors(10, 10, 200, 150))
    End Sub

    <Theory>
    <InlineData("Nessuna")>
    <InlineData("Lineare, 10, 5, 1")>
    <InlineData("Conica, 100, 75, 10, 5, 0, F")>
    <InlineData("Circolare, 100, 75, 10, 5, F")>
    <InlineData("Rettangolare, 10, 5, T")>
    <InlineData("Rettangolare, 1, 5, T")>
    <InlineData("Sipario, 10, 5, 2")>
    <InlineData("Dissolvenza, 10, 5")>
    <InlineData("Spinta, 10, 5, 3")>
    Public Sub DrawsTheWholePictureWithEachTransitionOverItsDelta(ByVal transition As String)
        ' Blue is drawn at once, then red over it with the transition, over a delta of 400; the
        ' snapshot during the final wait must be all red.
        Show("transition.txt", "#versione 140", "compositionwidth, 800", "compositionheight, 600",
             "immagine, blue.bmp, 10, 10, 0, Nessuna, 0, 0",
             "immagine, red.bmp, 10, 10, 0, " & transition & ", 100, 400", "attesa, 200, F, 600")

        Dim r As Result = Run({"transition.txt"}, hook:=AddressOf SeePicture)

        Assert.Equal(Whole, r.Seen)
        ' ten steps spread over the delta; fewer than two draw the picture at once
        If transition.Contains(", 10, ") Then Assert.InRange(r.Lengths(1), 300, 600)
    End Sub

    <Fact> Public Sub JumpsForwardAndBackToLabels()
        Show("jumps.txt", "#versione 140", "compositionwidth, 800", "compositionheight, 600",
             "vai_a, B, 0, 0", "etichetta, A, 100, 0", "attesa, 10, F, 200", "vai_a, C, 300, 0",
             "etichetta, B, 400, 0", "vai_a, A, 500, 0", "attesa, 10, F, 600", "etichetta, C, 700, 0")

        ' Traced: 0 jumps to B at 4, then 5 jumps back to A at 1, wait 2 runs, 3 jumps to C at 7,
        ' and the show ends; B, A and C are passed over, and wait 6 never runs.
        Dim r As Result = Run({"jumps.txt"})

        Assert.Single(r.Messages)
        ' a label that is jumped to is passed over
        Assert.Equal({True, False, True, True, False, True, False, False}, r.Times.Select(Function(t) t >= 0))
    End Sub

    ''' <summary>
    ''' Presses and releases the button at the point Data names, once the buttons wait.
    ''' </summary>
    Private Shared Sub PressButton(ByVal sender As Object, ByVal e As EventArgs)
        ' Without Data, Split yields a single part, so nothing is pressed and the buttons wait
        ' until they time out.
        Dim at() As String = CStr(AppDomain.CurrentDomain.GetData("data")).Split(","c)
        If FlagDoButtons And at.Length = 2 Then
            ' Press and release come on the same tick, and they repeat on every tick while
            ' FlagDoButtons holds.
            Utilities.HandleButtonPress(CShort(at(0)), CShort(at(1)), True)
            Utilities.HandleButtonPress(CShort(at(0)), CShort(at(1)), False)
        End If
    End Sub

    <Fact> Public Sub ButtonsJumpToTheClickedButtonsLabelOrToTheTimeoutLabel()
        Show("buttons.txt", "#versione 140", "compositionwidth, 800", "compositionheight, 600",
             "bottoni, late, (button.bmp, button.bmp, button.bmp, 10, 10, one), (button.bmp, button.bmp, button.bmp, 100, 10, two), 0, 300",
             "etichetta, one, 100, 0", "attesa, 10, F, 200", "etichetta, two, 300, 0", "attesa, 10, F, 400",
             "etichetta, late, 500, 0", "attesa, 10, F, 600")

        ' Button two covers 100..140 by 10..40, so 110,20 hits it. The show jumps to label two (3,
        ' passed over) and runs 4, then falls through label late at 5 and its wait at 6.
        Dim r As Result = Run({"buttons.txt"}, hook:=AddressOf PressButton, data:="110,20")
        Assert.Single(r.Messages)
        Assert.Equal({True, False, False, False, True, True, True}, r.Times.Select(Function(t) t >= 0))

        r = Run({"buttons.txt"}, hook:=AddressOf PressButton)
        Assert.Equal({True, False, False, False, False, False, True}, r.Times.Select(Function(t) t >= 0))
        ' With no press, the buttons action runs between 300 and 600 ms before the jump to late,
        ' and only the last wait then runs.
        Assert.InRange(r.Lengths(0), 300, 600)
    End Sub

    <Fact> Public Sub ChainsAnotherShowInTheSameWindow()
        Show("second.txt", "#versione 140", "compositionwidth, 800", "compositionheight, 600",
             "immagine, red.bmp, 10, 10, 0, Nessuna, 0, 100", "attesa, 200, F, 200")
        Show("first.txt", "#versione 140", "compositionwidth, 800", "compositionheight, 600",
             "esegui, second.txt, 0, 0", "attesa, 10, F, 100")

        Dim r As Result = Run({"first.txt"}, hook:=AddressOf SeeOutput)

        ' Each of the two text shows, first and second, gives one conversion message.
        Assert.Equal(2, r.Messages.Count(Function(m) m.StartsWith(Converted)))
        ' After the chain, the program holds the second show's actions: its image at 0 and its
        ' wait at 200.
        Assert.Equal({0.0, 200.0}, r.Starts)
        Assert.All(r.Times, Sub(t) Assert.True(t >= 0))
        Assert.Equal("full screen: " & Whole, r.Seen)
    End Sub

    ''' <summary>
    ''' Keyed by ProgramCounter, so each wait keeps only its latest snapshot, and Seen lists the
    ''' snapshots in program order. Being Shared, it lives in each player domain separately.
    ''' </summary>
    Private Shared ReadOnly lastSeen As New SortedDictionary(Of Integer, String)

    Private Shared Sub SeeCurtain(ByVal sender As Object, ByVal e As EventArgs)
        If TypeOf Current() Is actWait Then
            ' The snapshot records whether the curtain covers the whole primary screen, the
            ' output's background colour and the picture area's colours.
            lastSeen(ProgramCounter) = ProgramCounter & ": " & If(Curtain.Visible And Curtain.Bounds = Screen.PrimaryScreen.Bounds, "covered ", "uncovered ") &
                Hex(Output.OutputPicture.BackColor.ToArgb() And &HFFFFFF) & " " & Colors(10, 10, 200, 150)
            AppDomain.CurrentDomain.SetData("seen", String.Join(vbLf, lastSeen.Values))
        End If
    End Sub

    <Fact> Public Sub TheCurtainCoversAndUncoversTheScreenAndTheBackgroundTakesItsColour()
        Show("curtain.txt", "#versione 140", "compositionwidth, 800", "compositionheight, 600",
             "sfondo, &H8000FF, 0, 0", "sipario, blue.bmp, 100, 0", "attesa, 300, F, 200",
             "sipario, , 600, 0", "attesa, 300, F, 700")

        Dim r As Result = Run({"curtain.txt"}, hook:=AddressOf SeeCurtain)

        Assert.Single(r.Messages)
        ' The given colour &H8000FF reads back as FF0080. While covered, the curtain's blue fills
        ' every sample point, even the one just outside the area; once uncovered, every point
        ' shows the background.
        Assert.Equal("2: covered FF0080 FF FF FF FF FF FF" & vbLf &
                     "4: uncovered FF0080 FF0080 FF0080 FF0080 FF0080 FF0080 FF0080", r.Seen)
    End Sub

    <Fact> Public Sub PlaysASoundAtItsTimeOnThePlayThread()
        Show("sound.txt", "#versione 140", "compositionwidth, 800", "compositionheight, 600",
             "suona, beep.wav, 0, 0, 0, 200, 300", "attesa, 500, F, 100")

        Dim r As Result = Run({"sound.txt"})

        ' The wait given 100 comes before the sound given 200, so the actions run in time order
        ' and not in text order.
        Assert.Equal({100.0, 200.0}, r.Starts)
        Assert.InRange(r.Times(1), 200, 400)
        ' The play thread reports on the error stream, which RunInDomain captures into Errors.
        Assert.Contains("play beep.wav from 0.000 s", r.Errors)
    End Sub

    ''' <summary>
    ''' During the first wait, Data "escape" presses Escape on the output, "click" clicks it.
    ''' </summary>
    Private Shared Sub PressOnOutput(ByVal sender As Object, ByVal e As EventArgs)
        ' Index 1 is the 2000 ms wait marked T; the press happens only once, because Note fills
        ' Seen.
        If ProgramCounter = 1 And AppDomain.CurrentDomain.GetData("seen") Is Nothing Then
            Note("pressed")
            If AppDomain.CurrentDomain.GetData("data") = "escape" Then
                ' OnKeyPress is protected, so it is reached through reflection; ChrW(27) is the
                ' Escape character.
                GetType(Control).GetMethod("OnKeyPress", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(Output, {New KeyPressEventArgs(ChrW(27))})
            Else
                GetType(Control).GetMethod("OnClick", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(Output, {EventArgs.Empty})
            End If
        End If
    End Sub

    <Fact> Public Sub EscapeStopsTheShowAndAClickEndsAWaitMarkedToStopOnClick()
        Show("stop.txt", "#versione 140", "compositionwidth, 800", "compositionheight, 600",
             "immagine, red.bmp, 10, 10, 0, Nessuna, 0, 100", "attesa, 2000, T, 100", "attesa, 10, F, 2200")

        Dim r As Result = Run({"stop.txt"}, hook:=AddressOf PressOnOutput, data:="escape")
        Assert.Equal("Programma arrestato.", r.Messages.Last())
        ' After Escape, the last wait never runs.
        Assert.Equal(-1.0, r.Times(2))

        r = Run({"stop.txt"}, hook:=AddressOf PressOnOutput, data:="click")
        Assert.Single(r.Messages)
        ' A click ends the 2000 ms wait early, and the show goes on to the last wait.
        Assert.InRange(r.Lengths(1), 0, 1000)
        Assert.True(r.Times(2) >= 0)
    End Sub

    <Fact> Public Sub AScreenSmallerThanTheCompositionAsksWhetherToGoOn()
        Show("large.txt", "#versione 140", "compositionwidth, 4000", "compositionheight, 3000",
             "attesa, 10, F, 0")

        ' The answer "No" declines to go on at the lower resolution.
        Dim r As Result = Run({"large.txt"}, answer:="No")

        ' Messages(0) is the conversion message; the prompt names the composition's size.
        Assert.StartsWith("La risoluzione corrente è inferiore a quella della composizione (4000 x 3000).", r.Messages(1))
        ' Refusing to go on leaves the show's only wait unrun.
        Assert.Equal(-1.0, r.Times.Single())
    End Sub
End Class
