Imports System.IO
Imports System.Windows.Forms

''' <summary>
''' The officer pool, diplomacy, air supply and preferences panels, the big mini map, the resource
''' bar and the statistics and troop type screens, played from the play screen by clicks through
''' Form1.
''' </summary>
Public Class InfoPanelTests
    ' ---------------------------------------------------------------- helpers

    Private Shared Function AddHq(ByVal data As DataClass, ByVal x As Integer, ByVal y As Integer) As Integer
        Dim hq As Integer = TestGame.AddInfantry(data, x, y, 0, 5)
        data.UnitObj(hq).IsHQ = True
        data.UnitObj(hq).Name = "HQ " & hq
        Return hq
    End Function

    Private Shared Function AddOfficer(ByVal data As DataClass, ByVal name As String, ByVal pp As Integer, ByVal pool As Boolean) As Integer
        data.AddHistoricalUnit()
        With data.HistoricalUnitObj(data.HistoricalUnitCounter)
            .CommanderName = name
            .PP = pp
            .Pool = pool
            .TempRegime = 0
        End With
        Return data.HistoricalUnitCounter
    End Function

    ''' <summary>
    ''' Blue's officer list: one row (weight, overdraw, PP 3, staff, combat, morale, no portrait, no
    ''' cards or events, first names from a list holding "Weber", no second names, description).
    ''' </summary>
    Private Shared Sub AddOfficerList(ByVal data As DataClass)
        data.AddStringList()
        Dim names As StringListClass = data.StringListObj(data.StringListCounter)
        names.AddCol(0, "Name")
        names.Data(0, 0) = "1"
        names.Data(0, 1) = "Weber"
        data.AddStringList()
        Dim pool As StringListClass = data.StringListObj(data.StringListCounter)
        Dim row() As String = {"1", "", "3", "10", "5", "5", "-99", "-99", "0", "-99", "0", CStr(names.ID), "-99", "Calm", "0", "0", "0"}
        For c As Integer = 1 To row.Length - 1
            pool.AddCol(c - 1, "Col")
        Next
        For c As Integer = 0 To row.Length - 1
            pool.Data(0, c) = row(c)
        Next
        data.RegimeObj(0).OfficerPool = pool.ID
    End Sub

    Private Shared Function Menu(ByVal f As PlayForm, ByVal tip As String) As Point
        Return PartPoint(Of PlayMainWindowClass)(f.Screeny, tip)
    End Function

    Private Shared Function Panel(Of T As WindowClass)(ByVal f As PlayForm) As T
        Return CType(f.Screeny.WindowList(WindowOf(Of T)(f.Screeny)), T)
    End Function

    ''' <summary>Screen point of item row of the first list in window T.</summary>
    Private Shared Function ListRow(Of T As WindowClass)(ByVal s As ScreenClass, ByVal row As Integer) As Point
        Dim nr As Integer = WindowOf(Of T)(s)
        Dim w As WindowClass = s.WindowList(nr)
        For i As Integer = 0 To w.SubPartCounter
            If TypeOf w.SubPartList(i) Is ListSubPartClass Then Return New Point(s.WindowX(nr) + w.SubPartX(i) + 40, s.WindowY(nr) + w.SubPartY(i) + 16 * (row + 1) + 8)
        Next
        Return New Point(-1, -1)
    End Function

    Private Shared Sub AssertRelation(ByVal data As DataClass, ByVal rel As Integer)
        Assert.Equal(rel, data.RegimeObj(0).RegimeRel(1))
        Assert.Equal(rel, data.RegimeObj(1).RegimeRel(0))
    End Sub

    ' ---------------------------------------------------------------- jobs

    ''' <summary>
    ''' Job 1: blue's HQ led by Hahn (1 PP) takes Keller (2 PP) from the pool, Hahn going to the
    ''' pool; Hahn is swapped back; a recruit (rule 345: 5 PP) joins the pool. 8 PP in all.
    ''' </summary>
    <Fact>
    Public Sub OfficerPoolGivesSwapsAndRecruits()
        Dim data As DataClass = TestGame.TwoRegimes().Data
        Dim hq As Integer = AddHq(data, 1, 2)
        data.UnitObj(hq).Historical = AddOfficer(data, "Hahn", 1, False)
        Dim keller As Integer = AddOfficer(data, "Keller", 2, True)
        AddOfficerList(data)
        data.RuleVar(345) = 5
        data.RegimeObj(0).ResPts = 20
        Dim f As PlayForm = PlayDriver.Playing(data)
        Try
            Dim pp As Integer = data.RegimeObj(0).ResPts
            f.ClickAt(HexPoint(f.Screeny, 1, 2))
            f.ClickAt(Menu(f, "The officer pool"))
            Dim pool As OfficerPoolWindowClass = Panel(Of OfficerPoolWindowClass)(f)
            Assert.Equal(keller, pool.Selected)
            Dim give As Point = PartPoint(Of OfficerPoolWindowClass)(f.Screeny, "Give the picked officer to the HQ, or swap him with its officer")

            f.ClickAt(give)
            Dim his As HistoricalUnitClass = data.HistoricalUnitObj(data.UnitObj(hq).Historical)
            Assert.Equal("Keller", his.CommanderName)
            Assert.Equal("Hahn", data.HistoricalUnitObj(keller).CommanderName)
            Assert.True(data.HistoricalUnitObj(keller).Pool)
            Assert.Equal(pp - 2, data.RegimeObj(0).ResPts)
            Assert.Contains("Keller now leads", pool.Message)

            f.ClickAt(give)
            Assert.Equal("Hahn", his.CommanderName)
            Assert.Equal("Keller", data.HistoricalUnitObj(keller).CommanderName)
            Assert.Equal(pp - 3, data.RegimeObj(0).ResPts)

            f.ClickAt(PartPoint(Of OfficerPoolWindowClass)(f.Screeny, "Recruit a new officer into the pool"))
            Dim recruit As HistoricalUnitClass = data.HistoricalUnitObj(data.HistoricalUnitCounter)
            Assert.Equal("Weber", recruit.CommanderName)
            Assert.True(recruit.Pool)
            Assert.Equal(0, recruit.TempRegime)
            Assert.Equal(data.HistoricalUnitCounter, pool.Selected)
            Assert.Equal(pp - 8, data.RegimeObj(0).ResPts)
        Finally
            PlayDriver.Finish(f)
        End Try
    End Sub

    ''' <summary>
    ''' Job 2: blue at peace with red declares war, makes peace and an alliance; each changes the
    ''' relation both ways and the panel shows the routine's message.
    ''' </summary>
    <Fact>
    Public Sub DiplomacyDeclaresWarMakesPeaceAndAlliance()
        Dim data As DataClass = TestGame.TwoRegimes().Data
        data.RegimeObj(0).RegimeRel(1) = 1
        data.RegimeObj(1).RegimeRel(0) = 1
        Dim f As PlayForm = PlayDriver.Playing(data)
        Try
            f.ClickAt(Menu(f, "Relations with the other regimes"))
            Dim dip As DipWindowClass = Panel(Of DipWindowClass)(f)
            Assert.Equal(1, dip.Selected)
            f.ClickAt(PartPoint(Of DipWindowClass)(f.Screeny, "Declare war on the picked regime"))
            AssertRelation(data, 0)
            Assert.Equal("Blue declares war on Red.", dip.Message)
            f.ClickAt(PartPoint(Of DipWindowClass)(f.Screeny, "Make peace with the picked regime"))
            AssertRelation(data, 1)
            Assert.Equal("Blue makes peace with Red.", dip.Message)
            f.ClickAt(PartPoint(Of DipWindowClass)(f.Screeny, "Make an alliance with the picked regime"))
            AssertRelation(data, 2)
            Assert.Equal("Blue makes alliance with Red.", dip.Message)
        Finally
            PlayDriver.Finish(f)
        End Try
    End Sub

    ''' <summary>
    ''' Job 3: the zoom is changed on the preferences panel: the map is built again at the new zoom
    ''' and editobj.txt holds it when GameClass starts again. The file is put back afterwards.
    ''' </summary>
    <Fact>
    Public Sub PreferenceChangesTheMapAndIsKept()
        Dim data As DataClass = TestGame.TwoRegimes().Data
        Dim f As PlayForm = PlayDriver.Playing(data)
        Dim prefs As String = GameOf(f).AppPath & "editobj.txt"
        Dim saved As String = IO.File.ReadAllText(prefs)
        Try
            Try
                Dim game As GameClass = GameOf(f)
                game.EditObj.Zoom = 0
                Dim map As WindowClass = f.Screeny.WindowList(WindowOf(Of MapWindowClass)(f.Screeny))
                Dim before As Point = HexPoint(f.Screeny, 3, 3)
                f.ClickAt(Menu(f, "Your preferences"))
                f.ClickAt(PartPoint(Of PrefsWindowClass)(f.Screeny, "Change the zoom of the map"))
                Assert.Equal(1, game.EditObj.Zoom)
                Assert.NotSame(map, f.Screeny.WindowList(WindowOf(Of MapWindowClass)(f.Screeny)))
                Assert.NotEqual(before, HexPoint(f.Screeny, 3, 3))
            Finally
                PlayDriver.Finish(f)
            End Try
            Assert.Equal(1, New GameClass(New Form()).EditObj.Zoom)
        Finally
            IO.File.WriteAllText(prefs, saved)
        End Try
    End Sub

    ''' <summary>
    ''' Job 4: a click on the big mini map moves the view there and gives the map back.
    ''' </summary>
    <Fact>
    Public Sub MiniMapMovesTheView()
        Dim data As DataClass = TestGame.TwoRegimes().Data
        Dim f As PlayForm = PlayDriver.Playing(data)
        Try
            Dim game As GameClass = GameOf(f)
            ' Zoomed in, the view shows 10 by 7 hexes of the 10 by 10 map, so it can move down.
            game.EditObj.Zoom = 1
            f.ClickAt(Menu(f, "The whole map, over the map"))
            Dim nr As Integer = WindowOf(Of BigMiniMapWindowClass)(f.Screeny)
            Assert.True(nr > -1)
            Dim w As WindowClass = f.Screeny.WindowList(nr)
            Assert.Equal(0, game.CornerY)
            f.ClickAt(New Point(f.Screeny.WindowX(nr) + w.SubPartX(0) + w.SubPartW(0) \ 2, f.Screeny.WindowY(nr) + w.SubPartY(0) + w.SubPartH(0) - 10))
            Assert.Equal(3, game.CornerY)
            Assert.Equal(-1, WindowOf(Of BigMiniMapWindowClass)(f.Screeny))
            Assert.True(WindowOf(Of MapWindowClass)(f.Screeny) > -1)
            ' One more press opens it again.
            f.ClickAt(Menu(f, "The whole map, over the map"))
            Assert.True(WindowOf(Of BigMiniMapWindowClass)(f.Screeny) > -1)
        Finally
            PlayDriver.Finish(f)
        End Try
    End Sub

    ''' <summary>
    ''' Job 4: after 100 blue infantry attack red's 10 as the AI does, the statistics screen shows red's losses; the
    ''' troop type screen shows the picked type's values; both return to the play screen.
    ''' </summary>
    <Fact>
    Public Sub StatisticsAndTroopTypesShowTheirValues()
        Dim data As DataClass = TestGame.TwoRegimes().Data
        data.SFObj(data.UnitObj(0).SFList(0)).Qty = 100
        data.AddSFType()
        With data.SFTypeObj(1)
            .Name = "Tank"
            .Attacks = 3
            .AttackPower(0) = 60
            .AttackPowerDef(0) = 40
            .Weight = 8
            .UpgradeToo = 0
            .UpgradeCost = 7
        End With
        Dim f As PlayForm = PlayDriver.Playing(data)
        Try
            Dim game As GameClass = GameOf(f)
            Dim target As New Coordinate
            target.x = 3 : target.y = 2 : target.map = 0
            game.TempCombat = New CombatClass(game)
            game.EditObj.TempUnitList = New UnitList
            game.EditObj.TempUnitList.add(0, -1)
            game.TempCombat.Init(target, 1, game.EditObj.TempUnitList, 2)
            game.TempCombat.DoBattle()
            game.TempCombat.EndBattle()
            Dim lost As Integer = data.RegimeObj(1).SLoss(0, 1)
            Assert.True(lost > 0)

            f.ClickAt(Menu(f, "The statistics of every regime"))
            Assert.True(PumpUntil(Function() TypeOf f.Screeny Is StatsScreenClass))
            f.ClickAt(ListRow(Of StatsWindowClass)(f.Screeny, 1))
            Dim stats As StatsWindowClass = Panel(Of StatsWindowClass)(f)
            Assert.Equal(1, stats.Regime)
            Assert.Equal(2, stats.Table.Count)
            Assert.Equal(New String() {"Infantry", CStr(lost), CStr(lost)}, stats.Table(1))
            f.ClickAt(PartPoint(Of StatsWindowClass)(f.Screeny, "Back to the play screen"))
            Assert.True(PumpUntil(Function() TypeOf f.Screeny Is PlayScreenClass))

            f.ClickAt(Menu(f, "The troop types and their values"))
            Assert.True(PumpUntil(Function() TypeOf f.Screeny Is SFScreenClass))
            f.ClickAt(ListRow(Of SFWindowClass)(f.Screeny, 1))
            Dim sf As SFWindowClass = Panel(Of SFWindowClass)(f)
            Assert.Equal(1, sf.Selected)
            Dim shown As New Dictionary(Of String, String)
            For i As Integer = 0 To sf.Values.ListCount
                shown(sf.Values.ListName(i)) = sf.Values.ListValue(i)
            Next
            Assert.Equal("3", shown("Attacks"))
            Assert.Equal("60 / 40", shown("Power against group 0 (att / def)"))
            Assert.Equal("8", shown("Weight"))
            Assert.Equal("Infantry (7)", shown("Upgrades to"))
            f.ClickAt(PartPoint(Of SFWindowClass)(f.Screeny, "Back to the play screen"))
            Assert.True(PumpUntil(Function() TypeOf f.Screeny Is PlayScreenClass))
        Finally
            PlayDriver.Finish(f)
        End Try
    End Sub

    ' ---------------------------------------------------------------- rules and refusals

    ''' <summary>
    ''' The officer pool refuses without an HQ of one's own and without the PP, and recruits nothing
    ''' (charging nothing) for a regime without an officer list; a vacant HQ takes the officer's own
    ''' record. With rule 808 the resource bar shows the PP left.
    ''' </summary>
    <Fact>
    Public Sub OfficerPoolRefusesAndFillsAVacantHq()
        Dim data As DataClass = TestGame.TwoRegimes().Data
        Dim hq As Integer = AddHq(data, 1, 2)
        Dim keller As Integer = AddOfficer(data, "Keller", 4, True)
        data.RuleVar(808) = 1
        data.RuleVar(345) = 5
        Dim f As PlayForm = PlayDriver.Playing(data)
        Try
            data.RegimeObj(0).ResPts = 3
            Dim give As String = "Give the picked officer to the HQ, or swap him with its officer"
            f.ClickAt(HexPoint(f.Screeny, 2, 2))
            f.ClickAt(Menu(f, "The officer pool"))
            Dim pool As OfficerPoolWindowClass = Panel(Of OfficerPoolWindowClass)(f)
            f.ClickAt(PartPoint(Of OfficerPoolWindowClass)(f.Screeny, give))
            Assert.Equal("Select one of your HQs on the map first.", pool.Message)
            f.ClickAt(PartPoint(Of OfficerPoolWindowClass)(f.Screeny, "Recruit a new officer into the pool"))
            Assert.Equal("Your regime has no officer list to recruit from.", pool.Message)
            Assert.Equal(3, data.RegimeObj(0).ResPts)

            f.ClickAt(HexPoint(f.Screeny, 1, 2))
            f.ClickAt(Menu(f, "The officer pool"))
            pool = Panel(Of OfficerPoolWindowClass)(f)
            f.ClickAt(PartPoint(Of OfficerPoolWindowClass)(f.Screeny, give))
            Assert.Equal("Not enough PP: 4 needed.", pool.Message)
            Assert.Equal(-1, data.UnitObj(hq).Historical)

            data.RegimeObj(0).ResPts = 10
            f.ClickAt(PartPoint(Of OfficerPoolWindowClass)(f.Screeny, give))
            Assert.Equal(keller, data.UnitObj(hq).Historical)
            Assert.False(data.HistoricalUnitObj(keller).Pool)
            Assert.Equal(-1, pool.Selected)
            Assert.Contains("Production points: 6", Panel(Of ResourceWindowClass)(f).Text)
        Finally
            PlayDriver.Finish(f)
        End Try
    End Sub

    ''' <summary>
    ''' The routines' refusals are shown (already at war); a regime whose diplomacy is blocked
    ''' changes nothing; an alliance can follow a war at once.
    ''' </summary>
    <Fact>
    Public Sub DiplomacyShowsRefusalsAndBlocks()
        Dim data As DataClass = TestGame.TwoRegimes().Data
        Dim f As PlayForm = PlayDriver.Playing(data)
        Try
            f.ClickAt(Menu(f, "Relations with the other regimes"))
            Dim dip As DipWindowClass = Panel(Of DipWindowClass)(f)
            f.ClickAt(PartPoint(Of DipWindowClass)(f.Screeny, "Declare war on the picked regime"))
            Assert.Equal("Already at war.", dip.Message)
            AssertRelation(data, 0)
            data.RegimeObj(1).DipBlock = True
            f.ClickAt(PartPoint(Of DipWindowClass)(f.Screeny, "Make an alliance with the picked regime"))
            Assert.Equal("Diplomacy between Blue and Red is blocked.", dip.Message)
            AssertRelation(data, 0)
            data.RegimeObj(1).DipBlock = False
            f.ClickAt(PartPoint(Of DipWindowClass)(f.Screeny, "Make an alliance with the picked regime"))
            AssertRelation(data, 2)
        Finally
            PlayDriver.Finish(f)
        End Try
    End Sub

    ''' <summary>
    ''' Rule 650 names regime variable 5 as an extra statistic, named by string 700; the turn loop
    ''' records it in round 1 and the screen shows it under that name. Present counts the regime's
    ''' troops on its units, not on its templates. With fog of war and rule 313 off another regime's
    ''' figures are hidden; rule 313 shows them.
    ''' </summary>
    <Fact>
    Public Sub StatisticsShowExtraStatsAndHideOthersInTheFog()
        Dim data As DataClass = TestGame.TwoRegimes().Data
        data.RuleVar(650) = 5
        data.TempString(700) = "Morale"
        data.RegimeObj(0).RegimeSlot(5) = 42
        data.FOWOn = True
        TestGame.AddInfantry(data, 1, 2, 0, 5)
        Dim template As Integer = TestGame.AddTemplate(data, 1, 7)
        data.UnitObj(template).Regime = 0
        Dim f As PlayForm = PlayDriver.Playing(data)
        Try
            f.ClickAt(Menu(f, "The statistics of every regime"))
            Assert.True(PumpUntil(Function() TypeOf f.Screeny Is StatsScreenClass))
            Dim stats As StatsWindowClass = Panel(Of StatsWindowClass)(f)
            f.ClickAt(PartPoint(Of StatsWindowClass)(f.Screeny, "Show morale by round"))
            Assert.Equal(New String() {"Morale", "42", "42"}, stats.Table(1))
            f.ClickAt(PartPoint(Of StatsWindowClass)(f.Screeny, "Show present by round"))
            Assert.Equal(New String() {"Infantry", "15", "15"}, stats.Table(1))
            f.ClickAt(ListRow(Of StatsWindowClass)(f.Screeny, 1))
            Assert.Equal(0, stats.Table.Count)
            data.RuleVar(313) = 1
            f.ClickAt(PartPoint(Of StatsWindowClass)(f.Screeny, "Show morale by round"))
            Assert.Equal(New String() {"Morale", "0", "0"}, stats.Table(1))
        Finally
            PlayDriver.Finish(f)
        End Try
    End Sub

    ''' <summary>
    ''' Air supply flies with movement type rule 857 over rule 858's AP: at 3 AP a hex and 9 AP the
    ''' HQ at 1,2 reaches the hexes up to 3 steps away, its unit 4 steps away lies out of reach.
    ''' Rule 516 disables it.
    ''' </summary>
    <Fact>
    Public Sub AirSupplyReachFollowsTheRules()
        Dim data As DataClass = TestGame.TwoRegimes().Data
        Dim hq As Integer = AddHq(data, 1, 2)
        data.UnitObj(0).HQ = hq
        Dim far As Integer = TestGame.AddInfantry(data, 5, 2, 0, 5)
        data.UnitObj(far).HQ = hq
        data.LandscapeTypeObj(0).MoveCost(9) = 3
        Dim f As PlayForm = PlayDriver.Playing(data)
        Try
            Dim game As GameClass = GameOf(f)
            f.ClickAt(HexPoint(f.Screeny, 1, 2))
            f.ClickAt(Menu(f, "Air supply of the selected HQ"))
            Dim air As AirSupplyWindowClass = Panel(Of AirSupplyWindowClass)(f)
            Assert.True(air.Reach.Exists(4, 2, 0))
            Assert.False(air.Reach.Exists(5, 2, 0))
            For i As Integer = 0 To air.Reach.counter
                Assert.True(game.HandyFunctionsObj.Distance(1, 2, 0, air.Reach.coord(i).x, air.Reach.coord(i).y, 0, 99) <= 3)
            Next
            data.RuleVar(516) = 1
            f.ClickAt(HexPoint(f.Screeny, 1, 2))
            Assert.Null(air.Reach)
        Finally
            PlayDriver.Finish(f)
        End Try
    End Sub

    ''' <summary>
    ''' A setting other than the zoom redraws the map it has (no new map window) and is written to
    ''' editobj.txt in its line; the units setting steps through hidden, counters and, with rule 344,
    ''' symbols.
    ''' </summary>
    <Fact>
    Public Sub PreferencesRedrawTheMapAndWriteTheirLine()
        Dim data As DataClass = TestGame.TwoRegimes().Data
        Dim f As PlayForm = PlayDriver.Playing(data)
        Dim prefs As String = GameOf(f).AppPath & "editobj.txt"
        Dim saved As String = IO.File.ReadAllText(prefs)
        Try
            Dim game As GameClass = GameOf(f)
            game.EditObj.HexRasterOn = False
            game.EditObj.HideUnit = 1
            Dim map As WindowClass = f.Screeny.WindowList(WindowOf(Of MapWindowClass)(f.Screeny))
            f.ClickAt(Menu(f, "Your preferences"))
            f.ClickAt(PartPoint(Of PrefsWindowClass)(f.Screeny, "Hex raster on or off"))
            Assert.True(game.EditObj.HexRasterOn)
            Assert.Same(map, f.Screeny.WindowList(WindowOf(Of MapWindowClass)(f.Screeny)))
            Assert.Equal("1", IO.File.ReadAllLines(prefs)(1))
            Dim units As Point = PartPoint(Of PrefsWindowClass)(f.Screeny, "Show units as counters, as symbols or not at all")
            ' Without rule 344 there are no symbols (the drawing lowers 2 to 1): counters go to hidden.
            f.ClickAt(units)
            Assert.Equal(0, game.EditObj.HideUnit)
            data.RuleVar(344) = 1
            f.ClickAt(units)
            f.ClickAt(units)
            Assert.Equal(2, game.EditObj.HideUnit)
            Dim again As New EditClass(prefs)
            Assert.True(again.HexRasterOn)
            Assert.Equal(2, again.HideUnit)
        Finally
            PlayDriver.Finish(f)
            IO.File.WriteAllText(prefs, saved)
        End Try
    End Sub
End Class
