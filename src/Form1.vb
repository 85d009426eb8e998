Option Explicit On
Imports System.Runtime.InteropServices
Imports System.IO
Imports System.IO.FileStream
''' <summary>
''' Main window: owns the one GameClass instance and one active screen object, and forwards every
''' mouse, key, paint and timer event to that screen. Each screen handler returns a
''' ScreenReturnClass, which tells this form whether to switch screens, open or close a pop-up, or
''' just repaint.
''' </summary>
Public Class Form1

#Region " Windows Form Designer generated code "

    ''' <summary>
    ''' Created once in FinishUp; every screen is constructed with this same instance.
    ''' </summary>
    Private Game As GameClass
    ''' <summary>
    ''' Screeny is the screen that receives all input and paints the window. StoredScreeny holds the
    ''' screen underneath while a pop-up is shown and is restored when the pop-up reports
    ''' ClosePopUp.
    ''' </summary>
    Public Screeny, StoredScreeny As ScreenClass
    ''' <summary>
    ''' Set on left press and cleared on any release; the handlers mirror it into
    ''' DrawMod.MouseClicked so drawing code sees the same state.
    ''' </summary>
    Public MouseClicked As Boolean
    Private MouseTime As Date
    ''' <summary>
    ''' The last mouse position, kept so the timer can pass it to HandleTooltip between mouse
    ''' events. LastTipX and LastTipY record where the pointer was when the tooltip text last
    ''' changed.
    ''' </summary>
    Public LastMouseX, LastMouseY, LastTipX, LastTipY As Integer
    ''' <summary>
    ''' 0 means not started, 1 means Startup is running, and 2 means the game is ready. Every
    ''' handler exits while it is below 2, so no screen code runs before Screeny exists.
    ''' </summary>
    Private StartupPhase As Integer
    ''' <summary>
    ''' Re-entry guard shared by all handlers. An event that arrives while another handler still has
    ''' it set is dropped, not queued, and the clearing paths must run before Timer1_Tick is called
    ''' directly, or that call returns at once.
    ''' </summary>
    Public Buisy As Boolean
#End Region

    ''' <summary>
    ''' Win32 call used only in the windowed branches below; while FullScreen is True those branches
    ''' are not taken.
    ''' </summary>
    Declare Auto Function GetSystemMetrics Lib "user32" Alias "GetSystemMetrics" (ByVal nIndex As Integer) As Integer

    <STAThread()> _
    Public Shared Sub Main()
        ' Runs the Visual Basic default instance of the form; startup work begins on the first
        ' timer tick, not here.
        Application.Run(Form1)
    End Sub

    ''' <summary>
    ''' Chooses whether the screen size and cursor position include window-frame adjustments.
    ''' FinishUp always sets it to True.
    ''' </summary>
    Public FullScreen As Boolean
    Public RightMousePressed As Boolean

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()
        ' The timer is running before the form is shown, and its first tick calls Startup. The
        ' slow work (mod prompt, licence wait) therefore happens after the window exists, not
        ' inside the constructor.
        Timer1.Enabled = True
        'Add any initialization after the InitializeComponent() call

    End Sub

#Region "Basic Form Functions"

    Private Sub Form1_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' The wait cursor stays until the end of FinishUp resets it to the default.
        Me.Cursor = Cursors.WaitCursor

    End Sub

    ''' <summary>
    ''' Builds a numbered menu of mods from the first line of each text file, asks the player to
    ''' choose one, and sets DrawMod.ModFile. Every branch ends in FinishUp, so the choice only
    ''' decides which file is loaded.
    ''' </summary>
    Public Sub Startup()

        Me.Text = "Decisive Campaigns : The Blitzkrieg From Warsaw To Paris"
        Me.Icon = New System.Drawing.Icon(AppDomain.CurrentDomain.BaseDirectory & "TBFWTP.ico")

        Dim TestString As String = ""
        Dim fi As FileInfo()
        Dim di As DirectoryInfo

        Dim HasErrors1 As Boolean

        ' Any failure to list the mods folder, such as the folder not existing, is treated as
        ' having no mods, and the default file is used.
        Try
            di = New DirectoryInfo(AppDomain.CurrentDomain.BaseDirectory & "mods/")
            fi = di.GetFiles("*.txt")
            HasErrors1 = False
        Catch
            HasErrors1 = True
        End Try


        If Not HasErrors1 Then

            ' With an empty mods folder the prompt is skipped entirely.
            If fi.Length > 0 Then
                ' Entry 0 always names the default mod, using the first line of defaultmod.txt as
                ' its title.
                Dim sr As StreamReader = File.OpenText(AppDomain.CurrentDomain.BaseDirectory & "defaultmod.txt"), tempstr As String
                tempstr = sr.ReadLine()
                sr.Close()

                Dim txt As String = "0] " & tempstr & vbCrLf
                Dim i As Integer = 0

                ' Mods are numbered from 1 in the order GetFiles returned them; choice n maps back
                ' to fi(n - 1).
                For Each f As FileInfo In fi
                    i += 1
                    sr = File.OpenText(AppDomain.CurrentDomain.BaseDirectory & "mods/" + f.Name)
                    tempstr = sr.ReadLine()
                    sr.Close()

                    txt &= Trim(Str(i)) & "] " & tempstr & vbCrLf
                Next
                ' Val returns 0 for a cancelled prompt (empty string) or non-numeric text, and any
                ' leading number is parsed. For example, with three mods, "2" selects fi(1), while
                ' "0", "7" or "abc" all fall to the default mod.
                i = Val(InputBox(txt, "Decisive Campaigns: The Blitzkrieg From Warsaw To Paris : Select Mod"))

                If i > 0 And i <= fi.Length Then
                    DrawMod.ModFile = "mods/" + fi(i - 1).Name
                    FinishUp()
                Else
                    DrawMod.ModFile = "defaultmod.txt"
                    FinishUp()
                End If
            Else
                DrawMod.ModFile = "defaultmod.txt"
                FinishUp()
            End If
        Else
            DrawMod.ModFile = "defaultmod.txt"
            FinishUp()
        End If

    End Sub

    Public Sub FinishUp()

        ' Lets pending window messages run so the form is painted before GameClass construction
        ' begins.
        Application.DoEvents()
        Game = New GameClass(Me)
        Application.DoEvents() ' Without this dont have mouse clicks until screen update
        ' The DPI of the window's own graphics is stored in DrawMod for later drawing. The same
        ' Graphics is reused to draw the first screen and is disposed at the end of this method.
        Dim g As Graphics = Graphics.FromHwnd(Me.Handle)
        DrawMod.DPIx = g.DpiX
        DrawMod.DPIy = g.DpiY

        Game.EditorBlock = True

        'Serial number
        Dim p As Process = Process.Start(AppDomain.CurrentDomain.BaseDirectory & "DCWarsawRez.exe")
        Dim ProcessID As Integer = p.Id
        ' Blocks the UI thread until the licence-check program in the base directory exits. Only
        ' exit code 1 lets startup continue, and ExitCode keeps -1 if the process somehow reports
        ' it has not exited.
        p.WaitForExit()
        Dim ExitCode As Integer = -1
        If p.HasExited Then
            ExitCode = p.ExitCode
        End If

        ' On any other code the message shows the code and End terminates the whole application
        ' immediately.
        If ExitCode <> 1 Then
            MsgBox("There is an error with your serial number. Please go to www.publisher.example/helpdesk/ for assistance.  Error Code: " & Str(ExitCode), MsgBoxStyle.OkOnly, "License Check")
            End


        End If


        Game.EditObj.ShownWelcome = False

        Game.FormRef = Me
        DrawMod.TGame = Game

        ' The size is first set to the working area, then Bounds replaces it with the full primary
        ' screen, so the final window covers the whole primary screen at its origin.
        With SystemInformation.WorkingArea
            Me.Width = .Width
            Me.Height = .Height
        End With
        Me.Location = New Point(0, 0)
        Bounds = Screen.PrimaryScreen.Bounds
        BackColor = Color.Black

        Me.Visible = True
        ' Removes the "Loading" label from the designer before the game screen is drawn over the
        ' form.
        Label1.Dispose()
        ' Forced on, so the screen size handed to the game is exactly the form size.
        FullScreen = True

        If Not (FullScreen) Then
            Game.ScreenHeight = Me.Height - ((GetSystemMetrics(33) * 2) + GetSystemMetrics(4))
            Game.ScreenWidth = Me.Width - (GetSystemMetrics(32) * 2)
        Else
            Game.ScreenHeight = Me.Height
            Game.ScreenWidth = Me.Width
        End If

        ' Sound is initialised before the first screen is built, so that screen can already use
        ' it.
        SoundMod.InitSound(Me)

        ' The mod's intro type selects which FirstScreenClass constructor is used. The same choice
        ' is repeated wherever NewScreen is 1.
        If DrawMod.TGame.ModIntroType = 0 Then
            Screeny = New FirstScreenClass(Game, Me)
        Else
            Screeny = New FirstScreenClass(Game, Me, True)
        End If
        ' Screens render into a bitmap, and DrawMod copies it to the window at 0,0. Every repaint
        ' in this class follows this pattern.
        Dim tempbmap As Bitmap = Screeny.Paint()


        DrawMod.DrawSimple(g, tempbmap, 0, 0)

        Timer1.Enabled = True
        ' From here all input, paint and timer handlers become active.
        StartupPhase = 2
        Me.Cursor = Cursors.Default

        If Not IsNothing(g) Then
            g.Dispose()
            g = Nothing
        End If

    End Sub

    Private Sub TutorialPaint(ByVal g As Graphics)

        If StartupPhase < 2 Then Exit Sub

        DrawMod.DrawTextColouredOutline(g, "Welcome to the tutorial", Game.GameFont1, 10, 10, Color.Green, False)
    End Sub

    Protected Overrides Sub OnPaintBackground(ByVal e As System.Windows.Forms.PaintEventArgs)
        ' Once the game is running, the background erase is skipped, so the window is not cleared
        ' to black before each screen bitmap is drawn.
        If StartupPhase < 2 Then
            MyBase.OnPaintBackground(e)
        End If

    End Sub

    Public Function GetMemorySize() As Integer
        Dim TempInteger As Integer
        ' Worked example for a 1920 by 1080 form: 32*1920*1080/8000 = 8294.4, stored as 8294. The
        ' active screen's own figure is then added.
        TempInteger = (32 * Me.Width * Me.Height) / 8000
        TempInteger = TempInteger + Screeny.GetMemorySize()
        Return TempInteger

    End Function

    Protected Overrides Sub OnPaint(ByVal e As System.Windows.Forms.PaintEventArgs)
        MyBase.OnPaint(e)

        ' Before startup finishes Screeny is Nothing, so only the base painting runs.
        If StartupPhase < 2 Then Exit Sub

        Dim g As Graphics

        If Not (Me.Screeny Is Nothing) Then
            ' An empty invalid region needs no drawing, which avoids rendering the screen bitmap
            ' for nothing.
            If e.ClipRectangle.Width > 0 And e.ClipRectangle.Height > 0 Then

                ' Draws onto a new Graphics for the window rather than e.Graphics. Only the
                ' invalidated rectangle is copied from the full screen bitmap.
                g = Graphics.FromHwnd(Me.Handle)
                Dim tempbmap As Bitmap = Screeny.Paint()
                DrawMod.DrawSimplePart(g, tempbmap, e.ClipRectangle)
            End If
        End If

        If Not IsNothing(g) Then
            g.Dispose()
            g = Nothing
        End If

    End Sub


#End Region

    Private Sub Form1_Mousedown(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles MyBase.MouseDown
        If StartupPhase < 2 Then Exit Sub

        ' Input that arrives during another handler is discarded.
        If Buisy Then Exit Sub
        Buisy = True ' things happening...

        Dim g As Graphics
        Dim ButtonType As Integer

        ' Left becomes button type 1 and right type 2. Any other button leaves ButtonType at 0,
        ' and that 0 is still passed to the screen.
        If e.Button = Windows.Forms.MouseButtons.Left Then
            ButtonType = 1
            MouseTime = Now
            MouseClicked = True
            DrawMod.MouseClicked = True
            RightMousePressed = False
        ElseIf e.Button = Windows.Forms.MouseButtons.Right Then
            ButtonType = 2
            MouseClicked = False
            DrawMod.MouseClicked = False
            RightMousePressed = True
        End If
        LastMouseX = e.X
        LastMouseY = e.Y
        ' The right-button state and position are already recorded when a screen that disallows
        ' right clicks ignores the press.
        If ButtonType = 2 And Not (Screeny.AllowRightMouse) Then
            Buisy = False
            Exit Sub
        End If


        ' The returned object drives everything below: NewScreen above 0 switches screens,
        ' ClosePopUp returns to the stored screen, and flag requests a repaint.
        Dim m As ScreenReturnClass = Screeny.HandleMouseClick(e.X, e.Y, ButtonType)


        If m.NewScreen > 0 Then
            ' Only the first pop-up stores its underlying screen. A pop-up opened over a pop-up
            ' leaves StoredScreeny pointing at the original screen.
            If m.OpenPopUp Then
                If IsNothing(Me.StoredScreeny) Then
                    StoredScreeny = Me.Screeny
                End If
            Else
                ' A normal switch disposes the old screen, so it must not be used after this
                ' point.
                Screeny.Dispose()
            End If
            If m.NewScreen = 2 Then Screeny = New MainEditScreenClass(Game, Me)
            If m.NewScreen = 1 Then
                If DrawMod.TGame.ModIntroType = 0 Then
                    Screeny = New FirstScreenClass(Game, Me)
                Else
                    Screeny = New FirstScreenClass(Game, Me, True)
                End If
            End If
            If m.NewScreen = 3 Then Screeny = New PlayScreenClass(Game, Me)
            If m.NewScreen = 11 Then Screeny = New PlayScreenClass(Game, Me)
            ' The value of rule variable 839 selects alternative constructors or classes for
            ' screens 4, 6 and 8. The same selection appears in every input and timer handler, and
            ' all copies must be kept in step.
            If Game.Data.RuleVar(839) = 1 Then
                If m.NewScreen = 4 Then Screeny = New GameLoopScreenClass(Game, Me, True)
            Else
                If m.NewScreen = 4 Then Screeny = New GameLoopScreenClass(Game, Me)
            End If
            If m.NewScreen = 5 Then Screeny = New CombatScreenClass(Game)
            If Game.Data.RuleVar(839) = 1 Then
                If m.NewScreen = 6 Then Screeny = New EntertainmentScreenClass(Game)
            Else
                If m.NewScreen = 6 Then Screeny = New EntertainmentScreenClass(Game)
            End If
            If m.NewScreen = 7 Then Screeny = New EventScreenClass(Game, Me)
            If Game.Data.RuleVar(839) = 1 Then
                If m.NewScreen = 8 Then Screeny = New SFScreenClass(Game, Me, True)
            Else
                If m.NewScreen = 8 Then Screeny = New SFScreenClass(Game, Me)
            End If
            If m.NewScreen = 9 Then Screeny = New StatsScreenClass(Game)
            If m.NewScreen = 10 Then Screeny = New MessagePopUpScreenClass(Game, Me)
            ' The new screen is painted at once. Clearing flag afterwards stops the repaint block
            ' below from painting it a second time.
            g = Graphics.FromHwnd(Me.Handle)
            Dim tempbmap As Bitmap = Screeny.Paint()

            DrawMod.DrawSimple(g, tempbmap, 0, 0)
            m.flag = False
        ElseIf m.ClosePopUp Then
            ' The pop-up is disposed and the stored screen becomes active again. The temporary
            ' coordinate list is reset, the editor delegate runs, and FlagAll marks everything for
            ' redraw so the whole pop-up area is replaced.
            Screeny.Dispose()
            Screeny = StoredScreeny
            StoredScreeny = Nothing
            Game.EditObj.TempCoordList = New CoordList
            Game.EditObj.MyDelegate()
            Screeny.FlagAll()
            g = Graphics.FromHwnd(Me.Handle)
            Dim tempbmap As Bitmap = Screeny.Paint()
            DrawMod.DrawSimple(g, tempbmap, 0, 0)

            If Not IsNothing(g) Then
                g.Dispose()
                g = Nothing
            End If


            ' Buisy is cleared first so that the direct timer call below can run, giving the
            ' restored screen a timer pass immediately instead of on the next tick.
            Buisy = False
            Timer1_Tick(sender, e)
            Exit Sub

        End If
        If m.flag = True Then
            g = Graphics.FromHwnd(Me.Handle)
            Dim tempbmap As Bitmap = Screeny.Paint()

            DrawMod.DrawSimple(g, tempbmap, 0, 0)
        End If


        If Not IsNothing(g) Then
            g.Dispose()
            g = Nothing
        End If

        ' Forces a full garbage collection after every click, collecting objects left unreferenced
        ' by a screen switch or repaint.
        GC.Collect()
        Buisy = False
    End Sub
    Private Sub Form1_Mouseup(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles MyBase.MouseUp
        If StartupPhase < 2 Then Exit Sub

        If Buisy Then Exit Sub
        Buisy = True ' things happening...

        ' Any release clears the click state. Only a right-button release clears
        ' RightMousePressed.
        MouseClicked = False
        DrawMod.MouseClicked = False
        If e.Button = Windows.Forms.MouseButtons.Right Then
            RightMousePressed = False
        End If

        LastMouseX = e.X
        LastMouseY = e.Y
        Dim g As Graphics
        ' Unlike mouse-down, the raw MouseButtons value is passed here, not the 1/2 button type.
        Dim m As ScreenReturnClass = Screeny.HandleMouseUp(e.X, e.Y, e.Button)

        If m.NewScreen > 0 Then
            ' The pop-up and screen-switch handling is the same as on mouse-down.
            If m.OpenPopUp Then
                If IsNothing(StoredScreeny) Then
                    StoredScreeny = Screeny
                End If
            Else
                Screeny.Dispose()
            End If
            If m.NewScreen = 2 Then Screeny = New MainEditScreenClass(Game, Me)
            If m.NewScreen = 1 Then
                If DrawMod.TGame.ModIntroType = 0 Then
                    Screeny = New FirstScreenClass(Game, Me)
                Else
                    Screeny = New FirstScreenClass(Game, Me, True)
                End If
            End If
            If m.NewScreen = 3 Then Screeny = New PlayScreenClass(Game, Me)
            If m.NewScreen = 11 Then Screeny = New PlayScreenClass(Game, Me)
            If Game.Data.RuleVar(839) = 1 Then
                If m.NewScreen = 4 Then Screeny = New GameLoopScreenClass(Game, Me, True)
            Else
                If m.NewScreen = 4 Then Screeny = New GameLoopScreenClass(Game, Me)
            End If
            If m.NewScreen = 5 Then Screeny = New CombatScreenClass(Game)
            If Game.Data.RuleVar(839) = 1 Then
                If m.NewScreen = 6 Then Screeny = New EntertainmentScreenClass(Game)
            Else
                If m.NewScreen = 6 Then Screeny = New EntertainmentScreenClass(Game)
            End If
            If m.NewScreen = 7 Then Screeny = New EventScreenClass(Game, Me)
            If Game.Data.RuleVar(839) = 1 Then
                If m.NewScreen = 8 Then Screeny = New SFScreenClass(Game, Me, True)
            Else
                If m.NewScreen = 8 Then Screeny = New SFScreenClass(Game, Me)
            End If
            If m.NewScreen = 9 Then Screeny = New StatsScreenClass(Game)
            If m.NewScreen = 10 Then Screeny = New MessagePopUpScreenClass(Game, Me)
            g = Graphics.FromHwnd(Me.Handle)

            DrawMod.DrawSimple(g, Screeny.Paint(), 0, 0)

            m.flag = False
        ElseIf m.ClosePopUp Then
            Screeny.Dispose()
            Screeny = StoredScreeny
            StoredScreeny = Nothing
            Game.EditObj.TempCoordList = New CoordList
            Game.EditObj.MyDelegate()
            Screeny.FlagAll()
            g = Graphics.FromHwnd(Me.Handle)
            DrawMod.DrawSimple(g, Screeny.Paint(), 0, 0)

            If Not IsNothing(g) Then
                g.Dispose()
                g = Nothing
            End If

            Buisy = False
            Timer1_Tick(sender, e)
            Exit Sub

        End If
        If m.flag = True Then
            g = Graphics.FromHwnd(Me.Handle)
            DrawMod.DrawSimple(g, Screeny.Paint(), 0, 0)
        End If
        If Not IsNothing(g) Then
            g.Dispose()
            g = Nothing
        End If
        GC.Collect()
        Buisy = False

    End Sub


    Private Sub Form1_mouseleave(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.MouseLeave
        If StartupPhase < 2 Then Exit Sub

        ' Leaving the window cancels only the drawing-side click flag; MouseClicked on the form
        ' keeps its value.
        DrawMod.MouseClicked = False

    End Sub

    Private Sub Form1_MouseMove(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles MyBase.MouseMove
        If StartupPhase < 2 Then Exit Sub
        If Buisy Then Exit Sub
        Buisy = True ' things happening...

        ' Hover coordinates are reset to -1 before every move, so a value from an earlier position
        ' is not carried over.
        Game.EditObj.MouseOverX = -1
        Game.EditObj.MouseOverY = -1


        LastMouseX = e.X
        LastMouseY = e.Y

        Dim g As Graphics
        ' Mouse moves can only trigger a repaint, never a screen switch or pop-up change.
        Dim m As ScreenReturnClass = Screeny.HandleMouseMove(e.X, e.Y)
        If m.flag = True Then
            g = Graphics.FromHwnd(Me.Handle)
            Dim tempbmap As Bitmap = Screeny.Paint()
            DrawMod.DrawSimple(g, tempbmap, 0, 0)
        Else
            g = g
        End If

        If Not IsNothing(g) Then
            g.Dispose()
            g = Nothing
        End If
        Buisy = False

    End Sub

    Private Sub Form1_Keydown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles MyBase.KeyDown
        If StartupPhase < 2 Then Exit Sub
        If Buisy Then Exit Sub
        Buisy = True ' things happening...

        Dim g As Graphics
        ' The key's numeric code goes to the screen. Pop-up and screen switching then follow the
        ' mouse handlers.
        Dim m As ScreenReturnClass = Screeny.HandleKeyPress(Val(e.KeyValue))

        If m.NewScreen > 0 Then
            If m.OpenPopUp Then
                If IsNothing(StoredScreeny) Then
                    StoredScreeny = Screeny
                End If
            Else
                Screeny.Dispose()
            End If
            If m.NewScreen = 2 Then Screeny = New MainEditScreenClass(Game, Me)
            If m.NewScreen = 1 Then
                If DrawMod.TGame.ModIntroType = 0 Then
                    Screeny = New FirstScreenClass(Game, Me)
                Else
                    Screeny = New FirstScreenClass(Game, Me, True)
                End If
            End If
            If m.NewScreen = 3 Then Screeny = New PlayScreenClass(Game, Me)
            If m.NewScreen = 11 Then Screeny = New PlayScreenClass(Game, Me)
            If Game.Data.RuleVar(839) = 1 Then
                If m.NewScreen = 4 Then Screeny = New GameLoopScreenClass(Game, Me, True)
            Else
                If m.NewScreen = 4 Then Screeny = New GameLoopScreenClass(Game, Me)
            End If
            If m.NewScreen = 5 Then Screeny = New CombatScreenClass(Game)
            If Game.Data.RuleVar(839) = 1 Then
                If m.NewScreen = 6 Then Screeny = New EntertainmentScreenClass(Game)
            Else
                If m.NewScreen = 6 Then Screeny = New EntertainmentScreenClass(Game)
            End If
            If m.NewScreen = 7 Then Screeny = New EventScreenClass(Game, Me)
            If Game.Data.RuleVar(839) = 1 Then
                If m.NewScreen = 8 Then Screeny = New SFScreenClass(Game, Me, True)
            Else
                If m.NewScreen = 8 Then Screeny = New SFScreenClass(Game, Me)
            End If
            If m.NewScreen = 9 Then Screeny = New StatsScreenClass(Game)
            If m.NewScreen = 10 Then Screeny = New MessagePopUpScreenClass(Game, Me)
            g = Graphics.FromHwnd(Me.Handle)
            Dim tempbmap As Bitmap = Screeny.Paint()
            DrawMod.DrawSimple(g, tempbmap, 0, 0)
            m.flag = False
        ElseIf m.ClosePopUp Then
            Screeny.Dispose()
            Screeny = StoredScreeny
            StoredScreeny = Nothing
            Game.EditObj.TempCoordList = New CoordList
            Game.EditObj.MyDelegate()
            Screeny.FlagAll()
            g = Graphics.FromHwnd(Me.Handle)
            Dim tempbmap As Bitmap = Screeny.Paint()
            DrawMod.DrawSimple(g, tempbmap, 0, 0)
            If Not IsNothing(g) Then
                g.Dispose()
                g = Nothing
            End If
            Buisy = False
            Timer1_Tick(sender, e)
            Exit Sub

        End If
        If m.flag = True Then
            g = Graphics.FromHwnd(Me.Handle)
            Dim tempbmap As Bitmap = Screeny.Paint()
            DrawMod.DrawSimple(g, tempbmap, 0, 0)
        End If

        If Not IsNothing(g) Then
            g.Dispose()
            g = Nothing
        End If

        Buisy = False
    End Sub

    Private Sub Form1_Keyup(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles MyBase.KeyUp
        If StartupPhase < 2 Then Exit Sub

        If Buisy Then Exit Sub
        Buisy = True ' things happening...

        Dim g As Graphics
        Dim m As ScreenReturnClass = Screeny.HandleKeyup(Val(e.KeyValue))

        ' Unlike the other handlers, key-up ignores OpenPopUp: the current screen is always
        ' disposed and nothing is stored.
        If m.NewScreen > 0 Then
            Screeny.Dispose()
            If m.NewScreen = 2 Then Screeny = New MainEditScreenClass(Game, Me)
            If m.NewScreen = 1 Then
                If DrawMod.TGame.ModIntroType = 0 Then
                    Screeny = New FirstScreenClass(Game, Me)
                Else
                    Screeny = New FirstScreenClass(Game, Me, True)
                End If
            End If
            If m.NewScreen = 3 Then Screeny = New PlayScreenClass(Game, Me)
            If m.NewScreen = 11 Then Screeny = New PlayScreenClass(Game, Me)
            If Game.Data.RuleVar(839) = 1 Then
                If m.NewScreen = 4 Then Screeny = New GameLoopScreenClass(Game, Me, True)
            Else
                If m.NewScreen = 4 Then Screeny = New GameLoopScreenClass(Game, Me)
            End If
            If m.NewScreen = 5 Then Screeny = New CombatScreenClass(Game)
            If Game.Data.RuleVar(839) = 1 Then
                If m.NewScreen = 6 Then Screeny = New EntertainmentScreenClass(Game)
            Else
                If m.NewScreen = 6 Then Screeny = New EntertainmentScreenClass(Game)
            End If
            If m.NewScreen = 7 Then Screeny = New EventScreenClass(Game, Me)
            If Game.Data.RuleVar(839) = 1 Then
                If m.NewScreen = 8 Then Screeny = New SFScreenClass(Game, Me, True)
            Else
                If m.NewScreen = 8 Then Screeny = New SFScreenClass(Game, Me)
            End If
            If m.NewScreen = 9 Then Screeny = New StatsScreenClass(Game)
            If m.NewScreen = 10 Then Screeny = New MessagePopUpScreenClass(Game, Me)
            g = Graphics.FromHwnd(Me.Handle)
            Dim tempbmap As Bitmap = Screeny.Paint()
            DrawMod.DrawSimple(g, tempbmap, 0, 0)
            m.flag = False
        ElseIf m.ClosePopUp Then
            Screeny.Dispose()
            Screeny = StoredScreeny
            StoredScreeny = Nothing
            Game.EditObj.TempCoordList = New CoordList
            Game.EditObj.MyDelegate()
            Screeny.FlagAll()
            g = Graphics.FromHwnd(Me.Handle)
            Dim tempbmap As Bitmap = Screeny.Paint()
            DrawMod.DrawSimple(g, tempbmap, 0, 0)

            If Not IsNothing(g) Then
                g.Dispose()
                g = Nothing
            End If
            Buisy = False
            Timer1_Tick(sender, e)
            Exit Sub

        End If
        If m.flag = True Then
            g = Graphics.FromHwnd(Me.Handle)
            Dim tempbmap As Bitmap = Screeny.Paint()
            DrawMod.DrawSimple(g, tempbmap, 0, 0)

        End If

        If Not IsNothing(g) Then
            g.Dispose()
            g = Nothing
        End If

        Buisy = False

    End Sub

    ''' <summary>
    ''' Lets other code ask the active screen to refresh and redraw fully. The request is dropped if
    ''' startup is unfinished or another handler is busy.
    ''' </summary>
    Public Sub DoRefresh()
        If StartupPhase < 2 Then Exit Sub
        If Buisy Then Exit Sub
        Buisy = True ' things happening...


        Screeny.DoRefresh()
        Dim g As Graphics
        g = Graphics.FromHwnd(Me.Handle)
        Dim tempbmap As Bitmap = Screeny.Paint()
        DrawMod.DrawSimple(g, tempbmap, 0, 0)
        If Not IsNothing(g) Then
            g.Dispose()
            g = Nothing
        End If
        Buisy = False

    End Sub
    Private Sub Timer1_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Timer1.Tick

        ' The first tick moves to phase 1 before calling Startup. Ticks that arrive while its
        ' prompt, or the licence wait, pumps messages then exit at the check below instead of
        ' starting again.
        If StartupPhase = 0 Then
            StartupPhase = 1
            Me.Startup()
            Exit Sub
        End If
        If StartupPhase < 2 Then Exit Sub

        If Buisy Then Exit Sub
        Buisy = True ' things happening...


        Dim g As Graphics
        Dim tempTipS As String


        ' The tip text is captured before HandleTooltip so a change made by that call can be
        ' detected further down.
        tempTipS = Game.EditObj.TipText

        Screeny.HandleTooltip(LastMouseX, LastMouseY)

        With Game.EditObj
            ' Pulses CounterAlpha between 127 and 255 in steps of 32. From 127 it goes 159, 191,
            ' 223, 255, then clamps at 255 and turns down through 223, 191, 159 and 127, which is
            ' nine ticks for a full cycle if no tick is skipped as busy.
            If .CounterAlpha2 < 1 Then
                If .CounterAlpha < 128 Then .CounterAlpha = 127
                .CounterAlpha = .CounterAlpha + 32
                If .CounterAlpha > 255 Then
                    .CounterAlpha = 255
                    .CounterAlpha2 = 1
                End If
            Else
                .CounterAlpha = .CounterAlpha - 32
                If .CounterAlpha < 128 Then
                    .CounterAlpha = 127
                    .CounterAlpha2 = 0
                End If
            End If
        End With

        Dim TempX, TempY As Integer

        ' The windowed branch subtracts frame metrics and adds 2; in full-screen mode the
        ' converted position is used unchanged.
        If Me.FullScreen Then
            TempX = Me.PointToScreen(Cursor.Position).X
            TempY = Me.PointToScreen(Cursor.Position).Y
        Else
            TempX = Me.PointToScreen(Cursor.Position).X - (GetSystemMetrics(32) * 1) + 2
            TempY = Me.PointToScreen(Cursor.Position).Y - ((GetSystemMetrics(33) * 1) + GetSystemMetrics(4)) + 2
        End If

        ' Edge scrolling: 1 for top, 2 for right, 3 for bottom, 4 for left, 0 for none. Later
        ' checks win, so the top-left corner gives 4 and the bottom-right gives 3. On a 1920-wide
        ' screen, x = 1919 already counts as the right edge.
        If Me.FullScreen Then
            Game.EditObj.ScrollDir = 0
            If TempX >= Game.ScreenWidth - 1 Then Game.EditObj.ScrollDir = 2
            If TempY >= Game.ScreenHeight - 1 Then Game.EditObj.ScrollDir = 3
            If TempY <= 1 Then Game.EditObj.ScrollDir = 1
            If TempX <= 1 Then Game.EditObj.ScrollDir = 4
        Else
            Game.EditObj.ScrollDir = 0
            If TempX >= Screen.PrimaryScreen.Bounds.Right Then Game.EditObj.ScrollDir = 2
            If TempY >= Screen.PrimaryScreen.Bounds.Bottom Then Game.EditObj.ScrollDir = 3
            If TempY <= 1 Then Game.EditObj.ScrollDir = 1
            If TempX <= 1 Then Game.EditObj.ScrollDir = 4
        End If

        ' Called every tick (the designer sets 50 ms) unless a handler is busy, so screens animate
        ' and can switch themselves without input.
        Dim m As ScreenReturnClass = Screeny.HandleTimer()

        ' A tooltip text change with no screen change forces a full redraw and records where the
        ' pointer was.
        If (m.NewScreen <= 0) And Not (m.ClosePopUp) And tempTipS <> Game.EditObj.TipText Then
            LastTipX = LastMouseX
            LastTipY = LastMouseY
            Screeny.FlagAll()
            m.flag = True
        End If

        If m.NewScreen > 0 Then
            If m.OpenPopUp Then
                ' Unlike the input handlers, this replaces any stored screen without checking
                ' whether one is already held.
                StoredScreeny = Screeny
            Else
                Screeny.Dispose()
            End If
            If m.NewScreen = 2 Then Screeny = New MainEditScreenClass(Game, Me)
            If m.NewScreen = 1 Then
                If DrawMod.TGame.ModIntroType = 0 Then
                    Screeny = New FirstScreenClass(Game, Me)
                Else
                    Screeny = New FirstScreenClass(Game, Me, True)
                End If
            End If
            If m.NewScreen = 3 Then Screeny = New PlayScreenClass(Game, Me)
            If m.NewScreen = 11 Then Screeny = New PlayScreenClass(Game, Me)
            If Game.Data.RuleVar(839) = 1 Then
                If m.NewScreen = 4 Then Screeny = New GameLoopScreenClass(Game, Me, True)
            Else
                If m.NewScreen = 4 Then Screeny = New GameLoopScreenClass(Game, Me)
            End If
            If m.NewScreen = 5 Then Screeny = New CombatScreenClass(Game)
            If Game.Data.RuleVar(839) = 1 Then
                If m.NewScreen = 6 Then Screeny = New EntertainmentScreenClass(Game)
            Else
                If m.NewScreen = 6 Then Screeny = New EntertainmentScreenClass(Game)
            End If
            If m.NewScreen = 7 Then Screeny = New EventScreenClass(Game, Me)
            If Game.Data.RuleVar(839) = 1 Then
                If m.NewScreen = 8 Then Screeny = New SFScreenClass(Game, Me, True)
            Else
                If m.NewScreen = 8 Then Screeny = New SFScreenClass(Game, Me)
            End If
            If m.NewScreen = 9 Then Screeny = New StatsScreenClass(Game)
            If m.NewScreen = 10 Then Screeny = New MessagePopUpScreenClass(Game, Me)
            g = Graphics.FromHwnd(Me.Handle)
            Dim tempbmap As Bitmap = Screeny.Paint()
            DrawMod.DrawSimple(g, tempbmap, 0, 0)
            m.flag = False
        ElseIf m.ClosePopUp Then
            Screeny.Dispose()
            Screeny = StoredScreeny
            StoredScreeny = Nothing
            Game.EditObj.TempCoordList = New CoordList
            Game.EditObj.MyDelegate()
            Screeny.FlagAll()
            g = Graphics.FromHwnd(Me.Handle)
            Dim tempbmap As Bitmap = Screeny.Paint()
            DrawMod.DrawSimple(g, tempbmap, 0, 0)

            If Not IsNothing(g) Then
                g.Dispose()
                g = Nothing
            End If

            Buisy = False
            ' As in the input handlers, the restored screen gets an immediate extra timer pass
            ' after Buisy is cleared.
            Timer1_Tick(sender, e)
            Exit Sub
        End If
        ' A repaint happens only when the screen or a tooltip change asked for one, which keeps
        ' idle ticks cheap.
        If m.flag = True Then

            g = Graphics.FromHwnd(Me.Handle)
            Dim tempbmap As Bitmap = Screeny.Paint()
            DrawMod.DrawSimple(g, tempbmap, 0, 0)
        Else
            g = g
        End If
        If Not IsNothing(g) Then
            If Not IsNothing(g) Then
                g.Dispose()
                g = Nothing
            End If
        End If
        Buisy = False


    End Sub
End Class
