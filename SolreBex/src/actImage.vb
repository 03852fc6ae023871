' Places a bitmap on the show output at a fixed X/Y origin, either drawn directly or handed to a
' transition object that animates it over the action's duration. objLoad reads the file name,
' position, transition kind and timing from one text line. The bitmap is not serialized; Exec
' loads it from disk when needed, or PreloadImage loads it ahead of time. Exec then calls
' PaintImage, which releases the bitmap through FreeImage after drawing, so the next run reads the
' file again unless PreloadImage is called in between. A failed load records BADFILE, with the
' file name, in the shared error state.
Imports System.Drawing
Imports System.Windows.Forms

<Serializable()>
Public Class actImage
    Inherits actNull

    Public Const ActionName As String = "Immagine"
    Public Const HasFilename As Boolean = True
    Public Const HasParms As Boolean = True
    Public Const HasDuration As Boolean = True
    Public Const FileTitle As String = "Immagine da inserire"
    Public Const FileFilter As String = "Immagini (*.bmp;*.jpg)|*.bmp;*.jpg"

    Private imgX0 As Integer
    Private imgY0 As Integer
    ''' <summary>
    ''' Held as Object, so the calls to Exec, Clone, objLoad and TransitionName on it are late-bound
    ''' and resolved at run time on the concrete transition.
    ''' </summary>
    Private imgTransition As Object 'clsTrNull,clsTrLine,clsTrCircle,clsTrCone,clsTrRect,clsTrCurtain,clsTrFade,clsTrPush
    ''' <summary>
    ''' Not serialized, so after deserialization this is Nothing and load_image fills it again from
    ''' the file.
    ''' </summary>
    <NonSerialized()> Private imgImage As Bitmap

    ''' <summary>
    ''' Frees the cached bitmap before the base cleanup runs.
    ''' </summary>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (imgImage Is Nothing) Then
                imgImage.Dispose()
                imgImage = Nothing
            End If
        End If

        MyBase.Dispose(disposing)
    End Sub

    ''' <summary>
    ''' Override di ParmString utilizzata per mostrare i parametri specifici dell'azione nella lista
    ''' </summary>
    Public Overrides ReadOnly Property ActionParmString() As String
        Get
            ' With X0=120 and Y0=45 this gives "120,45 - " followed by the transition's
            ' TransitionName; with no transition object the name is shown as "<void>".
            If Not (imgTransition Is Nothing) Then
                Return String.Format("{0:###0},{1:###0} - {2}", imgX0, imgY0, imgTransition.TransitionName)
            Else
                Return String.Format("{0:###0},{1:###0} - <void>", imgX0, imgY0)
            End If
        End Get
    End Property

    Public Overrides Property Filename() As String
        Get
            ' An empty name stays empty and is never passed to FixPath.
            If MyBase.Filename = "" Then Return ""

            ' Only the returned value is resolved against ImagePath; the setter stores the name
            ' exactly as given.
            If ProgramStatus.doFixPath Then
                Return Utilities.FixPath(MyBase.Filename, ProgramStatus.ImagePath)
            Else
                Return MyBase.Filename
            End If
        End Get
        Set(ByVal Value As String)
            MyBase.Filename = Value
        End Set
    End Property

    ''' <summary>
    ''' Copies position, file name and timing, then builds a fresh transition of the same concrete
    ''' type and lets that transition's Clone copy its settings. The cached bitmap is dropped so the
    ''' copy loads its own.
    ''' </summary>
    Public Shadows Sub Clone(ByRef FromObject As actImage)
        MyBase.Clone(FromObject)
        With FromObject
            imgX0 = .X0
            imgY0 = .Y0
            ' Reads the source's Filename getter, so when doFixPath is set the copy stores the
            ' already resolved path.
            MyBase.Filename = .Filename
            If TypeOf (.Transition) Is clsTrNull Then
                imgTransition = New clsTrNull()
            ElseIf TypeOf (.Transition) Is clsTrLine Then
                imgTransition = New clsTrLine()
            ElseIf TypeOf (.Transition) Is clsTrCircle Then
                imgTransition = New clsTrCircle()
            ElseIf TypeOf (.Transition) Is clsTrCone Then
                imgTransition = New clsTrCone()
            ElseIf TypeOf (.Transition) Is clsTrRect Then
                imgTransition = New clsTrRect()
            ElseIf TypeOf (.Transition) Is clsTrCurtain Then
                imgTransition = New clsTrCurtain()
            ElseIf TypeOf (.Transition) Is clsTrFade Then
                imgTransition = New clsTrFade()
            ElseIf TypeOf (.Transition) Is clsTrPush Then
                imgTransition = New clsTrPush()
            End If
        End With
        ' The new transition copies its own parameters from the source's transition.
        imgTransition.Clone(FromObject.Transition)
        If Not (imgImage Is Nothing) Then
            imgImage.Dispose()
            imgImage = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Override di objLoad: carica l'azione e crea gli oggetti opportuni in memoria
    ''' partendo da una riga letta da file di testo
    ''' </summary>
    ''' <param name="ParmString">Parametro TEMP corrispondente a tutta la stringa di testo da analizzare</param>
    Public Overrides Sub objLoad(ByRef ParmString As String)
        Dim itr As Object
        Dim trName As String

        ' Each FirstOfList call takes the next field off the front of ParmString. The order is:
        ' file, X, Y, one ignored field, transition name, the transition's own fields, start time,
        ' duration.
        Filename = Utilities.FirstOfList(ParmString)
        imgX0 = CInt(Val(Utilities.FirstOfList(ParmString)))
        imgY0 = CInt(Val(Utilities.FirstOfList(ParmString)))
        Utilities.FirstOfList(ParmString, ",") 'scarta parametro di transizione
        trName = Utilities.FirstOfList(ParmString)
        ' Maps the Italian transition names in the file to the transition classes.
        If trName = "Nessuna" Then
            itr = New clsTrNull()
        ElseIf trName = "Lineare" Then
            itr = New clsTrLine()
        ElseIf trName = "Conica" Then
            itr = New clsTrCone()
        ElseIf trName = "Circolare" Then
            itr = New clsTrCircle()
        ElseIf trName = "Rettangolare" Then
            itr = New clsTrRect()
        ElseIf trName = "Sipario" Then
            itr = New clsTrCurtain()
        ElseIf trName = "Dissolvenza" Then
            itr = New clsTrFade()
        ElseIf trName = "Spinta" Then
            itr = New clsTrPush()
        Else
            ' On an unknown transition name the method returns here, leaving the transition and
            ' timing fields unchanged and the rest of ParmString unread.
            Exit Sub
        End If
        ' The transition consumes its own fields first, so the timing fields that follow are read
        ' from what is left.
        itr.objLoad(ParmString)
        imgTransition = itr
        m_t0 = Val(Utilities.FirstOfList(ParmString))
        m_delta = Val(Utilities.FirstOfList(ParmString))
        ' For example, a start of 2000 with a duration of 1500 gives an end of 3500.
        m_t1 = m_t0 + m_delta
    End Sub

    Public Overrides Function Exec() As Boolean
        start_timer()

        ' Without an output object nothing is drawn, but the timing is still recorded.
        If Not (OutObject Is Nothing) Then
            ' Loads the bitmap only when PreloadImage has not already done so.
            If imgImage Is Nothing Then
                If Not (load_image(imgImage)) Then
                    ErrorCurrent = CommonData.err.BADFILE
                    ErrorParm = Filename
                    imgImage = Nothing
                    ' abort_timer resets the runtime times to -1, so this run is recorded as not
                    ' measured.
                    abort_timer()
                    Return False
                End If
            End If

            ' In Test mode the image is drawn directly, without the transition.
            PaintImage(OutObject, RunMode <> tagRunMode.Test)
        End If

        stop_timer()
        ' Lets pending window messages run so the output repaints before the next action.
        Application.DoEvents()

        Return True
    End Function

    Public Sub New()
        imgX0 = 0
        imgY0 = 0
        MyBase.Filename = ""
        imgTransition = New clsTrNull
        imgImage = Nothing
    End Sub

    Public Property X0() As Integer
        Get
            Return imgX0
        End Get
        Set(ByVal Value As Integer)
            imgX0 = Value
        End Set
    End Property

    Public Property Y0() As Integer
        Get
            Return imgY0
        End Get
        Set(ByVal Value As Integer)
            imgY0 = Value
        End Set
    End Property

    Public Property Transition() As Object
        Get
            Return imgTransition
        End Get
        Set(ByVal Value As Object)
            imgTransition = Value
        End Set
    End Property

    Private Function load_image(ByRef bmp As Bitmap) As Boolean
        Try
            ' Resolves the same path as the Filename getter. Any exception, such as a missing or
            ' unreadable file, becomes False.
            imgImage = Image.FromFile(IIf(ProgramStatus.doFixPath, Utilities.FixPath(MyBase.Filename, ProgramStatus.ImagePath), MyBase.Filename))
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Discards any cached bitmap and reloads it, so the next Exec finds it ready. It reports
    ''' failures the same way Exec does.
    ''' </summary>
    Public Function PreloadImage() As Boolean
        If Not (imgImage Is Nothing) Then
            imgImage.Dispose()
            imgImage = Nothing
        End If
        If Not (load_image(imgImage)) Then
            ErrorCurrent = CommonData.err.BADFILE
            ErrorParm = Filename
            imgImage = Nothing
            Return False
        End If
        Return True
    End Function

    Public Sub FreeImage()
        If Not (imgImage Is Nothing) Then
            imgImage.Dispose()
            imgImage = Nothing
        End If
    End Sub

    Public Sub PaintImage(ByRef Output As Object, ByRef DoTransition As Boolean)
        Dim op As Graphics

        If imgImage Is Nothing Then
            Exit Sub
        End If
        If DoTransition Then
            ' The transition gets the output, the origin, the image size, the bitmap and the
            ' planned duration, and does all the drawing. Its result becomes Preempted.
            Preempted = imgTransition.Exec(Output, imgX0, imgY0, imgImage.Width, imgImage.Height, imgImage, Delta)
        Else
            ' Output is either an offscreen Bitmap or a late-bound object that provides
            ' CreateGraphics.
            If TypeOf (Output) Is Bitmap Then
                op = Graphics.FromImage(CType(Output, Bitmap))
            Else
                op = Output.CreateGraphics()
            End If
            op.DrawImage(imgImage, imgX0, imgY0, imgImage.Width, imgImage.Height)
            op.Dispose()
            ' The filmstrip modes capture the frame only after a direct draw.
            If RunMode = tagRunMode.FilmstripProfile Then Filmstrip.filmstrip_add()
            If RunMode = tagRunMode.FilmstripSave Then Filmstrip.filmstrip_save()
        End If
        ' The bitmap is released after every paint, so a later Exec reloads it from disk.
        FreeImage()
        ' Replaces whatever the transition returned with the clock check from action_time_ended.
        Preempted = action_time_ended()
    End Sub
End Class
