Imports System.Reflection
Imports System.Windows.Forms

''' <summary>
''' Form1 with its protected event raisers opened, so a test sends the events Windows would.
''' </summary>
Public Class PlayForm
    Inherits Form1
    Public Sub MouseDownAt(ByVal x As Integer, ByVal y As Integer, Optional ByVal button As MouseButtons = MouseButtons.Left)
        OnMouseDown(New MouseEventArgs(button, 1, x, y, 0))
    End Sub
    Public Sub MouseUpAt(ByVal x As Integer, ByVal y As Integer, Optional ByVal button As MouseButtons = MouseButtons.Left)
        OnMouseUp(New MouseEventArgs(button, 1, x, y, 0))
    End Sub
    ''' <summary>A press and release at p, as a player's click.</summary>
    Public Sub ClickAt(ByVal p As Point, Optional ByVal button As MouseButtons = MouseButtons.Left)
        MouseDownAt(p.X, p.Y, button)
        MouseUpAt(p.X, p.Y, button)
    End Sub
    Public Sub MouseMoveTo(ByVal x As Integer, ByVal y As Integer)
        OnMouseMove(New MouseEventArgs(MouseButtons.None, 0, x, y, 0))
    End Sub
    Public Sub KeyDownOf(ByVal k As Keys)
        OnKeyDown(New KeyEventArgs(k))
    End Sub
End Class

''' <summary>
''' Drives the program as a player: Form1 behind the licence check as FinishUp leaves it, the first
''' screen's Start, then clicks through Form1's own handlers.
''' </summary>
Public Module PlayDriver
    Public Sub SetPrivate(ByVal f As Form1, ByVal name As String, ByVal value As Object)
        GetType(Form1).GetField(name, BindingFlags.NonPublic Or BindingFlags.Instance).SetValue(f, value)
    End Sub

    Public Function GameOf(ByVal f As Form1) As GameClass
        Return CType(GetType(Form1).GetField("Game", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(f), GameClass)
    End Function

    ''' <summary>
    ''' A Form1 set up as FinishUp leaves it once the licence check has let it go on. Its first
    ''' tick is taken as done (StartupPhase 1, as Timer1_Tick sets it before Startup) so no tick runs
    ''' Startup and its licence check here; the rest are FinishUp's own steps past the check. The
    ''' form is shown before its Bounds are set, as Application.Run shows it before FinishUp.
    ''' </summary>
    Public Function StartedForm() As PlayForm
        Dim f As New PlayForm()
        SetPrivate(f, "StartupPhase", 1)
        f.Show()
        Application.DoEvents()
        DrawMod.ModFile = "defaultmod.txt"
        Dim game As New GameClass(f)
        SetPrivate(f, "Game", game)
        Dim g As Graphics = Graphics.FromHwnd(f.Handle)
        DrawMod.DPIx = g.DpiX
        DrawMod.DPIy = g.DpiY
        game.EditorBlock = True
        game.EditObj.ShownWelcome = False
        game.FormRef = f
        DrawMod.TGame = game
        f.Location = New Point(0, 0)
        f.Bounds = Screen.PrimaryScreen.Bounds
        f.BackColor = Color.Black
        f.Visible = True
        f.Label1.Dispose()
        f.FullScreen = True
        game.ScreenHeight = f.Height
        game.ScreenWidth = f.Width
        SoundMod.InitSound(f)
        f.Screeny = New FirstScreenClass(game, f)
        DrawMod.DrawSimple(g, f.Screeny.Paint(), 0, 0)
        f.Timer1.Enabled = True
        SetPrivate(f, "StartupPhase", 2)
        g.Dispose()
        Application.DoEvents()
        Return f
    End Function

    ''' <summary>
    ''' StartedForm with data as the game's scenario, then the first screen's Start clicked: the turn
    ''' loop hands the human regime the play screen.
    ''' </summary>
    Public Function Playing(ByVal data As DataClass) As PlayForm
        Dim f As PlayForm = StartedForm()
        GameOf(f).Data = data
        f.ClickAt(MenuButton(f.Screeny, 0))
        Assert.True(PumpUntil(Function() TypeOf f.Screeny Is PlayScreenClass))
        Return f
    End Function

    ''' <summary>Stops the form's timer and closes it.</summary>
    Public Sub Finish(ByVal f As Form1)
        f.Timer1.Enabled = False
        f.Dispose()
    End Sub

    ''' <summary>
    ''' Lets the form's message loop run (its timer ticks every 50 ms) until done says so.
    ''' </summary>
    Public Function PumpUntil(ByVal done As Func(Of Boolean), Optional ByVal seconds As Integer = 20) As Boolean
        Dim t As Date = Now.AddSeconds(seconds)
        Do While Now < t
            Application.DoEvents()
            If done() Then Return True
            Threading.Thread.Sleep(10)
        Loop
        Return done()
    End Function

    ''' <summary>
    ''' Screen position of the centre of a FirstScreenClass menu button (the buttons sit at 50,55,
    ''' 50,110 and 50,165 in the 300 by 225 menu window, each 200 by 35).
    ''' </summary>
    Public Function MenuButton(ByVal s As ScreenClass, ByVal nr As Integer) As Point
        Dim w As WindowClass = s.WindowList(0)
        Return New Point(s.WindowX(0) + w.SubPartX(nr) + 100, s.WindowY(0) + w.SubPartY(nr) + 17)
    End Function

    ''' <summary>List index of the screen's first window of type T, -1 for none.</summary>
    Public Function WindowOf(Of T As WindowClass)(ByVal s As ScreenClass) As Integer
        For i As Integer = 0 To s.WindowCounter
            If TypeOf s.WindowList(i) Is T Then Return i
        Next
        Return -1
    End Function

    ''' <summary>
    ''' Screen point of the centre of the first control of window T whose tooltip (Descript) is
    ''' descript; (-1, -1) when there is none.
    ''' </summary>
    Public Function PartPoint(Of T As WindowClass)(ByVal s As ScreenClass, ByVal descript As String) As Point
        Dim nr As Integer = WindowOf(Of T)(s)
        If nr = -1 Then Return New Point(-1, -1)
        Dim w As WindowClass = s.WindowList(nr)
        For i As Integer = 0 To w.SubPartCounter
            If w.SubPartList(i).Descript = descript Then Return New Point(s.WindowX(nr) + w.SubPartX(i) + w.SubPartW(i) \ 2, s.WindowY(nr) + w.SubPartY(i) + w.SubPartH(i) \ 2)
        Next
        Return New Point(-1, -1)
    End Function

    ''' <summary>
    ''' Screen point of the centre of hex x,y on the play screen's map (found with the map's own ClickMap).
    ''' </summary>
    Public Function HexPoint(ByVal s As ScreenClass, ByVal hx As Integer, ByVal hy As Integer) As Point
        For i As Integer = 0 To s.WindowCounter
            If TypeOf s.WindowList(i) Is MapWindowClass Then
                Dim part As SubPartClass = s.WindowList(i).SubPartList(0)
                For y As Integer = 0 To part.OwnBitmap.Height - 1 Step 4
                    For x As Integer = 0 To part.OwnBitmap.Width - 1 Step 4
                        Dim c As Coordinate = part.ClickMap(x, y)
                        If c.onmap And c.x = hx And c.y = hy Then Return New Point(s.WindowX(i) + x + 8, s.WindowY(i) + y + 8)
                    Next
                Next
            End If
        Next
        Return New Point(-1, -1)
    End Function
End Module
