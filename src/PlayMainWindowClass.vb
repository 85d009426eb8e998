''' <summary>
''' The main menu column at the right of the play screen, 220 pixels wide: an End Turn button,
''' which hands the turn to the turn loop (screen 4), and an AI button, which opens the AI debug
''' window (Form5) for the regime whose turn it is. The top 25 pixels carry the minimize and quit
''' marks the screen reacts to.
''' </summary>
Public Class PlayMainWindowClass
    Inherits WindowClass

    Private EndTurnId As Integer
    Private AIId As Integer

    ''' <summary>
    ''' tpage is the menu page to open; the play screen always asks for page 0, the only one.
    ''' </summary>
    Public Sub New(ByRef tgame As GameClass, ByVal tpage As Integer)
        MyBase.New(tgame, 220, tgame.ScreenHeight - 245, -1, -1, True, 120)
        Dim g As Graphics = Graphics.FromImage(BackBitmap)
        Dim f As New Font("Arial", 16, FontStyle.Bold, GraphicsUnit.Pixel)
        ' The screen's minimize and quit areas lie 52 to 28 and 28 to 4 pixels from the right edge.
        DrawMod.DrawTextColoured(g, "_", f, 220 - 46, 2, Color.White)
        DrawMod.DrawTextColoured(g, "X", f, 220 - 22, 4, Color.White)
        g.Dispose()
        g = Graphics.FromImage(OwnBitmap)
        DrawMod.DrawSimple(g, BackBitmap, 0, 0)
        g.Dispose()
        EndTurnId = AddSubPart(New TextButtonPartClass("End Turn", 180, "End your turn", OwnBitmap, 20, 40), 20, 40, 180, 35, 1)
        AIId = AddSubPart(New TextButtonPartClass("AI Debug", 180, "Open the AI window for the regime whose turn it is", OwnBitmap, 20, 85), 20, 85, 180, 35, 1)
    End Sub

    ''' <summary>
    ''' End Turn returns command 3 with data 4 (the turn loop screen). The AI button opens Form5
    ''' for game.Data.Turn; Form5 keeps the main form disabled until it is closed.
    ''' </summary>
    Public Overrides Function HandleMouseClick(ByVal x As Integer, ByVal y As Integer, ByVal b As Integer) As WindowReturnClass
        Dim tempreturn As New WindowReturnClass
        Dim i As Integer
        For i = 0 To SubPartCounter
            If x > SubPartX(i) And x < SubPartX(i) + SubPartW(i) And y > SubPartY(i) And y < SubPartY(i) + SubPartH(i) Then
                Select Case SubPartID(i)
                    Case EndTurnId
                        tempreturn.AddCommand(3, 4)
                        tempreturn.SetFlag(True)
                        Return tempreturn
                    Case AIId
                        Dim aiform As New Form5(game.FormRef)
                        aiform.Initialize(game, game.Data.Turn)
                        SubPartFlag(i) = True
                        tempreturn.SetFlag(True)
                        Return tempreturn
                End Select
            End If
        Next
        Return tempreturn
    End Function
End Class
