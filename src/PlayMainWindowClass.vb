''' <summary>
''' The main menu column at the right of the play screen, 220 pixels wide: an End Turn button,
''' which hands the turn to the turn loop (screen 4), an AI button, which opens the AI debug
''' window (Form5) for the regime whose turn it is, a button for each panel PlayScreenClass opens
''' and one for each of the statistics (9) and troop type (8) screens. The top 25 pixels carry the
''' minimize and quit marks the screen reacts to.
''' </summary>
Public Class PlayMainWindowClass
    Inherits WindowClass

    Private EndTurnId As Integer
    Private AIId As Integer
    ''' <summary>
    ''' The panel buttons: their sub-part ids and the panel number each one opens (PlayScreenClass's
    ''' type 2 command data), or -8 and -9 for the screens 8 and 9.
    ''' </summary>
    Private PanelId() As Integer
    Private PanelNr() As Integer
    ''' <summary>
    ''' What the map slot shows: 12 the map, 53 the big mini map, 52 the production flap.
    ''' </summary>
    Private MapSlot As Integer = 12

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
        EndTurnId = AddSubPart(New TextButtonPartClass("End Turn", 180, "End your turn", OwnBitmap, 20, 30), 20, 30, 180, 35, 1)
        AIId = AddSubPart(New TextButtonPartClass("AI Debug", 180, "Open the AI window for the regime whose turn it is", OwnBitmap, 20, 70, False, False, 24), 20, 70, 180, 24, 1)
        Dim names() As String = {"Production", "Prod. Overview", "Build", "New Unit", "From Template", "Transfer", "Strategic", "Officers", "Change Model", "Unit Design", "Research", "Diplomacy", "Air Supply", "Mini Map", "Preferences", "Statistics", "Troop Types"}
        Dim tips() As String = {"Production of the selected location", "Every location's production, over the map", "Build a location with the selected unit", "A new unit or HQ on the selected hex", "A new unit from a historical template", "Transfer troops of the selected unit", "Strategic transfer of the selected unit", "The officer pool", "Upgrade troops of the selected unit to a new model", "Design new models of a troop type", "Buy research", "Relations with the other regimes", "Air supply of the selected HQ", "The whole map, over the map", "Your preferences", "The statistics of every regime", "The troop types and their values"}
        PanelNr = New Integer() {25, 52, 48, 28, 59, 30, 35, 61, 63, 65, 38, 39, 51, 53, 45, -9, -8}
        ReDim PanelId(PanelNr.GetUpperBound(0))
        ' Two buttons to a row, 95 by 24 pixels, from y 105 on: all fit at 768 pixels of height.
        For i As Integer = 0 To PanelNr.GetUpperBound(0)
            Dim bx As Integer = 10 + (i Mod 2) * 105
            Dim by As Integer = 105 + (i \ 2) * 28
            PanelId(i) = AddSubPart(New TextButtonPartClass(names(i), 95, tips(i), OwnBitmap, bx, by, False, False, 24, 11), bx, by, 95, 24, 1)
        Next
    End Sub

    ''' <summary>
    ''' The map slot shows the map again, or the production flap while EditObj.ProdFlap is set,
    ''' when the menu is refreshed (4, 18), as the mini map has it after giving the map back.
    ''' </summary>
    Public Overrides Sub DoRefresh()
        If game.EditObj.ProdFlap Then MapSlot = 52 Else MapSlot = 12
        MyBase.DoRefresh()
    End Sub

    ''' <summary>
    ''' End Turn returns command 3 with data 4 (the turn loop screen). The AI button opens Form5
    ''' for game.Data.Turn; Form5 keeps the main form disabled until it is closed. A panel button
    ''' takes the lower slot back (1, 5) and opens its panel there (2, nr); the mini map and the
    ''' production flap take the map slot instead (1, 3 then 2, nr) and a second press puts the map
    ''' back (2, 12). The statistics and troop type buttons switch to their screens.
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
                Dim p As Integer = Array.IndexOf(PanelId, SubPartID(i))
                If p = -1 Then Return tempreturn
                Dim nr As Integer = PanelNr(p)
                If nr < 0 Then
                    tempreturn.AddCommand(3, -nr)
                ElseIf nr = 52 Or nr = 53 Then
                    tempreturn.AddCommand(1, 3)
                    If MapSlot = nr Then MapSlot = 12 Else MapSlot = nr
                    game.EditObj.ProdFlap = (MapSlot = 52)
                    tempreturn.AddCommand(2, MapSlot)
                Else
                    tempreturn.AddCommand(1, 5)
                    tempreturn.AddCommand(2, nr)
                End If
                SubPartFlag(i) = True
                tempreturn.SetFlag(True)
                Return tempreturn
            End If
        Next
        Return tempreturn
    End Function
End Class
