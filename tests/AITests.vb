Imports System.IO

''' <summary>
''' The computer opponent: NewAIClass plans and plays a turn, and the AI rules it rests on.
''' </summary>
Public Class AITests
    ''' <summary>
    ''' TwoRegimes with regime 0 played by the AI on land that costs 20 AP a hex: the west (x below
    ''' 3) and the east as two game areas that border without roads (RuleVar 385), a town (MaxProd
    ''' 100) at the centre of each, the east one at 6,6 worth 20 VP; an HQ for each side, the blue
    ''' unit at 2,2 made strong (40) and the red one at 3,2 weak (2). No event follows moves.
    ''' </summary>
    Private Function AIScenario() As GameClass
        Dim game As GameClass = TestGame.TwoRegimes()
        Dim data As DataClass = game.Data
        data.UseAI = 1
        data.Turn = 0
        data.Round = 1
        data.RegimeObj(0).AI = True
        data.LandscapeTypeObj(0).MoveCost(0) = 20
        data.RuleVar(843) = 0
        data.RuleVar(385) = 1
        data.MapObj(0).HexObj(6, 6).VP = 20
        data.AddLocType()
        data.LocTypeObj(0).Name = "Town"
        data.LocTypeObj(0).MaxProd = 100
        data.AddLoc(0, 0, 0)
        data.MapObj(0).HexObj(0, 0).Location = 0
        data.AddLoc(6, 6, 0)
        data.MapObj(0).HexObj(6, 6).Location = 1
        Dim a As Integer
        For a = 0 To 1
            data.AddArea()
            data.AreaObj(a).Slot = 0
            data.AreaObj(a).Code = a + 1
            data.AreaObj(a).Name = If(a = 0, "West", "East")
        Next
        Dim x, y As Integer
        For x = 0 To 9
            For y = 0 To 9
                data.MapObj(0).HexObj(x, y).AreaCode(0) = If(x < 3, 1, 2)
            Next
        Next
        Dim hq0 As Integer = TestGame.AddInfantry(data, 1, 2, 0, 1)
        data.UnitObj(hq0).IsHQ = True
        Dim hq1 As Integer = TestGame.AddInfantry(data, 6, 2, 1, 1)
        data.UnitObj(hq1).IsHQ = True
        data.UnitObj(0).HQ = hq0
        data.UnitObj(1).HQ = hq1
        data.SFObj(data.UnitObj(0).SFList(0)).Qty = 40
        data.SFObj(data.UnitObj(1).SFList(0)).Qty = 2
        Return game
    End Function

    ''' <summary>Summed quantity of the sub-formations of regime reg.</summary>
    Private Function Troops(ByVal data As DataClass, ByVal reg As Integer) As Integer
        Dim u, i, n As Integer
        For u = 0 To data.UnitCounter
            If data.UnitObj(u).Regime = reg Then
                For i = 0 To data.UnitObj(u).SFCount
                    n += data.SFObj(data.UnitObj(u).SFList(i)).Qty
                Next
            End If
        Next
        Return n
    End Function

    ''' <summary>
    ''' The AI turn as the game loop's AI thread runs it (InitAI, then ExecuteAI when InitAI kept
    ''' the regime) and ends it (CloseAI): the plan sends the blue corps to attack the east
    ''' (stance 3), the blue unit moves into it and attacks through ProcessingClass and
    ''' CombatClass, red loses troops, and the turn's log is written in logs/.
    ''' </summary>
    <Fact>
    Public Sub AITurnMovesAttacksAndWritesItsLog()
        Dim game As GameClass = AIScenario()
        Dim data As DataClass = game.Data
        Dim log As String = game.AppPath & "logs/AIlog_" & Str(0) & ".txt"
        If File.Exists(log) Then File.Delete(log)
        Dim blue As UnitClass = data.UnitObj(0)

        game.NewAIObj.InitAI()
        Assert.Equal(0, game.NewAIObj.LastRegime)
        game.AIRunning = True
        game.NewAIObj.ExecuteAI()
        game.NewAIObj.CloseAI()

        Assert.False(game.AIRunning)
        Assert.Equal(2, blue.AIAttack)
        Assert.Equal(3, blue.AIAttackStyle)
        Assert.True(blue.X > 2)
        Assert.True(Troops(data, 1) < 3)
        Assert.Contains("ATTACK ON", File.ReadAllText(log))

        ' A hex beyond RuleVar(52) of supply distance keeps half its target score, less than the
        ' three quarters it keeps beyond RuleVar(51).
        Dim ai As NewAIClass = game.NewAIObj
        ai.SupplyMatrixPrognosisEasyRoads(6, 6) = CInt(data.RuleVar(51)) + 1
        Dim nearer As Integer = ai.GetTScore2(6, 6)
        ai.SupplyMatrixPrognosisEasyRoads(6, 6) = CInt(data.RuleVar(52)) + 1
        Assert.InRange(ai.GetTScore2(6, 6), 1, nearer - 1)

        ' The extra markers (ids from 10000) that fine-tuning tries lie within the unit's 100 AP.
        Dim extra As Integer = 0
        For k As Integer = 0 To ai.MarkerList.Counter
            If ai.MarkerList.Id(k) >= 10000 Then
                extra += 1
                Assert.InRange(ai.MoveMatrix(1, ai.MarkerList.Data1(k), ai.MarkerList.Data2(k)), 0, 100)
            End If
        Next
        Assert.True(extra > 0)
    End Sub

    ''' <summary>
    ''' Blue (whose turn it is) holds a town of MaxProd maxprod run by a blue HQ of 1 infantry,
    ''' the only unit in its chain (so the power-weighted pick of a unit always takes it), with all
    ''' of the town on slot 0 making rifles (the infantry's item, suited to AI role 6); blue may
    ''' build tanks (3 power points, cost 300, suited to role 10). Event 0 is the one line "AI change
    ''' production" (189) for the town: from rifles to the item that best suits role 10.
    ''' </summary>
    Private Function ProductionScenario(ByVal maxprod As Integer) As GameClass
        Dim game As GameClass = TestGame.TwoRegimes()
        Dim data As DataClass = game.Data
        data.Turn = 0
        data.AddSFType()
        data.SFTypeObj(1).Name = "Tank"
        data.SFTypeObj(1).PowerPts = 3
        data.SFTypeObj(1).AIRoleScore(10) = 100
        data.SFTypeObj(0).AIRoleScore(6) = 100
        Dim it As Integer
        For it = 0 To 1
            data.AddItemType()
            data.ItemTypeObj(it).IsSFType = it
        Next
        data.ItemTypeObj(0).Name = "Rifles"
        data.ItemTypeObj(0).ProdWeight = 100
        data.ItemTypeObj(1).Name = "Tanks"
        data.ItemTypeObj(1).ProdWeight = 300
        Dim hq As Integer = TestGame.AddInfantry(data, 1, 1, 0, 1)
        data.UnitObj(hq).IsHQ = True
        data.AddLocType()
        data.LocTypeObj(0).MaxProd = maxprod
        data.AddLoc(1, 1, 0)
        data.MapObj(0).HexObj(1, 1).Location = 0
        data.LocObj(0).HQ = hq
        data.LocObj(0).Production(0) = 0
        data.LocObj(0).ProdPercent(0) = 100
        data.AddEvent()
        data.EventObj(0).CommandCounter = 0
        data.EventObj(0).CommandList(0) = New CommandClass(0)
        With data.EventObj(0).CommandList(0)
            .type = 3
            .Data(0, 1) = "189"
            Dim a As Integer
            Dim args() As Integer = {0, 0, -1, 10}
            For a = 0 To 3
                .Data(0, 4 + a * 3) = "4"
                .Data(0, 5 + a * 3) = Trim(Str(args(a)))
            Next
        End With
        Return game
    End Function

    ''' <summary>
    ''' The AI's production change (AIClass.FindBestSuitedItemType through the event command) puts
    ''' the town on the item suited to the new role, tanks, as they take 3 turns of its 100 points;
    ''' a town of 5 points a turn would need 60, above the 30 turns allowed, so it keeps its rifles.
    ''' </summary>
    <Fact>
    Public Sub AIProductionChangePicksTheSuitedItemItCanFinish()
        Dim game As GameClass = ProductionScenario(100)
        game.EventRelatedObj.DoCheckSpecificEvent(0)
        Assert.Equal(1, game.Data.LocObj(0).Production(0))
        Assert.Equal(100, game.Data.LocObj(0).ProdPercent(0))

        game = ProductionScenario(5)
        game.EventRelatedObj.DoCheckSpecificEvent(0)
        Assert.Equal(0, game.Data.LocObj(0).Production(0))
    End Sub
End Class
