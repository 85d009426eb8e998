''' <summary>
''' A plain screen: one window with the given title and a Back button, centred on the screen; Back
''' or Escape returns to the first screen (screen 1). The screens that have nothing more to show
''' inherit it and give only their title.
''' </summary>
Public Class PlainScreenClass
    Inherits ScreenClass

    Private WMain As Integer
    Private BackId As Integer

    ''' <summary>
    ''' ttitle is the window's title; tBradatro draws the Back button in the game's gradient style.
    ''' </summary>
    Public Sub New(ByRef tgame As GameClass, ByVal tformref As Form1, ByVal ttitle As String, Optional ByVal tBradatro As Boolean = False)
        MyBase.New(tgame, tgame.BACKGROUND1, tformref)
        Dim w As New WindowClass(tgame, 400, 150, -1, -1, True, 160, True, ttitle)
        BackId = w.AddSubPart(New TextButtonPartClass("Back", 100, "Back to the first screen", w.OwnBitmap, 150, 90, False, False, 35, 13, Nothing, tBradatro, tBradatro), 150, 90, 100, 35, 1)
        WMain = AddWindow(w, CInt((Game.ScreenWidth - 400) / 2), CInt((Game.ScreenHeight - 150) / 2), 400, 150)
    End Sub

    ''' <summary>
    ''' The click goes to the window as usual; on the Back button it also switches to screen 1.
    ''' </summary>
    Public Overrides Function HandleMouseClick(ByVal x As Integer, ByVal y As Integer, ByVal b As Integer) As ScreenReturnClass
        Dim sr As ScreenReturnClass = MyBase.HandleMouseClick(x, y, b)
        Dim nr As Integer = GetNr(WMain)
        Dim bnr As Integer = WindowList(nr).SubpartNr(BackId)
        Dim lx As Integer = x - WindowX(nr)
        Dim ly As Integer = y - WindowY(nr)
        With WindowList(nr)
            If lx > .SubPartX(bnr) And lx < .SubPartX(bnr) + .SubPartW(bnr) And ly > .SubPartY(bnr) And ly < .SubPartY(bnr) + .SubPartH(bnr) Then
                sr.NewScreen = 1
            End If
        End With
        Return sr
    End Function

    ''' <summary>
    ''' Escape (27) switches to screen 1.
    ''' </summary>
    Public Overrides Function HandleKeyPress(ByVal nr As Integer) As ScreenReturnClass
        Dim sr As ScreenReturnClass = MyBase.HandleKeyPress(nr)
        If nr = 27 Then sr.NewScreen = 1
        Return sr
    End Function
End Class
