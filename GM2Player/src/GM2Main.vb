Option Strict Off

Imports SolreBex
Imports SolreBex.CommonData
Imports SolreBex.API
Imports SolreBex.Utilities
Imports SolreBex.Filmstrip
Imports System.Threading

''' <summary>
''' Drives playback of a timed show. The entry point finds a show file from the command line, from
''' an autorun.gm2 at a drive root, or from a file dialog. It loads the file either by SOAP
''' deserialization limited by a binder or by parsing an older line-based text format, checks the
''' screen, and runs it. Execution walks ProgramStatus.Program in index order, waiting on the
''' high-resolution counter until each action's T0 past a shared start time, while a worker thread
''' starts sound actions on the same timeline. Goto, wait and button actions rebase that start time,
''' and an exec action can load another program and restart the run. Shared module fields such as
''' ProgramCounter, RunMode, OutObject, ErrorCurrent and GotoLabel carry state between this code and
''' the actions' Exec methods.
''' </summary>
Module GM2Main
    ' Versione del programma
    Public Const FileVersion As Integer = 200

    ''' <summary>
    ''' Wraps Monitor on a private lock object so callers can enter, leave or try to enter; Exit
    ''' must come from the thread that entered, as Monitor requires.
    ''' </summary>
    Public Class CLock
        Private m_lock As New Object
        Private m_block As Boolean = True

        ''' <summary>
        ''' Blocks until the lock is free; Monitor lets the owning thread enter again, and each
        ''' Enter then needs its own Exit.
        ''' </summary>
        Public Sub Enter()
            Monitor.Enter(m_lock)
            m_block = True
        End Sub

        Public Sub [Exit]()
            Monitor.Exit(m_lock)
            m_block = False
        End Sub

        ''' <summary>
        ''' Returns True at once if the lock was free or already held by this thread, and False
        ''' otherwise, without waiting.
        ''' </summary>
        Public Function TryEnter() As Boolean
            If Monitor.TryEnter(m_lock) Then
                m_block = True
                TryEnter = True
                Exit Function
            End If
            TryEnter = False
        End Function
    End Class

    Public actDialogueCancel As Boolean


    ''' <summary>
    ''' GDI query used by DeviceBitColors; PLANES and BITSPIXEL are the standard GetDeviceCaps
    ''' indexes for colour planes and bits per pixel.
    ''' </summary>
    Public Declare Function GetDeviceCaps Lib "gdi32" (ByVal hDC As IntPtr, ByVal nIndex As Integer) As Integer
    Public Const PLANES As Integer = 14
    Public Const BITSPIXEL As Integer = 12

    Public CurrentCommand As Object
    Public ProgramCounter As Integer    ' Variabili utilizzate per controllare il flusso del
    '                                         ' ciclo principale, perchè possano essere utilizzate
    '                                         ' anche nelle routine "Vai_a"
    ' Variabili per la gestione dei file
    Public CurrentProgramFile As String
    ''' <summary>
    ''' Set True when a legacy text file is converted on load; SaveProgram then issues a new
    ''' ProgramGUID and clears the flag, so profile data saved under the old GUID no longer matches
    ''' in load_profile_data.
    ''' </summary>
    Public ModifiedProgramFile As Boolean
    ' Variabili utilizzate per memorizzare i parametri originali passati
    ' al programma dalla riga di comando
    Public StartupBaseDrive As String = ""
    ''' <summary>
    ''' An empty value here means no override. main_specific fills these from the first loaded
    ''' program, and ExecProgram copies every non-empty one onto a program loaded by an exec action,
    ''' so chained programs resolve files on the starting drive.
    ''' </summary>
    Public StartupModulePath As String = ""
    Public StartupSoundPath As String = ""
    Public StartupImagePath As String = ""

    ''' <summary>
    ''' Enumerates the SortedList as key/value entries and releases the image of every image action;
    ''' it is called when a run aborts or ends, so preloaded bitmaps are let go.
    ''' </summary>
    Private Sub free_all_images()
        Dim act As Object

        For Each act In ProgramStatus.Program
            If TypeOf act.Value Is actImage Then
                CType(act.Value, actImage).FreeImage()
            End If
        Next act
    End Sub

    Public Sub ProfileProgram()
    End Sub

    ' Questa è la procedura che esegue tutte le azioni durante
    ' l'analisi del programma
    Public Sub ProfileAction(ByVal cmd As Object)
        ' Profiling draws straight onto the visible output picture. An image is preloaded only
        ' when the program preloads images; otherwise any copy it holds is released before Exec.
        OutObject = Output.OutputPicture
        RunMode = tagRunMode.Profile

        If (TypeOf cmd Is actImage) Then
            If ProgramStatus.PreloadImages Then
                If Not CType(cmd, actImage).PreloadImage Then
                    HandleError(cmd)
                    free_all_images()
                    Exit Sub
                End If
            Else
                CType(cmd, actImage).FreeImage()
            End If
        End If

        ' Every action gets its profile times reset, whether or not it is executed; the cast
        ' assumes each action derives from actNull.
        CType(cmd, actNull).ResetProfileTimes()
        With cmd
            ' Buttons, exec, goto, play and wait actions are not executed here, so profiling them
            ' only clears their times; every other action runs in Profile mode.
            If Not (TypeOf cmd Is actButtons _
                    Or TypeOf cmd Is actExec _
                    Or TypeOf cmd Is actGoto _
                    Or TypeOf cmd Is actPlay _
                    Or TypeOf cmd Is actWait) Then
                .Exec()
            End If
        End With

        ' Released after Exec whether or not it was preloaded, so a profiled image is not left
        ' loaded.
        If (TypeOf cmd Is actImage) Then
            CType(cmd, actImage).FreeImage()
        End If
    End Sub

    ''' <summary>
    ''' Replays, in Test mode, every action that comes before sel_action into an off-screen 24-bit
    ''' bitmap of composition size cleared to black, and returns that bitmap. With sel_action
    ''' Nothing, only the black bitmap comes back. The caller disposes it.
    ''' </summary>
    Private Function get_output_to_action(ByVal sel_action As Object) As Bitmap
        Dim act As Object
        Dim ret As New Bitmap(ProgramStatus.CompositionWidth, ProgramStatus.CompositionHeight, Imaging.PixelFormat.Format24bppRgb)
        With Graphics.FromImage(ret)
            .Clear(Color.Black)
            .Dispose()
        End With

        ErrorCurrent = err.NONE
        ErrorParm = ""
        FlagBreak = False
        ' Actions draw to OutObject, so pointing it at the bitmap keeps the replay off the screen;
        ' the error and break flags are cleared so leftovers from an earlier run do not end it at
        ' once.
        OutObject = ret
        RunMode = tagRunMode.Test
        GotoLabel = Nothing

        If Not sel_action Is Nothing Then
            For ProgramCounter = 0 To ProgramStatus.Program.Count - 1
                act = ProgramStatus.Program.GetByIndex(ProgramCounter)
                ' The selected action itself is not executed; the loop stops just before it.
                If act Is sel_action Then Exit For
                With act
                    .Exec()
                End With

                If ErrorCurrent <> err.NONE Then
                    HandleError(act)
                    Exit For
                End If

                ' A goto leaves GotoLabel set. The counter moves to the label's index and Next
                ' then advances past it, so a label at index 3 makes index 4 the next action
                ' executed.
                If Not GotoLabel Is Nothing Then
                    act = GotoLabel
                    GotoLabel = Nothing
                    ProgramCounter = ProgramStatus.Program.IndexOfKey(act)
                End If
            Next ProgramCounter 'action
        End If

        Return ret
    End Function

    ''' <summary>
    ''' Maximizes the output form to the primary screen and centres a picture of composition size on
    ''' it. A 1920 x 1080 screen with a 1024 x 768 composition puts the picture at (448, 156); a
    ''' composition larger than the screen gets negative offsets and is cropped on both sides.
    ''' </summary>
    Private Sub show_output()
        Output.BackColor = BackgroundColor
        Output.OutputPicture.BackColor = BackgroundColor

        Output.Show()
        Output.WindowState = FormWindowState.Maximized

        Output.Size = New Size(System.Windows.Forms.Screen.PrimaryScreen.Bounds.Width, System.Windows.Forms.Screen.PrimaryScreen.Bounds.Height)
        Output.OutputPicture.Size = New Size(ProgramStatus.CompositionWidth, ProgramStatus.CompositionHeight)
        Output.OutputPicture.Location = New Point( _
            (System.Windows.Forms.Screen.PrimaryScreen.Bounds.Width - ProgramStatus.CompositionWidth) \ 2, _
            (System.Windows.Forms.Screen.PrimaryScreen.Bounds.Height - ProgramStatus.CompositionHeight) \ 2)
        Output.OutputPicture.Visible = True

        Output.BringToFront()
        ' Lets the form paint before the caller starts drawing or timing.
        System.Windows.Forms.Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Shows the output window, pauses 200 ms, then paints what the actions before sel_action
    ''' produce, so a test starts from that screen content.
    ''' </summary>
    Public Sub PrepareTestOuput(ByVal sel_action As Object)
        Dim bmp As Bitmap
        show_output()
        Thread.Sleep(200)

        bmp = get_output_to_action(sel_action)

        If Not bmp Is Nothing Then
            ' CreateGraphics draws directly on the control; the bitmap is disposed afterwards
            ' because get_output_to_action leaves it to this caller.
            With Output.OutputPicture.CreateGraphics
                .DrawImage(bmp, 0, 0)
                .Dispose()
            End With
            bmp.Dispose()
            bmp = Nothing
        End If

        System.Windows.Forms.Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Runs the single image action img live after painting the preceding state, then pumps
    ''' messages until FlagStopped is set elsewhere; the window is hidden and all images freed
    ''' afterwards.
    ''' </summary>
    Public Sub TestOutput(ByVal sel_action As Object, ByRef img As actImage)
        Dim act As Object

        PrepareTestOuput(sel_action)
        HideCursor()

        System.Windows.Forms.Application.DoEvents()
        OutObject = Output.OutputPicture
        RunMode = tagRunMode.Run
        ' ExecProgram normally puts the counter time of the next non-sound action here;
        ' Long.MaxValue means there is none.
        ProgramNextActionT = Long.MaxValue
        img.Exec()
        ' Cleared after Exec, so only a stop signalled after img has started ends the loop below.
        FlagStopped = False

        With Output
            Dim CurCur As Cursor = .Cursor
            .Cursor = Cursors.Hand
            Output.OutputPicture.Cursor = Cursors.Hand
            ShowCursor()

            Do
                System.Windows.Forms.Application.DoEvents()
            Loop While Not FlagStopped
            Output.OutputPicture.Cursor = CurCur
            .Cursor = CurCur
            .Hide()
        End With
        For Each act In ProgramStatus.Program
            If TypeOf act.Value Is actImage Then
                CType(act.Value, actImage).FreeImage()
            End If
        Next act
    End Sub

    ''' <summary>
    ''' Paints the state before sel_action, arms the buttons, and waits until FlagDoButtons is
    ''' cleared, ESC sets FlagBreak, or btn.Delta milliseconds pass when Delta is positive. It then
    ''' reports which of the three happened and frees the buttons and all images.
    ''' </summary>
    Public Sub TestButtons(ByVal sel_action As Object, ByRef btn As actButtons)
        Dim c As Integer

        PrepareTestOuput(sel_action)
        btn.InitButtons()
        FlagDoButtons = True
        PressedButton = 0
        FlagBreak = False
        ButtonCommand = btn
        Dim act As Object
        With Output
            Dim CurCur As Cursor = .Cursor
            .Cursor = Cursors.Hand
            Output.OutputPicture.Cursor = Cursors.Hand
            ShowCursor()
            ' Timeout in GetTickCount milliseconds: Delta 5000 started at tick 10000 ends the wait
            ' at tick 15000 unless buttons or ESC end it sooner; a Delta of 0 or less waits with
            ' no limit.
            If btn.Delta > 0 Then
                c = GetTickCount()
                While FlagDoButtons And Not FlagBreak And GetTickCount() < c + btn.Delta
                    System.Windows.Forms.Application.DoEvents()
                End While
            Else
                While FlagDoButtons And Not FlagBreak
                    System.Windows.Forms.Application.DoEvents()
                End While
            End If

            Output.OutputPicture.Cursor = CurCur
            .Cursor = CurCur
            .Close()

            ' ESC is checked first, then a pressed button; if neither happened, the wait timed
            ' out.
            If FlagBreak Then
                MsgBox("Premuto ESC", MsgBoxStyle.Information, "Attenzione")
            ElseIf PressedButton <> 0 Then
                ' PressedButton is 1-based with 0 meaning none, so button 2 reports the label of
                ' Buttons.Item(1).
                MsgBox("Premuto il bottone " _
                       & Format(PressedButton, "###0") _
                       & " associato" & vbCrLf & "all'etichetta " & btn.Buttons.Item(PressedButton - 1).LabelName, _
                       MsgBoxStyle.Information, "Attenzione")
            Else
                MsgBox("Timeout associato all'etichetta" _
                        & vbCrLf & btn.TimeoutLabelName, _
                        MsgBoxStyle.Information, "Attenzione")
            End If
        End With
        btn.FreeButtons()
        For Each act In ProgramStatus.Program
            If TypeOf act.Value Is actImage Then
                CType(act.Value, actImage).FreeImage()
            End If
        Next act
    End Sub

    ''' <summary>
    ''' Worker started by ExecProgram. It plays the collected sound actions in list order, each at
    ''' ProgramRuntimeT0 plus its T0 in counter ticks, and checks PlayActionsThreadStop on every
    ''' pass so the main loop can end it and Join.
    ''' </summary>
    Private Sub play_thread()
        Dim QPC_T0 As Long
        Dim my_QPC_T0 As Long
        Dim my_T0 As Integer
        Dim i As Integer
        Dim act As actPlay

        my_T0 = GetTickCount()
        For i = 0 To PlayActions.Count - 1
            act = CType(PlayActions.Item(i), actPlay)
            ' QPFFreq is milliseconds per tick, so T0 / QPFFreq gives ticks: with a 10 MHz
            ' counter, QPFFreq is 0.0001 and T0 of 2500 ms becomes 25,000,000 ticks.
            ' ProgramRuntimeT0 is read here once per sound, so a rebase by the main loop affects
            ' only sounds not yet being waited for.
            my_QPC_T0 = CLng(act.T0 / QPFFreq) + ProgramRuntimeT0
            Do
                If PlayActionsThreadStop Then
                    Exit For
                End If
                QueryPerformanceCounter(QPC_T0)
                ' A coarse wait in 50 ms sleeps runs until less than 100 ms (100 / QPFFreq ticks)
                ' remain; the loop below then polls every 1 ms for the exact moment.
                If my_QPC_T0 - QPC_T0 < 100 / QPFFreq Then Exit Do
                System.Windows.Forms.Application.DoEvents()
                Thread.Sleep(50)
            Loop
            Do
                If PlayActionsThreadStop Then
                    Exit For
                End If
                Thread.Sleep(1)
                QueryPerformanceCounter(QPC_T0)
            Loop Until QPC_T0 >= my_QPC_T0
            ' Checked again so that a stop arriving during the last sleep does not start the
            ' sound.
            If PlayActionsThreadStop Then
                Exit For
            End If
            act.Exec()
        Next i
    End Sub

    ''' <summary>
    ''' Collects the sound actions from start_action onward into PlayActions and resets Preempted
    ''' and RuntimeDelta on every action in that range, using the shared ProgramCounter as its loop
    ''' variable. The thread is only created here; ExecProgram starts it after setting the time
    ''' origin. With no sound actions, PlayActions becomes Nothing.
    ''' </summary>
    Private Sub init_play_actions(ByVal start_action As Integer)
        Dim act As Object

        PlayActions = New ArrayList

        For ProgramCounter = start_action To ProgramStatus.Program.Count - 1
            act = ProgramStatus.Program.GetByIndex(ProgramCounter)
            If TypeOf act Is actPlay Then PlayActions.Add(act)
            CType(act, actNull).Preempted = False
            CType(act, actNull).RuntimeDelta = -1
        Next ProgramCounter

        If PlayActions.Count > 0 Then
            PlayActionsThreadStop = False
            PlayActionsThread = New Thread(AddressOf play_thread)
        Else
            PlayActions = Nothing
        End If
    End Sub

    ' Questa è la routine principale del programma per l'esecuzione, da qui vengono
    ' effettuate tutte le chiamate in successione per prodire la sequenza desiderata
    Public Sub ExecProgram(ByVal ProfileMode As tagRunMode, ByVal sel_action As Object)
        ' Each pass of the outer loop runs the program from start_action. A pass ends with ret
        ' True only when an exec action has loaded another program in Run mode, and the next pass
        ' runs that program from index 0.
        Dim act As Object
        Dim oact As Object
        Dim CurCur As Cursor = Output.Cursor
        Dim last_act As Object
        Dim My_Prog_Pointer As Integer
        Dim act_QPC_delta As Long, QPC_T0 As Long
        Dim flag_gores As Boolean
        Dim ret As Boolean
        Dim start_action As Integer = 0

        HideCursor()

        ' Starting at a selected action first paints what precedes it and begins the loops at that
        ' action's index.
        If Not sel_action Is Nothing Then
            PrepareTestOuput(sel_action)
            start_action = ProgramStatus.Program.IndexOfKey(sel_action)
        Else
            show_output()
        End If
        System.Windows.Forms.Application.DoEvents()

        RunMode = ProfileMode
        CurtainImageLoaded = False

        OutObject = Output.OutputPicture

        Do
            ' With preloading, every image from the start index is loaded before timing begins;
            ' any failure reports the error, releases all images and ends the run.
            If ProgramStatus.PreloadImages Then
                For ProgramCounter = start_action To ProgramStatus.Program.Count - 1
                    act = ProgramStatus.Program.GetByIndex(ProgramCounter)
                    If (TypeOf act Is actImage) Then
                        If Not CType(act, actImage).PreloadImage Then
                            HandleError(act)
                            free_all_images()
                            Exit Sub
                        End If
                    End If
                Next ProgramCounter
            End If

            ' Carica le azioni di emissione suoni nell'array apposito per
            ' i soli comandi in cui non è abilitato il playback.
            ' I comandi abilitati vengono aggiunti all'array ad ogni repeat
            ' in PRepareForPlaying
            If ProfileMode = tagRunMode.Run Then
                init_play_actions(start_action)
            End If

            ' Every sound action from the start index is prepared on each pass, whatever the run
            ' mode.
            For ProgramCounter = start_action To ProgramStatus.Program.Count - 1
                act = ProgramStatus.Program.GetByIndex(ProgramCounter)

                If TypeOf act Is actPlay Then
                    CType(act, actPlay).PrepareForPlaying()
                End If
            Next ProgramCounter

            ' Assegna alle variabili d'errore globali il valore utilizzato da
            ' tutto il programma per indicare l'assenza di anomalie da gestire
            ErrorCurrent = err.NONE
            ErrorParm = ""
            FlagBreak = False
            PlayActionsThreadStop = False
            ret = False

            ' Assegna il valore "nessun salto", settando al valore nullo
            ' le apposite variabili d'appoggio, utilizzate per realizzare i
            ' salti tra le azioni
            GotoLabel = Nothing

            ' Indica che la prossima azione che esegue un tempo di attesa
            ' non deve tener esso traccia del tempo iniziale
            flag_gores = False

            ' This counter value is the time origin, and action T0 values are millisecond offsets
            ' from it. Starting at a selected action shifts the origin back by that action's T0
            ' (e.g. 5000 ms), so it is due at once; sel_action is then cleared so that later
            ' passes start normally.
            QueryPerformanceCounter(ProgramRuntimeT0)
            If Not sel_action Is Nothing Then
                ProgramRuntimeT0 -= CLng(CType(sel_action, actNull).T0 / QPFFreq)
                sel_action = Nothing
            End If

            ' Avvia il Thread1, che effettua l'analisi e la riproduzione di tutte quelle
            ' azioni di emissione suoni che richiedono l'utilizzo del Playback nella
            ' riproduzione, liberando le risorse del thread principale per la gestione
            ' delle altre azioni
            If Not PlayActionsThread Is Nothing Then
                PlayActionsThread.Start()
            End If

            If ErrorCurrent = err.NONE Then
                For ProgramCounter = start_action To ProgramStatus.Program.Count - 1
                    act = ProgramStatus.Program.GetByIndex(ProgramCounter)

                    ' Evita di eseguire le azioni di emissione suoni abilitate ai Playbacks.
                    If Not TypeOf act Is actPlay Then
                        ' After a goto, wait or button action, the origin is rebased so this
                        ' action is due now and later actions keep their T0 spacing from it. For
                        ' example, with T0 8000 ms, the origin becomes now minus 8000 ms in ticks.
                        If flag_gores Then
                            QueryPerformanceCounter(QPC_T0)
                            ProgramRuntimeT0 = QPC_T0 - CLng(CType(act, actNull).T0 / QPFFreq)
                            flag_gores = False
                        End If


                        ' Holds the absolute counter time of the next non-sound action for Exec to
                        ' read, or Long.MaxValue when only sounds or nothing follow.
                        ProgramNextActionT = Long.MaxValue
                        For My_Prog_Pointer = ProgramCounter + 1 To ProgramStatus.Program.Count - 1
                            oact = ProgramStatus.Program.GetByIndex(My_Prog_Pointer)
                            If Not TypeOf oact Is actPlay Then
                                ProgramNextActionT = ProgramRuntimeT0 + CLng(CType(oact, actNull).T0 / QPFFreq)
                                Exit For
                            End If
                        Next My_Prog_Pointer

                        ' Same two-stage wait as the sound thread: 1 ms sleeps with message
                        ' pumping until under 100 ms remain, then 1 ms polling until the due time;
                        ' only the second stage ends early on the stop flag.
                        act_QPC_delta = CLng(CType(act, actNull).T0 / QPFFreq) + ProgramRuntimeT0
                        Do
                            QueryPerformanceCounter(QPC_T0)
                            If act_QPC_delta - QPC_T0 < 100 / QPFFreq Then Exit Do
                            System.Windows.Forms.Application.DoEvents()
                            Thread.Sleep(1)
                        Loop

                        Do
                            Thread.Sleep(1)
                            QueryPerformanceCounter(QPC_T0)
                            If PlayActionsThreadStop Then Exit Do
                        Loop Until QPC_T0 >= act_QPC_delta

                        ' Questo comando è l'unico in grado di impostare anomalie
                        ' di errore e di chiamaree un "Goto"
                        act.Exec()

                        ' Any error stops the sound thread. CHANGEPROGRAM in Run mode tears the
                        ' run down and loads the file named by the exec action; in other modes it
                        ' just ends the pass without a message here.
                        If ErrorCurrent <> err.NONE Then
                            PlayActionsThreadStop = True
                            If ErrorCurrent = err.CHANGEPROGRAM Then
                                If ProfileMode <> tagRunMode.Run Then
                                    Exit For
                                Else
                                    If Not PlayActionsThread Is Nothing Then
                                        PlayActionsThread.Join()
                                        PlayActionsThread = Nothing
                                    End If

                                    If Not PlayActions Is Nothing Then
                                        PlayActions.Clear()
                                        PlayActions = Nothing
                                    End If

                                    ' Sounds already started are stopped before images are
                                    ' released and the new program replaces ProgramStatus.
                                    For My_Prog_Pointer = start_action To ProgramStatus.Program.Count - 1
                                        oact = ProgramStatus.Program.GetByIndex(My_Prog_Pointer)
                                        If TypeOf oact Is actPlay Then
                                            CType(oact, actPlay).StopPlaying()
                                        End If
                                    Next My_Prog_Pointer

                                    free_all_images()
                                    last_act = act
                                    ' LoadProgram clears the current program before it checks the
                                    ' file, so a failed load ends the run with an empty program.
                                    If Not LoadProgram(last_act.Filename, True) Then
                                        ErrorCurrent = err.BADFILE
                                        HandleError(act)
                                        Exit For
                                    End If

                                    ' The new program gets the starting drive and any startup
                                    ' paths, so its files resolve as the first program's did.
                                    With ProgramStatus
                                        .doFixPath = True
                                        If StartupBaseDrive <> "" Then .BaseDrive = StartupBaseDrive
                                        If StartupModulePath <> "" Then .ModulePath = StartupModulePath
                                        If StartupSoundPath <> "" Then .SoundPath = StartupSoundPath
                                        If StartupImagePath <> "" Then .ImagePath = StartupImagePath
                                    End With
                                    ' ret True makes the outer loop run again; start_action is
                                    ' reset to 0 below.
                                    ret = True
                                    Exit For
                                End If
                            Else
                                HandleError(act)
                                Exit For
                            End If
                        ElseIf Not GotoLabel Is Nothing Then
                            act = GotoLabel
                            GotoLabel = Nothing
                            ProgramCounter = ProgramStatus.Program.IndexOfKey(act)
                            flag_gores = True
                        Else
                            ' Setta il flag in modo da resettare il tempo iniziale
                            ' alla prossima azione se questa azione era un comando di
                            ' wait o un bottone
                            flag_gores = TypeOf act Is actWait Or TypeOf act Is actButtons
                        End If

                        System.Windows.Forms.Application.DoEvents()
                    End If
                Next ProgramCounter 'action

                ' Avendo usciti dal Loop della PlayActions prima dell'ultima azione
                ' (per permettere l'elaborazione di "AZIONE_ESEGUI) é necessario
                ' forzare qui uscita dal Loop della PlaAct, nel caso che avvengano
                ' più cicli per lanciare "Vai_a"
                PlayActionsThreadStop = True

                If Not PlayActionsThread Is Nothing Then
                    PlayActionsThread.Join()
                    PlayActionsThread = Nothing
                End If

                If Not PlayActions Is Nothing Then
                    PlayActions.Clear()
                    PlayActions = Nothing
                End If

            Else
                HandleError(Nothing)
            End If

            ' Stops every sound action from the start index after each pass, including after an
            ' error.
            For ProgramCounter = start_action To ProgramStatus.Program.Count - 1
                act = ProgramStatus.Program.GetByIndex(ProgramCounter)
                If TypeOf act Is actPlay Then
                    CType(act, actPlay).StopPlaying()
                End If
            Next ProgramCounter
            start_action = 0
        Loop While ret

        ' RunMode is checked as it stands after the run, to add or save the filmstrip.
        If RunMode = tagRunMode.FilmstripProfile Then filmstrip_add()
        If RunMode = tagRunMode.FilmstripSave Then filmstrip_save()
        Curtain.Hide()
        ShowCursor()
        Output.OutputPicture.Cursor = CurCur
        Output.Cursor = CurCur
        Output.Hide()
        free_all_images()
    End Sub

    ' Gestione degli errori, verifica il flag di errore generale
    ' ed effettua i passi necessari per la gestione dell'anomalia
    Public Sub HandleError(ByVal CurrentAction As Object)
        ' Reads the shared ErrorCurrent and ErrorParm. The message names the action and its T0 as
        ' shown by FormatTime, so T0 65000 reads Posizione: 1:05.000. CHANGEPROGRAM shows a note
        ' only in Test mode, and error kinds without a case show nothing.
        Curtain.Hide()
        ShowCursor()

        Dim whereat As String = ""
        If Not CurrentAction Is Nothing Then
            whereat = vbCrLf & vbCrLf & "Azione: " & CurrentAction.ActionName & vbCrLf & _
                      "Posizione: " & FormatTime(CurrentAction.T0)
        End If

        Select Case ErrorCurrent
            Case err.BADFILE
                MsgBox("Errore di accesso al file: " & vbCrLf & _
                       ErrorParm & whereat, MsgBoxStyle.Critical, "Errore di programma")
            Case err.BREAK
                MsgBox("Programma arrestato.", _
                       MsgBoxStyle.Information, "Attenzione")
            Case err.BADLABEL
                MsgBox("Etichetta non trovata: " & vbCrLf & _
                       ErrorParm & whereat, MsgBoxStyle.Critical, "Errore di programma")
            Case err.CHANGEPROGRAM
                If RunMode = tagRunMode.Test Then
                    MsgBox("Istruzione ESEGUI prima dell'immagine selezionata." & vbCrLf & _
                           "L'immagine non verrà visualizzata", MsgBoxStyle.Information, "Attenzione")
                End If
        End Select
    End Sub

    ''' <summary>
    ''' Two actions collide when their closed [T0, T1] intervals overlap and they share a track;
    ''' touching ends count, so 1000–3000 and 3000–5000 on the same track collide.
    ''' </summary>
    Private Function action_collision(ByVal act1 As Object, ByVal act2 As Object) As Boolean
        With act1
            If .T1 < act2.T0 Or .T0 > act2.T1 Then
                Return False
            Else
                Return .TrackIndex = act2.TrackIndex
            End If
        End With
    End Function

    ''' <summary>
    ''' Assigns tracks greedily. Each sound action, in program order, starts on track 0 and moves up
    ''' one track whenever it collides with an already placed sound, rescanning from the first
    ''' placed sound after every move. Example: A at 0–2000 takes track 0; B at 1000–3000 hits A and
    ''' goes to 1; C at 1500–2500 hits A, then B, and lands on 2.
    ''' </summary>
    Public Sub RearrangeMusicTracks()
        Dim act As Object
        Dim i As Integer
        Dim flag_occup As Boolean
        Dim oact As Object
        Dim occup_tracks As New Collection

        For Each act In ProgramStatus.Program
            If TypeOf act.Value Is actPlay Then
                act.value.TrackIndex = 0

                flag_occup = True
                Do While flag_occup
                    flag_occup = False
                    For Each oact In occup_tracks
                        If action_collision(act.value, oact) Then
                            act.value.TrackIndex += 1
                            flag_occup = True
                            Exit For
                        End If
                    Next oact
                Loop

                occup_tracks.Add(act.value)
            End If
        Next act

        occup_tracks.Clear()
    End Sub

    Public Sub UpdateWindowCaption()
    End Sub

    'Routine per la gestione dei file GM2

    Public Sub SaveProgram(ByRef f As String)
        ' Writes the whole ProgramStatus graph as SOAP, stamped with the current SystemGUID. A new
        ' ProgramGUID is issued only when the program was modified, which ties saved profile data
        ' to this exact program.
        Dim str As New IO.FileStream(f, IO.FileMode.Create, IO.FileAccess.Write)

        ProgramStatus.SystemGUID = SystemGUID
        If (ModifiedProgramFile) Then
            ProgramStatus.ProgramGUID = Guid.NewGuid
        End If

        Dim mft As New Runtime.Serialization.Formatters.Soap.SoapFormatter
        mft.Serialize(str, ProgramStatus)

        str.Close()
        ModifiedProgramFile = False
        UpdateWindowCaption()
        CurrentProgramFile = f
    End Sub

    ''' <summary>
    ''' Lets a show or profile file build only the library's own types and the lists and GUIDs that
    ''' they hold, so that a file from a drive or a CD creates no other object.
    ''' </summary>
    Private Class show_binder
        Inherits Runtime.Serialization.SerializationBinder
        ''' <summary>
        ''' Looks the type name up in the assembly that defines gmProgram, comparing only the simple
        ''' assembly name, so any version of it binds. Any other name must be exactly SortedList,
        ''' ArrayList or Guid; anything else raises SerializationException, which LoadProgram turns
        ''' into a message and False and load_profile_data ignores.
        ''' </summary>
        Public Overrides Function BindToType(ByVal assemblyName As String, ByVal typeName As String) As Type
            Dim t As Type = GetType(gmProgram).Assembly.GetType(typeName)
            If t Is Nothing Or New Reflection.AssemblyName(assemblyName).Name <> GetType(gmProgram).Assembly.GetName().Name Then
                t = Array.Find({GetType(SortedList), GetType(ArrayList), GetType(Guid)}, Function(k) k.FullName = typeName)
            End If
            If t Is Nothing Then Throw New Runtime.Serialization.SerializationException(typeName)
            Return t
        End Function
    End Class

    ''' <summary>
    ''' Clears the current program, then fills ProgramStatus from f: SOAP for .gm2, the line-based
    ''' text format for any other extension. Returns False for a missing file or a read failure. For
    ''' a text file, f becomes the same name with .gm2 (show.txt becomes show.gm2) and
    ''' ModifiedProgramFile is set.
    ''' </summary>
    Public Function LoadProgram(ByRef f As String, ByVal exec_command As Boolean) As Boolean
        Dim NActions As Integer = 0
        Dim wait_start_time As Double = 0
        Dim file As Integer
        Dim action As String
        Dim exec As String
        Dim act As Object
        Dim ext As String
        Dim file_version As Short

        'RESET ALLA CONFIGURAZIONE INIZIALE
        ProgramStatus.Program.Clear()
        ProgramStatus.LabelPool.Clear()
        ProgramStatus.Markers.Clear()

        ' The extension is lowercased, so .GM2 is also read as SOAP.
        ext = System.IO.Path.GetExtension(f).ToLower
        If Not System.IO.File.Exists(f) Then
            Return False
        End If

        Select Case ext

            Case ".gm2"    'FORMATO CORRENTE BINARIO SOAP
                ' Apre lo stream in input
                Dim str As New IO.FileStream(f, IO.FileMode.Open, IO.FileAccess.Read)

                ' Crea un formatter
                Dim mft As New Runtime.Serialization.Formatters.Soap.SoapFormatter
                mft.Binder = New show_binder

                Try
                    ' Carica la struttura dei dati
                    ProgramStatus = CType(mft.Deserialize(str), gmProgram)
                Catch ex As Exception
                    MsgBox("Attenzione è in una versione non riconosciuta.", MsgBoxStyle.Information, "Attenzione")
                    str.Close()
                    Return False
                End Try

                str.Close()  'chiude il file
                ModifiedProgramFile = False

            Case Else    'FORMATI PRECEDENTI TESTUALI
                file = FreeFile()
                FileOpen(file, f, OpenMode.Input, OpenAccess.Default, OpenShare.Default)
                Try
                    'Verifica versione:
                    exec = LineInput(file)
                    ' When the first line starts with #versione, the version is read from it with
                    ' Val; otherwise the file is reopened so that line is read again as a command,
                    ' and version 0 is assumed.
                    If LCase(FirstOfList(exec, " ")) = "#versione" Then
                        file_version = Val(exec)
                    Else
                        FileClose(file)
                        FileOpen(file, f, OpenMode.Input, OpenAccess.Default, OpenShare.Default)
                        file_version = 0
                    End If
                    MsgBox("Attenzione, il programma caricato è stato salvato in" & vbCrLf _
                           & "una versione precedente di Cyvatec. Salvandolo verrà" & vbCrLf _
                           & "convertito nella nuova versione, non più leggibile con" & vbCrLf _
                           & "la vecchia versione del programma.", MsgBoxStyle.Information, "Attenzione")

                    With ProgramStatus
                        .SystemGUID = Guid.Empty
                        .ProgramGUID = Guid.Empty
                        ' Version 0 starts with empty paths. Versions below 116 carry the module,
                        ' image and sound paths and the fix-path flag on the next four lines.
                        ' Later versions set them through keyword lines below.
                        If file_version = 0 Then
                            .ModulePath = ""
                            .ImagePath = ""
                            .SoundPath = ""
                            .doFixPath = False
                        ElseIf file_version < 116 Then
                            exec = LineInput(file)
                            .ModulePath = Trim(exec)
                            exec = LineInput(file)
                            .ImagePath = Trim(exec)
                            exec = LineInput(file)
                            .SoundPath = Trim(exec)
                            exec = LineInput(file)
                            ProgramStatus.doFixPath = UCase(Trim(exec)) = "TRUE"
                        End If
                        ' Default composition size, used unless compositionwidth or
                        ' compositionheight lines follow.
                        .CompositionWidth = 1024
                        .CompositionHeight = 768
                        Do While Not EOF(file)
                            exec = LineInput(file)   'Gets a line
                            exec = Trim(exec)
                            act = Nothing       ' Forza il comando a nessuno per iniziare
                            If exec <> "" Then  'if isn't an empty line
                                ' The first comma-separated item picks the command. Keyword lines
                                ' set program settings and create no action; an unknown command
                                ' only shows a message and is skipped.
                                action = Trim(FirstOfList(exec, ",", "", ""))
                                Select Case LCase(action)  'and according to it, loads the parameters
                                    Case "compositionheight"
                                        .CompositionHeight = Val(exec.Trim)
                                        act = Nothing
                                    Case "compositionwidth"
                                        .CompositionWidth = Val(exec.Trim)
                                        act = Nothing
                                    Case "modulepath"
                                        .ModulePath = Trim(exec)
                                        act = Nothing
                                    Case "imagepath"
                                        .ImagePath = Trim(exec)
                                        act = Nothing
                                    Case "soundpath"
                                        .SoundPath = Trim(exec)
                                        act = Nothing
                                    Case "dofixpath"
                                        .doFixPath = UCase(Trim(exec)) = "TRUE"
                                        act = Nothing
                                    Case "nulla"
                                        act = Nothing
                                    Case "attesa"
                                        act = New actWait()
                                    Case "immagine"
                                        act = New actImage()
                                    Case "sfondo"
                                        act = New actBackground()
                                    Case "suona"
                                        NActions += 1
                                        act = New actPlay()
                                    Case "etichetta"
                                        act = New actLabel()
                                    Case "vai_a"
                                        act = New actGoto()
                                    Case "bottoni"
                                        act = New actButtons()
                                    Case "esegui"
                                        act = New actExec()
                                    Case "sipario"
                                        act = New actCurtain()
                                    Case "minresolution", "maxresolution", "mincolors", "maxcolors"
                                        ' This command is deprecated and now associated to the config files
                                        act = Nothing
                                    Case Else
                                        ShowCursor()
                                        MsgBox("Comando: " & action & " non supportato.", _
                                               MsgBoxStyle.Information, "Attenzione")
                                End Select


                                If Not act Is Nothing Then
                                    With act
                                        .objLoad(exec)
                                    End With

                                    ' Files before version 131 may lack times. An action with T0 0
                                    ' is placed at a running start time, images are given 2000 ms,
                                    ' and each such action pushes the next by its Delta plus 100.
                                    ' Example: a wait of 500 at 0 moves the start to 600; an image
                                    ' then sits at 600 and moves it to 2700.
                                    If (file_version < 131) And (act.T0 = 0) Then
                                        act.T0 = wait_start_time
                                        If (TypeOf act Is actImage) Then act.Delta = 2000
                                        wait_start_time += act.Delta + 100
                                    End If

                                    ' Scrive il comando del programma
                                    .Program.Add(act, act)
                                End If
                            End If
                        Loop ' fino alla fine del file
                    End With
                Catch ex As Exception
                    ' A parse error closes the file and returns False, leaving any actions already
                    ' added in the program.
                    FileClose(file)
                    Return False
                End Try
                FileClose(file)

                ModifiedProgramFile = True
                f = f.Substring(0, f.Length - ext.Length) & ".gm2"

        End Select

        'fine codice condiviso

        'Aggiorna la versione corrente del programma
        ProgramStatus.Fileversion = FileVersion

        CurrentProgramFile = f
        Return True
    End Function


    ''' <summary>
    ''' Reads SOAP profile data through the same binder. It applies the times index by index only
    ''' when the program GUID, the system GUID and the action count all match the current program; a
    ''' read error leaves the times unchanged.
    ''' </summary>
    Private Sub load_profile_data(ByVal fn As String)
        Dim str As IO.FileStream = Nothing
        Dim mft As Runtime.Serialization.Formatters.Soap.SoapFormatter = New Runtime.Serialization.Formatters.Soap.SoapFormatter
        Dim act As Object
        Dim i As Integer
        Dim oact As ProfileAction
        Dim PD As ProfileData
        mft.Binder = New show_binder

        Try
            ' Prova ad aprire il file
            str = New IO.FileStream(fn, IO.FileMode.Open, IO.FileAccess.Read)

            ' Carica la struttura dei dati
            PD = CType(mft.Deserialize(str), ProfileData)

            ' Chiude il file
            str.Close()
        Catch ex As Exception
            If Not str Is Nothing Then str.Close()
            Exit Sub
        End Try

        If (PD.ProgramGUID = ProgramStatus.ProgramGUID) And _
           (PD.SystemGUID = SystemGUID) And _
           (ProgramStatus.Program.Count = PD.Profile.Count) Then
            For i = 0 To ProgramStatus.Program.Count - 1
                act = ProgramStatus.Program.GetByIndex(i)
                oact = PD.Profile.Item(i)
                With act
                    .SetProfileTimes(oact)
                End With
            Next i
        End If
        PD.Profile.Clear()
    End Sub

    ''' <summary>
    ''' Collects each action's profile times in program order with both GUIDs, so load_profile_data
    ''' can check they belong to this program on this system. An existing file is deleted first, and
    ''' write errors are ignored.
    ''' </summary>
    Private Sub save_profile_data(ByVal fn As String)
        Dim str As IO.FileStream = Nothing
        Dim mft As Runtime.Serialization.Formatters.Soap.SoapFormatter = New Runtime.Serialization.Formatters.Soap.SoapFormatter
        Dim act As Object
        Dim i As Integer
        Dim oact As ProfileAction
        Dim PD As New ProfileData

        PD.ProgramGUID = ProgramStatus.ProgramGUID
        PD.SystemGUID = SystemGUID

        For i = 0 To ProgramStatus.Program.Count - 1
            act = ProgramStatus.Program.GetByIndex(i)
            oact = New ProfileAction
            With act
                .GetProfileTimes(oact)
            End With

            PD.Profile.Add(oact)
        Next i

        Try
            ' Prova ad aprire il file
            If IO.File.Exists(fn) Then
                IO.File.Delete(fn)
            End If

            str = New IO.FileStream(fn, IO.FileMode.OpenOrCreate, IO.FileAccess.Write)

            ' Salva la struttura dei dati
            mft.Serialize(str, PD)

            ' Chiude il file
            str.Close()
        Catch ex As Exception
            If Not str Is Nothing Then str.Close()
        End Try

        PD.Profile.Clear()
    End Sub
    ''' <summary>
    ''' QPFFreq is milliseconds per counter tick: 0.0001 for a 10,000,000 Hz counter. It is set
    ''' first because every T0-to-tick conversion divides by it.
    ''' </summary>
    Public Sub Main(ByVal cmdArgs() As String)
        Dim freq As Long
        QueryPerformanceFrequency(freq)
        QPFFreq = 1000 / freq
        main_specific(cmdArgs)
    End Sub

    ''' <summary>
    ''' Picks the file to play: the first argument if it exists; else autorun.gm2 in the root of the
    ''' first ready fixed, CD or removable drive from C onward; else a splash and an open dialog. It
    ''' then loads the file, checks the screen and runs it, and exits the application at the end.
    ''' </summary>
    Private Sub main_specific(ByVal cmdArgs() As String)
        Dim fn As String = ""
        If cmdArgs.Length > 0 Then
            fn = cmdArgs(0)
            If Not IO.File.Exists(fn) Then
                MsgBox("Il file " & fn & " non esiste.", MsgBoxStyle.Exclamation, "Cyvatec 2.0 Player")
                fn = ""
            End If
        Else

            'ricerca lettori autorun nei cdrom
            For Each driveInfo As IO.DriveInfo In My.Computer.FileSystem.Drives
                fn = driveInfo.RootDirectory.FullName
                ' Drives whose root sorts before c are skipped.
                If fn <> "" And fn.Substring(0, 1).ToLower >= "c" Then
                    If driveInfo.DriveType = IO.DriveType.Fixed Or driveInfo.DriveType = IO.DriveType.CDRom Or driveInfo.DriveType = IO.DriveType.Removable Then
                        If driveInfo.IsReady Then
                            Try
                                fn &= "autorun.gm2"
                                If IO.File.Exists(fn) Then
                                    Exit For
                                End If
                            Catch ex As Exception
                            End Try
                        End If
                    End If
                End If
                ' Reset for each drive without autorun.gm2, so fn stays non-empty only when the
                ' loop exits on a find.
                fn = ""
            Next

            'finestra di dialogo
            If fn = "" Then
                do_splash()

                Dim fd As New OpenFileDialog
                With fd
                    .CheckFileExists = True
                    .Title = "Cyvatec 2.0 - Composizione da riprodurre"
                    .FileName = ""
                    .Filter = "Cyvatec2 (*.gm2)|*.gm2"
                    If .ShowDialog = DialogResult.Cancel Then
                        fn = ""
                    Else
                        fn = .FileName
                    End If
                End With
                fd.Dispose()
            End If
        End If

        If fn <> "" Then
            ' The first character of the path is taken as the drive letter, D for D:\autorun.gm2,
            ' and becomes the program's BaseDrive.
            StartupBaseDrive = fn.Substring(0, 1)

            If LoadProgram(fn, False) Then
                If CheckScreen() Then
                    With ProgramStatus
                        ' Paths are always fixed against the playing drive, and the loaded paths
                        ' are kept as startup values for programs chained by exec.
                        .doFixPath = True
                        .BaseDrive = StartupBaseDrive
                        StartupModulePath = .ModulePath
                        StartupSoundPath = .SoundPath
                        StartupImagePath = .ImagePath
                    End With
                    ExecProgram(tagRunMode.Run, Nothing)
                End If
            Else
                MsgBox("Errore di caricamento file: " & fn, MsgBoxStyle.Critical, "Errore")
            End If
        End If

        System.Windows.Forms.Application.Exit()
    End Sub

    'MODULES:
    Private Sub do_splash()
        ' Pumps messages until the splash form hides itself, so the open dialog appears only after
        ' it.
        Dim f As New SplashForm
        f.Show()
        Do While f.Visible
            System.Windows.Forms.Application.DoEvents()
            Thread.Sleep(1)
        Loop
        f.Dispose()
        f = Nothing
    End Sub

    ''' <summary>
    ''' Asks whether to continue when the screen is smaller than the composition in either dimension
    ''' or has fewer than 24 bits per pixel, and returns False only if the user answers No. Example:
    ''' a 1280 x 720 screen with a 1024 x 768 composition asks, since 720 &lt; 768.
    ''' </summary>
    Public Function CheckScreen() As Boolean
        Dim g As Graphics = Output.CreateGraphics
        With g
            Dim hdc As IntPtr
            Dim cn As String = "Cyvatec 2.0 Player"
            With ProgramStatus
                If GetSystemMetrics(SM_CXSCREEN) < .CompositionWidth _
                   Or _
                   GetSystemMetrics(SM_CYSCREEN) < .CompositionHeight Then
                    If MsgBox("La risoluzione corrente è inferiore a quella della composizione (" & _
                                Format(.CompositionWidth, "") & " x " & _
                                Format(.CompositionHeight, "") & ")." & vbCrLf & _
                              "La visualizzazione potrebbe non corrispondere a quella attesa" & vbCrLf & _
                              "dall'autore. Volete proseguire comunque ?", _
                              MsgBoxStyle.YesNo Or MsgBoxStyle.Information, cn) = MsgBoxResult.No Then
                        g.Dispose()
                        Return False
                    End If
                End If
            End With
            ' The device context is released on both return paths after GetHdc.
            hdc = .GetHdc()
            If DeviceBitColors(hdc) < 24 Then
                If MsgBox("La composizione richiede uno schermo a milioni di colori." & vbCrLf & _
                          "La visualizzazione potrebbe non corrispondere a quella attesa" & vbCrLf & _
                          "dall'autore. Volete proseguire comunque ?", _
                          MsgBoxStyle.YesNo Or MsgBoxStyle.Information, cn) = MsgBoxResult.No Then
                    .ReleaseHdc(hdc)
                    .Dispose()
                    Return False
                End If
            End If
            .ReleaseHdc(hdc)
            .Dispose()
        End With
        Return True
    End Function

    ''' <summary>
    ''' Colour depth is planes times bits per pixel: 1 plane at 32 bits gives 32, while a 16-bit
    ''' mode gives 16 and triggers the warning in CheckScreen.
    ''' </summary>
    Public Function DeviceBitColors(ByRef hDC As IntPtr) As Integer
        Dim iPlanes As Integer = GetDeviceCaps(hDC, PLANES)
        Dim iBitsPixel As Integer = GetDeviceCaps(hDC, BITSPIXEL)
        Dim iBitsTotal As Integer = iPlanes * iBitsPixel

        DeviceBitColors = iBitsTotal
    End Function


    ' FUNZIONI E SUBROUTINE DI PROGETTAZIONE
    Public Function FormatTime(ByVal ms As Double) As String
        ' Negative values show as zero. Milliseconds are split into hours, minutes, seconds and
        ' ms, dropping leading zero units: 3725042 gives 1:02:05.042, 65000 gives 1:05.000 and
        ' 4200 gives 4.200.
        If ms < 0 Then ms = 0
        Dim s As Integer = ms \ 1000
        ms = ms Mod 1000

        Dim m As Integer = s \ 60
        s = s Mod 60

        Dim h As Integer = m \ 60
        m = m Mod 60

        If h <> 0 Then
            FormatTime = String.Format("{0:#0}:{1:00}:{2:00}.{3:000}", h, m, s, ms)
        ElseIf m <> 0 Then
            FormatTime = String.Format("{0:#0}:{1:00}.{2:000}", m, s, ms)
        Else
            FormatTime = String.Format("{0:#0}.{1:000}", s, ms)
        End If
    End Function

    ''' <summary>
    ''' Same split without milliseconds, with minutes always two digits when under an hour: 65000
    ''' gives 01:05 and 3725042 gives 1:02:05.
    ''' </summary>
    Public Function FormatTimeShort(ByVal ms As Double) As String
        ' TEMPI DEL CURSORE O DELLA SELEZIONE

        Dim s As Integer = ms \ 1000
        ms = ms Mod 1000

        Dim m As Integer = s \ 60
        s = s Mod 60

        Dim h As Integer = m \ 60
        m = m Mod 60

        'TEST SU FLAG TEMPI ORARI >> SETTA PARAMETRI DI PRE-FIX E POST-FIX
        If h <> 0 Then
            FormatTimeShort = String.Format("{0:#0}:{1:00}:{2:00}", h, m, s)
        Else
            FormatTimeShort = String.Format("{0:00}:{1:00}", m, s)
        End If
    End Function
End Module
