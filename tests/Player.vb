Imports System.Reflection

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Writes shows and their media into one folder and starts the player on them as its users do:
''' GM2Main.Main with the show's name, from the show's folder. The player ends with
''' Application.Exit, so each run has an application domain of its own. While it runs, a timer
''' answers each message box with the button Answer names (or its first), keeping its text, and
''' calls Hook, a Shared Sub that runs inside that domain, reads Data there and may store what it
''' sees with Note.
''' </summary>
Public Module Player
    Public ReadOnly Folder As String = IO.Path.Combine(IO.Path.GetTempPath(), "gm2tests")

    Public Class Result
        Public Messages As String()
        Public Starts As Double()
        Public Times As Double()
        Public Lengths As Double()
        Public Seen As String
        Public Errors As String
    End Class

    ''' <summary>
    ''' Writes a show (text lines) into Folder beside a red and a blue 200x150 picture, a 40x30
    ''' button picture and a 0.3 s sound; returns its name.
    ''' </summary>
    Public Function Show(ByVal name As String, ByVal ParamArray lines() As String) As String
        IO.Directory.CreateDirectory(Folder)
        Picture("red.bmp", Color.Red, 200, 150)
        Picture("blue.bmp", Color.Blue, 200, 150)
        Picture("button.bmp", Color.Lime, 40, 30)
        Sound("beep.wav", 0.3)
        IO.File.WriteAllLines(IO.Path.Combine(Folder, name), lines)
        Return name
    End Function

    Public Sub Picture(ByVal name As String, ByVal c As Color, ByVal w As Integer, ByVal h As Integer)
        Using bmp As New Bitmap(w, h), g As Graphics = Graphics.FromImage(bmp)
            g.Clear(c)
            bmp.Save(IO.Path.Combine(Folder, name), Imaging.ImageFormat.Bmp)
        End Using
    End Sub

    ''' <summary>
    ''' A silent 8 kHz, 8-bit mono RIFF/WAVE file of the given length.
    ''' </summary>
    Public Sub Sound(ByVal name As String, ByVal seconds As Double)
        Dim size As Integer = CInt(8000 * seconds)
        Using w As New IO.BinaryWriter(IO.File.Create(IO.Path.Combine(Folder, name)))
            w.Write("RIFF".ToCharArray()) : w.Write(36 + size) : w.Write("WAVEfmt ".ToCharArray())
            w.Write(16) : w.Write(CShort(1)) : w.Write(CShort(1)) : w.Write(8000) : w.Write(8000)
            w.Write(CShort(1)) : w.Write(CShort(8))
            w.Write("data".ToCharArray()) : w.Write(size) : w.Write(New Byte(size - 1) {})
        End Using
    End Sub

    Public Function Run(ByVal args() As String, Optional ByVal answer As String = "OK", Optional ByVal hook As EventHandler = Nothing, Optional ByVal data As String = "") As Result
        Dim d As AppDomain = AppDomain.CreateDomain("player", Nothing, AppDomain.CurrentDomain.SetupInformation)
        d.SetData("args", args)
        d.SetData("data", data)
        d.SetData("answer", answer)
        d.SetData("hook", hook)
        d.DoCallBack(AddressOf RunInDomain)
        Run = New Result With {.Messages = d.GetData("messages"), .Starts = d.GetData("starts"),
            .Times = d.GetData("times"), .Lengths = d.GetData("lengths"), .Seen = d.GetData("seen"),
            .Errors = d.GetData("errors")}
        AppDomain.Unload(d)
    End Function

    Public Sub Note(ByVal seen As String)
        AppDomain.CurrentDomain.SetData("seen", AppDomain.CurrentDomain.GetData("seen") & seen)
    End Sub

    ''' <summary>
    ''' The action GM2Main is running now.
    ''' </summary>
    Public Function Current() As actNull
        If ProgramCounter >= ProgramStatus.Program.Count Then Return Nothing
        Return ProgramStatus.Program.GetByIndex(ProgramCounter)
    End Function

    ''' <summary>
    ''' The colours on the screen at the corners and the centre of a W x H area at X,Y of the
    ''' output picture, and just outside its top-left corner.
    ''' </summary>
    Public Function Colors(ByVal x As Integer, ByVal y As Integer, ByVal w As Integer, ByVal h As Integer) As String
        Dim at As Point = Output.OutputPicture.PointToScreen(New Point(x - 1, y - 1))
        Using bmp As New Bitmap(w + 1, h + 1), g As Graphics = Graphics.FromImage(bmp)
            g.CopyFromScreen(at, Point.Empty, bmp.Size)
            Return String.Join(" ", (From p In {New Point(0, 0), New Point(1, 1), New Point(w, 1), New Point(1, h), New Point(w, h), New Point(w \ 2, h \ 2)}
                                     Select Hex(bmp.GetPixel(p.X, p.Y).ToArgb() And &HFFFFFF)).ToArray())
        End Using
    End Function

    Private ReadOnly messages As New List(Of String)

    Private Sub RunInDomain()
        Dim domain As AppDomain = AppDomain.CurrentDomain
        Dim errors As New IO.StringWriter
        Dim t As New Timer With {.Interval = 50}
        AddHandler t.Tick, AddressOf answer_message
        If domain.GetData("hook") IsNot Nothing Then AddHandler t.Tick, CType(domain.GetData("hook"), EventHandler)
        Console.SetError(errors)
        Environment.CurrentDirectory = Folder
        t.Start()
        GM2Main.Main(domain.GetData("args"))
        t.Stop()
        domain.SetData("messages", messages.ToArray())
        domain.SetData("starts", (From a As actNull In ProgramStatus.Program.Values Select a.T0).ToArray())
        domain.SetData("times", (From a As actNull In ProgramStatus.Program.Values Select a.RuntimeT0).ToArray())
        domain.SetData("lengths", (From a As actNull In ProgramStatus.Program.Values Select a.RuntimeDelta).ToArray())
        domain.SetData("errors", errors.ToString())
    End Sub

    Private Sub answer_message(ByVal sender As Object, ByVal e As EventArgs)
        For Each f As Form In New ArrayList(Application.OpenForms)
            If f.Visible And f.GetType().Name = "MessageBoxForm" And f.Tag Is Nothing Then
                f.Tag = "answered"
                messages.Add(f.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(f))
                Dim buttons As IEnumerable(Of Button) = f.Controls.OfType(Of Button)()
                Call If(buttons.FirstOrDefault(Function(b) b.Text = AppDomain.CurrentDomain.GetData("answer")), buttons.First()).PerformClick()
            End If
        Next
    End Sub
End Module
