Imports System.Threading

''' <summary>
''' The turn loop (screen 4, GameLoopScreenClass) and the history replay (screen 6,
''' EntertainmentScreenClass with HistoryWindowClass), driven through the screens' own handlers
''' with each next screen made the way Form1 makes it for the NewScreen number returned.
''' </summary>
Public Class TurnLoopTests

    ''' <summary>
    ''' TwoRegimes with red (regime 1) played by the AI: land of 20 AP a hex (roads 10), an HQ for
    ''' each side, the west (x below 3) and the east as two game areas, the red unit at 3,2 made
    ''' strong (40) against the weak blue one (2) at 2,2, at 50 readiness, needing 1 supply a troop,
    ''' and a red town at 6,2 whose production (supply, 50 a turn) fills the red HQ. Round 0: the
    ''' loop begins the game. Rule 843 keeps its default (event 1 after production and battles).
    ''' </summary>
    Private Function LoopScenario() As GameClass
        Dim game As GameClass = TestGame.TwoRegimes()
        Dim data As DataClass = game.Data
        data.UseAI = 1
        data.RegimeObj(1).AI = True
        For mt As Integer = 0 To 19
            data.LandscapeTypeObj(0).MoveCost(mt) = 20
            data.RoadTypeObj(0).MoveCostOverrule(mt) = 10
        Next
        data.SFTypeObj(0).BasicSupplyNeed = 1
        For a As Integer = 0 To 1
            data.AddArea()
            data.AreaObj(a).Slot = 0
            data.AreaObj(a).Code = a + 1
            data.AreaObj(a).Name = If(a = 0, "West", "East")
        Next
        For x As Integer = 0 To 9
            For y As Integer = 0 To 9
                data.MapObj(0).HexObj(x, y).AreaCode(0) = If(x < 3, 1, 2)
            Next
        Next
        Dim hq0 As Integer = TestGame.AddInfantry(data, 1, 2, 0, 1)
        data.UnitObj(hq0).IsHQ = True
        Dim hq1 As Integer = TestGame.AddInfantry(data, 6, 2, 1, 1)
        data.UnitObj(hq1).IsHQ = True
        data.UnitObj(0).HQ = hq0
        data.UnitObj(1).HQ = hq1
        data.SFObj(data.UnitObj(0).SFList(0)).Qty = 2
        data.SFObj(data.UnitObj(1).SFList(0)).Qty = 40
        data.SFObj(data.UnitObj(1).SFList(0)).Rdn = 50
        data.AddItemType()
        data.ItemTypeObj(0).Name = "Supply"
        data.ItemTypeObj(0).IsSupply = True
        data.AddLocType()
        data.LocTypeObj(0).Name = "Town"
        data.LocTypeObj(0).MaxProd = 50
        data.AddLoc(6, 2, 0)
        data.MapObj(0).HexObj(6, 2).Location = 0
        data.LocObj(0).HQ = hq1
        data.LocObj(0).Production(0) = 0
        data.LocObj(0).ProdPercent(0) = 100
        Return game
    End Function

    ''' <summary>Appends command line type (1 check, 2 end check, 3 execute) to event e.</summary>
    Private Function Line(ByVal data As DataClass, ByVal e As Integer, ByVal type As Integer) As CommandClass
        With data.EventObj(e)
            .CommandCounter += 1
            ReDim Preserve .CommandList(.CommandCounter)
            .CommandList(.CommandCounter) = New CommandClass(0)
            .CommandList(.CommandCounter).type = type
            Return .CommandList(.CommandCounter)
        End With
    End Function

    ''' <summary>
    ''' Event e (checked at the start of every turn, CheckMode 1): when check code (1 turn, 3 round)
    ''' equals value, execute id runs with number arguments args.
    ''' </summary>
    Private Sub AddTurnEvent(ByVal data As DataClass, ByVal code As Integer, ByVal value As Integer, ByVal id As Integer, ByVal ParamArray args() As Integer)
        data.AddEvent()
        Dim e As Integer = data.EventCounter
        data.EventObj(e).CheckMode = 1
        Dim c As CommandClass = Line(data, e, 1)
        c.Data(0, 0) = "2" : c.Data(0, 1) = CStr(code)
        c.Data(1, 1) = "3"
        c.Data(2, 0) = "1" : c.Data(2, 1) = "4" : c.Data(2, 2) = CStr(value)
        c = Line(data, e, 3)
        c.Data(0, 1) = CStr(id)
        For k As Integer = 0 To args.Length - 1
            c.Data(0, 4 + 3 * k) = "4"
            c.Data(0, 5 + 3 * k) = CStr(args(k))
        Next
        Line(data, e, 2)
    End Sub

    ''' <summary>
    ''' A Form1 with its timer off (its first tick would run the startup and the licence check).
    ''' </summary>
    Private Function NewForm() As Form1
        Dim form As New Form1()
        form.Timer1.Enabled = False
        Return form
    End Function

    ''' <summary>The screen Form1 makes for NewScreen nr (RuleVar(839) 0).</summary>
    Private Function Screen(ByVal game As GameClass, ByVal form As Form1, ByVal nr As Integer) As ScreenClass
        Select Case nr
            Case 1 : Return New FirstScreenClass(game, form)
            Case 3 : Return New PlayScreenClass(game, form)
            Case 4 : Return New GameLoopScreenClass(game, form)
            Case 6 : Return New EntertainmentScreenClass(game)
        End Select
        Throw New Exception("no screen " & nr)
    End Function

    ''' <summary>
    ''' Ticks screen s's timer every 50 ms, as Form1's timer does, until it asks for another screen
    ''' (returned) or until seconds have passed (0).
    ''' </summary>
    Private Function TickUntilNewScreen(ByVal s As ScreenClass, ByVal seconds As Integer) As Integer
        Dim until As Date = Now.AddSeconds(seconds)
        Do While Now < until
            Dim nr As Integer = s.HandleTimer().NewScreen
            If nr > 0 Then Return nr
            Thread.Sleep(50)
        Loop
        Return 0
    End Function

    ''' <summary>
    ''' From round 0 through the loop to blue's turn in the play screen, and its End Turn (in the
    ''' main menu column at the right) back to the loop, which starts the next turn: returns the
    ''' screen the loop asks for then (the history screen while red is the AI).
    ''' </summary>
    Private Function EndBluesFirstTurn(ByVal game As GameClass, ByVal form As Form1) As ScreenClass
        Dim nr As Integer = Screen(game, form, 4).HandleTimer().NewScreen
        Assert.Equal(3, nr)
        Assert.Equal(1, game.Data.Round)
        Assert.Equal(0, game.Data.Turn)
        nr = Screen(game, form, nr).HandleMouseClick(game.ScreenWidth - 220 + 100, 57, 1).NewScreen
        Assert.Equal(4, nr)
        nr = Screen(game, form, nr).HandleTimer().NewScreen
        Return Screen(game, form, nr)
    End Function

    ''' <summary>A click at x,y of the history window (the bottom 265 pixels, centred) of screen s.</summary>
    Private Function HistoryClick(ByVal game As GameClass, ByVal s As ScreenClass, ByVal x As Integer, ByVal y As Integer) As Integer
        Return s.HandleMouseClick((game.ScreenWidth - 1024) \ 2 + x, game.ScreenHeight - 265 + y, 1).NewScreen
    End Function

    ' History window buttons (window coordinates): exit, the slider's +10, Play/Stop.
    Private Const EXITX As Integer = 20, EXITY As Integer = 25
    Private Const SLIDER10X As Integer = 175, SLIDERY As Integer = 80
    Private Const PLAYX As Integer = 360, PLAYY As Integer = 67
    Private Const SPECIALX As Integer = 270, SPECIALY As Integer = 67

    ''' <summary>
    ''' Job 1: blue's End Turn in the play screen hands red's turn to the AI: red's turn routines
    ''' fill its HQ from the town, supply its unit and raise its readiness, and the AI moves the
    ''' unit, watched from the history screen, whose timer waits for the AI thread and goes back to
    ''' the loop; the loop then opens blue's turn of round 2 in the play screen.
    ''' </summary>
    <Fact>
    Public Sub EndTurnPlaysTheAITurnAndComesBackInTheNextRound()
        Dim game As GameClass = LoopScenario()
        Dim data As DataClass = game.Data
        Dim form As Form1 = NewForm()
        Dim s As ScreenClass = EndBluesFirstTurn(game, form)
        Assert.Equal(1, data.Turn)
        Assert.IsType(Of EntertainmentScreenClass)(s)
        Assert.NotNull(game.AIThread)

        Dim nr As Integer = TickUntilNewScreen(s, 60)
        Assert.Equal(4, nr)
        Assert.False(game.AIThreadRunning)
        Dim red As UnitClass = data.UnitObj(1)
        Assert.False(red.X = 3 And red.Y = 2)
        Assert.Equal(50, data.RegimeObj(1).SProd(0, 1))
        Assert.Equal(40, red.SupplyIn)
        Assert.True(data.SFObj(red.SFList(0)).Rdn > 50)

        nr = Screen(game, form, nr).HandleTimer().NewScreen
        Assert.Equal(3, nr)
        Assert.IsType(Of PlayScreenClass)(Screen(game, form, nr))
        Assert.Equal(2, data.Round)
        Assert.Equal(0, data.Turn)
        ' No order left from the replay (26 draws the map from it and blocks the play screen's
        ' order-free actions).
        Assert.Equal(0, game.EditObj.OrderType)
    End Sub

    ''' <summary>
    ''' Job 2: at the start of red's turn an event puts 30 red infantry on blue's 2 at 2,2, and the
    ''' battle goes into blue's replay with the AI's moves. The history screen (autoplay stopped)
    ''' shows the map as blue left it once its timer has seen the AI thread end; its slider steps
    ''' forward past the battle; Back returns to the start; autoplay then shows the battle with
    ''' both sides' losses; its exit goes back to the loop, which opens blue's next turn in the
    ''' play screen.
    ''' </summary>
    <Fact>
    Public Sub HistoryReplaysTheAITurnWithItsBattleAndExitsToPlay()
        Dim game As GameClass = LoopScenario()
        Dim data As DataClass = game.Data
        TestGame.AddTemplate(data, 0, 30)
        AddTurnEvent(data, 1, 1, 6, 0, 2, 2, 1)
        ' Blue's HQ is the historical 7th, shown by its number under the symbol (rule 344).
        data.RuleVar(344) = 1
        data.AddHistoricalUnit()
        data.HistoricalUnitObj(0).Type = 5
        data.HistoricalUnitObj(0).CounterString = "7"
        data.UnitObj(2).Historical = 0
        game.EditObj.HideUnit = 2
        Dim form As Form1 = NewForm()
        Dim s As ScreenClass = EndBluesFirstTurn(game, form)
        Dim ed As EditClass = game.EditObj
        ' Stop: autoplay, on while the AI is watched, pauses.
        HistoryClick(game, s, PLAYX, PLAYY)
        Dim until As Date = Now.AddSeconds(60)
        Do While game.AIThreadRunning And Now < until
            Assert.Equal(0, s.HandleTimer().NewScreen)
            Thread.Sleep(50)
        Loop
        Assert.False(game.AIThreadRunning)
        Assert.Equal(0, ed.HisOwner(0).Value(2, 2))
        Assert.True(ed.HisForce(0).Value(2, 2) > 0)

        ' Ten steps and ten more (or to the slider's end): the hex is red's after the battle.
        HistoryClick(game, s, SLIDER10X, SLIDERY)
        HistoryClick(game, s, SLIDER10X, SLIDERY)
        Assert.Equal(1, ed.HisOwner(0).Value(2, 2))
        ' Back, then Play: the first battle stays on screen.
        HistoryClick(game, s, SPECIALX, SPECIALY)
        Assert.Equal(0, ed.HisOwner(0).Value(2, 2))
        HistoryClick(game, s, PLAYX, PLAYY)
        until = Now.AddSeconds(10)
        Do While ed.HisLossCounter = -1 And Now < until
            Assert.Equal(0, s.HandleTimer().NewScreen)
            Thread.Sleep(50)
        Loop
        Assert.Equal(31, ed.HisAttackType)
        Assert.Equal(1, ed.HisLossAttReg)
        Assert.Equal(0, ed.HisLossDefReg)
        Assert.Equal(1, ed.HisRegimeWon)
        Assert.Equal(1, ed.HisLossCounter)
        For k As Integer = 0 To 1
            Assert.Equal(0, ed.HisLossSFType(k))
            If ed.HisLossAttacker(k) = 1 Then
                Assert.Equal(30, ed.HisLossOK(k) + ed.HisLossDEAD(k))
            Else
                Assert.Equal(2, ed.HisLossDEAD(k))
                Assert.Equal(0, ed.HisLossOK(k))
            End If
        Next

        Dim nr As Integer = HistoryClick(game, s, EXITX, EXITY)
        Assert.Equal(4, nr)
        nr = Screen(game, form, nr).HandleTimer().NewScreen
        Assert.Equal(3, nr)
        Assert.Equal(2, data.Round)
    End Sub

    ''' <summary>
    ''' Job 3: with two human regimes, an event checked at every turn's start whose check asks for
    ''' round 2 gives red's hex 5,5 to blue: nothing changes in round 1 (blue's and red's turns),
    ''' and blue finds the hex its own when the loop opens its turn of round 2.
    ''' </summary>
    <Fact>
    Public Sub EventOfTheNewRoundChangesTheScenarioInTheLoop()
        Dim game As GameClass = LoopScenario()
        Dim data As DataClass = game.Data
        data.RegimeObj(1).AI = False
        AddTurnEvent(data, 3, 2, 174, 5, 5, 0)
        Dim form As Form1 = NewForm()
        Dim s As ScreenClass = EndBluesFirstTurn(game, form)
        Assert.IsType(Of PlayScreenClass)(s)
        Assert.Equal(1, data.Turn)
        Assert.Equal(1, data.MapObj(0).HexObj(5, 5).Regime)

        Dim nr As Integer = s.HandleMouseClick(game.ScreenWidth - 220 + 100, 57, 1).NewScreen
        Assert.Equal(4, nr)
        nr = Screen(game, form, nr).HandleTimer().NewScreen
        Assert.Equal(3, nr)
        Assert.Equal(2, data.Round)
        Assert.Equal(0, data.Turn)
        Assert.Equal(0, data.MapObj(0).HexObj(5, 5).Regime)
    End Sub

    ''' <summary>
    ''' The autosave: with AutoSave set the loop saves each new turn before its start routines run
    ''' (InTurn False). Loaded as the first screen loads a game, the loop starts that saved turn
    ''' (red's, round 1) without ending one, and its routines run on the loaded data.
    ''' </summary>
    <Fact>
    Public Sub AutosaveLoadsIntoTheSavedTurn()
        Dim game As GameClass = LoopScenario()
        Dim data As DataClass = game.Data
        data.RegimeObj(1).AI = False
        data.AutoSave = True
        Dim fname As String = game.AppPath & "autosave" & DataClass.CONSTFILEEXTENSIONAUTOSAVE
        If IO.File.Exists(fname) Then IO.File.Delete(fname)
        Dim form As Form1 = NewForm()
        EndBluesFirstTurn(game, form)
        Assert.Equal(1, data.Turn)
        Assert.Equal(50, data.RegimeObj(1).SProd(0, 1))

        Dim saved As DataClass = DataClass.deserialize(fname)
        IO.File.Delete(fname)
        Assert.Equal(1, saved.Round)
        Assert.Equal(1, saved.Turn)
        Assert.False(saved.InTurn)
        Assert.True(saved.AutoSave)
        Assert.Equal(0, saved.RegimeObj(1).SProd(0, 1))
        game.Data = saved
        game.Data.LoadGraphics(Nothing)
        Dim nr As Integer = Screen(game, form, 4).HandleTimer().NewScreen
        Assert.Equal(3, nr)
        Assert.Equal(1, saved.Round)
        Assert.Equal(1, saved.Turn)
        Assert.True(saved.InTurn)
        Assert.Equal(50, saved.RegimeObj(1).SProd(0, 1))
    End Sub

    ''' <summary>
    ''' Without exactly one human regime (here none) no history screen watches the AI: the loop
    ''' starts blue's AI turn, stays on screen asking for no other screen while the AI thread
    ''' runs, and once it has ended goes on by itself to red's AI turn.
    ''' </summary>
    <Fact>
    Public Sub WithoutOneHumanTheLoopWaitsForTheAIAndGoesOn()
        Dim game As GameClass = LoopScenario()
        Dim data As DataClass = game.Data
        data.RegimeObj(0).AI = True
        Dim s As ScreenClass = Screen(game, NewForm(), 4)
        Assert.Equal(0, s.HandleTimer().NewScreen)
        Assert.Equal(0, data.Turn)
        Dim first As Thread = game.AIThread
        Assert.NotNull(first)
        Dim until As Date = Now.AddSeconds(60)
        Do While data.Turn = 0 And Now < until
            Assert.Equal(0, s.HandleTimer().NewScreen)
            Thread.Sleep(50)
        Loop
        Assert.Equal(1, data.Turn)
        Assert.Equal(1, data.Round)
        Assert.False(first.IsAlive)
        Assert.NotSame(first, game.AIThread)
        Assert.True(game.AIThread.Join(60000))
    End Sub

    ''' <summary>
    ''' Rule 843 (default 1) runs event 1 after every battle: a battle in a scenario without event 1
    ''' plays on, and where event 1 exists (setting red's regime slot 3) it runs after the battle.
    ''' The battle is fought by the 40 blue infantry event 0 puts on red's hex 3,2.
    ''' </summary>
    <Fact>
    Public Sub Rule843RunsEventOneAfterABattleWhenThereIsOne()
        For withEvent1 As Integer = 0 To 1
            Dim game As GameClass = TestGame.TwoRegimes()
            Dim data As DataClass = game.Data
            Assert.Equal(1, data.RuleVar(843))
            TestGame.AddTemplate(data, 0, 40)
            AddTurnEvent(data, 3, 0, 6, 0, 3, 2, 0)
            If withEvent1 = 1 Then AddTurnEvent(data, 3, 0, 114, 1, 3, 42)

            game.EventRelatedObj.DoCheckSpecificEvent(0)

            Assert.True(game.TempCombat.BattleFought)
            Assert.Equal(0, data.MapObj(0).HexObj(3, 2).Regime)
            Assert.Equal(If(withEvent1 = 1, 42, 0), data.RegimeObj(1).RegimeSlot(3))
        Next
    End Sub

    ''' <summary>
    ''' Two AI regimes in a row (red, then a third, green, at war with both, holding the south
    ''' with an HQ and a unit): the history screen watching red's AI goes back to the loop as soon
    ''' as red's AI has ended, keeping the replay's step; the loop starts green's AI turn and a new
    ''' history screen goes on from that step; when green is done the loop opens blue's round 2.
    ''' </summary>
    <Fact>
    Public Sub TwoAITurnsInARowAreWatchedFromOneReplay()
        Dim game As GameClass = LoopScenario()
        Dim data As DataClass = game.Data
        data.AddRegime()
        data.RegimeObj(2).Name = "Green"
        data.RegimeObj(2).AI = True
        For r As Integer = 0 To 1
            data.RegimeObj(2).RegimeRel(r) = 0
            data.RegimeObj(r).RegimeRel(2) = 0
        Next
        For x As Integer = 0 To 9
            For y As Integer = 7 To 9
                data.MapObj(0).HexObj(x, y).Regime = 2
            Next
        Next
        Dim hq2 As Integer = TestGame.AddInfantry(data, 8, 8, 2, 1)
        data.UnitObj(hq2).IsHQ = True
        Dim g As Integer = TestGame.AddInfantry(data, 5, 7, 2, 20)
        data.UnitObj(g).HQ = hq2
        Dim form As Form1 = NewForm()
        Dim nr As Integer = TickUntilNewScreen(EndBluesFirstTurn(game, form), 60)
        Assert.Equal(4, nr)
        Assert.Equal(1, data.Turn)
        Dim kept As Integer = game.EditObj.LastHistoryStep
        Assert.True(kept > -1)
        Dim owner As MapMatrix2 = game.EditObj.HisOwner(0).Clone()

        nr = Screen(game, form, nr).HandleTimer().NewScreen
        Assert.Equal(6, nr)
        Assert.Equal(2, data.Turn)
        Dim s As ScreenClass = Screen(game, form, nr)
        ' The kept step is taken (a step 0, when red's AI ended before the first replay step,
        ' leaves nothing to replay).
        If kept > 0 Then Assert.Equal(-1, game.EditObj.LastHistoryStep)
        For x As Integer = 0 To 9
            For y As Integer = 0 To 9
                Assert.Equal(owner.Value(x, y), game.EditObj.HisOwner(0).Value(x, y))
            Next
        Next

        nr = TickUntilNewScreen(s, 60)
        Assert.Equal(4, nr)
        Assert.False(data.UnitObj(g).X = 5 And data.UnitObj(g).Y = 7)
        nr = Screen(game, form, nr).HandleTimer().NewScreen
        Assert.Equal(3, nr)
        Assert.Equal(2, data.Round)
        Assert.Equal(0, data.Turn)
    End Sub

    ''' <summary>
    ''' The loop's other ways on: with red asleep blue's End Turn begins blue's next round at once;
    ''' an event of red's turn that quits the game sends the loop back to the first screen with a
    ''' fresh game.
    ''' </summary>
    <Fact>
    Public Sub SleepingRegimesAreSkippedAndAQuitEventEndsTheGame()
        Dim game As GameClass = LoopScenario()
        game.Data.RegimeObj(1).Sleep = True
        Dim s As ScreenClass = EndBluesFirstTurn(game, NewForm())
        Assert.IsType(Of PlayScreenClass)(s)
        Assert.Equal(0, game.Data.Turn)
        Assert.Equal(2, game.Data.Round)

        game = LoopScenario()
        Dim data As DataClass = game.Data
        data.RegimeObj(1).AI = False
        AddTurnEvent(data, 1, 1, 154)
        s = EndBluesFirstTurn(game, NewForm())
        Assert.IsType(Of FirstScreenClass)(s)
        Assert.NotSame(data, game.Data)
        Assert.False(game.EditObj.DoQuit)
        Assert.True(game.EditObj.ShowInitialMenu)
    End Sub

    ''' <summary>
    ''' Red's AI turn on a map without areas (nor locations or VP to make them from), where the
    ''' AI's strategy search finds no plan: the turn ends and the loop opens blue's round 2.
    ''' </summary>
    <Fact>
    Public Sub AITurnOnAMapWithoutAreasEnds()
        Dim game As GameClass = TestGame.TwoRegimes()
        Dim data As DataClass = game.Data
        data.UseAI = 1
        data.RegimeObj(1).AI = True
        For mt As Integer = 0 To 19
            data.LandscapeTypeObj(0).MoveCost(mt) = 20
            data.RoadTypeObj(0).MoveCostOverrule(mt) = 10
        Next
        For r As Integer = 0 To 1
            Dim hq As Integer = TestGame.AddInfantry(data, 1 + 5 * r, 2, r, 1)
            data.UnitObj(hq).IsHQ = True
            data.UnitObj(r).HQ = hq
        Next
        Dim form As Form1 = NewForm()
        Dim nr As Integer = TickUntilNewScreen(EndBluesFirstTurn(game, form), 60)
        Assert.Equal(4, nr)
        Assert.Equal(3, Screen(game, form, nr).HandleTimer().NewScreen)
        Assert.Equal(2, data.Round)
    End Sub

    ''' <summary>
    ''' While the AI thread records its steps (HistoryAddHex, 2000 of them here) the history
    ''' screen's timer counts them (GetRegimeHistoryTotSteps) from the UI thread: every count it
    ''' reads is whole.
    ''' </summary>
    <Fact>
    Public Sub HistoryCanBeCountedWhileTheAIRecordsIt()
        Dim game As GameClass = TestGame.TwoRegimes()
        Dim data As DataClass = game.Data
        Dim recorder As New Thread(Sub()
                                       For i As Integer = 1 To 2000
                                           data.StepNr += 1
                                           game.HandyFunctionsObj.HistoryAddHex(2, 2, 0, 0, -1, -1, -1, Nothing, -1, "", -1)
                                       Next
                                   End Sub)
        recorder.Start()
        Do While recorder.IsAlive
            game.HandyFunctionsObj.GetRegimeHistoryTotSteps(0)
        Loop
        Assert.Equal(2000, game.HandyFunctionsObj.GetRegimeHistoryTotSteps(0))
    End Sub
End Class
