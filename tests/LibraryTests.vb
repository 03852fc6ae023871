Imports System.Threading

''' <summary>
''' The library's jobs, through its public calls as a program (the player, a show editor) makes them.
''' </summary>
Public Class LibraryTests
    <Fact> Public Sub FilmstripWritesNumberedFramesAtAFixedRateCopyingTheLastIntoGaps()
        Dim film As String = IO.Path.Combine(Folder, "film")
        ' A fresh folder ensures that GetFiles below counts only this run's frames.
        If IO.Directory.Exists(film) Then IO.Directory.Delete(film, True)
        IO.Directory.CreateDirectory(film)
        Filmstrip.filmstrip_init()
        Filmstrip.filmstrip_add()
        Thread.Sleep(250)
        Filmstrip.filmstrip_add()
        Thread.Sleep(50)
        Filmstrip.filmstrip_add()
        Filmstrip.filmstrip_normalize()
        ' The adds are about 250 and 300 ms after the first. The upper bound leaves room for Sleep
        ' overrunning.
        Assert.InRange(Filmstrip.filmstrip_duration(), 300, 340)

        ' 10 frames a second: the renders at 0, about 250 and about 300 ms fill the slots at 0,
        ' 200 and 300; the slot at 100 gets a copy of the frame before it.
        Filmstrip.filmstrip_set(10, "f", film, 1, 90)
        ' Each save writes the current OutObject, so the three colours line up with the three
        ' renders in order.
        For Each c As Color In {Color.Red, Color.Blue, Color.Lime}
            OutObject = New Bitmap(20, 10)
            Graphics.FromImage(OutObject).Clear(c)
            Filmstrip.filmstrip_save()
        Next

        ' Sorting by name gives frame order, because the numbers are zero-padded to six digits.
        Dim frames As String() = IO.Directory.GetFiles(film).OrderBy(Function(f) f).ToArray()
        Assert.Equal({"f000000.bmp", "f000001.bmp", "f000002.bmp", "f000003.bmp"}, frames.Select(Function(f) IO.Path.GetFileName(f)))
        ' Red appears twice because the 100 ms slot holds a copy of the frame at 0.
        Assert.Equal({Color.Red, Color.Red, Color.Blue, Color.Lime}.Select(Function(c) c.ToArgb()),
                     frames.Select(Function(f) New Bitmap(f).GetPixel(5, 5).ToArgb()))
    End Sub

    ''' <summary>
    ''' The settings line objSave prints. A VB file number belongs to the assembly that opened it,
    ''' so the file opened here is lent to the library's table under the same number.
    ''' </summary>
    Private Shared Function Saved(ByVal transition As clsTransition) As String
        Dim file As String = IO.Path.Combine(Folder, "transition.txt")
        ' The number comes from this assembly's own table and is reused for the library's.
        Dim n As Integer = FreeFile()
        Dim flags As Reflection.BindingFlags = Reflection.BindingFlags.Public Or Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance Or Reflection.BindingFlags.Static
        Dim table As Reflection.MethodInfo = GetType(CompilerServices.ProjectData).GetMethod("GetAssemblyData", flags)
        Dim project As Object = GetType(CompilerServices.ProjectData).GetMethod("GetProjectData", flags).Invoke(Nothing, Nothing)
        ' Each assembly has its own table of open files, fetched here through ProjectData.
        Dim mine As Object = table.Invoke(project, {GetType(LibraryTests).Assembly})
        Dim library As Object = table.Invoke(project, {GetType(clsTransition).Assembly})
        Dim lend As Reflection.MethodInfo = mine.GetType().GetMethod("SetChannelObj", flags)
        FileOpen(n, file, OpenMode.Output)
        Try
            ' The channel opened here is entered in the library's table under n, so that objSave's
            ' Print(n, ...) writes into this file.
            lend.Invoke(library, {n, mine.GetType().GetMethod("GetChannelObj", flags).Invoke(mine, {n})})
            transition.objSave(n)
        Finally
            ' The entry is removed before closing, whether or not objSave threw, so the library's
            ' table keeps nothing that points at a closed file.
            lend.Invoke(library, {n, Nothing})
            FileClose(n)
        End Try
        ' The file is read only after FileClose, so all the printed text is on disk.
        Return IO.File.ReadAllText(file)
    End Function

    ''' <summary>
    ''' Each case pairs a transition written in an action line with the settings line objSave is
    ''' expected to print for it. Older forms, such as "Lineare, 12, 7, 1", come out in the full
    ''' form.
    ''' </summary>
    <Theory>
    <InlineData("Nessuna", "Nessuna")>
    <InlineData("Lineare, 12, 7, 1", "Lineare, 12,-2, 7, 7, 1")>
    <InlineData("Lineare, 12, -2, 3, 4, 2", "Lineare, 12,-2, 3, 4, 2")>
    <InlineData("Conica, 5, 6, 12, -2, 3, 4, 45, T", "Conica, 5, 6, 12,-2, 3, 4, 45,T")>
    <InlineData("Circolare, 5, 6, 12, -2, 3, 4, T", "Circolare, 5, 6, 12,-2, 3, 4,T")>
    <InlineData("Rettangolare, 12, -2, 3, 4, T", "Rettangolare, 12,-2, 3, 4,T")>
    <InlineData("Sipario, 12, -2, 3, 4, 3", "Sipario, 12,-2, 3, 4, 3")>
    <InlineData("Dissolvenza, 12, -2, 3, 4", "Dissolvenza, 12,-2, 3, 4")>
    <InlineData("Spinta, 12, -2, 3, 4, 1", "Spinta, 12,-2, 3, 4, 1")>
    Public Sub EachTransitionWritesItsSettingsAndReadsThemBack(ByVal line As String, ByVal settings As String)
        Dim image As New actImage
        ' The transition text sits between the image's own fields and its t0 and delta, as
        ' actImage's loader expects.
        image.objLoad("red.bmp, 0, 0, 0, " & line & ", 0, 0")
        Assert.Equal(settings, Saved(image.Transition))

        Dim copy As clsTransition = Activator.CreateInstance(image.Transition.GetType())
        Dim rest As String = settings
        ' The transition name is dropped first, because objLoad is given only the parameters that
        ' follow it.
        Utilities.FirstOfList(rest)
        copy.objLoad(rest)
        ' Reading the saved line back and saving again must give the same text.
        Assert.Equal(settings, Saved(copy))
    End Sub

    <Theory>
    <InlineData(GetType(actWait), "1500, T, 1000", "1500 (click)", "1500 (click)")>
    <InlineData(GetType(actLabel), "here, 1000, 1500", "here", "")>
    <InlineData(GetType(actImage), "red.bmp, 5, 6, 0, Circolare, 1, 2, 3, 4, T, 1000, 1500", "5,6 - Circolare", "5,6 - Circolare")>
    <InlineData(GetType(actPlay), "beep.wav, 0, 0, 2, 1000, 1500", "", "")>
    <InlineData(GetType(actGoto), "there, 1000, 1500", "there", "there")>
    <InlineData(GetType(actExec), "next.gm2, 1000, 1500", "next.gm2", "next.gm2")>
    <InlineData(GetType(actBackground), "&H8000FF, 1000, 1500", "&H8000FF", "&H8000FF")>
    <InlineData(GetType(actCurtain), "blue.bmp, 1000, 1500", "blue.bmp", "blue.bmp")>
    <InlineData(GetType(actButtons), "late, (a.bmp, b.bmp, c.bmp, 5, 6, one), (d.bmp, e.bmp, f.bmp, 7, 8, two), 1000, 1500", "2 - late", "2 - late")>
    Public Sub CopiesEveryActionKind(ByVal kind As Type, ByVal line As String, ByVal parms As String, ByVal copiedParms As String)
        Dim act As actNull = Activator.CreateInstance(kind), copy As actNull = Activator.CreateInstance(kind)
        act.objLoad(line)
        ' T0 and Delta are the last two numbers of every line, e.g. 1000 and 1500.
        Assert.Equal({1000.0, 1500.0, parms}, {act.T0, act.Delta, act.ActionParmString})

        ' parms and copiedParms differ only for actLabel.
        Utilities.CopyAction(act, copy)

        ' a label's copy keeps no name, so that the show holds each label once
        Assert.Equal({1000.0, 1500.0, copiedParms, act.Filename}, {copy.T0, copy.Delta, copy.ActionParmString, copy.Filename})
    End Sub

    <Fact> Public Sub ButtonsReadOneBracketedGroupPerButtonAndCopyThem()
        Dim act As New actButtons, copy As New actButtons
        act.objLoad("late, (a.bmp, b.bmp, c.bmp, 5, 6, one), (d.bmp, e.bmp, f.bmp, 7, 8, two), 1000, 1500")
        Utilities.CopyAction(act, copy)

        For Each b As actButtons In {act, copy}
            Assert.Equal("late", b.TimeoutLabelName)
            Assert.Equal({"a.bmp b.bmp c.bmp 5 6 one", "d.bmp e.bmp f.bmp 7 8 two"},
                         b.Buttons.Cast(Of objButton).Select(Function(o) String.Join(" ", o(0), o(1), o(2), o.X0, o.Y0, o.LabelName)))
        Next
        ' Equal contents but distinct objects prove the buttons were cloned, not shared.
        Assert.NotSame(act.Buttons(0), copy.Buttons(0))
    End Sub

    <Fact> Public Sub SoundControlOpensPlaysPausesSeeksAndWaitsForTheEnd()
        Show("unused.txt")
        Sound("second.wav", 2.0)
        Dim playing As New objPlaying With {.FileName = IO.Path.Combine(Folder, "second.wav")}
        playing.StartPlay(True)
        Assert.Equal(2.0, playing.GetDuration(), 3)
        Thread.Sleep(200)
        playing.Pause()
        Dim paused As Double = playing.GetPosition()
        ' About 200 ms of play. The range allows for timer slack.
        Assert.InRange(paused, 0.15, 0.5)
        Thread.Sleep(100)
        ' While paused, the position stays where it stopped.
        Assert.Equal(paused, playing.GetPosition())

        Dim clock As Diagnostics.Stopwatch = Diagnostics.Stopwatch.StartNew()
        playing.GotoTime(1.2)
        Assert.InRange(playing.GetPosition(), 1.2, 1.3)
        playing.WaitForComplete()
        ' From 1.2 s in a 2 s sound, about 0.8 s remain to be waited.
        Assert.InRange(clock.Elapsed.TotalSeconds, 0.7, 1.2)
        Assert.True(playing.IsComplete())

        ' a sound stopped and removed early plays no more
        playing.StartPlay(True)
        playing.Terminate()
        playing.Play()
        ' After Terminate, Play starts nothing, and the sound reports itself complete.
        Assert.True(playing.IsComplete())

        Dim play As New actPlay With {.Filename = IO.Path.Combine(Folder, "beep.wav"), .T0 = 1000}
        play.UpdatePlayDuration()
        ' Delta is the sound's length in ms (300), and T1 = T0 + Delta = 1300.
        Assert.Equal({300.0, 1300.0}, {play.Delta, play.T1})
    End Sub

    <Fact> Public Sub MarkersAreRemovedOnlyWithinTheTolerance()
        Dim show As New gmProgram
        show.MarkerAdd(1000)
        show.MarkerAdd(2000)
        ' 1500 is 500 from each marker, well outside the tolerance.
        Assert.False(show.MarkerRemove(1500, 100))
        ' 1100 is exactly 100 from 1000, and it is not removed, so a distance equal to the
        ' tolerance does not count.
        Assert.False(show.MarkerRemove(1100, 100))
        ' 2050 is 50 from 2000, so that marker goes.
        Assert.True(show.MarkerRemove(2050, 100))
        Assert.Equal({1000.0}, show.Markers.Cast(Of Double))
    End Sub

    <Fact> Public Sub TextAndTimeHelpers()
        Dim list As String = "a, (b,c), d"
        ' Brackets group "b,c" into one item and are stripped from it. After the last item the
        ' list is left empty.
        Assert.Equal({"a", "b,c", "d", ""}, {Utilities.FirstOfList(list), Utilities.FirstOfList(list), Utilities.FirstOfList(list), list})
        list = "(x), y"
        ' With the last two arguments empty, the brackets are kept in the item.
        Assert.Equal({"(x)", "y"}, {Utilities.FirstOfList(list, ",", "", ""), list})
        list = "#versione 140"
        Assert.Equal({"#versione", "140"}, {Utilities.FirstOfList(list, " "), list})
        list = "alone"
        Assert.Equal({"alone", ""}, {Utilities.FirstOfList(list), list})

        Dim h, m, s, ms As Short
        ' 3723456 ms = 3600000 (1 h) + 120000 (2 min) + 3000 (3 s) + 456 ms.
        Utilities.Ms2HMS(3723456, h, m, s, ms)
        Assert.Equal({1S, 2S, 3S, 456S}, {h, m, s, ms})

        ProgramStatus.BaseDrive = "E"
        ' Only the file name is kept. With no folder it stands alone, otherwise it joins the
        ' folder with that folder's drive replaced by BaseDrive.
        Assert.Equal({"pic.bmp", "E:\shows\pic.bmp"}, {Utilities.FixPath("/old/pic.bmp", ""), Utilities.FixPath("/old/pic.bmp", "D:\shows")})

        Assert.Equal(5.0, Utilities.Dist(0, 0, 3, 4))
        ' The direction from (0,0) to (1,1) is an eighth of a turn. Coincident points give half a
        ' turn.
        Assert.Equal(Utilities.PI2 / 8, Utilities.Alpha(0, 0, 1, 1), 9)
        Assert.Equal(Utilities.PI2 / 2, Utilities.Alpha(0, 0, 0, 0))
        Dim items As New ListBox
        items.Items.Add("one")
        ' A missing item gives -1, and so does a control that is not a ListBox.
        Assert.Equal({-1, -1}, {Utilities.FindInList(items, "two"), Utilities.FindInList(New TextBox, "one")})
    End Sub
End Class
