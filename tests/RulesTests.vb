''' <summary>
''' The game's rules: movement along the predicted reach, battles and diplomacy.
''' </summary>
Public Class RulesTests
    ''' <summary>
    ''' TwoRegimes with passable land (20 AP a step), fog of war and shroud on, regime 0 to move and
    ''' both regimes' recon and ZOC worked out as at the start of the game. The scenario has no
    ''' events, so rule 843 (event to check after a move or battle) is off.
    ''' </summary>
    Private Function MoveScenario() As GameClass
        Dim game As GameClass = TestGame.TwoRegimes()
        Dim data As DataClass = game.Data
        data.RuleVar(843) = 0
        data.LandscapeTypeObj(0).MoveCost(0) = 20
        data.FOWOn = True
        data.ShrowdOn = True
        data.Turn = 0
        game.ProcessingObj.SetInitialReconAndZOC(0)
        game.ProcessingObj.SetInitialReconAndZOC(1)
        Return game
    End Function

    ''' <summary>Predicts the reach of unit unr and moves it to (x, y), as the AI does.</summary>
    Private Function MoveTo(ByVal game As GameClass, ByVal unr As Integer, ByVal x As Integer, ByVal y As Integer) As OrderResult
        Dim u As UnitClass = game.Data.UnitObj(unr)
        game.HandyFunctionsObj.MakeMovePrediction(unr, u.X, u.Y, 0, True, False, False, False, False, 0, False, True, False, False, False, False, False, -1)
        Return game.ProcessingObj.ExecuteMovement(unr, u.X, u.Y, 0, x, y, 0)
    End Function

    ''' <summary>
    ''' Units on plain land hide from less than 100 recon points above the minimum, so a unit of 40
    ''' men sees none of the enemy next to it.
    ''' </summary>
    Private Sub HideUnits(ByVal game As GameClass)
        game.Data.LandscapeTypeObj(0).HidePts = 100
    End Sub

    ''' <summary>Lets units attack hex (x, y) as the AI does and returns the battle.</summary>
    Private Function Attack(ByVal game As GameClass, ByVal x As Integer, ByVal y As Integer, ByVal attacktype As Integer, ByVal ParamArray units() As Integer) As CombatClass
        Dim target As New Coordinate
        target.x = x : target.y = y : target.map = 0
        game.TempCombat = New CombatClass(game)
        game.EditObj.TempUnitList = New UnitList
        For Each u As Integer In units
            game.EditObj.TempUnitList.add(u, -1)
        Next
        Dim battle As CombatClass = game.TempCombat
        battle.Init(target, 1, game.EditObj.TempUnitList, attacktype)
        battle.DoBattle()
        battle.EndBattle()
        game.TempCombat = Nothing
        Return battle
    End Function

    Private Function LastMessage(ByVal data As DataClass, ByVal regnr As Integer) As String
        Return data.RegimeObj(regnr).MessString(data.RegimeObj(regnr).MessCounter)
    End Function

    Private Sub AssertRelation(ByVal data As DataClass, ByVal rel As Integer, ByVal r1 As Integer, ByVal r2 As Integer)
        Assert.Equal(rel, data.RegimeObj(r1).RegimeRel(r2))
        Assert.Equal(rel, data.RegimeObj(r2).RegimeRel(r1))
    End Sub

    ' ---- Movement ----

    <Fact>
    Public Sub MoveFollowsReachPaysApAndCarriesReconAndZoc()
        Dim game As GameClass = MoveScenario()
        Dim data As DataClass = game.Data
        data.SFObj(0).Qty = 40
        game.ProcessingObj.SetInitialReconAndZOC(0)
        Dim hexes As MapClass = data.MapObj(0)
        Assert.Equal(0, hexes.HexObj(5, 5).SeeNow(0))
        Assert.Equal(10, hexes.HexObj(4, 1).ReconPts(0))
        Assert.Equal(40, hexes.HexObj(2, 2).ZOCPts(0))
        Dim steps As Integer = data.RegimeObj(0).HistoryStepCounter

        Dim res As OrderResult = MoveTo(game, 0, 2, 5)

        Assert.True(res.OK)
        ' Three steps of 20 AP, the first into the enemy unit's ZOC (RuleVar 323 = 1).
        Assert.Equal(61, game.EditObj.TempValue(0).Value(2, 5))
        Assert.Equal(39, data.SFObj(0).Ap)
        Assert.Equal(2, data.UnitObj(0).X)
        Assert.Equal(5, data.UnitObj(0).Y)
        Assert.Equal(-1, hexes.HexObj(2, 2).UnitCounter)
        Assert.Equal(0, hexes.HexObj(2, 5).UnitList(0))
        Assert.True(data.UnitObj(0).DidMove)
        ' ZOC left the start hex and sits on the new one; it takes the empty enemy hexes next to it.
        Assert.Equal(0, hexes.HexObj(2, 2).ZOCPts(0))
        Assert.Equal(40, hexes.HexObj(2, 5).ZOCPts(0))
        Assert.Equal(0, hexes.HexObj(3, 5).Regime)
        Assert.Equal(1, hexes.HexObj(3, 2).Regime)
        ' Recon (40 points, a quarter at two steps, 0.05 at three) comes into sight three steps
        ' from the new hex and leaves the hexes near the old one.
        Assert.Equal(2, hexes.HexObj(5, 5).ReconPts(0))
        Assert.Equal(1, hexes.HexObj(5, 5).SeeNow(0))
        Assert.Equal(0, hexes.HexObj(4, 1).ReconPts(0))
        Assert.True(data.RegimeObj(0).HistoryStepCounter > steps)
    End Sub

    <Fact>
    Public Sub MoveRunsIntoHiddenEnemyAndTheAiFightsIt()
        Dim game As GameClass = MoveScenario()
        Dim data As DataClass = game.Data
        HideUnits(game)
        ' 40 men: 10 shots a round can't wipe them out before they break off at half.
        data.SFObj(0).Qty = 40
        Dim hidden As Integer = TestGame.AddInfantry(data, 2, 3, 1, 10)
        game.ProcessingObj.SetInitialReconAndZOC(0)
        Assert.Equal(0, game.HandyFunctionsObj.CanWeSeeUnit(hidden, 0))

        ' The reach leads straight through the unseen unit; the mover stops in front of it, pays
        ' nothing, and the hex is revealed.
        Dim res As OrderResult = MoveTo(game, 0, 2, 4)
        Assert.Equal(2, data.UnitObj(0).X)
        Assert.Equal(2, data.UnitObj(0).Y)
        Assert.Equal(100, data.SFObj(0).Ap)
        Assert.Equal(0, res.BattleUnit)
        Assert.Equal(2, res.BattleX)
        Assert.Equal(3, res.BattleY)
        Assert.Equal(999, data.MapObj(0).HexObj(2, 3).MaxRecon)
        Assert.False(data.UnitObj(0).DidAttack)

        ' The AI's unit attacks at once.
        data.RegimeObj(0).AI = True
        MoveTo(game, 0, 2, 4)
        Assert.Equal(2, data.UnitObj(0).Y)
        Assert.True(data.UnitObj(0).DidAttack)
        Dim st As HistoryStepClass = data.RegimeObj(0).HistoryStep(data.RegimeObj(0).HistoryStepCounter)
        Assert.Equal(1, st.AttackOtherType)
        Assert.Equal(2, st.X)
        Assert.Equal(3, st.Y)
    End Sub

    <Fact>
    Public Sub MoveTakesEnemyHexesOnTheWayButNotThoseOfRegimesAtPeace()
        Dim game As GameClass = MoveScenario()
        Dim data As DataClass = game.Data
        Dim hexes As MapClass = data.MapObj(0)
        ' No hex is taken by ZOC here, only by entering it.
        data.RuleVar(307) = 1000
        Dim raider As Integer = TestGame.AddInfantry(data, 4, 0, 0, 10)
        data.AddLocType()
        data.AddLoc(4, 2, 0)
        hexes.HexObj(4, 2).Location = 0
        data.LocObj(0).HQ = 1
        data.LocObj(0).ProdPercent(0) = 50

        MoveTo(game, raider, 4, 3)
        Assert.Equal(3, data.UnitObj(raider).Y)
        Assert.Equal(0, hexes.HexObj(4, 1).Regime)
        Assert.Equal(0, hexes.HexObj(4, 2).Regime)
        ' The town on the way is taken: no HQ, nothing in production.
        Assert.Equal(-1, data.LocObj(0).HQ)
        Assert.Equal(0, data.LocObj(0).ProdPercent(0))
        Assert.Equal(0, hexes.HexObj(4, 3).Regime)
        Assert.Equal(1, hexes.HexObj(5, 2).Regime)
        Assert.Equal(1, hexes.HexObj(4, 4).Regime)

        game.ProcessingObj.MakePeace(0, 1, True)
        data.SFObj(data.UnitObj(raider).SFList(0)).Ap = 100
        MoveTo(game, raider, 4, 6)
        Assert.Equal(6, data.UnitObj(raider).Y)
        Assert.Equal(1, hexes.HexObj(4, 4).Regime)
        Assert.Equal(1, hexes.HexObj(4, 6).Regime)
    End Sub

    <Fact>
    Public Sub ZocTakesAnEmptyEnemyTownAsMovingInWould()
        Dim game As GameClass = MoveScenario()
        Dim data As DataClass = game.Data
        data.SFObj(0).Qty = 40
        game.ProcessingObj.SetInitialReconAndZOC(0)
        data.AddItemType()
        data.AddLocType()
        data.AddLoc(3, 5, 0)
        data.MapObj(0).HexObj(3, 5).Location = 0
        data.LocObj(0).HQ = 1
        data.LocObj(0).Production(0) = 0
        data.LocObj(0).ProdPercent(0) = 40

        MoveTo(game, 0, 2, 5)

        Assert.Equal(0, data.MapObj(0).HexObj(3, 5).Regime)
        Assert.Equal(-1, data.LocObj(0).HQ)
        Assert.Equal(-1, data.LocObj(0).Production(0))
        Assert.Equal(0, data.LocObj(0).ProdPercent(0))
    End Sub

    ''' <summary>
    ''' The AI's route predictions stop at seen enemies: an enemy-held hex is out of reach, but it
    ''' may end a path when it is the target (NewAIClass.MakeAdvanceAxisMatrix) or with argument 21
    ''' (NewAIClass's distances to area centres), and no path goes on through it.
    ''' </summary>
    <Fact>
    Public Sub AiRoutePredictionEndsAtTheEnemyButNeverPassesIt()
        Dim game As GameClass = MoveScenario()
        Dim hf As HandyFunctionsClass = game.HandyFunctionsObj
        Dim tv As MapMatrix2
        hf.MakeMovePrediction2(0, 0, 0, 600, 2, 2, 0, True, False, False, True, False, False, False, False, False, False, False, 0, False, False, False, False, -1, -1, -1, -1, 0, 9999, -1, 0)
        Assert.Equal(9999, game.EditObj.TempValue(0).Value(3, 2))

        hf.MakeMovePrediction2(0, 0, 0, 600, 2, 2, 0, True, False, False, True, False, False, False, False, False, False, False, 0, False, True, False, False, -1, -1, -1, -1, 0, 9999, -1, 0)
        tv = game.EditObj.TempValue(0)
        Assert.True(tv.Value(3, 2) < 9999)
        Assert.True(tv.Value(4, 2) < 9999)
        For x As Integer = 0 To 9
            For y As Integer = 0 To 9
                Dim c As Coordinate = game.EditObj.TempCameFrom(0).Value(x, y)
                Assert.False(c.onmap And c.x = 3 And c.y = 2)
            Next
        Next

        hf.MakeMovePrediction2(0, 0, 0, 600, 0, 2, 0, True, False, False, True, True, True, False, False, False, False, False, 0, False, False, False, False, -1, 3, 2, 0, 0, 9999, -1, 0)
        Assert.True(game.EditObj.TempValue(0).Value(3, 2) < 9999)
        Assert.Equal(2, game.EditObj.TempCameFrom(0).Value(3, 2).x)
    End Sub

    <Fact>
    Public Sub AlliesShareTheMoversReconUnderRule328()
        Dim game As GameClass = MoveScenario()
        Dim data As DataClass = game.Data
        data.RuleVar(328) = 1
        data.AddRegime()
        game.ProcessingObj.MakeAlliance(0, 2, True)
        data.SFObj(0).Qty = 40
        game.ProcessingObj.SetInitialReconAndZOC(0)
        game.ProcessingObj.SetInitialReconAndZOC(2)
        Dim hexes As MapClass = data.MapObj(0)
        Assert.Equal(10, hexes.HexObj(4, 1).ReconPts(2))
        Assert.Equal(0, hexes.HexObj(5, 5).SeeNow(2))

        MoveTo(game, 0, 2, 5)

        Assert.Equal(0, hexes.HexObj(4, 1).ReconPts(2))
        Assert.Equal(2, hexes.HexObj(5, 5).ReconPts(2))
        Assert.Equal(1, hexes.HexObj(5, 5).SeeNow(2))
        ' Zones of control stay the mover's own.
        Assert.Equal(0, hexes.HexObj(2, 5).ZOCPts(2))
    End Sub

    ' ---- Battles ----

    <Fact>
    Public Sub LandAttackKillsOnBothSidesTakesHexAndIsWrittenForReplay()
        Dim game As GameClass = MoveScenario()
        Dim data As DataClass = game.Data
        ' One hit point each: nearly every shot kills, so both sides lose men in the first round.
        data.SFTypeObj(0).HitPoints(0) = 1
        data.SFTypeObj(0).HitPointsDef(0) = 1
        data.SFObj(0).Qty = 30
        data.SFObj(1).Qty = 3
        Dim steps0 As Integer = data.RegimeObj(0).HistoryStepCounter
        Dim steps1 As Integer = data.RegimeObj(1).HistoryStepCounter

        Dim battle As CombatClass = Attack(game, 3, 2, 2, 0)

        Assert.Equal(0, battle.WinnerRegime)
        Assert.True(battle.Conquered)
        ' The defender is destroyed and removed, the hex is regime 0's.
        Assert.Equal(0, data.UnitCounter)
        Assert.Equal(0, data.SFCounter)
        Assert.Equal(-1, data.MapObj(0).HexObj(3, 2).UnitCounter)
        Assert.Equal(0, data.MapObj(0).HexObj(3, 2).Regime)
        Dim lost As Integer = 30 - data.SFObj(0).Qty
        Assert.InRange(lost, 1, 3)
        ' Both regimes get the battle step for the replay, with the losses of each side.
        For r As Integer = 0 To 1
            Dim before As Integer = If(r = 0, steps0, steps1)
            Assert.Equal(before + 1, data.RegimeObj(r).HistoryStepCounter)
            Dim st As HistoryStepClass = data.RegimeObj(r).HistoryStep(data.RegimeObj(r).HistoryStepCounter)
            Assert.Equal(3, st.X)
            Assert.Equal(2, st.Y)
            Assert.Equal(data.StepNr, st.StepNr)
            Assert.Equal(2, st.AttackOtherType)
            Assert.Equal(1, st.AttackDirection(5))
            Assert.Equal(0, st.AttackDirection(0))
            Assert.Equal(0, st.Ownership)
            Assert.Equal(0, st.LossRegimeWin)
            Assert.Equal(0, st.LossAttReg)
            Assert.Equal(1, st.LossDefReg)
            Assert.Equal(1, st.LossCounter)
            For k As Integer = 0 To 1
                If st.LossAttacker(k) = 1 Then
                    Assert.Equal(lost, st.LossDEAD(k))
                    Assert.Equal(30 - lost, st.LossOK(k))
                Else
                    Assert.Equal(3, st.LossDEAD(k))
                    Assert.Equal(0, st.LossOK(k))
                End If
            Next
        Next
    End Sub

    <Fact>
    Public Sub DestroyedDefenderTakesItsZocAlong()
        Dim game As GameClass = MoveScenario()
        Dim data As DataClass = game.Data
        data.SFTypeObj(0).HitPointsDef(0) = 1
        data.SFObj(0).Qty = 30
        data.SFObj(1).Qty = 3
        game.ProcessingObj.SetInitialReconAndZOC(1)
        Dim hexes As MapClass = data.MapObj(0)
        Assert.Equal(3, hexes.HexObj(4, 2).ZOCPts(1))

        Attack(game, 3, 2, 2, 0)

        Assert.Equal(0, data.UnitCounter)
        For x As Integer = 0 To 9
            For y As Integer = 0 To 9
                Assert.Equal(0, hexes.HexObj(x, y).ZOCPts(1))
            Next
        Next
    End Sub

    <Fact>
    Public Sub HexTakenInBattleIsCapturedAsByMovingIn()
        Dim game As GameClass = MoveScenario()
        Dim data As DataClass = game.Data
        data.SFTypeObj(0).HitPointsDef(0) = 1
        data.SFObj(0).Qty = 30
        data.SFObj(1).Qty = 3
        data.AddRegime()
        game.ProcessingObj.MakeAlliance(0, 2, True)
        ' Rule 840 (on by default): the hex first belonged to the ally.
        data.MapObj(0).HexObj(3, 2).OrigOwner = 2
        data.AddItemType()
        data.AddItemType()
        data.AddLocType()
        data.LocTypeObj(0).AutoProd = 0
        data.AddLoc(3, 2, 0)
        data.MapObj(0).HexObj(3, 2).Location = 0
        data.LocObj(0).HQ = 1
        data.LocObj(0).Production(0) = 0
        data.LocObj(0).Production(1) = 1
        data.LocObj(0).ProdPercent(0) = 40
        data.LocObj(0).ProdPercent(1) = 60

        Dim battle As CombatClass = Attack(game, 3, 2, 2, 0)

        Assert.True(battle.Conquered)
        Assert.Equal(2, data.MapObj(0).HexObj(3, 2).Regime)
        ' The town loses its HQ and production; its type's AutoProd starts again.
        Assert.Equal(-1, data.LocObj(0).HQ)
        Assert.Equal(0, data.LocObj(0).Production(0))
        Assert.Equal(100, data.LocObj(0).ProdPercent(0))
        Assert.Equal(-1, data.LocObj(0).Production(1))
        Assert.Equal(0, data.LocObj(0).ProdPercent(1))
    End Sub

    <Fact>
    Public Sub ArtilleryStrikeIsOneRoundWithoutReturnFireAndNeverTakesTheHex()
        Dim game As GameClass = MoveScenario()
        Dim data As DataClass = game.Data
        data.AddSFType()
        With data.SFTypeObj(1)
            .Name = "Artillery"
            .ArtRange = 2
            .AttackArt(0) = 100
            .Attacks = 1
            .HitPoints(0) = 1
            .PowerPts = 1
        End With
        data.SFTypeObj(0).HitPointsDef(0) = 1
        data.SFObj(1).Qty = 3
        Dim guns As Integer = TestGame.AddInfantry(data, 1, 2, 0, 30)
        data.SFObj(data.UnitObj(guns).SFList(0)).Type = 1

        Dim battle As CombatClass = Attack(game, 3, 2, 11, guns)

        Assert.Equal(1, battle.RoundsFought)
        Assert.Equal(0, battle.WinnerRegime)
        Assert.False(battle.Conquered)
        ' No return fire: the guns lose nobody. (Unit 1 is the guns now that the defender is gone.)
        Assert.Equal(30, data.SFObj(data.UnitObj(1).SFList(0)).Qty)
        Assert.Equal(10, data.SFObj(data.UnitObj(0).SFList(0)).Qty)
        Assert.Equal(1, data.UnitCounter)
        Assert.Equal(-1, data.MapObj(0).HexObj(3, 2).UnitCounter)
        Assert.Equal(1, data.MapObj(0).HexObj(3, 2).Regime)
        Assert.Equal(11, data.RegimeObj(1).HistoryStep(data.RegimeObj(1).HistoryStepCounter).AttackOtherType)
    End Sub

    <Fact>
    Public Sub AttackAcrossRiverLosesTheRiversPenalty()
        Dim game As GameClass = MoveScenario()
        Dim data As DataClass = game.Data
        data.AddRiverType()
        Dim river As Integer = data.RiverTypeCounter
        ' This river takes all the attack power of unit group 0.
        data.RiverTypeObj(river).AttackPenalty(0) = 1
        data.MapObj(0).HexObj(3, 2).RiverType(5) = river
        data.MapObj(0).HexObj(2, 2).RiverType(2) = river
        data.SFTypeObj(0).HitPointsDef(0) = 1
        data.SFObj(0).Qty = 30

        Attack(game, 3, 2, 2, 0)

        Assert.Equal(1, data.UnitCounter)
        Assert.Equal(10, data.SFObj(data.UnitObj(1).SFList(0)).Qty)
        Assert.Equal(1, data.MapObj(0).HexObj(3, 2).Regime)

        ' Over a bridge only half the penalty (rule 5) is taken.
        data.MapObj(0).HexObj(3, 2).Bridge(5) = True
        data.MapObj(0).HexObj(2, 2).Bridge(2) = True
        data.SFObj(0).Rdn = 100
        Attack(game, 3, 2, 2, 0)
        Assert.True(data.UnitCounter = 0 OrElse data.SFObj(data.UnitObj(1).SFList(0)).Qty < 10)
    End Sub

    ' ---- Diplomacy ----

    <Fact>
    Public Sub WarPeaceAndAllianceChangeRelationsBothWays()
        Dim game As GameClass = MoveScenario()
        Dim data As DataClass = game.Data
        Dim proc As ProcessingClass = game.ProcessingObj
        data.RegimeObj(0).RegimeRel(1) = 1
        data.RegimeObj(1).RegimeRel(0) = 1
        data.RegimeObj(1).RegimeOffer(0) = 2

        Dim res As OrderResult = proc.DeclareWar(0, 1)
        Assert.True(res.OK)
        AssertRelation(data, 0, 0, 1)
        Assert.Equal(0, data.RegimeObj(1).RegimeOffer(0))
        Assert.Equal("Blue declares war on Red", LastMessage(data, 1))
        res = proc.DeclareWar(1, 0)
        Assert.False(res.OK)
        Assert.Equal("Already at war", res.ErrorString)

        Assert.True(proc.MakePeace(1, 0).OK)
        AssertRelation(data, 1, 0, 1)
        Assert.Equal("Red makes peace with Blue", LastMessage(data, 0))
        Assert.Equal("Already at peace", proc.MakePeace(0, 1).ErrorString)

        Assert.True(proc.MakeAlliance(0, 1).OK)
        AssertRelation(data, 2, 0, 1)
        Assert.Equal("Already Allied", proc.MakeAlliance(1, 0).ErrorString)

        Assert.True(proc.DeclareWar(1, 0, True).OK)
        AssertRelation(data, 0, 0, 1)
        Assert.Equal("Blue makes alliance with Red", LastMessage(data, 0))
    End Sub

    <Fact>
    Public Sub RelationsCarryToVassals()
        Dim game As GameClass = MoveScenario()
        Dim data As DataClass = game.Data
        data.AddRegime()
        data.RegimeObj(2).Name = "Vassal"
        data.RegimeObj(2).UberRegime = 0
        Dim a, b As Integer
        For a = 0 To 2
            For b = 0 To 2
                If a <> b Then data.RegimeObj(a).RegimeRel(b) = 1
            Next
        Next
        data.RegimeObj(0).RegimeRel(2) = 2
        data.RegimeObj(2).RegimeRel(0) = 2

        game.ProcessingObj.DeclareWar(0, 1, True)
        AssertRelation(data, 0, 2, 1)
        AssertRelation(data, 2, 0, 2)
        ' Either side may ask: the other side's vassals follow too.
        game.ProcessingObj.MakePeace(1, 0, True)
        AssertRelation(data, 1, 2, 1)
        game.ProcessingObj.MakeAlliance(0, 1, True)
        AssertRelation(data, 2, 2, 1)
    End Sub

    <Fact>
    Public Sub WarDeclaredAmongMixedTroopsFightsAndSeizesHexes()
        Dim game As GameClass = MoveScenario()
        Dim data As DataClass = game.Data
        data.RegimeObj(0).RegimeRel(1) = 1
        data.RegimeObj(1).RegimeRel(0) = 1
        data.SFTypeObj(0).HitPointsDef(0) = 1
        TestGame.AddInfantry(data, 5, 5, 0, 10)
        TestGame.AddInfantry(data, 7, 7, 0, 30)
        TestGame.AddInfantry(data, 7, 7, 1, 3)
        TestGame.AddInfantry(data, 0, 8, 1, 10)
        game.ProcessingObj.SetInitialReconAndZOC(0)
        game.ProcessingObj.SetInitialReconAndZOC(1)

        Dim res As OrderResult = game.ProcessingObj.DeclareWar(0, 1, True)

        Assert.True(res.OK)
        Assert.Equal("1", res.ErrorString)
        ' The declarer's lone unit in enemy land takes its hex, and so does the enemy's in the
        ' declarer's land.
        Assert.Equal(0, data.MapObj(0).HexObj(5, 5).Regime)
        Assert.Equal(1, data.MapObj(0).HexObj(0, 8).Regime)
        ' Where both stood, the declarer's troops attacked, destroyed the 3 men and took the hex.
        Assert.Equal(4, data.UnitCounter)
        Assert.Equal(0, data.MapObj(0).HexObj(7, 7).UnitCounter)
        Assert.Equal(0, data.MapObj(0).HexObj(7, 7).Regime)
        Dim battles As Integer = 0
        For i As Integer = 0 To data.RegimeObj(1).HistoryStepCounter
            With data.RegimeObj(1).HistoryStep(i)
                If .AttackOtherType = 31 And .X = 7 And .Y = 7 And .LossRegimeWin = 0 Then battles += 1
            End With
        Next
        Assert.Equal(1, battles)
    End Sub
End Class
