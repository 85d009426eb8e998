''' <summary>
''' The panels the play screen's menu opens (issue 13): production, building, new units, unit
''' design, change model and research, played by clicks through Form1 behind the licence check.
''' </summary>
Public Class PanelTests

    ''' <summary>
    ''' TwoRegimes with 100 PP for blue, land of 20 AP a hex, a blue HQ (1 infantry, 50 supply) at
    ''' 1,1 over unit 0, a blue town at 1,1 (100 production points, no lines yet), the items
    ''' Supply (weight 1) and Rifles (infantry, weight 10), the buildable Town type (10 PP) and a
    ''' template "Rifle Brigade" of 8 infantry. Research: Rifling (blue has it, upgrade cost 10),
    ''' Tactics (10 PP, upgrade cost 20) and Armour (500 PP). The infantry is a base type each regime
    ''' gets a model of at the start, with model names, the Rifles item and Rifling as its research
    ''' (Tactics improves it); 1 supply buys 10 production points.
    ''' </summary>
    Private Function Scenario() As DataClass
        Dim data As DataClass = TestGame.TwoRegimes().Data
        data.RegimeObj(0).ResPts = 100
        data.RuleVar(77) = 10
        For mt As Integer = 0 To 19
            data.LandscapeTypeObj(0).MoveCost(mt) = 20
        Next
        Dim hq As Integer = TestGame.AddInfantry(data, 1, 1, 0, 1)
        data.UnitObj(hq).IsHQ = True
        data.UnitObj(hq).Supply = 50
        data.UnitObj(0).HQ = hq
        data.AddItemType()
        data.ItemTypeObj(0).Name = "Supply"
        data.ItemTypeObj(0).IsSupply = True
        data.AddItemType()
        data.ItemTypeObj(1).Name = "Rifles"
        data.ItemTypeObj(1).IsSFType = 0
        data.ItemTypeObj(1).ProdWeight = 10
        data.AddLocType()
        data.LocTypeObj(0).Name = "Town"
        data.LocTypeObj(0).MaxProd = 100
        data.LocTypeObj(0).Buildable = True
        data.LocTypeObj(0).BuildgroundType(0) = True
        data.LocTypeObj(0).PPCost = 10
        data.AddLoc(1, 1, 0)
        data.MapObj(0).HexObj(1, 1).Location = 0
        data.LocObj(0).Name = "Bluetown"
        data.LocObj(0).People = 0
        data.AddHistoricalUnit()
        data.HistoricalUnitObj(0).Name = "Rifle Brigade"
        data.HistoricalUnitObj(0).SubParts(0) = 7
        TestGame.AddTemplate(data, 7, 8)
        For Each r As String In New String() {"Rifling", "Tactics", "Armour"}
            data.AddResearch()
            data.ResearchObj(data.ResearchCounter).Name = r
        Next
        data.ResearchObj(0).UpgradeCost = 10
        data.ResearchObj(1).UpgradeCost = 20
        For g As Integer = 0 To 99
            data.ResearchObj(2).PointCost(g) = 500
        Next
        data.RegimeObj(0).ResField(0) = True
        data.AddStringList()
        With data.StringListObj(0)
            .AddCol(0, "Name")
            .Data(0, 0) = "1"
            .Data(0, 1) = "Garand"
        End With
        With data.SFTypeObj(0)
            .ModelInitialForAll = True
            .ModelIsBase = True
            .ModelNameList = data.StringListObj(0).ID
            .ModelItemType = 1
            .ModelResearch(0) = 0
            .ModelSFTypeUpgrade = 1
            .ModelImproveEvent(1) = 1
        End With
        Return data
    End Function

    ''' <summary>Clicks the control of window T whose tooltip is tip.</summary>
    Private Sub Press(Of T As WindowClass)(ByVal f As PlayForm, ByVal tip As String)
        Dim p As Point = PartPoint(Of T)(f.Screeny, tip)
        Assert.True(p.X > -1, tip)
        f.ClickAt(p)
    End Sub

    Private Sub Menu(ByVal f As PlayForm, ByVal tip As String)
        Press(Of PlayMainWindowClass)(f, tip)
    End Sub

    ''' <summary>Clicks row r of the list of window T whose tooltip is tip.</summary>
    Private Sub PickRow(Of T As WindowClass)(ByVal f As PlayForm, ByVal tip As String, ByVal r As Integer)
        Dim s As ScreenClass = f.Screeny
        Dim nr As Integer = WindowOf(Of T)(s)
        Dim w As WindowClass = s.WindowList(nr)
        For i As Integer = 0 To w.SubPartCounter
            If w.SubPartList(i).Descript = tip Then
                f.ClickAt(New Point(s.WindowX(nr) + w.SubPartX(i) + 30, s.WindowY(nr) + w.SubPartY(i) + r * 16 + 8))
                Return
            End If
        Next
        Assert.True(False, tip)
    End Sub

    Private Function Panel(Of T As WindowClass)(ByVal f As PlayForm) As T
        Dim nr As Integer = WindowOf(Of T)(f.Screeny)
        Assert.True(nr > -1, GetType(T).Name)
        Return DirectCast(CObj(f.Screeny.WindowList(nr)), T)
    End Function

    ''' <summary>Ends the turn of each regime until blue plays again.</summary>
    Private Sub EndRound(ByVal f As PlayForm, ByVal data As DataClass)
        Dim round As Integer = data.Round
        For k As Integer = 0 To 1
            Dim turn As Integer = data.Turn
            Menu(f, "End your turn")
            Assert.True(PumpUntil(Function() TypeOf f.Screeny Is PlayScreenClass AndAlso data.Turn <> turn))
        Next
        Assert.Equal(round + 1, data.Round)
        Assert.Equal(0, data.Turn)
    End Sub

    ''' <summary>
    ''' Job 1: the production overview (over the map) lists blue's town; a click on it opens its
    ''' production below. Supply on line 1 and Rifles on line 2 share the town's 100 points (50
    ''' supply, 5 rifles predicted), the HQ is chosen, the overview closes; at blue's next turn the
    ''' loop's LocationProduction delivers both into the HQ.
    ''' </summary>
    <Fact>
    Public Sub ProductionLinesSetOnAnOwnLocationAreProducedForTheChosenHQ()
        Dim data As DataClass = Scenario()
        Dim f As PlayForm = Playing(data)
        Try
            Dim game As GameClass = GameOf(f)
            Dim hq As Integer = 2
            Menu(f, "Every location's production, over the map")
            Assert.Equal(-1, WindowOf(Of MapWindowClass)(f.Screeny))
            PickRow(Of ProdFlapWindowClass)(f, "Your locations: click one to set its production", 0)
            Assert.True(PumpUntil(Function() WindowOf(Of ProdWindowClass)(f.Screeny) > -1))
            Assert.True(WindowOf(Of ProdFlapWindowClass)(f.Screeny) > -1)
            Assert.Equal(1, game.SelectX)
            Assert.Equal(1, game.SelectY)

            PickRow(Of ProdWindowClass)(f, "Production lines", 0)
            PickRow(Of ProdWindowClass)(f, "Items this location can produce", 0)
            Press(Of ProdWindowClass)(f, "Produce the chosen item on the chosen line")
            PickRow(Of ProdWindowClass)(f, "Production lines", 1)
            PickRow(Of ProdWindowClass)(f, "Items this location can produce", 1)
            Press(Of ProdWindowClass)(f, "Produce the chosen item on the chosen line")
            PickRow(Of ProdWindowClass)(f, "Your HQs", 0)
            Press(Of ProdWindowClass)(f, "Send the output to the chosen HQ")
            With data.LocObj(0)
                Assert.Equal(0, .Production(0))
                Assert.Equal(1, .Production(1))
                Assert.Equal(50, .ProdPercent(0))
                Assert.Equal(50, .ProdPercent(1))
                Assert.Equal(hq, .HQ)
                Assert.Equal(50, .TempProdPredict(0))
                Assert.Equal(5, .TempProdPredict(1))
            End With

            Press(Of ProdFlapWindowClass)(f, "Close this panel")
            Assert.False(game.EditObj.ProdFlap)
            Assert.True(WindowOf(Of MapWindowClass)(f.Screeny) > -1)
            Assert.Equal(-1, WindowOf(Of ProdFlapWindowClass)(f.Screeny))
            EndRound(f, data)
            Assert.Equal(50, data.RegimeObj(0).SProd(0, 2))
            Assert.Equal(5, data.RegimeObj(0).SProd(1, 2))
            Dim troops As Integer = 0
            For i As Integer = 0 To data.UnitObj(hq).SFCount
                troops += data.SFObj(data.UnitObj(hq).SFList(i)).Qty
            Next
            Assert.Equal(6, troops)
        Finally
            Finish(f)
        End Try
    End Sub

    ''' <summary>
    ''' Job 2: the selected unit builds a town on its hex (10 PP); a new unit (rule 46, 1 PP) and a
    ''' new HQ (rule 47, 3 PP) appear there; a formation of the template appears there with the
    ''' template's 8 infantry.
    ''' </summary>
    <Fact>
    Public Sub BuildNewUnitNewHQAndUnitFromTemplateOnTheSelectedHex()
        Dim data As DataClass = Scenario()
        Dim f As PlayForm = Playing(data)
        Try
            Dim game As GameClass = GameOf(f)
            f.ClickAt(HexPoint(f.Screeny, 2, 2))
            Assert.Equal(0, game.EditObj.UnitSelected)
            Menu(f, "Build a location with the selected unit")
            PickRow(Of BuildWindowClass)(f, "Location types", 0)
            Press(Of BuildWindowClass)(f, "Build the chosen location type here")
            Dim loc As Integer = data.MapObj(0).HexObj(2, 2).Location
            Assert.Equal(1, loc)
            Assert.Equal(0, data.LocObj(loc).Type)
            Assert.Equal(90, data.RegimeObj(0).ResPts)

            Menu(f, "A new unit or HQ on the selected hex")
            Dim units As Integer = data.UnitCounter
            Press(Of NewUnitWindowClass)(f, "Make a new unit on the selected hex")
            Press(Of NewUnitWindowClass)(f, "Make a new HQ on the selected hex")
            Assert.Equal(units + 2, data.UnitCounter)
            For u As Integer = units + 1 To units + 2
                Assert.Equal(2, data.UnitObj(u).X)
                Assert.Equal(2, data.UnitObj(u).Y)
                Assert.Equal(0, data.UnitObj(u).Regime)
                Assert.Equal(u = units + 2, data.UnitObj(u).IsHQ)
            Next
            Assert.Equal(86, data.RegimeObj(0).ResPts)

            Menu(f, "A new unit from a historical template")
            PickRow(Of NewUnit2WindowClass)(f, "Templates", 0)
            Press(Of NewUnit2WindowClass)(f, "Create a unit from the chosen template on the selected hex")
            Assert.Equal(units + 3, data.UnitCounter)
            With data.UnitObj(units + 3)
                Assert.Equal(2, .X)
                Assert.Equal(0, .Regime)
                Assert.Equal(0, data.HistoricalUnitObj(.Historical).ModelMaster)
                Assert.EndsWith("Rifle Brigade", .Name)
                Assert.Equal(8, data.SFObj(.SFList(0)).Qty)
            End With
            Assert.Equal(units + 3, game.EditObj.UnitSelected)
        Finally
            Finish(f)
        End Try
    End Sub

    ''' <summary>
    ''' Job 3: blue's start model (family -1) is not offered, and Improve with only the base type
    ''' to pick is refused and renames nothing; a new model of the infantry (Rifling: 10 PP, named
    ''' from the list), its improvement (nothing new: free, "Garand B") and its mark II (10 PP);
    ''' then, with Tactics bought, the first Garand is improved (20 PP) and 5 of unit 0's 10
    ''' infantry, now Garands, change to it, paid from its HQ (20 production points a troop at 10
    ''' a supply point: 10 supply).
    ''' </summary>
    <Fact>
    Public Sub DesignNewModelImproveUpgradeAndChangeTroopsToTheNewModel()
        Dim data As DataClass = Scenario()
        Dim f As PlayForm = Playing(data)
        Try
            Dim game As GameClass = GameOf(f)
            Assert.Equal(0, data.SFTypeObj(1).ModelRegime)
            Dim name As String = data.SFTypeObj(1).Name
            Menu(f, "Design new models of a troop type")
            PickRow(Of SFDesignWindowClass)(f, "Troop types", 1)
            Press(Of SFDesignWindowClass)(f, "An improved version of the chosen model")
            Assert.Equal(2, data.SFTypeCounter)
            Assert.Equal(name, data.SFTypeObj(1).Name)
            PickRow(Of SFDesignWindowClass)(f, "Troop types", 0)
            Press(Of SFDesignWindowClass)(f, "A new model of the chosen base type")
            Assert.Equal(3, data.SFTypeCounter)
            Assert.Equal("Garand", data.SFTypeObj(3).Name)
            Assert.Equal(0, data.SFTypeObj(3).ModelRegime)
            Assert.Equal(1, data.SFTypeObj(3).ModelLevel)
            Assert.Equal(90, data.RegimeObj(0).ResPts)
            PickRow(Of SFDesignWindowClass)(f, "Troop types", 1)
            Press(Of SFDesignWindowClass)(f, "An improved version of the chosen model")
            Assert.Equal(2, data.SFTypeObj(4).ModelVersion)
            Assert.Equal("Garand B", data.SFTypeObj(4).Name)
            Assert.Equal(name, data.SFTypeObj(1).Name)
            Assert.Equal(4, data.SFTypeObj(3).UpgradeToo)
            Assert.Equal(90, data.RegimeObj(0).ResPts)
            PickRow(Of SFDesignWindowClass)(f, "Troop types", 1)
            Press(Of SFDesignWindowClass)(f, "The next mark of the chosen model")
            Assert.Equal(2, data.SFTypeObj(5).ModelMark)
            Assert.Equal(80, data.RegimeObj(0).ResPts)

            Menu(f, "Buy research")
            PickRow(Of PlayResearchWindowClass)(f, "Research fields", 1)
            Press(Of PlayResearchWindowClass)(f, "Buy the chosen research field")
            Assert.Equal(70, data.RegimeObj(0).ResPts)
            Menu(f, "Design new models of a troop type")
            PickRow(Of SFDesignWindowClass)(f, "Troop types", 1)
            Press(Of SFDesignWindowClass)(f, "An improved version of the chosen model")
            Assert.Equal(6, data.SFTypeObj(3).UpgradeToo)
            Assert.Equal(20, data.SFTypeObj(3).UpgradeCost)
            Assert.Equal(50, data.RegimeObj(0).ResPts)

            data.SFObj(data.UnitObj(0).SFList(0)).Type = 3
            f.ClickAt(HexPoint(f.Screeny, 2, 2))
            Menu(f, "Upgrade troops of the selected unit to a new model")
            Dim supply As Integer = data.UnitObj(2).Supply
            Dim slider As Point = PartPoint(Of ChangeModelWindowClass)(f.Screeny, "How many troops")
            For k As Integer = 1 To 4
                f.ClickAt(New Point(slider.X + 80, slider.Y + 10))
            Next
            PickRow(Of ChangeModelWindowClass)(f, "Troops that can change model", 0)
            Press(Of ChangeModelWindowClass)(f, "Upgrade that many troops to the new model")
            Dim qty(6) As Integer
            For i As Integer = 0 To data.UnitObj(0).SFCount
                qty(data.SFObj(data.UnitObj(0).SFList(i)).Type) += data.SFObj(data.UnitObj(0).SFList(i)).Qty
            Next
            Assert.Equal(5, qty(3))
            Assert.Equal(5, qty(6))
            Assert.Equal(supply - 10, data.UnitObj(2).Supply)
        Finally
            Finish(f)
        End Try
    End Sub

    ''' <summary>
    ''' Job 4: Tactics (10 PP) is bought; Armour (500 PP) is refused with the routine's reason and
    ''' nothing changes; the panel closes back to the bottom bar.
    ''' </summary>
    <Fact>
    Public Sub ResearchIsBoughtAndOneTooDearIsRefused()
        Dim data As DataClass = Scenario()
        Dim f As PlayForm = Playing(data)
        Try
            Menu(f, "Buy research")
            PickRow(Of PlayResearchWindowClass)(f, "Research fields", 1)
            Press(Of PlayResearchWindowClass)(f, "Buy the chosen research field")
            Assert.True(data.RegimeObj(0).ResField(1))
            Assert.Equal(90, data.RegimeObj(0).ResPts)
            PickRow(Of PlayResearchWindowClass)(f, "Research fields", 2)
            Press(Of PlayResearchWindowClass)(f, "Buy the chosen research field")
            Assert.False(data.RegimeObj(0).ResField(2))
            Assert.Equal(90, data.RegimeObj(0).ResPts)
            Assert.Equal("Not enough Research Pts.", GetType(PlayResearchWindowClass).GetField("Msg", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(Panel(Of PlayResearchWindowClass)(f)))
            Press(Of PlayResearchWindowClass)(f, "Close this panel")
            Assert.Equal(-1, WindowOf(Of PlayResearchWindowClass)(f.Screeny))
            Assert.True(WindowOf(Of PlayExtraWindowClass2)(f.Screeny) > -1)
        Finally
            Finish(f)
        End Try
    End Sub

    ''' <summary>Opens a lower panel from the menu and closes it with its Close.</summary>
    Private Sub OpenAndClose(Of T As WindowClass)(ByVal f As PlayForm, ByVal tip As String)
        Menu(f, tip)
        Assert.True(WindowOf(Of T)(f.Screeny) > -1, tip)
        Assert.Equal(-1, WindowOf(Of PlayExtraWindowClass2)(f.Screeny))
        Press(Of T)(f, "Close this panel")
        Assert.Equal(-1, WindowOf(Of T)(f.Screeny))
        Assert.True(WindowOf(Of PlayExtraWindowClass2)(f.Screeny) > -1, tip)
    End Sub

    ''' <summary>Opens a map-slot panel from the menu; a second press puts the map back.</summary>
    Private Sub OverMap(Of T As WindowClass)(ByVal f As PlayForm, ByVal tip As String)
        Menu(f, tip)
        Assert.True(WindowOf(Of T)(f.Screeny) > -1, tip)
        Assert.Equal(-1, WindowOf(Of MapWindowClass)(f.Screeny))
        Menu(f, tip)
        Assert.Equal(-1, WindowOf(Of T)(f.Screeny))
        Assert.True(WindowOf(Of MapWindowClass)(f.Screeny) > -1, tip)
    End Sub

    ''' <summary>
    ''' Job 5: every menu button opens its panel, which closes back to the bottom bar (the map-slot
    ''' ones go back to the map on a second press); statistics and troop types switch screens.
    ''' </summary>
    <Fact>
    Public Sub EveryMenuButtonOpensItsPanelWhichClosesBackToTheBottomBar()
        Dim f As PlayForm = Playing(Scenario())
        Try
            f.ClickAt(HexPoint(f.Screeny, 2, 2))
            OpenAndClose(Of ProdWindowClass)(f, "Production of the selected location")
            OverMap(Of ProdFlapWindowClass)(f, "Every location's production, over the map")
            OpenAndClose(Of BuildWindowClass)(f, "Build a location with the selected unit")
            OpenAndClose(Of NewUnitWindowClass)(f, "A new unit or HQ on the selected hex")
            OpenAndClose(Of NewUnit2WindowClass)(f, "A new unit from a historical template")
            OpenAndClose(Of TransferWindowClass)(f, "Transfer troops of the selected unit")
            OpenAndClose(Of StrategicWindowClass)(f, "Strategic transfer of the selected unit")
            OpenAndClose(Of OfficerPoolWindowClass)(f, "The officer pool")
            OpenAndClose(Of ChangeModelWindowClass)(f, "Upgrade troops of the selected unit to a new model")
            OpenAndClose(Of SFDesignWindowClass)(f, "Design new models of a troop type")
            OpenAndClose(Of PlayResearchWindowClass)(f, "Buy research")
            OpenAndClose(Of DipWindowClass)(f, "Relations with the other regimes")
            OpenAndClose(Of AirSupplyWindowClass)(f, "Air supply of the selected HQ")
            OverMap(Of BigMiniMapWindowClass)(f, "The whole map, over the map")
            OpenAndClose(Of PrefsWindowClass)(f, "Your preferences")
            Menu(f, "The statistics of every regime")
            Assert.True(PumpUntil(Function() TypeOf f.Screeny Is StatsScreenClass))
        Finally
            Finish(f)
        End Try
        f = Playing(Scenario())
        Try
            Menu(f, "The troop types and their values")
            Assert.True(PumpUntil(Function() TypeOf f.Screeny Is SFScreenClass))
        Finally
            Finish(f)
        End Try
    End Sub

    Private Function Msg(Of T As WindowClass)(ByVal f As PlayForm) As String
        Return GetType(T).GetField("Msg", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(Panel(Of T)(f))
    End Function

    ''' <summary>
    ''' Refusals change nothing and say why: with 5 PP the town (10 PP) is not built, no new model
    ''' (10 PP) is designed and no HQ (9 PP) is made; no unit is made on an enemy hex; an item
    ''' whose research blue lacks is not offered for production.
    ''' </summary>
    <Fact>
    Public Sub RefusalsAreShownAndChangeNothing()
        Dim data As DataClass = Scenario()
        data.RegimeObj(0).ResPts = 5
        data.RuleVar(47) = 9
        data.ItemTypeObj(1).ResFieldNeeded(0) = 2
        Dim f As PlayForm = Playing(data)
        Try
            f.ClickAt(HexPoint(f.Screeny, 2, 2))
            Menu(f, "Build a location with the selected unit")
            Press(Of BuildWindowClass)(f, "Build the chosen location type here")
            Assert.Equal("Not enough PP (10).", Msg(Of BuildWindowClass)(f))
            Assert.Equal(-1, data.MapObj(0).HexObj(2, 2).Location)

            Menu(f, "Design new models of a troop type")
            Dim types As Integer = data.SFTypeCounter
            Press(Of SFDesignWindowClass)(f, "A new model of the chosen base type")
            Assert.Equal("Not enough PP.", Msg(Of SFDesignWindowClass)(f))
            Assert.Equal(types, data.SFTypeCounter)

            Menu(f, "A new unit or HQ on the selected hex")
            Dim units As Integer = data.UnitCounter
            Press(Of NewUnitWindowClass)(f, "Make a new HQ on the selected hex")
            Assert.Equal("Not enough PP (9).", Msg(Of NewUnitWindowClass)(f))
            Assert.Equal(units, data.UnitCounter)
            Assert.Equal(5, data.RegimeObj(0).ResPts)
            f.ClickAt(HexPoint(f.Screeny, 3, 2))
            Press(Of NewUnitWindowClass)(f, "Make a new unit on the selected hex")
            Assert.Equal("Select a hex of your own.", Msg(Of NewUnitWindowClass)(f))
            Assert.Equal(units, data.UnitCounter)

            f.ClickAt(HexPoint(f.Screeny, 1, 1))
            Menu(f, "Production of the selected location")
            PickRow(Of ProdWindowClass)(f, "Items this location can produce", 1)
            Press(Of ProdWindowClass)(f, "Produce the chosen item on the chosen line")
            Assert.Equal(0, data.LocObj(0).Production(0))
            Assert.Equal(100, data.LocObj(0).ProdPercent(0))
        Finally
            Finish(f)
        End Try
    End Sub
End Class
