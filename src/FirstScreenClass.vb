''' <summary>
''' The first screen (screen 1): one window with a menu of three buttons. Start plays the scenario
''' now in Game.Data (the blank one after startup), Load reads a .dc1 scenario file first, and both
''' go to the turn loop (screen 4). Quit ends the program. The keys S, L and Q do the same.
''' </summary>
Public Class FirstScreenClass
    Inherits ScreenClass

    ''' <summary>
    ''' Handle of the menu window and ids of its three buttons.
    ''' </summary>
    Private MenuId As Integer
    Private StartId As Integer
    Private LoadId As Integer
    Private QuitId As Integer

    Public Sub New(ByRef tgame As GameClass, ByVal tformref As Form1)
        Me.New(tgame, tformref, False)
    End Sub

    ''' <summary>
    ''' tBradatro is the mod's other intro type (ModIntroType not 0): the same menu with buttons in
    ''' the gradient style.
    ''' </summary>
    Public Sub New(ByRef tgame As GameClass, ByVal tformref As Form1, ByVal tBradatro As Boolean)
        MyBase.New(tgame, tgame.BACKGROUND1, tformref)
        Dim w As New WindowClass(tgame, 300, 225, -1, -1, True, 200, True, "Main Menu")
        StartId = w.AddSubPart(New TextButtonPartClass("Start Game", 200, "Play the current scenario [S]", w.OwnBitmap, 50, 55, tBradatro:=tBradatro), 50, 55, 200, 35, 1)
        LoadId = w.AddSubPart(New TextButtonPartClass("Load Scenario", 200, "Load a scenario file [L]", w.OwnBitmap, 50, 110, tBradatro:=tBradatro), 50, 110, 200, 35, 1)
        QuitId = w.AddSubPart(New TextButtonPartClass("Quit", 200, "Leave the program [Q]", w.OwnBitmap, 50, 165, tBradatro:=tBradatro), 50, 165, 200, 35, 1)
        MenuId = AddWindow(w, (Game.ScreenWidth - 300) / 2, (Game.ScreenHeight - 225) / 2, 300, 225)
    End Sub

    ''' <summary>
    ''' A left click on one of the menu buttons does what the button says.
    ''' </summary>
    Public Overrides Function HandleMouseClick(ByVal x As Integer, ByVal y As Integer, ByVal b As Integer) As ScreenReturnClass
        Dim nr As Integer = GetNr(MenuId)
        Dim w As WindowClass = WindowList(nr)
        Dim wx As Integer = x - WindowX(nr)
        Dim wy As Integer = y - WindowY(nr)
        If b = 1 Then
            For i As Integer = 0 To w.SubPartCounter
                If wx > w.SubPartX(i) And wx < w.SubPartX(i) + w.SubPartW(i) And wy > w.SubPartY(i) And wy < w.SubPartY(i) + w.SubPartH(i) Then
                    Return DoChoice(w.SubPartID(i))
                End If
            Next
        End If
        Return New ScreenReturnClass
    End Function

    ''' <summary>
    ''' S starts, L loads and Q quits.
    ''' </summary>
    Public Overrides Function HandleKeyPress(ByVal nr As Integer) As ScreenReturnClass
        If nr = Keys.S Then Return DoChoice(StartId)
        If nr = Keys.L Then Return DoChoice(LoadId)
        If nr = Keys.Q Then Return DoChoice(QuitId)
        Return New ScreenReturnClass
    End Function

    ''' <summary>
    ''' Carries out the menu choice of button id: start or load (after a file was picked) go to the
    ''' turn loop; quit ends the program. A cancelled file choice leaves the menu as it is.
    ''' </summary>
    Private Function DoChoice(ByVal id As Integer) As ScreenReturnClass
        Dim sr As New ScreenReturnClass
        If id = StartId Then
            sr.NewScreen = 4
        ElseIf id = LoadId Then
            Dim dlg As New OpenFileDialog
            dlg.Filter = DataClass.CONSTFILEEXTENSIONSLOAD
            dlg.InitialDirectory = Game.AppPath & "scenarios"
            If Game.ModScenarioDir.Length > 1 Then dlg.InitialDirectory = Game.AppPath & Game.ModScenarioDir
            If dlg.ShowDialog() = DialogResult.OK Then
                ' The same steps as a load asked for by a card or event: the new data, its graphics,
                ' and no selection or AI memory left from the old game.
                Game.Data = DataClass.deserialize(dlg.FileName)
                Game.Data.LoadGraphics(Nothing)
                Game.EditObj.UnitSelected = -1
                Game.EditObj.MapSelected = 0
                Game.NewAIObj.LastRegime = -1
                sr.NewScreen = 4
            Else
                FlagAll()
                sr.flag = True
            End If
            dlg.Dispose()
        ElseIf id = QuitId Then
            Application.Exit()
        End If
        Return sr
    End Function
End Class
