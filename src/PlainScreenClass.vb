''' <summary>
''' A plain screen: one window with the given title and a Back button, centred on the screen; Back
''' or Escape returns to screen tbackscreen (the first screen, 1, unless given). The screens that
''' have nothing more to show inherit it and give only their title; others draw what they show on
''' its window (MainWindow).
''' </summary>
Public Class PlainScreenClass
    Inherits ScreenClass

    Private WMain As Integer
    Private BackId As Integer
    Private BackScreen As Integer

    ''' <summary>
    ''' ttitle is the window's title; tBradatro draws the Back button in the game's gradient style;
    ''' the window is twidth by theight with the Back button centred at its bottom.
    ''' </summary>
    Public Sub New(ByRef tgame As GameClass, ByVal tformref As Form1, ByVal ttitle As String, Optional ByVal tBradatro As Boolean = False, Optional ByVal twidth As Integer = 400, Optional ByVal theight As Integer = 150, Optional ByVal tbackscreen As Integer = 1)
        MyBase.New(tgame, tgame.BACKGROUND1, tformref)
        BackScreen = tbackscreen
        Dim tip As String = "Back to the first screen"
        If tbackscreen = 3 Then tip = "Back to the play screen"
        Dim w As New WindowClass(tgame, twidth, theight, -1, -1, True, 160, True, ttitle)
        Dim bx As Integer = CInt((twidth - 100) / 2)
        BackId = w.AddSubPart(New TextButtonPartClass("Back", 100, tip, w.OwnBitmap, bx, theight - 60, False, False, 35, 13, Nothing, tBradatro, tBradatro), bx, theight - 60, 100, 35, 1)
        WMain = AddWindow(w, CInt((Game.ScreenWidth - twidth) / 2), CInt((Game.ScreenHeight - theight) / 2), twidth, theight)
    End Sub

    ''' <summary>
    ''' The screen's window, for a screen that draws on it.
    ''' </summary>
    Protected Function MainWindow() As WindowClass
        Return WindowList(GetNr(WMain))
    End Function

    ''' <summary>
    ''' The click goes to the window as usual; on the Back button it also switches to the screen
    ''' Back returns to.
    ''' </summary>
    Public Overrides Function HandleMouseClick(ByVal x As Integer, ByVal y As Integer, ByVal b As Integer) As ScreenReturnClass
        Dim sr As ScreenReturnClass = MyBase.HandleMouseClick(x, y, b)
        Dim nr As Integer = GetNr(WMain)
        Dim bnr As Integer = WindowList(nr).SubpartNr(BackId)
        Dim lx As Integer = x - WindowX(nr)
        Dim ly As Integer = y - WindowY(nr)
        With WindowList(nr)
            If lx > .SubPartX(bnr) And lx < .SubPartX(bnr) + .SubPartW(bnr) And ly > .SubPartY(bnr) And ly < .SubPartY(bnr) + .SubPartH(bnr) Then
                sr.NewScreen = BackScreen
            End If
        End With
        Return sr
    End Function

    ''' <summary>
    ''' Escape (27) switches to the screen Back returns to.
    ''' </summary>
    Public Overrides Function HandleKeyPress(ByVal nr As Integer) As ScreenReturnClass
        Dim sr As ScreenReturnClass = MyBase.HandleKeyPress(nr)
        If nr = 27 Then sr.NewScreen = BackScreen
        Return sr
    End Function
End Class
