''' <summary>
''' The start-of-turn routines of ProcessingClass for the regime whose turn it is: production and
''' supply, the unit routines (AP penalty, AP, readiness, entrenchment, morale, training),
''' reinforcement and location repair, recon and ZOC conquest, and cards, auto events, models and
''' the winner check.
''' </summary>
Public Class TurnRoutineTests

    ''' <summary>An HQ of the regime at x, y with no troops of its own.</summary>
    Private Shared Function AddHQ(ByVal data As DataClass, ByVal x As Integer, ByVal y As Integer, ByVal regime As Integer) As Integer
        Dim unr As Integer = data.AddUnit(x, y, 0)
        data.UnitObj(unr).Regime = regime
        data.UnitObj(unr).IsHQ = True
        data.UnitObj(unr).Name = "HQ " & unr
        Return unr
    End Function

    ''' <summary>The plain land of TwoRegimes made passable: 30 AP a hex for every move type.</summary>
    Private Shared Sub OpenLand(ByVal data As DataClass)
        For mt As Integer = 0 To 19
            data.LandscapeTypeObj(0).MoveCost(mt) = 30
        Next
    End Sub

    Private Shared Function FirstSF(ByVal data As DataClass, ByVal unr As Integer) As SFClass
        Return data.SFObj(data.UnitObj(unr).SFList(0))
    End Function

    ''' <summary>
    ''' The next round, with every regime's per-round statistics grown to it as the turn loop does
    ''' when a round begins.
    ''' </summary>
    Private Shared Sub NextRound(ByVal data As DataClass)
        data.Round += 1
        GameLoopScreenClass.GrowStatistics(data)
    End Sub

    <Fact>
    Public Sub ProductionFillsTheHQAndSupplyReachesItsUnits()
        Dim game As GameClass = TestGame.TwoRegimes()
        Dim data As DataClass = game.Data
        OpenLand(data)
        data.Round = 1
        data.Turn = 0
        data.RuleVar(843) = 0 ' this scenario has no event to call after production
        data.SFTypeObj(0).BasicSupplyNeed = 2 ' 10 infantry store 20 supply
        Dim hq As Integer = AddHQ(data, 1, 2, 0)
        data.UnitObj(0).HQ = hq
        data.UnitObj(0).Supply = 5
        ' A sub-HQ 3 hexes (90 AP) from the HQ, and its unit 4 hexes (120 AP, past RuleVar(51) 100)
        ' from it.
        Dim subhq As Integer = AddHQ(data, 1, 5, 0)
        data.UnitObj(subhq).HQ = hq
        Dim far As Integer = TestGame.AddInfantry(data, 1, 9, 0, 10)
        data.UnitObj(far).HQ = subhq
        data.AddItemType()
        data.ItemTypeObj(0).Name = "Supply"
        data.ItemTypeObj(0).IsSupply = True
        data.AddItemType()
        data.ItemTypeObj(1).Name = "Oil"
        data.ItemTypeObj(1).IsRegimeSlot = 3
        data.ItemTypeObj(1).Multiplier = 2
        data.AddLocType()
        data.LocTypeObj(0).MaxProd = 50
        data.AddLoc(1, 2, 0)
        data.MapObj(0).HexObj(1, 2).Location = 0
        With data.LocObj(0)
            .Type = 0
            .HQ = hq
            .Production(0) = 0
            .ProdPercent(0) = 100
            .Production(1) = 1
            .ProdPercent(1) = 20
        End With

        game.ProcessingObj.LocationProduction()
        Assert.Equal(50, data.UnitObj(hq).Supply)
        Assert.Equal(50, data.UnitObj(hq).SupplyIn)
        Assert.Equal(50, data.RegimeObj(0).SProd(0, 1))
        ' 10 points make 10 items, each worth Multiplier 2 in the regime slot.
        Assert.Equal(20, data.RegimeObj(0).RegimeSlot(3))
        Assert.Equal(0, data.LocObj(0).ProdPointRemainder(0))

        ' The HQ serves unit 0's 15 and the sub-HQ's shortfall of 20 in full; the sub-HQ is
        ' debited 15 of its unit's 20 (range cut to 75 percent), and the unit gets those 15.
        game.ProcessingObj.DoSupplySystem()
        Assert.Equal(20, data.UnitObj(0).Supply)
        Assert.Equal(15, data.UnitObj(0).SupplyIn)
        Assert.Equal(15, data.UnitObj(0).SupplyInReq)
        Assert.Equal(100, data.UnitObj(0).LastSupplyPercent)
        Assert.Equal(15, data.UnitObj(hq).Supply)
        Assert.Equal(35, data.UnitObj(hq).SupplyOut)
        Assert.Equal(35, data.UnitObj(hq).SupplyReq)
        Assert.Equal(20, data.UnitObj(subhq).SupplyInReq)
        Assert.Equal(20, data.UnitObj(subhq).SupplyIn)
        Assert.Equal(5, data.UnitObj(subhq).Supply)
        Assert.Equal(15, data.UnitObj(far).Supply)
        Assert.Equal(75, data.UnitObj(far).LastSupplyPercent)
        ' Regime 1's unit is not served in regime 0's turn.
        Assert.Equal(-1, data.UnitObj(1).LastSupplyPercent)

        game.ProcessingObj.LocationProductionPrognosis()
        Assert.Equal(50, data.LocObj(0).TempProdPredict(0))
        Assert.Equal(20, data.LocObj(0).TempProdPredict(1))
        Assert.Equal(20, data.RegimeObj(0).TempRegimeSlotIncrease(3))
        Assert.Equal(20, data.RegimeObj(0).RegimeSlot(3))
        Assert.Equal(15, data.UnitObj(hq).Supply) ' the forecast delivers nothing
    End Sub

    <Fact>
    Public Sub EnemyAntiSupplyInterdictsProductionAndSupply()
        Dim game As GameClass = TestGame.TwoRegimes()
        Dim data As DataClass = game.Data
        OpenLand(data)
        data.Turn = 0
        data.RuleVar(843) = 0
        data.SFTypeObj(0).BasicSupplyNeed = 2
        Dim hq As Integer = AddHQ(data, 1, 2, 0)
        data.AddItemType()
        data.ItemTypeObj(0).IsSupply = True
        data.AddLocType()
        data.LocTypeObj(0).MaxProd = 50
        data.AddLoc(1, 4, 0)
        data.MapObj(0).HexObj(1, 4).Location = 0
        data.LocObj(0).Type = 0
        data.LocObj(0).HQ = hq
        data.LocObj(0).Production(0) = 0
        data.LocObj(0).ProdPercent(0) = 100
        Dim supplied As Integer = TestGame.AddInfantry(data, 1, 4, 0, 10)
        data.UnitObj(supplied).HQ = hq
        ' 25 raiders of regime 1 reach hex 1,4 of the line from the HQ: 25 percent is lost.
        data.AddSFType()
        data.SFTypeObj(1).AntiSupplyRange = 1
        Dim raiders As Integer = TestGame.AddInfantry(data, 1, 5, 1, 25)
        FirstSF(data, raiders).Type = 1
        data.Round = 1

        game.ProcessingObj.LocationProduction()
        ' 50 made, Int(50 * 0.75) = 37 arrive and 13 are booked as lost.
        Assert.Equal(37, data.UnitObj(hq).Supply)
        Assert.Equal(13, data.RegimeObj(0).SASProdLost(0))
        Assert.Equal(13, data.MapObj(0).HexObj(1, 4).SupplyLost(0))
        Assert.Equal(13, data.MapObj(0).HexObj(1, 5).SupplyKilled(1))
        Assert.Equal(13, data.RegimeObj(1).SASKilled(1))
        Assert.Equal(0, data.LocObj(0).ProdPointRemainder(0))

        ' The HQ sends the unit's 20, of which 5 are lost on the way.
        game.ProcessingObj.DoSupplySystem()
        Assert.Equal(17, data.UnitObj(hq).Supply)
        Assert.Equal(15, data.UnitObj(supplied).Supply)
        Assert.Equal(5, data.UnitObj(supplied).SupplyLost)
        Assert.Equal(5, data.RegimeObj(0).SASSupplyLost)
        Assert.Equal(75, data.UnitObj(supplied).LastSupplyPercent)
    End Sub

    <Fact>
    Public Sub UnitRoutinesSetApReadinessEntrenchmentMoraleAndTraining()
        Dim game As GameClass = TestGame.TwoRegimes()
        Dim data As DataClass = game.Data
        Dim p As ProcessingClass = game.ProcessingObj
        data.Turn = 0
        data.SFTypeObj(0).BasicSupplyNeed = 2
        data.SFTypeObj(0).EntrenchPower = 10
        data.LandscapeTypeObj(0).DefBonus(0) = 5
        data.LandscapeTypeObj(0).DefBonusMax(0) = 25
        ' Unit 0 has 15 of the 20 supply it uses; unit 2 has none.
        data.UnitObj(0).Supply = 15
        With FirstSF(data, 0)
            .Rdn = 70 : .Mor = 20 : .Xp = 10 : .CurrentEntrench = 0
        End With
        Dim u2 As Integer = TestGame.AddInfantry(data, 1, 1, 0, 10)
        With FirstSF(data, u2)
            .Rdn = 100 : .Mor = 45 : .Xp = 25 : .CurrentEntrench = 20
        End With
        ' Unit 0's HQ next door: staff of 10 points for its 10 power points (100 percent) and a
        ' commander of staff size 10 with MoraleMod 20.
        data.AddSFType()
        data.SFTypeObj(1).Name = "Staff"
        data.SFTypeObj(1).StaffPts = 1
        Dim hq As Integer = AddHQ(data, 1, 2, 0)
        Dim staff As Integer = data.AddSF(hq)
        data.SFObj(staff).Type = 1
        data.SFObj(staff).Qty = 10
        data.AddHistoricalUnit()
        data.HistoricalUnitObj(0).StaffSize = 10
        data.HistoricalUnitObj(0).MoraleMod = 20
        data.UnitObj(hq).Historical = 0
        data.UnitObj(0).HQ = hq
        Dim given As Integer = AddHQ(data, 0, 0, 0)
        data.UnitObj(given).UnitIsGiven = True
        data.UnitObj(given).SupplyConsume = 50
        data.UnitObj(u2).DidMove = True
        data.MapObj(0).HexObj(1, 1).APPenalty(0) = 7
        data.MapObj(0).HexObj(1, 1).BattleStack(0) = 3

        p.InitialAPPenalty(0, True)
        Assert.Equal(0, data.MapObj(0).HexObj(1, 1).APPenalty(0))
        Assert.Equal(0, data.MapObj(0).HexObj(1, 1).BattleStack(0))
        Assert.Equal(CInt(data.RuleVar(4)), data.MapObj(0).HexObj(5, 5).APPenalty(0))
        Assert.False(data.UnitObj(u2).DidMove)

        p.ApToSf()
        ' Unit 0: 15 supply is all spent; the base need of 10 is covered, so readiness recovers by
        ' RuleVar(59) 30 times (15 - 10) / (20 - 10): 70 + 15. AP = 85 / 2 + 100 / 2.
        Assert.Equal(0, data.UnitObj(0).Supply)
        Assert.Equal(100, data.UnitObj(0).SupplyConsume)
        Assert.Equal(85, FirstSF(data, 0).Rdn)
        Assert.Equal(92, FirstSF(data, 0).Ap)
        ' Unit 2: nothing covered, readiness loses RuleVar(61) 40 percent and AP is half of it.
        Assert.Equal(0, data.UnitObj(u2).SupplyConsume)
        Assert.Equal(60, FirstSF(data, u2).Rdn)
        Assert.Equal(30, FirstSF(data, u2).Ap)
        Assert.Equal(100, data.UnitObj(given).SupplyConsume)
        Assert.Equal(100, FirstSF(data, 1).Ap)

        p.DoEntrench(0)
        Assert.Equal(10, FirstSF(data, 0).CurrentEntrench)
        Assert.Equal(25, FirstSF(data, u2).CurrentEntrench)
        Assert.Equal(0, FirstSF(data, 1).CurrentEntrench)

        ' Base morale 50: recovery CInt(0.25 * 50) = 12, with the HQ times 1 + RuleVar(141) 0.25 +
        ' MoraleMod 0.2 (17), then times readiness, capped at the base.
        p.DoMorale(0)
        Assert.Equal(34, FirstSF(data, 0).Mor)
        Assert.Equal(50, FirstSF(data, u2).Mor)
        Assert.Equal(100, FirstSF(data, 1).Mor)

        ' Xp under half of RuleVar(63) 40 gains RuleVar(64) 10, under three quarters half of it;
        ' the commander's full staff doubles unit 0's gain.
        p.DoTraining(0)
        Assert.Equal(30, FirstSF(data, 0).Xp)
        Assert.Equal(30, FirstSF(data, u2).Xp)
        Assert.Equal(50, FirstSF(data, 1).Xp)
        Assert.False(data.UnitObj(given).UnitIsGiven)

        ' A port at 30 of 80 structural points caps its ships' readiness at 37, not the infantry's.
        data.AddLocType()
        data.LocTypeObj(0).IsPort = True
        data.LocTypeObj(0).StructuralPts = 80
        data.AddLoc(6, 6, 0)
        data.LocObj(0).Type = 0
        data.LocObj(0).StructuralPts = 30
        data.MapObj(0).HexObj(6, 6).Location = 0
        data.AddSFType()
        data.SFTypeObj(2).Theater = 1
        Dim fleet As Integer = TestGame.AddInfantry(data, 6, 6, 1, 2)
        Dim ship As Integer = data.AddSF(fleet)
        data.SFObj(ship).Type = 2
        data.SFObj(ship).Qty = 1
        data.SFObj(ship).Rdn = 90
        FirstSF(data, fleet).Rdn = 90
        p.MaxReadinessRule(fleet)
        Assert.Equal(37, data.SFObj(ship).Rdn)
        Assert.Equal(90, FirstSF(data, fleet).Rdn)
    End Sub

    <Fact>
    Public Sub HQReinforcesItsUnitToTheTemplateAndLocationsRecover()
        Dim game As GameClass = TestGame.TwoRegimes()
        Dim data As DataClass = game.Data
        OpenLand(data)
        data.Turn = 0
        data.RuleVar(843) = 0 ' this scenario has no event to call after a transfer
        data.RuleVar(339) = 60 ' reinforcement reach
        Dim hq As Integer = AddHQ(data, 1, 2, 0)
        Dim pool As Integer = data.AddSF(hq)
        data.SFObj(pool).Type = 0
        data.SFObj(pool).Qty = 10
        data.SFObj(pool).Ap = 100
        ' The template: a predefined unit of 10 infantry, reached through historical unit 0.
        Dim template As Integer = data.AddUnit(-1, -1, 0)
        data.UnitObj(template).PreDef = 0
        Dim tsf As Integer = data.AddSF(template)
        data.SFObj(tsf).Type = 0
        data.SFObj(tsf).Qty = 10
        data.AddHistoricalUnit()
        data.HistoricalUnitObj(0).ModelMaster = 0
        data.HistoricalUnitObj(0).SubParts(0) = 0
        data.UnitObj(0).Historical = 0
        data.UnitObj(0).HistoricalSubPart = 0
        data.UnitObj(0).HQ = hq
        FirstSF(data, 0).Qty = 4

        game.ProcessingObj.DoAutoReinforce()
        Dim total As Integer = 0
        For i As Integer = 0 To data.UnitObj(0).SFCount
            total += data.SFObj(data.UnitObj(0).SFList(i)).Qty
        Next
        Assert.Equal(10, total)
        Assert.Equal(4, data.SFObj(pool).Qty)
        Assert.Equal(10, FirstSF(data, 1).Qty)

        ' Locations on regnr's hexes recover AutoRecoverPts up to the type's maximum.
        data.AddLocType()
        data.LocTypeObj(0).StructuralPts = 100
        data.LocTypeObj(0).AutoRecoverPts = 10
        Dim points() As Integer = {50, 95, 50}
        Dim xs() As Integer = {1, 0, 5}
        For i As Integer = 0 To 2
            data.AddLoc(xs(i), 5, 0)
            data.LocObj(i).Type = 0
            data.LocObj(i).StructuralPts = points(i)
        Next
        game.ProcessingObj.DoAutoRecoverLocations(0)
        Assert.Equal(60, data.LocObj(0).StructuralPts)
        Assert.Equal(100, data.LocObj(1).StructuralPts)
        Assert.Equal(50, data.LocObj(2).StructuralPts)
        ' An AI owner with RuleVar(250) 1 also gets a third of the maximum: 60 + 33.
        data.RegimeObj(1).AI = True
        game.ProcessingObj.DoAutoRecoverLocations(1)
        Assert.Equal(93, data.LocObj(2).StructuralPts)
    End Sub

    <Fact>
    Public Sub ReconIsRebuiltAndZOCTakesEmptyEnemyHexes()
        Dim game As GameClass = TestGame.TwoRegimes()
        Dim data As DataClass = game.Data
        Dim p As ProcessingClass = game.ProcessingObj
        data.Turn = 0
        data.ShrowdOn = True
        data.MapObj(0).HexObj(9, 9).ReconPts(0) = 7
        data.MapObj(0).HexObj(9, 9).SeeNow(0) = 1

        p.SetInitialReconAndZOC(1)
        p.SetInitialReconAndZOC(0)
        ' Far from regime 0's hexes and units: reset and unseen.
        Assert.Equal(0, data.MapObj(0).HexObj(9, 9).ReconPts(0))
        Assert.Equal(0, data.MapObj(0).HexObj(9, 9).SeeNow(0))
        ' An own hex without units gets the free RuleVar(8) recon.
        Assert.Equal(CInt(data.RuleVar(8)), data.MapObj(0).HexObj(0, 9).ReconPts(0))
        Assert.Equal(1, data.MapObj(0).HexObj(0, 9).SeeNow(0))
        ' The unit's hex: its recon and ZOC (10 infantry of 1 power point).
        Assert.Equal(10, data.MapObj(0).HexObj(2, 2).ReconPts(0))
        Assert.Equal(10, data.MapObj(0).HexObj(2, 2).ZOCPts(0))
        ' The enemy unit's hex is seen and remembered as regime 1's.
        Assert.Equal(1, data.MapObj(0).HexObj(3, 2).SeeNow(0))
        Assert.Equal(1, data.MapObj(0).HexObj(3, 2).LastReg(0))
        Assert.True(data.MapObj(0).CanSee)

        ' Regime 1 hexes next to regime 0's units are taken when empty and regime 0's ZOC there is at
        ' least RuleVar(40) 4 times regime 1's: next to unit 0, regime 1's unit at 3,2 holds them.
        TestGame.AddInfantry(data, 2, 7, 0, 10)
        p.SetInitialReconAndZOC(0)
        p.IntialZOCConquestCheck(0)
        Assert.Equal(0, data.MapObj(0).HexObj(3, 6).Regime)
        Assert.Equal(0, data.MapObj(0).HexObj(3, 7).Regime)
        Assert.Equal(1, data.MapObj(0).HexObj(4, 7).Regime)
        Assert.Equal(1, data.MapObj(0).HexObj(3, 1).Regime)
        Assert.Equal(1, data.MapObj(0).HexObj(3, 2).Regime)
    End Sub

    <Fact>
    Public Sub CardsAutoEventsModelsAndWinner()
        Dim game As GameClass = TestGame.TwoRegimes()
        Dim data As DataClass = game.Data
        Dim p As ProcessingClass = game.ProcessingObj

        ' Models: a template flagged for all gives each regime its own copy, with its own item type,
        ' and moves that regime's troops onto it.
        data.AddSFType()
        data.SFTypeObj(1).Name = "Tank"
        data.SFTypeObj(1).ModelInitialForAll = True
        data.AddItemType()
        data.ItemTypeObj(0).IsSFType = 1
        data.SFTypeObj(1).ModelItemType = 0
        Dim tanks(1) As Integer
        For r As Integer = 0 To 1
            tanks(r) = data.AddSF(r)
            data.SFObj(tanks(r)).Type = 1
            data.SFObj(tanks(r)).Qty = 3
        Next
        p.MakeInitialModels()
        Assert.Equal(3, data.SFTypeCounter)
        Assert.Equal(-2, data.SFTypeObj(1).ModelRegime)
        For r As Integer = 0 To 1
            Assert.Equal(r, data.SFTypeObj(2 + r).ModelRegime)
            Assert.Equal("Tank", data.SFTypeObj(2 + r).Name)
            Assert.Equal(2 + r, data.SFObj(tanks(r)).Type)
            Assert.Equal(1 + r, data.SFTypeObj(2 + r).ModelItemType)
            Assert.Equal(r, data.ItemTypeObj(1 + r).RegimeSpecific)
            Assert.Equal(2 + r, data.ItemTypeObj(1 + r).IsSFType)
        Next
        Assert.Equal(0, FirstSF(data, 0).Type)

        ' A new model in play: regime 0 names it from the list, pays TempNewCost in research
        ' points, and the statistics of the types before it are kept.
        NextRound(data)
        data.Turn = 0
        data.AddStringList()
        data.StringListObj(0).AddCol(0, "Name")
        data.StringListObj(0).Data(0, 0) = "1"
        data.StringListObj(0).Data(0, 1) = "Panther"
        data.SFTypeObj(2).ModelNameList = data.StringListObj(0).ID
        data.SFTypeObj(2).TempNewCost = 5
        data.RegimeObj(0).ResPts = 8
        data.RegimeObj(0).SKills(3, 1) = 7
        p.MakeNewSFTypeModel(2)
        Assert.Equal(4, data.SFTypeCounter)
        Assert.Equal("Panther", data.SFTypeObj(4).Name)
        Assert.Equal(2, data.SFTypeObj(4).ModelBaseModel)
        Assert.Equal(0, data.SFTypeObj(4).ModelRegime)
        Assert.Equal(4, data.ItemTypeObj(3).IsSFType)
        Assert.Equal("Panther", data.ItemTypeObj(3).Name)
        Assert.Equal(3, data.RegimeObj(0).ResPts)
        Assert.Equal(7, data.RegimeObj(0).SKills(3, 1))

        ' Cards and auto events of regime 0's historical unit (unit 2).
        data.AddActionCard()
        data.AddActionCard()
        data.AddEvent()
        With data.EventObj(0)
            .CommandCounter = 0
            .CommandList(0) = New CommandClass(0)
            .CommandList(0).type = 4 ' SetVar: regime 0 slot 7 += TempVar(4), the unit passed
            .CommandList(0).Data(0, 1) = "2"
            .CommandList(0).Data(0, 2) = "0"
            .CommandList(0).Data(0, 3) = "7"
            .CommandList(0).Data(1, 1) = "2"
            .CommandList(0).Data(2, 0) = "1"
            .CommandList(0).Data(2, 1) = "1"
            .CommandList(0).Data(2, 2) = "4"
        End With
        Dim u As Integer = TestGame.AddInfantry(data, 1, 1, 0, 5)
        data.AddHistoricalUnit()
        data.UnitObj(u).Historical = 0
        With data.HistoricalUnitObj(0)
            .DeckCardCounter = 1
            ReDim .DeckCard(1)
            ReDim .DeckChance(1)
            .DeckCard(0) = 1 : .DeckChance(0) = 100
            .DeckCard(1) = 0 : .DeckChance(1) = 0
            .AutoEventCounter = 1
            ReDim .AutoEvent(1)
            ReDim .AutoChance(1)
            .AutoEvent(0) = 0 : .AutoChance(0) = 100
            .AutoEvent(1) = 0 : .AutoChance(1) = 0
        End With
        p.DoDeckCards()
        Assert.Equal(0, data.HistoricalUnitObj(0).HandCardCounter)
        Assert.Equal(1, data.HistoricalUnitObj(0).HandCard(0))
        p.DoDeckCards() ' a card already in hand is not drawn again
        Assert.Equal(0, data.HistoricalUnitObj(0).HandCardCounter)
        p.DoAutoEvents()
        Assert.Equal(u, data.RegimeObj(0).RegimeSlot(7))

        ' Winner: the first regime whose hexes' VP reach VPWin, and it stays.
        data.MapObj(0).HexObj(1, 1).VP = 3
        data.MapObj(0).HexObj(7, 7).VP = 5
        p.CheckForWinner()
        Assert.Equal(-1, data.Winner)
        data.VPWin = 5
        p.CheckForWinner()
        Assert.Equal(1, data.Winner)
        data.MapObj(0).HexObj(1, 2).VP = 9
        p.CheckForWinner()
        Assert.Equal(1, data.Winner)
    End Sub
End Class
