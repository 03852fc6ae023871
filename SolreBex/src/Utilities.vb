' Shared helpers that the rest of the program calls directly; none of them keep state of their
' own, and they read or write outside shared values such as CursorVisible, PressedButton,
' FlagDoButtons and ProgramStatus. The helpers cover four areas: cursor visibility through user32
' ShowCursor, splitting comma lists that may hold parenthesized groups, small geometry and time
' arithmetic, and copying or looking up objects by their runtime type. HandleButtonPress works in
' pairs: a press records the index of the hit button in PressedButton, and the following release
' repaints the button stored there.
Imports System.Runtime.InteropServices
Public Class Utilities
    ''' <summary>
    ''' Two times pi; Alpha uses PI2 / 4 for a right angle and PI2 / 2 for a straight angle.
    ''' </summary>
    Public Const PI2 As Double = 6.283185307179586
    ''' <summary>
    ''' Pi / 180, so Deg2Rad(90) gives about 1.5708.
    ''' </summary>
    Public Const PICONV As Double = 0.017453292519943295  'converte da deg a radianti
    Private Const LB_FINDSTRING As Short = &H18F
    Private Const LB_FINDSTRINGEXACT As Short = &H1A2
    Private Const LB_SETTABSTOPS As Short = &H192
    ''' <summary>
    ''' Also passed as wParam in FindInList, where -1 makes Windows search the whole list from the
    ''' first item.
    ''' </summary>
    Private Const LB_ERR As Short = (-1)
    Private Const CB_FINDSTRING As Short = &H14C
    Private Const CB_FINDSTRINGEXACT As Short = &H158
    Private Const CB_ERR As Short = (-1)
    <DllImport("user32", EntryPoint:="ShowCursor", CharSet:=CharSet.Ansi, SetLastError:=True, ExactSpelling:=True)> _
    Private Shared Function SystemShowCursor(ByVal bShow As Integer) As Integer
    End Function
    <DllImport("user32", EntryPoint:="SendMessageA", CharSet:=CharSet.Ansi, SetLastError:=True, ExactSpelling:=True)> _
    Private Shared Function SendMessage(ByVal hWnd As IntPtr, ByVal wMsg As Integer, ByVal wParam As Integer, ByRef lParam As Integer) As Integer
    End Function
    <DllImport("user32", EntryPoint:="SendMessageA", CharSet:=CharSet.Ansi, SetLastError:=True, ExactSpelling:=True)> _
    Private Shared Function SendMessage(ByVal hWnd As IntPtr, ByVal wMsg As Integer, ByVal wParam As Integer, <MarshalAs(UnmanagedType.VBByRefStr)> ByRef lParam As String) As Integer
    End Function
    ''' <summary>
    ''' Win32 ShowCursor raises or lowers a display counter rather than setting a flag, so the
    ''' CursorVisible guard keeps repeated calls from pushing the counter more than one step.
    ''' </summary>
    Public Shared Sub HideCursor()
        If CursorVisible Then
            SystemShowCursor(0)
            CursorVisible = False
        End If
    End Sub
    Public Shared Sub ShowCursor()
        If Not CursorVisible Then
            SystemShowCursor(1)
            CursorVisible = True
        End If
    End Sub

    ''' <summary>
    ''' Linear search of ProgramStatus.LabelPool that returns the first label whose LabelName equals
    ''' the given text, or Nothing when the pool is empty or nothing matches.
    ''' </summary>
    Public Shared Function FindProgramLabel(ByRef l As String) As actLabel
        Dim L1 As actLabel
        If ProgramStatus.LabelPool.Count = 0 Then Return Nothing
        For Each L1 In ProgramStatus.LabelPool
            If L1.LabelName = l Then Return L1
        Next
        Return Nothing
    End Function


    ''' <summary>
    ''' Returns the first item of List and removes it from the caller's variable through ByRef, so
    ''' repeated calls consume the list. For "a, (b,c), d" the first call gives "a" and leaves
    ''' "(b,c), d". The second call finds the paren first and returns "b,c", then drops one
    ''' character after ")" and trims, leaving "d". The third call returns "d" and empties List.
    ''' </summary>
    Public Shared Function FirstOfList(ByRef List As String, Optional ByRef Separator As String = ",", Optional ByRef OpenPar As String = "(", Optional ByRef ClosePar As String = ")") As String
        'ritorna il primo elemento della lista
        'accorciando la lista e tenendo conto di parentesi aperte e chiuse
        'tipiche di strighe composte da elementi diversi

        Dim r As String
        Dim i As Integer
        Dim j As Integer
        i = InStr(List, Separator)
        j = InStr(List, OpenPar)
        ' And binds tighter than Or. The explicit empty check matters because InStr with an empty
        ' search string returns 1, not 0.
        If OpenPar = "" And ClosePar = "" Or j = 0 Then
            'considera solo il separatore
            If i = 0 Then
                FirstOfList = List
                List = ""
                Return FirstOfList
            End If
            r = RTrim(LTrim(Left(List, i - 1)))
            List = LTrim(Right(List, Len(List) - i - Len(Separator) + 1))
        ElseIf i < j Then
            'il separatore è trovato prima della parentesi aperta
            'considera solo il separatore
            If i = 0 Then
                'cerca la parentesi chiusa corrispondente
                i = InStr(j + 1, List, ClosePar)
                If i = 0 Then
                    'interrompi la ricerca e ritorna tutto il resto
                    r = Right(List, Len(List) - j)
                Else
                    r = Mid(List, j + 1, i - j - 1)
                End If
                List = ""
            Else
                r = RTrim(LTrim(Left(List, i - 1)))
                List = LTrim(Right(List, Len(List) - i - Len(Separator) + 1))
            End If
        Else
            'trova prima la parentesi aperta:
            'cerca la successiva parentesi chiusa
            i = InStr(j + 1, List, ClosePar)
            If i = 0 Then
                'la parentesi non è chiusa ...
                'interrompi la ricerca e ritorna tutto il resto
                r = Left(List, j - 1) & Right(List, Len(List) - j + 1)
                List = ""
            Else
                'ritorna tutto quello che sta fra le parentesi in una volta sola
                r = Mid(List, j + 1, i - j - 1)
                'accorcia la lista
                If Len(List) - i - 1 > 0 Then
                    List = LTrim(Right(List, Len(List) - i - 1))
                Else
                    List = ""
                End If
            End If
        End If
        FirstOfList = r
    End Function


    Public Shared Function Cotan(ByRef X As Double) As Double
        ' At X = 0 the tangent is 0, so the Double division yields Infinity instead of raising an
        ' error.
        Cotan = 1 / Math.Tan(X)
    End Function


    Public Shared Function Deg2Rad(ByRef X As Double) As Double
        Deg2Rad = X * PICONV
    End Function


    Public Shared Function Dist(ByRef X0 As Integer, ByRef Y0 As Integer, ByRef X1 As Integer, ByRef y1 As Integer) As Double
        Dim Dx As Double
        Dim dy As Double
        Dx = X1 - X0
        dy = y1 - Y0
        Dist = Math.Sqrt(Dx ^ 2 + dy ^ 2)
    End Function


    ''' <summary>
    ''' Direction in radians of the vector from (X0,Y0) to (X1,Y1), in the range -pi to pi. For
    ''' (0,0) to (1,1) it gives PI2/4 - Atan(1) = pi/4. When the points coincide, the result is pi.
    ''' </summary>
    Public Shared Function Alpha(ByRef X0 As Integer, ByRef Y0 As Integer, ByRef X1 As Integer, ByRef y1 As Integer) As Double
        If y1 <> Y0 Then
            If X1 > X0 Then
                If y1 > Y0 Then
                    Alpha = PI2 / 4 - Math.Atan(Math.Abs(X1 - X0) / Math.Abs(y1 - Y0))
                Else
                    Alpha = -PI2 / 4 + Math.Atan(Math.Abs(X1 - X0) / Math.Abs(y1 - Y0))
                End If
            Else
                If y1 > Y0 Then
                    Alpha = PI2 / 4 + Math.Atan(Math.Abs(X1 - X0) / Math.Abs(y1 - Y0))
                Else
                    Alpha = -(PI2 / 4 + Math.Atan(Math.Abs(X1 - X0) / Math.Abs(y1 - Y0)))
                End If
            End If
        Else
            If X1 > X0 Then
                Alpha = 0
            Else
                Alpha = PI2 / 2
            End If
        End If
    End Function


    ''' <summary>
    ''' Keeps only the file name of Filename and joins it to path. The first character of path is
    ''' replaced by ProgramStatus.BaseDrive, so "D:\media" becomes that value followed by
    ''' ":\media\". Because path is ByRef, the caller's variable is rewritten too.
    ''' </summary>
    Public Shared Function FixPath(ByRef Filename As String, ByRef path As String) As String
        'Scompone il path in unita:percorso (drive:path) e nome del file:
        'per ora il drive puo' essere solo quello attuale e lo sostituisce
        'al drive della costante del path
        FixPath = ""
        Dim File_n As String
        File_n = System.IO.Path.GetFileName(Filename)
        ' GetFileName returns "" when Filename ends with a directory separator; the result is then
        ' "".
        If File_n = "" Then Exit Function
        If path = "" Then
            FixPath = File_n
        Else
            path = ProgramStatus.BaseDrive & path.Substring(1)
            If Not path.EndsWith("\") Then path = path & "\"
            FixPath = path & File_n
        End If
    End Function


    Public Shared Sub Center(ByRef f As Form)
        ' BoundsSpecified.Location makes SetBounds ignore the zero width and height. Integer
        ' division keeps the coordinates whole.
        f.SetBounds((Screen.PrimaryScreen.Bounds.Width - f.Width) \ 2, (Screen.PrimaryScreen.Bounds.Height - f.Height) \ 2, 0, 0, BoundsSpecified.Location)
    End Sub

    ''' <summary>
    ''' For 3,723,456 ms the parts come out as hours 1, minutes 2 (from the 123,456 remainder),
    ''' seconds 3 (from 3,723,456 Mod 60,000 = 3,456) and ms 456.
    ''' </summary>
    Public Shared Sub Ms2HMS(ByRef Totalms As Integer, ByRef hours As Short, ByRef minutes As Short, ByRef Seconds As Short, ByRef ms As Short)
        hours = Totalms \ 3600000
        Dim i As Integer
        i = Totalms Mod 3600000
        minutes = i \ 60000
        i = Totalms Mod 60000
        Seconds = i \ 1000
        ms = Totalms Mod 1000
    End Sub

    ''' <summary>
    ''' On press, the first button whose CheckHit accepts the point is painted with image 1, and its
    ''' 1-based position goes into PressedButton. A press that hits nothing changes nothing. On
    ''' release, the recorded button is repainted with image 0, converting back to a 0-based index,
    ''' and FlagDoButtons is cleared.
    ''' </summary>
    Public Shared Sub HandleButtonPress(ByRef X As Short, ByRef Y As Short, ByRef Down As Boolean)
        Dim Bt As objButton
        Dim Count As Integer
        If Down Then
            'scorri la lista e vedi se il coordinate del bottone sono nel rettangolo
            Count = 1
            For Each Bt In ButtonCommand.Buttons
                If Bt.CheckHit(X, Y) Then
                    Bt.PaintImage(OutObject, 1)
                    PressedButton = Count
                    Exit Sub
                End If
                Count = Count + 1
            Next
        Else
            If PressedButton > 0 Then
                CType(ButtonCommand.Buttons(PressedButton - 1), objButton).PaintImage(OutObject, 0)
                FlagDoButtons = False
            End If
        End If
    End Sub

    Public Shared Function Max(ByRef a As Double, ByRef b As Double) As Double
        If a >= b Then Max = a Else Max = b
    End Function
    Public Shared Function Min(ByRef a As Double, ByRef b As Double) As Double
        If a <= b Then Min = a Else Min = b
    End Function
    Public Shared Sub TransitionSetT0()
        QueryPerformanceCounter(TransitionT0Counter)
    End Sub
    ''' <summary>
    ''' Dispatches on the runtime type of ToAction and calls that type's Clone with FromAction cast
    ''' to the same type. If FromAction is of a different type, CType throws InvalidCastException. A
    ''' ToAction of none of the listed types is left untouched.
    ''' </summary>
    Public Shared Sub CopyAction(ByRef FromAction As Object, ByRef ToAction As Object)
        If TypeOf ToAction Is actBackground Then
            CType(ToAction, actBackground).Clone(CType(FromAction, actBackground))
            Exit Sub
        End If
        If TypeOf ToAction Is actButtons Then
            CType(ToAction, actButtons).Clone(CType(FromAction, actButtons))
            Exit Sub
        End If
        If TypeOf ToAction Is actCurtain Then
            CType(ToAction, actCurtain).Clone(CType(FromAction, actCurtain))
            Exit Sub
        End If
        If TypeOf ToAction Is actExec Then
            CType(ToAction, actExec).Clone(CType(FromAction, actExec))
            Exit Sub
        End If
        If TypeOf ToAction Is actGoto Then
            CType(ToAction, actGoto).Clone(CType(FromAction, actGoto))
            Exit Sub
        End If
        If TypeOf ToAction Is actImage Then
            CType(ToAction, actImage).Clone(CType(FromAction, actImage))
            Exit Sub
        End If
        If TypeOf ToAction Is actLabel Then
            CType(ToAction, actLabel).Clone(CType(FromAction, actLabel))
            Exit Sub
        End If
        If TypeOf ToAction Is actPlay Then
            CType(ToAction, actPlay).Clone(CType(FromAction, actPlay))
            Exit Sub
        End If
        If TypeOf ToAction Is actWait Then
            CType(ToAction, actWait).Clone(CType(FromAction, actWait))
            Exit Sub
        End If
        If TypeOf ToAction Is actNull Then
            CType(ToAction, actNull).Clone(CType(FromAction, actNull))
            Exit Sub
        End If
    End Sub

    Public Shared Function FindInList(ByRef l As Object, ByRef S As String) As Integer
        ' LB_FINDSTRINGEXACT does a case-insensitive whole-string match and returns the zero-based
        ' index of the item, or -1. Controls that are neither a ListBox nor a ComboBox also yield
        ' -1.
        If TypeOf l Is ListBox Then Return SendMessage(CType(l, ListBox).Handle, LB_FINDSTRINGEXACT, LB_ERR, S)
        If TypeOf l Is ComboBox Then Return SendMessage(CType(l, ComboBox).Handle, CB_FINDSTRINGEXACT, CB_ERR, S)
        Return LB_ERR
    End Function

End Class
