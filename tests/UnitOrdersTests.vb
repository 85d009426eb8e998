''' <summary>
''' The unit orders beside moves and attacks, given on the play screen as a player gives them: the
''' order bar's button, the unit or hex on the map, and the transfer panels, by clicks through
''' Form1 from the first screen's Start.
''' </summary>
Public Class UnitOrdersTests

    ''' <summary>
    ''' TestGame.TwoRegimes with plain land costing 20 AP a hex for the move types 0 to 2; regime
    ''' 0 holds columns 0 to 2 and its 10 infantry stand at 2,2 (unit 0).
    ''' </summary>
    Private Shared Function Scenario() As DataClass
        Dim data As DataClass = TestGame.TwoRegimes().Data
        For m As Integer = 0 To 2
            data.LandscapeTypeObj(0).MoveCost(m) = 20
        Next
        Return data
    End Function

    ''' <summary>A troop type like the infantry (type 0) with the given theater and move type.</summary>
    Private Shared Function AddType(ByVal data As DataClass, ByVal name As String, ByVal theater As Integer, ByVal movetype As Integer) As Integer
        data.AddSFType()
        Dim t As Integer = data.SFTypeCounter
        data.SFTypeObj(t).Name = name
        data.SFTypeObj(t).Theater = theater
        data.SFTypeObj(t).MoveType = movetype
        data.SFTypeObj(t).Weight = 1
        data.SFTypeObj(t).HitPoints(0) = 20
        Return t
    End Function

    ''' <summary>A unit of regime 0 at x,y holding qty troops of type tp.</summary>
    Private Shared Function AddUnit(ByVal data As DataClass, ByVal x As Integer, ByVal y As Integer, ByVal tp As Integer, ByVal qty As Integer) As Integer
        Dim unr As Integer = TestGame.AddInfantry(data, x, y, 0, qty)
        data.SFObj(data.UnitObj(unr).SFList(0)).Type = tp
        Return unr
    End Function

    Private Shared Function Order(ByVal f As PlayForm, ByVal name As String) As Point
        Return PartPoint(Of OrderWindowClass)(f.Screeny, name)
    End Function

    ''' <summary>A click on the hex, then on the order button, then on the target hex.</summary>
    Private Shared Sub GiveOrder(ByVal f As PlayForm, ByVal unitx As Integer, ByVal unity As Integer, ByVal name As String, Optional ByVal tx As Integer = -1, Optional ByVal ty As Integer = -1)
        f.ClickAt(HexPoint(f.Screeny, unitx, unity))
        Dim p As Point = Order(f, name)
        Assert.True(p.X > -1, name & " is not offered")
        f.ClickAt(p)
        If tx > -1 Then f.ClickAt(HexPoint(f.Screeny, tx, ty))
    End Sub

    ''' <summary>Screen point at x,y inside the screen's first window of type T.</summary>
    Private Shared Function InWindow(Of T As WindowClass)(ByVal s As ScreenClass, ByVal x As Integer, ByVal y As Integer) As Point
        Dim nr As Integer = WindowOf(Of T)(s)
        Assert.True(nr > -1, GetType(T).Name & " is not open")
        Return New Point(s.WindowX(nr) + x, s.WindowY(nr) + y)
    End Function

    Private Shared Function Qty(ByVal data As DataClass, ByVal unr As Integer) As Integer
        Dim n As Integer = 0
        For i As Integer = 0 To data.UnitObj(unr).SFCount
            n += data.SFObj(data.UnitObj(unr).SFList(i)).Qty
        Next
        Return n
    End Function

    <Fact>
    Public Sub TransferThreeOfTenInfantryAndNothingLeftToGiveIsRefused()
        Dim data As DataClass = Scenario()
        Dim other As Integer = TestGame.AddInfantry(data, 2, 3, 0, 10)
        Dim f As PlayForm = Playing(data)
        Try
            Dim game As GameClass = GameOf(f)
            GiveOrder(f, 2, 2, "Transfer", 2, 3)
            ' The panel lists the giver's infantry and supply; no quantity yet: refused.
            f.ClickAt(InWindow(Of TransferWindowClass)(f.Screeny, 450, 54))
            Dim give As Point = PartPoint(Of TransferWindowClass)(f.Screeny, "Give the quantity of the picked line to the receiving unit")
            f.ClickAt(give)
            Assert.Equal(10, Qty(game.Data, 0))
            For i As Integer = 1 To 3
                f.ClickAt(InWindow(Of TransferWindowClass)(f.Screeny, 670, 180))
            Next
            f.ClickAt(give)
            Assert.Equal(7, Qty(game.Data, 0))
            Assert.Equal(13, Qty(game.Data, other))
            ' Close gives the bottom bar back.
            f.ClickAt(PartPoint(Of TransferWindowClass)(f.Screeny, "Close this panel"))
            Assert.True(WindowOf(Of PlayExtraWindowClass2)(f.Screeny) > -1)
        Finally
            Finish(f)
        End Try
    End Sub

    ''' <summary>
    ''' In both styles of DoStrategicTransfer (RuleVar 350 at 0: from the HQ, with the leg to the
    ''' unit; at 1: from the unit) the HQ loses the capacity the panel shows, and a transfer over
    ''' its capacity is refused.
    ''' </summary>
    <Fact>
    Public Sub StrategicTransferTakesTheCostShownFromItsHQAndOneOverItsCapacityIsRefused()
        Dim data As DataClass = Scenario()
        Dim hq As Integer = TestGame.AddInfantry(data, 1, 1, 0, 5)
        data.UnitObj(hq).IsHQ = True
        data.UnitObj(0).HQ = hq
        Dim second As Integer = TestGame.AddInfantry(data, 2, 4, 0, 10)
        data.UnitObj(second).HQ = hq
        Dim f As PlayForm = Playing(data)
        Try
            Dim game As GameClass = GameOf(f)
            For Each style As Integer In New Integer() {0, 1}
                Dim unr As Integer = If(style = 0, 0, second)
                Dim ux As Integer = game.Data.UnitObj(unr).X
                Dim uy As Integer = game.Data.UnitObj(unr).Y
                game.Data.RuleVar(350) = style
                game.Data.UnitObj(hq).LandCap = 10
                GiveOrder(f, ux, uy, "Strategic", 0, 8 + style)
                Dim go As Point = PartPoint(Of StrategicWindowClass)(f.Screeny, "Move the unit to the target hex")
                f.ClickAt(go)
                Assert.Equal(ux, game.Data.UnitObj(unr).X)
                Dim panel As WindowClass = f.Screeny.WindowList(WindowOf(Of StrategicWindowClass)(f.Screeny))
                Dim said As String = CStr(GetType(StrategicWindowClass).GetField("Message", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(panel))
                Dim cost As Integer = CInt(Text.RegularExpressions.Regex.Match(said, "needs (\d+)").Groups(1).Value)
                game.Data.UnitObj(hq).LandCap = cost
                f.ClickAt(go)
                Assert.Equal(8 + style, game.Data.UnitObj(unr).Y)
                Assert.Equal(0, game.Data.UnitObj(hq).LandCap)
                Assert.True(WindowOf(Of PlayExtraWindowClass2)(f.Screeny) > -1)
            Next
        Finally
            Finish(f)
        End Try
    End Sub

    <Fact>
    Public Sub LoadMoveTheTransportUnloadAndParadrop()
        Dim data As DataClass = Scenario()
        Dim trucks As Integer = AddType(data, "Trucks", 0, 0)
        data.SFTypeObj(trucks).CarryCap = 10
        Dim planes As Integer = AddType(data, "Transport planes", 2, 1)
        data.SFTypeObj(planes).CarryCap = 10
        Dim transport As Integer = AddUnit(data, 1, 2, trucks, 5)
        Dim para As Integer = TestGame.AddInfantry(data, 1, 2, 0, 10)
        Dim plane As Integer = AddUnit(data, 0, 5, planes, 5)
        Dim para2 As Integer = TestGame.AddInfantry(data, 0, 5, 0, 10)
        Dim f As PlayForm = Playing(data)
        Try
            Dim game As GameClass = GameOf(f)
            GiveOrder(f, 1, 2, "Load")
            Assert.Equal(-1, game.Data.UnitObj(para).X)
            Assert.Equal(transport, game.EditObj.UnitSelected)
            GiveOrder(f, 1, 2, "Move", 1, 4)
            GiveOrder(f, 1, 4, "Unload", 1, 5)
            Assert.Equal(1, game.Data.UnitObj(para).X)
            Assert.Equal(5, game.Data.UnitObj(para).Y)
            Assert.Equal(-1, game.Data.UnitObj(transport).PassengerCounter)
            ' A paradrop by the planes on the same hex: the troops land at 2,8.
            GiveOrder(f, 0, 5, "Paradrop", 2, 8)
            Assert.Equal(2, game.Data.UnitObj(para2).X)
            Assert.Equal(8, game.Data.UnitObj(para2).Y)
            Assert.True(game.Data.SFObj(game.Data.UnitObj(plane).SFList(0)).Ap < 100)
        Finally
            Finish(f)
        End Try
    End Sub

    <Fact>
    Public Sub ParadropBeyondThePlanesReachIsRefusedByTheRoutine()
        Dim data As DataClass = Scenario()
        Dim planes As Integer = AddType(data, "Transport planes", 2, 1)
        data.SFTypeObj(planes).CarryCap = 10
        Dim plane As Integer = AddUnit(data, 0, 5, planes, 5)
        Dim para As Integer = TestGame.AddInfantry(data, 0, 5, 0, 10)
        data.LandscapeTypeObj(0).MoveCost(1) = 60
        Dim f As PlayForm = Playing(data)
        Try
            Dim game As GameClass = GameOf(f)
            GiveOrder(f, 0, 5, "Paradrop", 2, 9)
            Assert.Equal(0, game.Data.UnitObj(para).X)
            Assert.Contains("Not enough AP", game.EditObj.FeedBackString)
            Assert.Equal(19, game.EditObj.OrderType)
        Finally
            Finish(f)
        End Try
    End Sub

    <Fact>
    Public Sub SetHQMakeHQDisbandTroopsAndDisbandAUnit()
        Dim data As DataClass = Scenario()
        Dim hq As Integer = TestGame.AddInfantry(data, 1, 1, 0, 5)
        data.UnitObj(hq).IsHQ = True
        Dim extra As Integer = TestGame.AddInfantry(data, 0, 0, 0, 3)
        Dim f As PlayForm = Playing(data)
        Try
            Dim game As GameClass = GameOf(f)
            GiveOrder(f, 2, 2, "Set HQ", 1, 1)
            Assert.Equal(hq, game.Data.UnitObj(0).HQ)
            GiveOrder(f, 2, 2, "Make HQ")
            Assert.True(game.Data.UnitObj(0).IsHQ)
            ' Disbanding troops needs a line picked in the bottom bar (its troop pop-up).
            GiveOrder(f, 2, 2, "Disband troops")
            Assert.Equal(0, game.Data.UnitObj(0).SFCount)
            Assert.Contains("bottom bar", game.EditObj.FeedBackString)
            game.EditObj.SFSelected = 0
            f.ClickAt(Order(f, "Disband troops"))
            Assert.Equal(-1, game.Data.UnitObj(0).SFCount)
            Dim units As Integer = game.Data.UnitCounter
            GiveOrder(f, 0, 0, "Disband unit")
            Assert.Equal(units - 1, game.Data.UnitCounter)
            Assert.Equal(-1, game.Data.MapObj(0).HexObj(0, 0).UnitCounter)
        Finally
            Finish(f)
        End Try
    End Sub

    <Fact>
    Public Sub BuildARoadBlowABridgeAndBlowAndRepairALocation()
        Dim data As DataClass = Scenario()
        data.RuleVar(7) = 0
        data.AddRiverType()
        ' Bridged rivers between 1,1 and 1,2 and between 1,6 and 1,7 (side 3 of the upper hex,
        ' side 0 of the lower).
        For Each ry As Integer In New Integer() {1, 6}
            data.MapObj(0).HexObj(1, ry).RiverType(3) = 0
            data.MapObj(0).HexObj(1, ry).Bridge(3) = True
            data.MapObj(0).HexObj(1, ry + 1).RiverType(0) = 0
            data.MapObj(0).HexObj(1, ry + 1).Bridge(0) = True
        Next
        data.AddLocType()
        data.LocTypeObj(0).StructuralPts = 10000
        data.AddLoc(0, 8, 0)
        data.MapObj(0).HexObj(0, 8).Location = 0
        data.LocObj(0).StructuralPts = 10000
        Dim engineers As Integer = TestGame.AddInfantry(data, 1, 1, 0, 10)
        Dim sappers As Integer = TestGame.AddInfantry(data, 1, 6, 0, 10)
        Dim repairers As Integer = TestGame.AddInfantry(data, 0, 8, 0, 10)
        Dim blasters As Integer = TestGame.AddInfantry(data, 0, 8, 0, 10)
        ' Roads may be built on the plain land for 30 EP, not on the sea at 1,0. The bridged river
        ' south of 1,1 has no road: building there takes the bridge's 50 EP. South of 1,2
        ' runs a road of type 0 (RuleVar 821), upgraded to type 1 (RuleVar 820) for 40 EP.
        data.LandscapeTypeObj(0).CanBuildRoad = True
        data.LandscapeTypeObj(0).RoadCostModifier = 1
        data.RoadTypeObj(0).EPCost = 30
        data.BridgeObj(0).EPCost = 50
        data.MapObj(0).HexObj(1, 0).LandscapeType = 1
        data.AddRoadType()
        data.RoadTypeObj(1).EPCost = 40
        data.RuleVar(820) = 1
        data.RuleVar(821) = 0
        data.MapObj(0).HexObj(1, 2).RoadType(3) = 0
        data.MapObj(0).HexObj(1, 3).RoadType(0) = 0
        Dim f As PlayForm = Playing(data)
        Try
            Dim game As GameClass = GameOf(f)
            For Each u As Integer In New Integer() {engineers, sappers, repairers, blasters}
                game.Data.SFObj(game.Data.UnitObj(u).SFList(0)).EP = 5000
            Next
            Dim sf As SFClass = game.Data.SFObj(game.Data.UnitObj(engineers).SFList(0))
            sf.EP = 49
            GiveOrder(f, 1, 1, "Road", 1, 2)
            Assert.False(game.HandyFunctionsObj.HasHexRoad(1, 1, 0))
            f.ClickAt(Order(f, "Cancel"))
            sf.EP = 5000
            GiveOrder(f, 1, 1, "Road", 1, 0)
            Assert.False(game.HandyFunctionsObj.HasHexRoad(1, 1, 0))
            f.ClickAt(HexPoint(f.Screeny, 1, 2))
            Assert.Equal(0, game.Data.MapObj(0).HexObj(1, 1).RoadType(3))
            Assert.Equal(2, game.Data.UnitObj(engineers).Y)
            Assert.Equal(4950, sf.EP)
            Assert.Equal(80, sf.Ap)
            GiveOrder(f, 1, 2, "Road", 1, 3)
            Assert.Equal(1, game.Data.MapObj(0).HexObj(1, 2).RoadType(3))
            Assert.Equal(1, game.Data.MapObj(0).HexObj(1, 3).RoadType(0))
            Assert.Equal(4910, sf.EP)
            GiveOrder(f, 1, 6, "Blow bridge", 1, 7)
            Assert.False(game.Data.MapObj(0).HexObj(1, 6).Bridge(3))
            Assert.False(game.Data.MapObj(0).HexObj(1, 7).Bridge(0))
            GiveOrder(f, 0, 8, "Blow location")
            Dim blown As Integer = game.Data.LocObj(0).StructuralPts
            Assert.True(blown < 10000)
            ' The repairers, picked in the bottom bar, put points back.
            Dim s As ScreenClass = f.Screeny
            Dim nr As Integer = WindowOf(Of PlayExtraWindowClass2)(s)
            Dim bar As WindowClass = s.WindowList(nr)
            Dim r As Rectangle = bar.MouseRect(Array.IndexOf(bar.MouseData, 1000 + repairers))
            f.ClickAt(New Point(s.WindowX(nr) + r.X + 5, s.WindowY(nr) + r.Y + 5))
            Assert.Equal(repairers, game.EditObj.UnitSelected)
            Assert.True(PumpUntil(Function() Order(f, "Repair location").X > -1))
            f.ClickAt(Order(f, "Repair location"))
            Assert.True(game.Data.LocObj(0).StructuralPts > blown)
        Finally
            Finish(f)
        End Try
    End Sub
End Class
