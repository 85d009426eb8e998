''' <summary>
''' The orders on units and locations that ProcessingClass carries out: transfers, building,
''' unit organisation, transport, officers and research, and action cards.
''' </summary>
Public Class OrdersTests

    ''' <summary>
    ''' TestGame.TwoRegimes with regime 0 to move in round 1, land that every move type crosses at
    ''' 10 AP a hex and where roads can be built, and four more types: 1 trucks (100 land
    ''' capacity each), 2 guards (what infantry upgrades to), 3 transport planes (air) and 4 staff.
    ''' </summary>
    Private Function Scenario() As GameClass
        Dim game As GameClass = TestGame.TwoRegimes()
        Dim data As DataClass = game.Data
        Dim i As Integer
        ' No event to call after each order.
        data.RuleVar(843) = 0
        With data.LandscapeTypeObj(0)
            For i = 0 To 19
                .MoveCost(i) = 10
            Next
            .CanBuildRoad = True
            .RoadCostModifier = 1
        End With
        For i = 1 To 4
            data.AddSFType()
            data.SFTypeObj(i).Weight = 1
        Next
        data.SFTypeObj(1).Name = "Trucks"
        data.SFTypeObj(1).Cap = 100
        data.SFTypeObj(2).Name = "Guards"
        data.SFTypeObj(3).Name = "Transport plane"
        data.SFTypeObj(3).Theater = 2
        data.SFTypeObj(4).Name = "Staff"
        data.SFTypeObj(4).StaffPts = 10
        data.Turn = 0
        data.Round = 1
        Return game
    End Function

    Private Function AddHq(ByVal data As DataClass, ByVal x As Integer, ByVal y As Integer, ByVal regime As Integer) As Integer
        Dim hq As Integer = data.AddUnit(x, y, 0)
        data.UnitObj(hq).Regime = regime
        data.UnitObj(hq).IsHQ = True
        data.UnitObj(hq).Name = "HQ " & hq
        Return hq
    End Function

    Private Function AddTroops(ByVal data As DataClass, ByVal unr As Integer, ByVal type As Integer, ByVal qty As Integer) As SFClass
        Dim sf As Integer = data.AddSF(unr)
        data.SFObj(sf).Type = type
        data.SFObj(sf).Qty = qty
        data.SFObj(sf).Rdn = 100
        data.SFObj(sf).Ap = 100
        Return data.SFObj(sf)
    End Function

    ''' <summary>
    ''' A string list of one row holding cells.
    ''' </summary>
    Private Function AddList(ByVal data As DataClass, ByVal cells() As String) As StringListClass
        Dim c As Integer
        data.AddStringList()
        Dim list As StringListClass = data.StringListObj(data.StringListCounter)
        For c = 1 To cells.Length - 1
            list.AddCol(c - 1, "Col")
        Next
        For c = 0 To cells.Length - 1
            list.Data(0, c) = cells(c)
        Next
        Return list
    End Function

    Private Function FirstSf(ByVal data As DataClass, ByVal unr As Integer) As SFClass
        Return data.SFObj(data.UnitObj(unr).SFList(0))
    End Function

    ''' <summary>
    ''' An event that copies temp variables into game slots: GameSlot(slots(i)) = TempVar(vars(i)).
    ''' </summary>
    Private Function AddRecordingEvent(ByVal data As DataClass, ByVal slots() As Integer, ByVal vars() As Integer) As Integer
        Dim i As Integer
        data.AddEvent()
        With data.EventObj(data.EventCounter)
            .CommandCounter = slots.Length - 1
            ReDim .CommandList(.CommandCounter)
            For i = 0 To .CommandCounter
                .CommandList(i) = New CommandClass(0)
                .CommandList(i).type = 4
                .CommandList(i).Data(0, 1) = "3"
                .CommandList(i).Data(0, 2) = CStr(slots(i))
                .CommandList(i).Data(1, 1) = "1"
                .CommandList(i).Data(2, 0) = "1"
                .CommandList(i).Data(2, 1) = "1"
                .CommandList(i).Data(2, 2) = CStr(vars(i))
            Next
        End With
        Return data.EventCounter
    End Function

    <Fact>
    Public Sub TransfersMoveTroopsSupplyAndUnitsAndChargeTheHq()
        Dim game As GameClass = Scenario()
        Dim data As DataClass = game.Data
        Dim hq As Integer = AddHq(data, 1, 2, 0)
        AddTroops(data, hq, 1, 10)
        data.UnitObj(hq).LandCap = 1000
        data.UnitObj(hq).Supply = 100
        data.UnitObj(0).HQ = hq

        ' Four of unit 0's ten infantry go to its HQ next door: the HQ pays 10 AP x 4 troops x
        ' weight 1 of land capacity, and the troops arrive without AP at RuleVar(49) readiness.
        Dim r As OrderResult = game.ProcessingObj.DoTransfer(0, hq, 0, data.UnitObj(0).SFList(0), 4)
        Assert.True(r.OK)
        Assert.Equal(6, FirstSf(data, 0).Qty)
        Assert.Equal(1, data.UnitObj(hq).SFCount)
        Dim arrived As SFClass = data.SFObj(data.UnitObj(hq).SFList(1))
        Assert.Equal(0, arrived.Type)
        Assert.Equal(4, arrived.Qty)
        Assert.Equal(0, arrived.Ap)
        Assert.Equal(75, arrived.Rdn)
        Assert.Equal(960, data.UnitObj(hq).LandCap)

        ' Supply (SfNr -2): 30 points cost Int(10 AP x 30 x RuleVar(33) 0.1) = 30 capacity.
        r = game.ProcessingObj.DoTransfer(hq, 0, 0, -2, 30)
        Assert.True(r.OK)
        Assert.Equal(70, data.UnitObj(hq).Supply)
        Assert.Equal(30, data.UnitObj(0).Supply)
        Assert.Equal(930, data.UnitObj(hq).LandCap)

        ' Strategic transfer of unit 0 (6 troops of weight 1) to 0,0: priced from the HQ at 1,2,
        ' 3 hexes to the target plus 1 to the unit, 40 AP x weight 6 = 240 capacity.
        r = game.ProcessingObj.DoStrategicTransfer(hq, 0, 0, 0, 0, 0)
        Assert.True(r.OK)
        Assert.Equal(0, data.UnitObj(0).X)
        Assert.Equal(0, data.UnitObj(0).Y)
        Assert.Equal(-1, data.MapObj(0).HexObj(2, 2).UnitCounter)
        Assert.Equal(0, data.MapObj(0).HexObj(0, 0).UnitList(0))
        Assert.Equal(690, data.UnitObj(hq).LandCap)
        Assert.Equal(0, FirstSf(data, 0).Ap)
        Assert.Equal(50, FirstSf(data, 0).Rdn)
    End Sub

    <Fact>
    Public Sub TransferThroughInterdictionLosesPartOfTheLoadAndATransporter()
        Dim game As GameClass = Scenario()
        Dim data As DataClass = game.Data
        Dim hq As Integer = AddHq(data, 1, 2, 0)
        AddTroops(data, hq, 1, 10)
        data.UnitObj(hq).LandCap = 1000
        data.UnitObj(hq).Supply = 100
        ' Red's 50 infantry at 3,2 interdict the hex 2,2 next to them: 50 percent losses.
        data.SFTypeObj(0).AntiSupplyRange = 1
        FirstSf(data, 1).Qty = 50

        Dim r As OrderResult = game.ProcessingObj.DoTransfer(hq, 0, 0, -2, 30)
        Assert.True(r.OK)
        Assert.Equal(70, data.UnitObj(hq).Supply)
        Assert.Equal(15, data.UnitObj(0).Supply)
        Assert.Equal(15, game.EditObj.TransferLostQty)
        Assert.Equal(-2, game.EditObj.TransferLostType)
        ' Half the 30 capacity used is lost as transporters: one truck of 100.
        Assert.Equal(1, game.EditObj.TransferLostTransports)
        Assert.Equal(9, FirstSf(data, hq).Qty)
        Assert.Equal(900, data.UnitObj(hq).LandCap)
    End Sub

    <Fact>
    Public Sub TransferUnderOwnPowerSpendsApAndFuel()
        Dim game As GameClass = Scenario()
        Dim data As DataClass = game.Data
        Dim target As Integer = TestGame.AddInfantry(data, 2, 4, 0, 1)
        data.SFTypeObj(0).FuelForMove = 2
        data.SFTypeObj(0).FuelRegimeVar = 5
        data.RegimeObj(0).RegimeSlot(5) = 100
        ' 4 infantry walk 2 hexes (20 AP) to the unit at 2,4: FuelForMove 2 x 20/10 x 4 = 16.
        Dim r As OrderResult = game.ProcessingObj.DoTransfer(0, target, 0, data.UnitObj(0).SFList(0), 4, True)
        Assert.True(r.OK)
        Assert.Equal(6, FirstSf(data, 0).Qty)
        Assert.Equal(5, FirstSf(data, target).Qty)
        Assert.Equal(84, CInt(data.RegimeObj(0).RegimeSlot(5)))
        Assert.Equal(16, data.UnitObj(0).FuelUsedMove)
        ' The 4 walkers keep their 80 AP left, merged with the 1 that had 100.
        Assert.Equal(84, FirstSf(data, target).Ap)
    End Sub

    <Fact>
    Public Sub BuildingRepairingRoadsAndBridges()
        Dim game As GameClass = Scenario()
        Dim data As DataClass = game.Data
        Dim hq As Integer = AddHq(data, 1, 2, 0)
        data.UnitObj(hq).Supply = 50
        data.UnitObj(0).HQ = hq
        FirstSf(data, 0).EP = 40
        data.RegimeObj(0).ResPts = 20
        data.RegimeObj(0).RegimeSlot(2) = 50
        data.AddLocType()
        With data.LocTypeObj(0)
            .Name = "Depot"
            .StructuralPts = 100
            .EPCost = 20
            .SupplyCost = 30
            .PPCost = 5
            .VarType(0) = 2
            .VarQty(0) = 10
            .AutoProd = 0
            .MaxProd = 10
        End With
        data.AddItemType()
        data.ItemTypeObj(0).Name = "Supply"
        data.ItemTypeObj(0).IsSupply = True
        data.ItemTypeObj(0).ProdWeight = 1

        ' Unit 0 builds a depot that makes supply on its hex: 5 PP, 10 of slot 2, 30 /
        ' RuleVar(77) 3 = 10 supply from its HQ, and 20 of its 40 EP and 20 AP.
        Dim r As OrderResult = game.ProcessingObj.Build(0, 2, 2, 0, 0)
        Assert.True(r.OK)
        Dim loc As Integer = data.MapObj(0).HexObj(2, 2).Location
        Assert.Equal(0, loc)
        Assert.Equal(0, data.LocObj(loc).Type)
        Assert.Equal("Depot", data.LocObj(loc).Name)
        Assert.Equal(100, data.LocObj(loc).StructuralPts)
        Assert.Equal(hq, data.LocObj(loc).HQ)
        Assert.Equal(0, data.LocObj(loc).Production(0))
        Assert.Equal(100, data.LocObj(loc).ProdPercent(0))
        Assert.Equal(-1, data.LocObj(loc).Production(1))
        Assert.Equal(15, data.RegimeObj(0).ResPts)
        Assert.Equal(40, data.RegimeObj(0).RegimeSlot(2))
        Assert.Equal(40, data.UnitObj(hq).Supply)
        Assert.Equal(80, FirstSf(data, 0).Ap)
        Assert.Equal(20, FirstSf(data, 0).EP)

        ' Repairing 60 missing points costs 20 EP x 0.6 = 12 EP and AP.
        data.LocObj(loc).StructuralPts = 40
        r = game.ProcessingObj.RepairLocation(0, 2, 2, 0)
        Assert.True(r.OK)
        Assert.Equal(100, data.LocObj(loc).StructuralPts)
        Assert.Equal(68, FirstSf(data, 0).Ap)
        Assert.Equal(8, FirstSf(data, 0).EP)

        ' A road north (facing 0) to 2,1 costs 4 engineer points of road type RuleVar(32) and
        ' the 10 AP of the move there; the regime pays RuleVar(823) from slot RuleVar(822). The
        ' conquest card of 2,1, the hex entered, is queued for the player.
        data.RoadTypeObj(0).EPCost = 4
        data.RuleVar(822) = 2
        data.RuleVar(823) = 3
        data.MapObj(0).HexObj(2, 1).CardUponConquest = 0
        r = game.ProcessingObj.BuildInfra(0, 2, 2, 0, 0)
        Assert.True(r.OK)
        Assert.Equal(0, game.EditObj.DoCardSlot)
        Assert.Equal(1, game.EditObj.AreaY)
        Assert.Equal(0, data.MapObj(0).HexObj(2, 2).RoadType(0))
        Assert.Equal(0, data.MapObj(0).HexObj(2, 1).RoadType(3))
        Assert.Equal(2, data.UnitObj(0).X)
        Assert.Equal(1, data.UnitObj(0).Y)
        Assert.Equal(0, data.MapObj(0).HexObj(2, 1).UnitList(0))
        Assert.Equal(-1, data.MapObj(0).HexObj(2, 2).UnitCounter)
        Assert.Equal(58, FirstSf(data, 0).Ap)
        Assert.Equal(4, FirstSf(data, 0).EP)
        Assert.Equal(37, data.RegimeObj(0).RegimeSlot(2))

        ' A bridge over the river north of 2,1 costs BridgeObj(0).EPCost and RuleVar(825).
        data.MapObj(0).HexObj(2, 1).RiverType(0) = 0
        data.MapObj(0).HexObj(2, 0).RiverType(3) = 0
        data.BridgeObj(0).EPCost = 2
        data.RuleVar(825) = 5
        r = game.ProcessingObj.BuildInfra(0, 2, 1, 0, 0)
        Assert.True(r.OK)
        Assert.True(data.MapObj(0).HexObj(2, 1).Bridge(0))
        Assert.True(data.MapObj(0).HexObj(2, 0).Bridge(3))
        Assert.Equal(32, data.RegimeObj(0).RegimeSlot(2))
        Assert.Equal(2, FirstSf(data, 0).EP)
        Assert.StartsWith("Bridge constructed!", game.EditObj.FeedBackString)

        ' Blowing it, with VB's Rnd seeded: with no engineer points the roll is 0 against the
        ' bridge's 0..499 and the bridge stands; with 5000 it falls. Either way the unit pays 50
        ' AP and all its EP.
        Rnd(-1)
        Randomize(3)
        FirstSf(data, 0).EP = 0
        r = game.ProcessingObj.BlowBridge(0, 2, 0, 0, 3)
        Assert.False(r.OK)
        Assert.EndsWith("Bridge survives.", game.EditObj.FeedBackString)
        Assert.True(data.MapObj(0).HexObj(2, 1).Bridge(0))
        Assert.Equal(0, FirstSf(data, 0).Ap)
        FirstSf(data, 0).EP = 5000
        r = game.ProcessingObj.BlowBridge(0, 2, 0, 0, 3)
        Assert.True(r.OK)
        Assert.EndsWith("Bridge destroyed.", game.EditObj.FeedBackString)
        Assert.False(data.MapObj(0).HexObj(2, 0).Bridge(3))
        Assert.False(data.MapObj(0).HexObj(2, 1).Bridge(0))
        Assert.Equal(0, FirstSf(data, 0).EP)

        ' Building over the depot on map 0 while a second map is shown replaces it. A depot
        ' built on the second map takes its people from the area code of that map's hex.
        data.AddMap(data.MapObj(0).MapWidth, data.MapObj(0).MapHeight)
        game.EditObj.MapSelected = 1
        r = game.ProcessingObj.Build(-1, 2, 2, 0, 0)
        Assert.True(r.OK)
        Assert.Equal(0, data.LocCounter)
        Assert.Equal(0, data.MapObj(0).HexObj(2, 2).Location)
        data.AddPeople()
        data.LocTypeObj(0).SetPeopleToSlotX = 1
        data.MapObj(1).HexObj(2, 3).AreaCode(1) = 1
        game.ProcessingObj.Build(-1, 2, 3, 1, 0)
        Assert.Equal(1, data.LocObj(data.MapObj(1).HexObj(2, 3).Location).People)
    End Sub

    <Fact>
    Public Sub DisbandUpgradeAndHqOrders()
        Dim game As GameClass = Scenario()
        Dim data As DataClass = game.Data
        Dim hq As Integer = AddHq(data, 1, 2, 0)
        Dim hq2 As Integer = AddHq(data, 0, 2, 0)
        data.UnitObj(hq).Supply = 50
        data.UnitObj(0).HQ = hq
        data.RegimeObj(0).ResPts = 10

        ' Upgrading 4 of 10 infantry to guards costs 4 x UpgradeCost 6 / RuleVar(77) 3 = 8 supply.
        data.SFTypeObj(0).UpgradeToo = 2
        data.SFTypeObj(0).UpgradeCost = 6
        Dim r As OrderResult = game.ProcessingObj.DoUpgrade(0, data.UnitObj(0).SFList(0), 4, hq)
        Assert.True(r.OK)
        Assert.Equal(1, data.UnitObj(0).SFCount)
        Assert.Equal(6, FirstSf(data, 0).Qty)
        Dim guards As SFClass = data.SFObj(data.UnitObj(0).SFList(1))
        Assert.Equal(2, guards.Type)
        Assert.Equal(4, guards.Qty)
        Assert.Equal(50, guards.Xp)
        Assert.Equal(42, data.UnitObj(hq).Supply)

        ' Moving unit 0 to another HQ costs RuleVar(46) PP and cuts land readiness by RuleVar(48).
        r = game.ProcessingObj.SetUnitHq(0, hq2)
        Assert.True(r.OK)
        Assert.Equal(hq2, data.UnitObj(0).HQ)
        Assert.Equal(9, data.RegimeObj(0).ResPts)
        Assert.Equal(50, FirstSf(data, 0).Rdn)
        Assert.Equal(50, guards.Rdn)

        ' Disbanding the guards gives back RuleVar(861) of the item type's slot cost.
        data.AddItemType()
        data.ItemTypeObj(0).IsSFType = 2
        data.ItemTypeObj(0).RegimeSlotsCost(0) = 3
        data.ItemTypeObj(0).RegimeSlotsCostQty(0) = 5
        data.RuleVar(861) = 0.5
        r = game.ProcessingObj.DoDisband(0, data.UnitObj(0).SFList(1))
        Assert.True(r.OK)
        Assert.Equal(10, data.RegimeObj(0).RegimeSlot(3))
        Assert.Equal("Disbanding provided the following recycled resources: 10x " & data.RegimeSlotName(3), r.ErrorString)
        Assert.Equal(0, data.UnitObj(0).SFCount)

        ' HQ 2 stops being an HQ: renamed from the regime's unit counter, unit 0 detached.
        r = game.ProcessingObj.DoMakeHQ(hq2)
        Assert.True(r.OK)
        Assert.False(data.UnitObj(hq2).IsHQ)
        Assert.Equal("1st Division", data.UnitObj(hq2).Name)
        Assert.Equal(-1, data.UnitObj(0).HQ)
        data.RegimeObj(0).HQNumber = 22
        r = game.ProcessingObj.DoMakeHQ(hq2)
        Assert.True(data.UnitObj(hq2).IsHQ)
        Assert.Equal("23rd Corps", data.UnitObj(hq2).Name)

        ' Disbanding a unit gives RuleVar(46) PP back, an HQ RuleVar(47) and halves (RuleVar(48))
        ' the readiness of the units under it.
        data.UnitObj(0).HQ = hq
        game.ProcessingObj.DoDisbandUnit(hq)
        Assert.Equal(12, data.RegimeObj(0).ResPts)
        Assert.Equal(25, FirstSf(data, 0).Rdn)
        Assert.Equal(2, data.UnitCounter)
        Assert.Equal(-1, data.MapObj(0).HexObj(1, 2).UnitCounter)
        game.ProcessingObj.DoDisbandUnit(0)
        Assert.Equal(13, data.RegimeObj(0).ResPts)
        Assert.Equal(1, data.UnitCounter)
        Assert.Equal(-1, data.MapObj(0).HexObj(2, 2).UnitCounter)
    End Sub

    <Fact>
    Public Sub UpgradingAWholeSubformationIsChargedForItsTroops()
        Dim game As GameClass = Scenario()
        Dim data As DataClass = game.Data
        Dim hq As Integer = AddHq(data, 4, 2, 1)
        data.UnitObj(hq).Supply = 50
        data.SFTypeObj(0).UpgradeToo = 2
        data.SFTypeObj(0).UpgradeCost = 6
        ' All 10 of unit 1's infantry become guards: 10 x 6 / RuleVar(77) 3 = 20 supply.
        Dim r As OrderResult = game.ProcessingObj.DoUpgrade(1, data.UnitObj(1).SFList(0), 10, hq)
        Assert.True(r.OK)
        Assert.Equal(0, data.UnitObj(1).SFCount)
        Assert.Equal(2, FirstSf(data, 1).Type)
        Assert.Equal(10, FirstSf(data, 1).Qty)
        Assert.Equal(30, data.UnitObj(hq).Supply)
    End Sub

    <Fact>
    Public Sub JoiningAnHqCostsItsStaffExperienceRoundedByChance()
        Dim game As GameClass = Scenario()
        Dim data As DataClass = game.Data
        Dim hq As Integer = AddHq(data, 1, 2, 0)
        Dim staff As SFClass = AddTroops(data, hq, 4, 100)
        staff.Xp = 10
        ' A unit of 2 power points joins 1000 staff points: the staff lose 2/1000 x RuleVar(36)
        ' 0.25 of their experience, 10 x 0.9995 = 9.995. The 0.995 left over is a 99.5 percent
        ' chance to keep the tenth point, and a draw of 0 to 99 / 100 never beats it.
        Dim unr As Integer = TestGame.AddInfantry(data, 1, 1, 0, 2)
        Dim r As OrderResult = game.ProcessingObj.SetUnitHq(unr, hq)
        Assert.True(r.OK)
        Assert.Equal(hq, data.UnitObj(unr).HQ)
        Assert.Equal(10, staff.Xp)
        Assert.Equal(100, FirstSf(data, unr).Rdn)
    End Sub

    <Fact>
    Public Sub UpgradeOfNoTroopsIsRefused()
        Dim game As GameClass = Scenario()
        Dim data As DataClass = game.Data
        data.SFTypeObj(0).UpgradeToo = 2
        Dim r As OrderResult = game.ProcessingObj.DoUpgrade(0, 0, 0, -1)
        Assert.False(r.OK)
        Assert.Equal(0, data.UnitObj(0).SFCount)
        Assert.Equal(10, FirstSf(data, 0).Qty)
    End Sub

    <Fact>
    Public Sub LoadUnloadAndParadrop()
        Dim game As GameClass = Scenario()
        Dim data As DataClass = game.Data
        Dim plane As Integer = data.AddUnit(1, 2, 0)
        data.UnitObj(plane).Regime = 0
        Dim planes As SFClass = AddTroops(data, plane, 3, 5)
        planes.Ap = 40

        ' Loading takes unit 0 off the map into the plane, without AP.
        Dim r As OrderResult = game.ProcessingObj.LoadUnit(0, plane)
        Assert.True(r.OK)
        Assert.Equal(-1, data.UnitObj(0).X)
        Assert.Equal(plane, data.UnitObj(0).OnBoard)
        Assert.Equal(0, data.UnitObj(plane).PassengerCounter)
        Assert.Equal(0, data.UnitObj(plane).PassengerList(0))
        Assert.Equal(-1, data.MapObj(0).HexObj(2, 2).UnitCounter)
        Assert.Equal(0, FirstSf(data, 0).Ap)

        ' Unloading on the empty enemy hex 5,5 takes it.
        r = game.ProcessingObj.unLoadUnit(0, plane, 5, 5, 0)
        Assert.True(r.OK)
        Assert.Equal(5, data.UnitObj(0).X)
        Assert.Equal(5, data.UnitObj(0).Y)
        Assert.Equal(-1, data.UnitObj(0).OnBoard)
        Assert.Equal(-1, data.UnitObj(plane).PassengerCounter)
        Assert.Equal(0, data.MapObj(0).HexObj(5, 5).UnitList(0))
        Assert.Equal(0, data.MapObj(0).HexObj(5, 5).Regime)

        ' Paradropping unit 0 two hexes from the plane's 1,2 costs the plane 20 AP. The order
        ' screen leaves the order's map in EditObj.OrderMap.
        game.EditObj.OrderMap = 0
        r = game.ProcessingObj.paradropUnit(0, plane, 1, 4, 0)
        Assert.True(r.OK)
        Assert.Equal(1, data.UnitObj(0).X)
        Assert.Equal(4, data.UnitObj(0).Y)
        Assert.Equal(0, data.MapObj(0).HexObj(1, 4).UnitList(0))
        Assert.Equal(-1, data.MapObj(0).HexObj(5, 5).UnitCounter)
        Assert.Equal(20, planes.Ap)
        ' Beyond the plane's 20 AP left it is refused and nothing moves.
        r = game.ProcessingObj.paradropUnit(0, plane, 1, 8, 0)
        Assert.False(r.OK)
        Assert.Equal("Not enough AP", r.ErrorString)
        Assert.Equal(4, data.UnitObj(0).Y)
        Assert.Equal(20, planes.Ap)
    End Sub

    <Fact>
    Public Sub RecruitAndSwapOfficersAndBuyResearch()
        Dim game As GameClass = Scenario()
        Dim data As DataClass = game.Data
        Dim hq As Integer = AddHq(data, 1, 2, 0)
        data.RegimeObj(0).ResPts = 30
        data.RuleVar(345) = 3
        ' Lists of names, portraits and cards (weight, value, card chance, card text), and an
        ' officer pool of one row: weight, overdraw file, PP, staff, combat, morale, portrait
        ' list, deck list and count, event list and count, two name lists, description and three
        ' temp vars.
        Dim names As StringListClass = AddList(data, New String() {"1", "Weber"})
        Dim portraits As StringListClass = AddList(data, New String() {"1", "officers/weber.bmp"})
        Dim cards As StringListClass = AddList(data, New String() {"1", "3", "40", "Bold."})
        ' The event list has only a row of weight 0, so its one draw finds nothing.
        Dim events As StringListClass = AddList(data, New String() {"0", "7", "50", "Never."})
        Dim row() As String = {"1", "", "4", "50", "10", "5", CStr(portraits.ID), CStr(cards.ID), "2", CStr(events.ID), "1", CStr(names.ID), "-1", "Steady", "0", "0", "0"}
        Dim pool As StringListClass = AddList(data, row)
        data.RegimeObj(0).OfficerPool = pool.ID

        game.ProcessingObj.RecruitOfficer(0, True)
        Assert.Equal(0, data.HistoricalUnitCounter)
        Dim his As HistoricalUnitClass = data.HistoricalUnitObj(0)
        Assert.True(his.Pool)
        Assert.Equal(0, his.TempRegime)
        Assert.Equal("Weber", his.CommanderName)
        Assert.Equal(4, his.PP)
        Assert.Equal(50, his.StaffSize)
        Assert.Equal(10, his.CombatMod)
        Assert.Equal("Steady Bold.", his.Descript)
        Assert.Equal("officers/weber.bmp", his.CommanderFileName)
        Assert.Equal(1, his.DeckCardCounter)
        Assert.Equal(3, his.DeckCard(1))
        Assert.Equal(40, his.DeckChance(1))
        Assert.Equal(-1, his.AutoEventCounter)
        Assert.Equal(27, data.RegimeObj(0).ResPts)

        ' The officer takes the vacant HQ for his 4 PP.
        game.ProcessingObj.SwapOfficer(0, -1, 0, hq)
        Assert.Equal(0, data.UnitObj(hq).Historical)
        Assert.False(his.Pool)
        Assert.Equal(23, data.RegimeObj(0).ResPts)

        ' Swapping in an officer of 3 PP costs 3, and the two records trade what they carry:
        ' the HQ keeps record 0, which now holds the new officer.
        data.AddHistoricalUnit()
        Dim other As HistoricalUnitClass = data.HistoricalUnitObj(1)
        other.CommanderName = "Klein"
        other.PP = 3
        other.StaffSize = 20
        game.ProcessingObj.SwapOfficer(0, 0, 1, hq)
        Assert.Equal(20, data.RegimeObj(0).ResPts)
        Assert.Equal(0, data.UnitObj(hq).Historical)
        Assert.Equal("Klein", his.CommanderName)
        Assert.Equal(20, his.StaffSize)
        Assert.Equal(3, his.PP)
        Assert.Equal("Weber", other.CommanderName)
        Assert.Equal(50, other.StaffSize)
        Assert.Equal(4, other.PP)

        ' Research costs PointCost for the people group times ResCostMod.
        data.AddResearch()
        data.ResearchObj(0).PointCost(0) = 15
        Dim r As OrderResult = game.ProcessingObj.BuyResearch(0, 0, 0)
        Assert.True(r.OK)
        Assert.True(data.RegimeObj(0).ResField(0))
        Assert.Equal(5, data.RegimeObj(0).ResPts)
    End Sub

    <Fact>
    Public Sub ResearchBeyondThePointsIsRefused()
        Dim game As GameClass = Scenario()
        Dim data As DataClass = game.Data
        data.AddResearch()
        data.ResearchObj(0).PointCost(0) = 15
        data.RegimeObj(0).ResPts = 14
        Dim r As OrderResult = game.ProcessingObj.BuyResearch(0, 0, 0)
        Assert.False(r.OK)
        Assert.Equal("Not enough Research Pts.", r.ErrorString)
        Assert.False(data.RegimeObj(0).ResField(0))
        Assert.Equal(14, data.RegimeObj(0).ResPts)
        ' Paid from a regime slot when the field says so.
        data.ResearchObj(0).CostType = 4
        data.RegimeObj(0).RegimeSlot(4) = 14
        r = game.ProcessingObj.BuyResearch(0, 0, 0)
        Assert.False(r.OK)
        data.RegimeObj(0).RegimeSlot(4) = 15
        r = game.ProcessingObj.BuyResearch(0, 0, 0)
        Assert.True(r.OK)
        Assert.Equal(0, data.RegimeObj(0).RegimeSlot(4))
        Assert.Equal(14, data.RegimeObj(0).ResPts)
    End Sub

    <Fact>
    Public Sub ActionCardsRunTheirEventsAndLeaveTheHand()
        Dim game As GameClass = Scenario()
        Dim data As DataClass = game.Data
        ' The card's event records its TempVar0 (slot 1), the playing unit (slot 2) and the
        ' selected unit (slot 3); its pre-event records the selected unit in slot 4.
        Dim ev As Integer = AddRecordingEvent(data, New Integer() {1, 2, 3}, New Integer() {0, 4, 5})
        Dim pre As Integer = AddRecordingEvent(data, New Integer() {4}, New Integer() {4})
        data.AddActionCard()
        With data.ActionCardObj(0)
            .PPCost = 2
            .ExecuteEvent = ev
            .PreExecuteEvent = pre
            .TempVar0 = 7
            .UnitSelect = True
        End With
        data.RegimeObj(0).ResPts = 10
        data.RegimeObj(0).AddActionCard(0)
        data.RegimeObj(0).AddActionCard(0)
        game.EditObj.UnitSelected = 1

        ' The pre-event sees the selected unit and the hand is left alone.
        data.UnitObj(0).TempUnitSelectable = True
        game.ProcessingObj.PlayCardPreEvent(0)
        Assert.Equal(1, data.GameSlot(4))
        Assert.False(data.UnitObj(0).TempUnitSelectable)
        Assert.Equal(1, data.RegimeObj(0).ActionCardCounter)

        ' Playing from the regime's hand: the event runs with the card's values, the card leaves
        ' the hand and its PP are paid.
        game.ProcessingObj.PlayCard(0, 1)
        Assert.Equal(7, data.GameSlot(1))
        Assert.Equal(1, data.GameSlot(3))
        Assert.Equal(0, data.RegimeObj(0).ActionCardCounter)
        Assert.Equal(8, data.RegimeObj(0).ResPts)

        ' By hand slot the pre-event gets no unit; by card number the card is played for free
        ' and the hand stays as it is.
        data.GameSlot(4) = -9
        game.ProcessingObj.PlayCardPreEvent(0, 0)
        Assert.Equal(0, data.GameSlot(4))
        data.GameSlot(1) = -9
        game.ProcessingObj.PlayCard(0)
        Assert.Equal(7, data.GameSlot(1))
        Assert.Equal(0, data.RegimeObj(0).ActionCardCounter)
        Assert.Equal(8, data.RegimeObj(0).ResPts)

        ' Played by a unit's officer: the unit is passed too, and the card leaves his hand.
        Dim unr As Integer = TestGame.AddInfantry(data, 1, 1, 0, 1)
        data.AddHistoricalUnit()
        data.UnitObj(unr).Historical = 0
        With data.HistoricalUnitObj(0)
            .HandCardCounter = 1
            ReDim .HandCard(1)
            .HandCard(0) = 5
            .HandCard(1) = 0
        End With
        game.ProcessingObj.PlayCardByUnit(unr, 0)
        Assert.Equal(unr, data.GameSlot(2))
        Assert.Equal(0, data.HistoricalUnitObj(0).HandCardCounter)
        Assert.Equal(5, data.HistoricalUnitObj(0).HandCard(0))
        Assert.Equal(6, data.RegimeObj(0).ResPts)
    End Sub
End Class
