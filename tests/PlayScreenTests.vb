Imports System.Reflection
Imports System.Windows.Forms

''' <summary>
''' The play screen and its panels: the layouts PlayScreenClass builds, the bottom bar
''' (PlayExtraWindowClass2), an action card played through the area pop-up, the title bar and the
''' AI debug window, driven through the screens' and Form1's own handlers.
''' </summary>
Public Class PlayScreenTests
    ' ---------------------------------------------------------------- helpers

    ''' <summary>
    ''' Two regimes at war (TestGame.TwoRegimes), round 1, regime 0 to move, nothing selected; at
    ''' width by height pixels.
    ''' </summary>
    Private Shared Function Scenario(Optional ByVal width As Integer = 1280, Optional ByVal height As Integer = 1024) As GameClass
        Dim game As GameClass = TestGame.TwoRegimes()
        game.ScreenWidth = width
        game.ScreenHeight = height
        game.Data.Turn = 0
        game.Data.Round = 1
        game.SelectX = -1
        game.SelectY = -1
        Return game
    End Function

    ''' <summary>
    ''' A Form1 with its timer off (its first tick would run Startup), set up the way FinishUp
    ''' leaves it: full screen, the game's form, ready for input, showing screen.
    ''' </summary>
    Private Shared Function NewForm(ByVal game As GameClass) As Form1
        Dim form As New Form1()
        Member(Of Timer)(form, "Timer1").Enabled = False
        form.FullScreen = True
        game.FormRef = form
        GetType(Form1).GetField("Game", BindingFlags.NonPublic Or BindingFlags.Instance).SetValue(form, game)
        GetType(Form1).GetField("StartupPhase", BindingFlags.NonPublic Or BindingFlags.Instance).SetValue(form, 2)
        Return form
    End Function

    ''' <summary>
    ''' A left click at x,y through Form1's own mouse-down handler.
    ''' </summary>
    Private Shared Sub FormClick(ByVal form As Form1, ByVal x As Integer, ByVal y As Integer)
        GetType(Form1).GetMethod("Form1_Mousedown", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(form, New Object() {form, New MouseEventArgs(MouseButtons.Left, 1, x, y, 0)})
    End Sub

    ''' <summary>
    ''' A Friend control of a form (the InternalsVisibleTo item is not written into the program,
    ''' since it builds without generated assembly attributes).
    ''' </summary>
    Private Shared Function Member(Of T)(ByVal obj As Object, ByVal name As String) As T
        Return CType(obj.GetType().GetProperty(name, BindingFlags.NonPublic Or BindingFlags.Public Or BindingFlags.Instance).GetValue(obj), T)
    End Function

    Private Shared Function WindowOf(Of T As WindowClass)(ByVal s As ScreenClass) As Integer
        For i As Integer = 0 To s.WindowCounter
            If TypeOf s.WindowList(i) Is T Then Return i
        Next
        Return -1
    End Function

    ''' <summary>
    ''' Index of the first mouse region of window w carrying data, -1 for none.
    ''' </summary>
    Private Shared Function MouseFor(ByVal w As WindowClass, ByVal data As Integer) As Integer
        For i As Integer = 0 To w.MouseCounter
            If w.MouseData(i) = data Then Return i
        Next
        Return -1
    End Function

    ''' <summary>
    ''' Screen point on the bottom bar's play button (the only text button of its officer tab).
    ''' </summary>
    Private Shared Function PlayButton(ByVal play As ScreenClass) As Point
        Dim nr As Integer = WindowOf(Of PlayExtraWindowClass2)(play)
        Dim bar As WindowClass = play.WindowList(nr)
        For i As Integer = 0 To bar.SubPartCounter
            If TypeOf bar.SubPartList(i) Is TextButtonPartClass Then Return New Point(play.WindowX(nr) + bar.SubPartX(i) + 50, play.WindowY(nr) + bar.SubPartY(i) + 20)
        Next
        Return New Point(-1, -1)
    End Function

    ''' <summary>
    ''' An HQ of regime 0 at 1,1 led by officer 0 (with a portrait) that holds cards; unit 0 is put
    ''' under it. Returns the HQ's number.
    ''' </summary>
    Private Shared Function AddHQ(ByVal data As DataClass) As Integer
        Dim hq As Integer = TestGame.AddInfantry(data, 1, 1, 0, 5)
        data.UnitObj(hq).IsHQ = True
        data.AddHistoricalUnit()
        With data.HistoricalUnitObj(data.HistoricalUnitCounter)
            .Name = "1st Army"
            .CommanderName = "General Smith"
            .CommanderSpriteID = 0
            .StaffSize = 50
            .CombatMod = 10
        End With
        data.UnitObj(hq).Historical = data.HistoricalUnitCounter
        data.UnitObj(0).HQ = hq
        Return hq
    End Function

    ''' <summary>
    ''' Answers the next message box the program shows (it runs its own modal loop, which the
    ''' timer's ticks reach) and returns a list that receives its text. The timer stops after 30
    ''' seconds, so a box that never came leaves no timer to answer another test's dialog.
    ''' </summary>
    Private Shared Function AnswerMessageBox(ByVal answer As DialogResult) As List(Of String)
        Dim seen As New List(Of String)
        Dim t As New Timer()
        Dim until As Date = Now.AddSeconds(30)
        t.Interval = 100
        AddHandler t.Tick, Sub()
                               If Now > until Then
                                   t.Stop()
                                   Exit Sub
                               End If
                               For Each f As Form In Application.OpenForms
                                   If f.Modal AndAlso Not TypeOf f Is Form1 Then
                                       t.Stop()
                                       seen.Add(f.Text)
                                       f.DialogResult = answer
                                       Exit For
                                   End If
                               Next
                           End Sub
        t.Start()
        Return seen
    End Function

    ''' <summary>
    ''' A checksum of the pixels of r in bm, every third pixel each way.
    ''' </summary>
    Private Shared Function Hash(ByVal bm As Bitmap, ByVal r As Rectangle) As Long
        Dim h As Long = 17
        For x As Integer = r.Left To r.Right - 1 Step 3
            For y As Integer = r.Top To r.Bottom - 1 Step 3
                h = (h * 31 + bm.GetPixel(x, y).ToArgb()) Mod 1000000007L
            Next
        Next
        Return h
    End Function

    ' ---------------------------------------------------------------- 1. the play screen

    <Fact>
    Public Sub PlayScreenBuildsEachArrivalAndAMapClickSelectsTheUnitTheBottomBarShows()
        Dim game As GameClass = Scenario()
        Dim form As Form1 = NewForm(game)
        game.Data.AddLocType()
        game.Data.AddLoc(5, 5, 0)
        ' From production: the selected hex has no location, so the one at OrderX, OrderY is taken.
        game.SelectX = 2
        game.SelectY = 2
        game.EditObj.OrderX = 5
        game.EditObj.OrderY = 5
        game.EditObj.CameFrom = 25
        Dim prod As New PlayScreenClass(game, form)
        Assert.True(WindowOf(Of ProdWindowClass)(prod) > -1)
        Assert.True(WindowOf(Of MapWindowClass)(prod) > -1)
        Assert.Equal(5, game.SelectX)
        Assert.Equal(-1, game.EditObj.CameFrom)
        game.EditObj.CameFrom = 65
        Dim design As New PlayScreenClass(game, form)
        Assert.True(WindowOf(Of SFDesignWindowClass)(design) > -1)
        Assert.Equal(-1, WindowOf(Of PlayExtraWindowClass2)(design))
        Assert.Equal(-1, game.EditObj.CameFrom)

        game.SelectX = -1
        game.SelectY = -1
        Dim play As New PlayScreenClass(game, form)
        Dim bar As Integer = WindowOf(Of PlayExtraWindowClass2)(play)
        Dim map As Integer = WindowOf(Of MapWindowClass)(play)
        Assert.Equal(0, play.WindowX(bar))
        Assert.Equal(802, play.WindowY(bar))
        Assert.Equal(1060, play.WindowW(map))
        Assert.True(WindowOf(Of PlayMainWindowClass)(play) > -1)
        Assert.True(WindowOf(Of InfoWindowClass)(play) > -1)
        Assert.True(WindowOf(Of OrderWindowClass)(play) > -1)
        Assert.Equal(-1, MouseFor(play.WindowList(bar), 1000))

        ' Hex 2,2 lies at 106..159, 96..144 of the map at zoom 0.
        Dim sr As ScreenReturnClass = play.HandleMouseClick(130, 120, 1)
        Assert.True(sr.flag)
        Assert.Equal(2, game.SelectX)
        Assert.Equal(2, game.SelectY)
        Assert.Equal(0, game.EditObj.UnitSelected)
        Assert.True(play.WindowFlag(bar))
        Assert.True(MouseFor(play.WindowList(bar), 1000) > -1)
        ' The map draws the unit (EditObj.HideUnit from editobj.txt above 0): hex 2,2 is no
        ' longer as blank as the empty hex 6,2.
        Dim mapbm As Bitmap = play.WindowList(map).OwnBitmap
        Assert.NotEqual(Hash(mapbm, New Rectangle(106, 96, 53, 48)), Hash(mapbm, New Rectangle(318, 96, 53, 48)))
    End Sub

    <Fact>
    Public Sub PlayScreenRoutesKeysMovesTicksAndThePanelsCommands()
        Dim game As GameClass = Scenario(1024, 600)
        Dim form As Form1 = NewForm(game)
        game.SelectX = 2
        game.SelectY = 2
        game.EditObj.CameFrom = 25
        Dim play As New PlayScreenClass(game, form)
        Dim info As Integer = WindowOf(Of InfoWindowClass)(play)
        ' A key reaches the map: down moves the corner a row (6 of the 10 rows fit), up back.
        Assert.True(play.HandleKeyPress(40).flag)
        Assert.Equal(1, game.CornerY)
        play.HandleKeyPress(38)
        Assert.Equal(0, game.CornerY)
        ' A tick turns a pending edge scroll into the same step.
        game.EditObj.ScrollDir = 3
        Assert.True(play.HandleTimer().flag)
        Assert.Equal(1, game.CornerY)
        Assert.Equal(0, game.EditObj.ScrollDir)
        ' A move over hex 2,3 (now the third row) puts it under the pointer and redraws the
        ' info bar.
        play.WindowFlag(info) = False
        Assert.True(play.HandleMouseMove(130, 120).flag)
        Assert.Equal(2, game.EditObj.MouseOverX)
        Assert.Equal(3, game.EditObj.MouseOverY)
        Assert.True(play.WindowFlag(info))
        ' The production panel's Close removes it (1,5) and brings the unit panel back (2,20).
        Dim prod As Integer = WindowOf(Of ProdWindowClass)(play)
        Assert.True(play.HandleMouseClick(play.WindowX(prod) + play.WindowW(prod) - 50, play.WindowY(prod) + 20, 1).flag)
        Assert.Equal(-1, WindowOf(Of ProdWindowClass)(play))
        Dim bar As Integer = WindowOf(Of PlayExtraWindowClass2)(play)
        Assert.Equal(378, play.WindowY(bar))
        ' The new panel is the lower slot: a refresh for it (4,20) reaches it.
        game.SelectX = 2
        game.SelectY = 2
        game.EditObj.UnitSelected = 0
        play.HandleMouseClick(130, 70, 1)
        Assert.True(MouseFor(play.WindowList(bar), 1000) > -1)
        ' End Turn asks for the turn loop (3,4).
        Dim menu As Integer = WindowOf(Of PlayMainWindowClass)(play)
        Assert.Equal(4, play.HandleMouseClick(play.WindowX(menu) + 110, play.WindowY(menu) + 55, 1).NewScreen)
    End Sub

    ' ---------------------------------------------------------------- 2. the bottom bar

    <Fact>
    Public Sub BottomBarDrawsEachTabAndItsClicksSelectAndOrderUnits()
        Dim game As GameClass = Scenario()
        Dim data As DataClass = game.Data
        Dim hq As Integer = AddHQ(data)
        Dim second As Integer = TestGame.AddInfantry(data, 2, 2, 0, 4)
        game.SelectX = 2
        game.SelectY = 2
        game.EditObj.UnitSelected = 0
        Dim bar As New PlayExtraWindowClass2(game, Nothing, 0, 0)
        Dim tabarea As New Rectangle(568, 0, 580, 222)
        Dim seen As New List(Of Long)
        ' An attack order (type 2) on the enemy at 3,2 by unit 0 makes the combat tab available.
        game.EditObj.OrderType = 2
        game.EditObj.TargetX = 3
        game.EditObj.TargetY = 2
        game.EditObj.TempUnitList.add(0, 0)
        For Each view As Integer In New Integer() {0, 1, 2}
            game.EditObj.SetViewMode = view
            bar.DoRefresh()
            Assert.Equal(view, game.EditObj.SetViewMode)
            seen.Add(Hash(bar.OwnBitmap, tabarea))
        Next
        game.EditObj.OrderType = 0
        game.EditObj.UnitSelected = hq
        game.SelectX = 1
        game.SelectY = 1
        game.EditObj.SetViewMode = 0
        bar.DoRefresh()
        ' An HQ goes to the officer tab by itself.
        Assert.Equal(3, game.EditObj.SetViewMode)
        seen.Add(Hash(bar.OwnBitmap, tabarea))
        Assert.Equal(4, seen.Distinct().Count())

        ' The HQ action: jump from unit 0 to its HQ.
        game.SelectX = 2
        game.SelectY = 2
        game.EditObj.UnitSelected = 0
        game.EditObj.SetViewMode = 0
        bar.DoRefresh()
        Dim r As Rectangle = bar.MouseRect(MouseFor(bar, 1))
        Dim wr As WindowReturnClass = bar.HandleMouseClick(r.X + 5, r.Y + 5, 1)
        Assert.True(wr.Flag)
        Assert.Equal(hq, game.EditObj.UnitSelected)
        Assert.Equal(1, game.SelectX)

        ' A click on the other unit of the hex selects it.
        game.SelectX = 2
        game.SelectY = 2
        game.EditObj.UnitSelected = 0
        bar.DoRefresh()
        r = bar.MouseRect(MouseFor(bar, 1000 + second))
        wr = bar.HandleMouseClick(r.X + 5, r.Y + 5, 1)
        Assert.Equal(second, game.EditObj.UnitSelected)
        Assert.Equal(12, wr.CommandData(0))

        ' Standing orders: the retreat level steps from 50 to 75, the supply request from 100 to 50.
        r = bar.MouseRect(MouseFor(bar, 2))
        bar.HandleMouseClick(r.X + 5, r.Y + 5, 1)
        Assert.Equal(75, data.UnitObj(second).SODefendPercent)
        r = bar.MouseRect(MouseFor(bar, 3))
        bar.HandleMouseClick(r.X + 5, r.Y + 5, 1)
        Assert.Equal(50, data.UnitObj(second).SOSupReqPercent)
        ' Unit 0, also without a historical record, keeps its own orders.
        Assert.Equal(50, data.UnitObj(0).SODefendPercent)
        Assert.Equal(100, data.UnitObj(0).SOSupReqPercent)
    End Sub

    <Fact>
    Public Sub BottomBarOpensTheOfficerCardAndTroopPopUpsAndShowsMessagesInTurn()
        Dim game As GameClass = CardScenario()
        Dim form As Form1 = NewForm(game)
        Dim play As New PlayScreenClass(game, form)
        form.Screeny = play
        FormClick(form, 80, 90)
        Dim nr As Integer = WindowOf(Of PlayExtraWindowClass2)(play)
        ' The portrait (50) opens the officer, the enlarged card (900) that card, a troop box
        ' (99000) those troops; each closes with OK and the bar refreshes.
        For Each code As Integer In New Integer() {50, 900, 99000}
            If code = 99000 Then
                FormClick(form, 130, 120)
                Assert.Equal(0, game.EditObj.UnitSelected)
            End If
            Dim r As Rectangle = play.WindowList(nr).MouseRect(MouseFor(play.WindowList(nr), code))
            FormClick(form, play.WindowX(nr) + r.X + 5, play.WindowY(nr) + r.Y + 5)
            Assert.IsType(Of MessagePopUpScreenClass)(form.Screeny)
            Assert.Equal(If(code = 50, 4, If(code = 900, 2, 6)), game.EditObj.PopupValue)
            If code = 900 Then Assert.Equal(0, game.EditObj.HandCard)
            If code = 99000 Then Assert.Equal(0, game.EditObj.SFSelected)
            FormClick(form, form.Screeny.WindowX(0) + 405, form.Screeny.WindowY(0) + 557)
            Assert.Same(play, form.Screeny)
            Assert.Equal(-1, game.EditObj.HandCard)
        Next

        ' Two messages: OK steps to the second (Next), then closes.
        game.EventRelatedObj.ExecMessage(0, -1, -1, -1, "First")
        game.EventRelatedObj.ExecMessage(0, -1, -1, -1, "Second")
        game.EditObj.PopupValue = 0
        game.EditObj.FromMessage = 0
        Dim pop As New MessagePopUpScreenClass(game, form)
        form.StoredScreeny = play
        form.Screeny = pop
        FormClick(form, pop.WindowX(0) + 405, pop.WindowY(0) + 557)
        Assert.Same(pop, form.Screeny)
        FormClick(form, pop.WindowX(0) + 405, pop.WindowY(0) + 557)
        Assert.Same(play, form.Screeny)
    End Sub

    ' ---------------------------------------------------------------- 3. an action card with an area

    ''' <summary>
    ''' Card 0, held by the HQ's officer, needs a hex whose area slot 0 holds 7 (hexes 1,2 and 1,3)
    ''' and runs event 0, which writes the picked hex into game slots 5 and 6.
    ''' </summary>
    Private Shared Function CardScenario() As GameClass
        Dim game As GameClass = Scenario(1024, 768)
        Dim data As DataClass = game.Data
        Dim hq As Integer = AddHQ(data)
        data.MapObj(0).HexObj(1, 2).AreaCode(0) = 7
        data.MapObj(0).HexObj(1, 3).AreaCode(0) = 7
        data.AddEvent()
        data.EventObj(0).Name = "Strike"
        data.EventObj(0).CommandCounter = 1
        ReDim data.EventObj(0).CommandList(1)
        For i As Integer = 0 To 1
            data.EventObj(0).CommandList(i) = New CommandClass(0)
            With data.EventObj(0).CommandList(i)
                .type = 4
                .Data(0, 1) = "3"
                .Data(0, 2) = CStr(5 + i)
                .Data(1, 1) = "1"
                .Data(2, 0) = "1"
                .Data(2, 1) = "1"
                .Data(2, 2) = CStr(2 + i)
            End With
        Next
        data.AddActionCard()
        With data.ActionCardObj(0)
            .Title = "Strike"
            .Text = "Bomb a hex."
            .PPCost = 10
            .ExecuteEvent = 0
            .AreaSlot = 0
            .AreaValue = 7
        End With
        data.RegimeObj(0).ResPts = 25
        With data.HistoricalUnitObj(data.UnitObj(hq).Historical)
            .HandCardCounter = 0
            .HandCard(0) = 0
        End With
        Return game
    End Function

    <Fact>
    Public Sub AreaCardIsPlayedOnAPickedHexThroughThePopUp()
        Dim game As GameClass = CardScenario()
        Dim form As Form1 = NewForm(game)
        Dim play As New PlayScreenClass(game, form)
        form.Screeny = play
        ' Select the HQ on the map: the bottom bar turns to the officer tab with the card.
        FormClick(form, 80, 90)
        Assert.Equal(2, game.EditObj.UnitSelected)
        Dim nr As Integer = WindowOf(Of PlayExtraWindowClass2)(play)
        Dim bar As WindowClass = play.WindowList(nr)
        Assert.True(MouseFor(bar, 500) > -1)
        Dim button As Point = PlayButton(play)
        FormClick(form, button.X, button.Y)
        Assert.IsType(Of MessagePopUpScreenClass)(form.Screeny)
        Assert.Same(play, form.StoredScreeny)
        Assert.Equal(1, game.EditObj.PopupValue)
        Dim pop As ScreenClass = form.Screeny
        Dim sel As MapSelectWindowClass = pop.WindowList(0)
        ' Cancel: nothing is played and the view and selection come back.
        FormClick(form, pop.WindowX(0) + 20 + 80, pop.WindowY(0) + 50 + 140)
        Assert.Equal(2, game.SelectY)
        FormClick(form, pop.WindowX(0) + 550, pop.WindowY(0) + 557)
        Assert.Same(play, form.Screeny)
        Assert.Equal(1, game.SelectX)
        Assert.Equal(1, game.SelectY)
        Assert.Equal(-1, game.EditObj.AreaSlot)
        Assert.Equal(25, game.Data.RegimeObj(0).ResPts)
        Assert.Equal(0, game.Data.HistoricalUnitObj(0).HandCardCounter)

        ' Again, and this time play it.
        FormClick(form, button.X, button.Y)
        pop = form.Screeny
        sel = pop.WindowList(0)
        ' The card's area is what the map marks; Select is offered only on a hex of it.
        Assert.Equal(0, game.EditObj.AreaSlot)
        Assert.Equal(7, game.EditObj.AreaValue)
        Dim buttons As Integer = sel.SubPartCounter
        ' Pick hex 0,2 (outside the area), then hex 1,2.
        FormClick(form, pop.WindowX(0) + 20 + 26, pop.WindowY(0) + 50 + 120)
        Assert.Equal(0, game.SelectX)
        Assert.Equal(buttons, sel.SubPartCounter)
        FormClick(form, pop.WindowX(0) + 20 + 80, pop.WindowY(0) + 50 + 140)
        Assert.Equal(buttons + 1, sel.SubPartCounter)
        Assert.Equal(1, game.SelectX)
        Assert.Equal(2, game.SelectY)
        FormClick(form, pop.WindowX(0) + 250, pop.WindowY(0) + 557)
        Assert.Same(play, form.Screeny)
        Assert.Null(form.StoredScreeny)
        Assert.Equal(1, game.Data.GameSlot(5))
        Assert.Equal(2, game.Data.GameSlot(6))
        Assert.Equal(15, game.Data.RegimeObj(0).ResPts)
        Assert.Equal(-1, game.Data.HistoricalUnitObj(0).HandCardCounter)
        Assert.Equal(-1, game.EditObj.HandCard)
        Assert.Equal(-1, MouseFor(play.WindowList(nr), 500))
    End Sub

    <Fact>
    Public Sub AreaCardThatSendsAMessageHandsOverToTheMessagePopUp()
        Dim game As GameClass = CardScenario()
        Dim data As DataClass = game.Data
        ' A third command: the message "Bombs away" to regime 0.
        data.EventObj(0).CommandCounter = 2
        ReDim Preserve data.EventObj(0).CommandList(2)
        data.EventObj(0).CommandList(2) = New CommandClass(0)
        With data.EventObj(0).CommandList(2)
            .type = 3
            .Data(0, 1) = "2"
            .Data(0, 4) = "4" : .Data(0, 5) = "0"
            .Data(0, 7) = "4" : .Data(0, 8) = "-1"
            .Data(0, 10) = "4" : .Data(0, 11) = "-1"
            .Data(0, 13) = "4" : .Data(0, 14) = "-1"
            .DataString = "Bombs away"
        End With
        Dim form As Form1 = NewForm(game)
        Dim play As New PlayScreenClass(game, form)
        form.Screeny = play
        FormClick(form, 80, 90)
        Dim bar As WindowClass = play.WindowList(WindowOf(Of PlayExtraWindowClass2)(play))
        Dim button As Point = PlayButton(play)
        FormClick(form, button.X, button.Y)
        Dim pop As ScreenClass = form.Screeny
        FormClick(form, pop.WindowX(0) + 20 + 80, pop.WindowY(0) + 50 + 140)
        FormClick(form, pop.WindowX(0) + 250, pop.WindowY(0) + 557)
        ' The card was played and its message is shown over the play screen.
        Assert.Equal(1, data.GameSlot(5))
        Assert.Equal(0, data.RegimeObj(0).MessCounter)
        Assert.Equal("Bombs away", data.RegimeObj(0).MessString(0))
        Assert.IsType(Of MessagePopUpScreenClass)(form.Screeny)
        Assert.NotSame(pop, form.Screeny)
        Assert.Same(play, form.StoredScreeny)
        Assert.Equal(0, game.EditObj.PopupValue)
        Assert.Equal(0, game.EditObj.FromMessage)
        ' OK closes it; the bottom bar no longer holds the card.
        pop = form.Screeny
        FormClick(form, pop.WindowX(0) + 405, pop.WindowY(0) + 557)
        Assert.Same(play, form.Screeny)
        Assert.Null(form.StoredScreeny)
        Assert.Equal(-1, MouseFor(bar, 500))
    End Sub

    <Fact>
    Public Sub CardWithoutAreaIsPlayedAtOnceAndOneTooDearCannotBe()
        Dim game As GameClass = CardScenario()
        Dim data As DataClass = game.Data
        Dim form As Form1 = NewForm(game)
        data.ActionCardObj(0).AreaSlot = -1
        ' The event now writes its fourth value, the playing unit, into game slot 5.
        data.EventObj(0).CommandList(0).Data(2, 2) = "4"
        ' A town of regime 0 builds tanks only regime 1 may build: the play clears that line and
        ' says so.
        data.AddLocType()
        data.AddLoc(0, 0, 0)
        data.AddItemType()
        data.ItemTypeObj(0).Name = "Tanks"
        data.ItemTypeObj(0).RegimeSpecific = 1
        data.LocObj(0).Production(0) = 0
        data.LocObj(0).ProdPercent(0) = 40
        data.RegimeObj(0).ResPts = 5
        Dim play As New PlayScreenClass(game, form)
        play.HandleMouseClick(80, 90, 1)
        Dim bar As WindowClass = play.WindowList(WindowOf(Of PlayExtraWindowClass2)(play))
        Dim button As Point = PlayButton(play)
        ' 5 PP for a card of 10: the button is greyed and does nothing.
        Assert.False(play.HandleMouseClick(button.X, button.Y, 1).flag)
        Assert.Equal(0, data.HistoricalUnitObj(0).HandCardCounter)

        data.RegimeObj(0).ResPts = 25
        bar.DoRefresh()
        Dim asked As List(Of String) = AnswerMessageBox(DialogResult.OK)
        Dim sr As ScreenReturnClass = play.HandleMouseClick(button.X, button.Y, 1)
        Assert.Equal(1, asked.Count)
        Assert.Equal(-1, data.LocObj(0).Production(0))
        Assert.Equal(0, data.LocObj(0).ProdPercent(0))
        Assert.True(sr.flag)
        Assert.False(sr.OpenPopUp)
        Assert.Equal(2, data.GameSlot(5))
        Assert.Equal(15, data.RegimeObj(0).ResPts)
        Assert.Equal(-1, data.HistoricalUnitObj(0).HandCardCounter)
        Assert.Equal(-1, game.EditObj.DoCardSlot)
        Assert.Equal(1, game.SelectX)
        Assert.Equal(-1, MouseFor(bar, 500))
    End Sub

    <Fact>
    Public Sub PlayCardButtonIsReachedAtFullScreenWidthAndPlaysACardWithoutTarget()
        Dim data As DataClass = CardScenario().Data
        data.ActionCardObj(0).AreaSlot = -1
        Dim f As PlayForm = Playing(data)
        Try
            Dim game As GameClass = GameOf(f)
            f.ClickAt(HexPoint(f.Screeny, 1, 1))
            Dim pp As Integer = game.Data.RegimeObj(0).ResPts
            Dim hand As Integer = game.Data.HistoricalUnitObj(0).HandCardCounter
            Dim button As Point = PlayButton(f.Screeny)
            f.ClickAt(button)
            Assert.Equal(pp - 10, game.Data.RegimeObj(0).ResPts)
            Assert.Equal(hand - 1, game.Data.HistoricalUnitObj(0).HandCardCounter)
        Finally
            Finish(f)
        End Try
    End Sub

    ' ---------------------------------------------------------------- 4. the title bar

    <Fact>
    Public Sub TitleBarMinimizesAndQuitWithYesGoesBackToTheFirstScreenWithAFreshScenario()
        Dim game As GameClass = Scenario()
        Dim form As Form1 = NewForm(game)
        Dim play As New PlayScreenClass(game, form)
        form.Screeny = play
        Dim old As DataClass = game.Data
        FormClick(form, 1240, 10)
        Assert.Equal(FormWindowState.Minimized, form.WindowState)
        form.WindowState = FormWindowState.Normal

        ' Quit, answered No: the game goes on.
        Dim asked As List(Of String) = AnswerMessageBox(DialogResult.No)
        FormClick(form, 1266, 10)
        Assert.Equal(1, asked.Count)
        Assert.Same(play, form.Screeny)
        Assert.Same(old, game.Data)

        asked = AnswerMessageBox(DialogResult.Yes)
        game.NewAIObj.LastRegime = 1
        FormClick(form, 1266, 10)
        Assert.Equal(1, asked.Count)
        Assert.IsType(Of FirstScreenClass)(form.Screeny)
        Assert.NotSame(old, game.Data)
        Assert.Equal(25, game.Data.MapObj(0).MapWidth)
        Assert.Equal(-1, game.Data.UnitCounter)
        Assert.True(game.EditObj.ShowInitialMenu)
        Assert.Equal(-1, game.NewAIObj.LastRegime)
    End Sub

    ' ---------------------------------------------------------------- 5. the AI debug window

    <Fact>
    Public Sub AIWindowOpensFromTheMenuAndItsButtonsRunTheAIForTheRegime()
        Dim game As GameClass = Scenario()
        AddHQ(game.Data)
        ' Two areas for the AI to plan with: the west (code 1) and the east (code 2) in slot 1.
        For a As Integer = 0 To 1
            game.Data.AddArea()
            game.Data.AreaObj(a).Slot = 1
            game.Data.AreaObj(a).Code = a + 1
        Next
        For x As Integer = 0 To 9
            For y As Integer = 0 To 9
                game.Data.MapObj(0).HexObj(x, y).AreaCode(1) = If(x < 3, 1, 2)
            Next
        Next
        Dim form As Form1 = NewForm(game)
        Dim play As New PlayScreenClass(game, form)
        form.Screeny = play
        Dim menu As Integer = WindowOf(Of PlayMainWindowClass)(play)
        ' The AI Debug button sits at 20,70 of the menu column.
        FormClick(form, play.WindowX(menu) + 110, play.WindowY(menu) + 82)
        Dim ai As Form5 = Nothing
        For Each f As Form In Application.OpenForms
            If TypeOf f Is Form5 Then ai = f
        Next
        Assert.NotNull(ai)
        Try
            Assert.False(form.Enabled)
            Assert.True(game.EditObj.TempAIInitialized)
            Assert.Equal(0, game.EditObj.TempAIRegime)
            Assert.Equal(0, game.Data.Turn)
            Dim groups As ListBox = Member(Of ListBox)(ai, "ListBox1")
            Assert.Equal(game.NewAIObj.GroupCounter + 1, groups.Items.Count)
            Assert.True(groups.Items.Count > 0)

            ' Tactical orders for the first group.
            groups.SelectedIndex = 0
            Member(Of Button)(ai, "Button2").PerformClick()
            Assert.Equal(0, game.EditObj.TempAIGroup)
            Assert.Equal(0, game.Data.Turn)

            ' The strategy score.
            Member(Of Button)(ai, "Button4").PerformClick()
            Assert.StartsWith("SCORE =", Member(Of TextBox)(ai, "TextBox1").Text)
            Assert.Equal(0, game.Data.Turn)

            ' Exit gives the main window back.
            Member(Of Button)(ai, "Button1").PerformClick()
            Assert.True(form.Enabled)
            Assert.True(ai.IsDisposed)
        Finally
            If Not ai.IsDisposed Then ai.Dispose()
        End Try
    End Sub
End Class
