Imports System.IO
Imports System.Reflection
Imports System.Windows.Forms

''' <summary>
''' The program's start: the real program run as a process (mod prompt, GameClass, licence check),
''' and behind the licence check Form1 with the first screen, driven through its own handlers.
''' </summary>
Public Class StartTests

    <Fact>
    Public Sub FirstScreenIsPaintedAndStartClickGoesThroughTheTurnLoopToPlay()
        Dim f As PlayForm = StartedForm()
        Try
            Assert.IsType(Of FirstScreenClass)(f.Screeny)
            ' Form1 paints the screen: the menu window's grey frame is on the display.
            f.Refresh()
            Application.DoEvents()
            Dim s As ScreenClass = f.Screeny
            Using shot As New Bitmap(1, 1)
                Using g As Graphics = Graphics.FromImage(shot)
                    g.CopyFromScreen(f.PointToScreen(New Point(s.WindowX(0), s.WindowY(0))), Point.Empty, New Size(1, 1))
                End Using
                Assert.Equal(200, CInt(shot.GetPixel(0, 0).R))
            End Using
            ' Resting on Start: the timer puts up the button's tip where the pointer is.
            Dim p As Point = MenuButton(s, 0)
            f.MouseMoveTo(p.X, p.Y)
            Assert.True(PumpUntil(Function() GameOf(f).EditObj.TipText = "Play the current scenario [S]"))
            Assert.Equal(p.X, f.LastTipX)
            ' A click on Start: Form1 hands it to the screen and switches to the turn loop.
            f.MouseDownAt(p.X, p.Y)
            Assert.IsType(Of GameLoopScreenClass)(f.Screeny)
            f.MouseUpAt(p.X, p.Y)
            ' The loop works on the form's timer and hands the human regime 0 the play screen.
            Assert.True(PumpUntil(Function() TypeOf f.Screeny Is PlayScreenClass))
            Assert.Equal(1, GameOf(f).Data.Round)
            Assert.Equal(0, GameOf(f).Data.Turn)
        Finally
            f.Timer1.Enabled = False
            f.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Runs xdotool with the arguments and returns what it printed ("" when it found nothing).
    ''' </summary>
    Private Shared Function XDo(ByVal args As String) As String
        Dim psi As New ProcessStartInfo("xdotool", args)
        psi.UseShellExecute = False
        psi.RedirectStandardOutput = True
        psi.RedirectStandardError = True
        Using p As Process = Process.Start(psi)
            Dim o As String = p.StandardOutput.ReadToEnd()
            p.WaitForExit()
            Return o.Trim()
        End Using
    End Function

    ''' <summary>
    ''' The first X window whose name matches the pattern, waiting up to the given seconds; "" if none.
    ''' </summary>
    Private Shared Function WaitWindow(ByVal pattern As String, Optional ByVal seconds As Integer = 30) As String
        Dim t As Date = Now.AddSeconds(seconds)
        Do
            Dim ids As String = XDo("search --name """ & pattern & """")
            If ids <> "" Then Return ids.Split(ControlChars.Lf)(0).Trim()
            Threading.Thread.Sleep(200)
        Loop While Now < t
        Return ""
    End Function

    ''' <summary>
    ''' Presses key on X window w (as a player would) until no window matches pattern any more,
    ''' trying again every second for up to the given seconds: a key that comes before the window
    ''' takes input, or a Return that only closes the file name's completion list, is not the last.
    ''' </summary>
    Private Shared Sub PressUntilGone(ByVal w As String, ByVal key As String, ByVal pattern As String, Optional ByVal seconds As Integer = 20)
        Dim t As Date = Now.AddSeconds(seconds)
        Do
            XDo("key --window " & w & " " & key)
            For i As Integer = 1 To 5
                Threading.Thread.Sleep(200)
                If XDo("search --name """ & pattern & """") = "" Then Exit Sub
            Next
        Loop While Now < t
    End Sub

    ''' <summary>
    ''' Answers the next Open dialog on another thread: types text (if any) and presses key until
    ''' the dialog is gone.
    ''' </summary>
    Private Shared Function AnswerOpen(ByVal key As String, Optional ByVal text As String = "") As Threading.Thread
        Dim t As New Threading.Thread(Sub()
                                          Dim w As String = WaitWindow("^Open$")
                                          If w = "" Then Exit Sub
                                          Threading.Thread.Sleep(500)
                                          If text <> "" Then XDo("type --window " & w & " """ & text & """")
                                          PressUntilGone(w, key, "^Open$")
                                      End Sub)
        t.IsBackground = True
        t.Start()
        Return t
    End Function

    ''' <summary>
    ''' Bounds the modal dialogs a test opens on the form's thread: a timer there (its ticks run in
    ''' the dialog's own modal loop) cancels every modal form still up after the given seconds and
    ''' lists what it cancelled, so a dialog nobody answered fails the test instead of hanging it.
    ''' </summary>
    Private Class DialogBound
        Implements IDisposable
        Public ReadOnly Cancelled As New List(Of String)
        Private ReadOnly t As New Timer()

        Public Sub New(ByVal seconds As Integer)
            Dim until As Date = Now.AddSeconds(seconds)
            t.Interval = 250
            AddHandler t.Tick, Sub()
                                   If Now < until Then Exit Sub
                                   Dim forms As New List(Of Form)
                                   For Each f As Form In Application.OpenForms
                                       forms.Add(f)
                                   Next
                                   For Each f As Form In forms
                                       If f.Modal AndAlso Not TypeOf f Is Form1 Then
                                           Cancelled.Add(f.Text & ": " & Texts(f))
                                           f.DialogResult = DialogResult.Cancel
                                       End If
                                   Next
                               End Sub
            t.Start()
        End Sub

        ''' <summary>The texts of the controls in c, for the failure message.</summary>
        Private Shared Function Texts(ByVal c As Control) As String
            Dim s As String = ""
            For Each k As Control In c.Controls
                s &= "[" & k.Text & "]" & Texts(k)
            Next
            Return s
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            t.Stop()
            t.Dispose()
        End Sub
    End Class

    <Fact>
    Public Sub LoadKeyReadsTheChosenScenarioAndPlaysIt()
        ' A name no other file starts with, so the dialog's completion list holds only this file.
        Dim file As String = Path.Combine(Path.GetTempPath(), "wa1load" & Guid.NewGuid().ToString("N") & ".dc1")
        Dim scen As GameClass = TestGame.TwoRegimes()
        scen.Data.RegimeObj(1).Name = "Loaded Red"
        scen.Data.serialize(file)
        ' Mono's file dialog keeps what it last did in the user's mwf_config: names opened before,
        ' which drop down over the name being typed, and "Desktop://" as the folder, which it takes
        ' for a missing ~/Desktop on the next open. A player's first load starts from none of it.
        GetType(Form).Assembly.GetType("System.Windows.Forms.MWFConfig").GetMethod("RemoveAllClassValues").Invoke(Nothing, New Object() {"FileDialog"})
        Dim f As PlayForm = StartedForm()
        Dim bound As New DialogBound(60)
        Try
            ' The file dialog is modal: another thread answers it as a player would. Cancelled,
            ' the menu stays; given the file, the game plays it.
            Dim answer As Threading.Thread = AnswerOpen("Escape")
            f.KeyDownOf(Keys.L)
            answer.Join()
            Assert.Empty(bound.Cancelled)
            Assert.IsType(Of FirstScreenClass)(f.Screeny)
            answer = AnswerOpen("Return", file)
            f.KeyDownOf(Keys.L)
            answer.Join()
            Assert.Empty(bound.Cancelled)
            Assert.Equal("Loaded Red", GameOf(f).Data.RegimeObj(1).Name)
            Assert.IsType(Of GameLoopScreenClass)(f.Screeny)
            Assert.True(PumpUntil(Function() TypeOf f.Screeny Is PlayScreenClass))
            Assert.Equal(0, GameOf(f).Data.Turn)
        Finally
            bound.Dispose()
            f.Timer1.Enabled = False
            f.Dispose()
            IO.File.Delete(file)
        End Try
    End Sub

    ''' <summary>
    ''' Starts the program as a player does, on the test's display, from a copy of the program folder
    ''' (with the mods given as file name and first line; none: no mods folder). Mono's trace of
    ''' File.Exists and of GameClass's constructor shows which mod file GameClass read (tracing needs
    ''' the JIT, hence -O=-aot); the licence stand-in writes to the same output.
    ''' </summary>
    Private Shared Function StartProgram(ByVal dir As String, ByVal output As Text.StringBuilder, ByVal ParamArray mods() As String) As Process
        Directory.CreateDirectory(dir)
        For Each src As String In Directory.GetFiles(AppDomain.CurrentDomain.BaseDirectory)
            If Not Path.GetFileName(src).StartsWith("xunit") Then File.Copy(src, Path.Combine(dir, Path.GetFileName(src)))
        Next
        If mods.Length > 0 Then Directory.CreateDirectory(Path.Combine(dir, "mods"))
        For i As Integer = 0 To mods.Length - 1 Step 2
            File.WriteAllText(Path.Combine(dir, "mods/" & mods(i)), mods(i + 1) & vbLf & "0" & vbLf)
        Next
        Dim psi As New ProcessStartInfo("mono", "-O=-aot --trace=M:System.IO.File:Exists,M:WindowsApplication1.GameClass:.ctor WindowsApplication1.exe")
        psi.WorkingDirectory = dir
        psi.UseShellExecute = False
        psi.RedirectStandardOutput = True
        psi.EnvironmentVariables("MONO_IOMAP") = "all"
        Dim prog As Process = Process.Start(psi)
        AddHandler prog.OutputDataReceived, Sub(sender, e)
                                                 SyncLock output
                                                     If Not IsNothing(e.Data) Then output.AppendLine(e.Data)
                                                 End SyncLock
                                             End Sub
        prog.BeginOutputReadLine()
        Return prog
    End Function

    ''' <summary>
    ''' Closes the licence message (which must come) and lets the program end; asserts that GameClass
    ''' was built reading the mod file modfile before the licence stand-in refused.
    ''' </summary>
    Private Shared Sub AssertRefusedAndEnded(ByVal prog As Process, ByVal output As Text.StringBuilder, ByVal modfile As String)
        Dim msg As String = WaitWindow("^License Check$")
        Assert.NotEqual("", msg)
        PressUntilGone(msg, "Return", "^License Check$")
        Assert.True(prog.WaitForExit(30000))
        prog.WaitForExit()
        Dim out As String
        SyncLock output
            out = output.ToString()
        End SyncLock
        Dim built As Integer = out.IndexOf("ENTER: WindowsApplication1.GameClass:.ctor")
        Dim modread As Integer = out.IndexOf("/" & modfile & "]", built)
        Dim done As Integer = out.IndexOf("LEAVE: WindowsApplication1.GameClass:.ctor")
        Dim refused As Integer = out.IndexOf("Licence check stand-in: no serial service here, the licence is refused.")
        Assert.True(built > -1 And built < modread And modread < done And done < refused, out.Substring(Math.Max(0, out.Length - 2000)))
    End Sub

    <Fact>
    Public Sub ProgramAsStartedListsModsBuildsGameAndEndsOnLicenceRefusal()
        Dim dir As String = Path.Combine(Path.GetTempPath(), "wa1start" & Guid.NewGuid().ToString("N"))
        Dim output As New Text.StringBuilder
        Dim prog As Process = StartProgram(dir, output, "alpha.txt", "Alpha mod", "beta.txt", "Beta mod")
        Try
            ' The mod prompt: the default mod as 0, then each mod by the first line of its file.
            Dim box As String = WaitWindow("Select Mod")
            Assert.NotEqual("", box)
            Dim lines() As String = XDo("getwindowname " & WaitWindow("^0\] ")).Split(ControlChars.Lf)
            Assert.Equal("0] Standard game", lines(0).Trim())
            Assert.Equal(3, lines.Length)
            Dim beta As String = Array.Find(lines, Function(l) l.Contains("] Beta mod"))
            Assert.NotNull(Array.Find(lines, Function(l) l.Contains("] Alpha mod")))
            XDo("type --window " & box & " " & beta.Substring(0, 1))
            PressUntilGone(box, "Return", "Select Mod")
            ' The licence stand-in refuses: the program says so and ends when the message is closed.
            AssertRefusedAndEnded(prog, output, "mods/beta.txt")
            Assert.DoesNotContain("mods/alpha.txt]", output.ToString())
        Finally
            If Not prog.HasExited Then prog.Kill()
            Directory.Delete(dir, True)
        End Try
    End Sub

    <Fact>
    Public Sub WithoutModsFolderNoPromptAndTheDefaultModIsRead()
        Dim dir As String = Path.Combine(Path.GetTempPath(), "wa1start" & Guid.NewGuid().ToString("N"))
        Dim output As New Text.StringBuilder
        Dim prog As Process = StartProgram(dir, output)
        Try
            ' Nobody answers a prompt: the licence message comes all the same.
            AssertRefusedAndEnded(prog, output, "defaultmod.txt")
        Finally
            If Not prog.HasExited Then prog.Kill()
            Directory.Delete(dir, True)
        End Try
    End Sub

    <Fact>
    Public Sub TroopsClickOpensAPopUpOverThePlayScreenAndItsButtonClosesIt()
        Dim f As PlayForm = StartedForm()
        Try
            Dim game As GameClass = GameOf(f)
            game.Data = TestGame.TwoRegimes().Data
            DrawMod.TGame = game
            Dim p As Point = MenuButton(f.Screeny, 0)
            f.MouseDownAt(p.X, p.Y)
            f.MouseUpAt(p.X, p.Y)
            Assert.True(PumpUntil(Function() TypeOf f.Screeny Is PlayScreenClass))
            Dim play As ScreenClass = f.Screeny
            ' A click on regime 0's unit at 2,2 selects it and the lower panel lists its troops.
            p = HexPoint(play, 2, 2)
            f.MouseDownAt(p.X, p.Y)
            f.MouseUpAt(p.X, p.Y)
            Assert.Equal(0, game.EditObj.UnitSelected)
            Dim nr As Integer = Array.FindIndex(play.WindowList, Function(w) TypeOf w Is PlayExtraWindowClass2)
            Dim extra As WindowClass = play.WindowList(nr)
            Dim m As Integer = Array.FindIndex(extra.MouseData, Function(d) d >= 99000)
            Assert.True(m > -1 And m <= extra.MouseCounter)
            ' The troops open the pop-up over the play screen, which Form1 keeps.
            Dim r As Rectangle = extra.MouseRect(m)
            f.MouseDownAt(play.WindowX(nr) + r.X + r.Width \ 2, play.WindowY(nr) + r.Y + r.Height \ 2)
            Assert.IsType(Of MessagePopUpScreenClass)(f.Screeny)
            Assert.Same(play, f.StoredScreeny)
            ' Its button closes it: the play screen is back and painted whole.
            Dim pop As ScreenClass = f.Screeny
            f.MouseDownAt(pop.WindowX(0) + 305 + 100, pop.WindowY(0) + 540 + 17)
            Assert.Same(play, f.Screeny)
            Assert.Null(f.StoredScreeny)
        Finally
            f.Timer1.Enabled = False
            f.Dispose()
        End Try
    End Sub
End Class
