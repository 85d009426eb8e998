Imports System.Windows.Forms

''' <summary>
''' Orders given on the play screen, as a player gives them: from the first screen's Start, by
''' clicks through Form1 on the map, the order bar and the combat screen.
''' </summary>
Public Class PlayOrdersTests

    ''' <summary>
    ''' TestGame.TwoRegimes with plain land costing 20 AP a hex: regime 0's 10 infantry at 2,2,
    ''' regime 1's at 3,2 (qty defenders).
    ''' </summary>
    Private Shared Function Scenario(Optional ByVal defenders As Integer = 10) As DataClass
        Dim data As DataClass = TestGame.TwoRegimes().Data
        data.LandscapeTypeObj(0).MoveCost(0) = 20
        data.SFObj(data.UnitObj(1).SFList(0)).Qty = defenders
        Return data
    End Function

    Private Shared Function Order(ByVal f As PlayForm, ByVal name As String) As Point
        Return PartPoint(Of OrderWindowClass)(f.Screeny, name)
    End Function

    ''' <summary>Titles of the bottom bar's mouse regions.</summary>
    Private Shared Function BarTitles(ByVal s As ScreenClass) As List(Of String)
        Dim bar As WindowClass = s.WindowList(WindowOf(Of PlayExtraWindowClass2)(s))
        Dim l As New List(Of String)
        For i As Integer = 0 To bar.MouseCounter
            l.Add(bar.MouseTitle(i))
        Next
        Return l
    End Function

    <Fact>
    Public Sub MoveTwoHexesPaysTheirAPAndAHexBeyondTheAPIsRefused()
        Dim f As PlayForm = Playing(Scenario())
        Try
            Dim game As GameClass = GameOf(f)
            Dim sf As Integer = game.Data.UnitObj(0).SFList(0)
            Dim ap As Integer = game.Data.SFObj(sf).Ap
            f.ClickAt(HexPoint(f.Screeny, 2, 2))
            Assert.Equal(0, game.EditObj.UnitSelected)
            f.ClickAt(Order(f, "Move"))
            Assert.Equal(1, game.EditObj.OrderType)
            f.ClickAt(HexPoint(f.Screeny, 2, 0))
            Assert.Equal(2, game.Data.UnitObj(0).X)
            Assert.Equal(0, game.Data.UnitObj(0).Y)
            Assert.Equal(ap - 40, game.Data.SFObj(sf).Ap)
            Assert.Equal(0, game.EditObj.OrderType)
            ' Four hexes need 80 AP: refused, the unit stays and the info bar says why.
            f.ClickAt(Order(f, "Move"))
            f.ClickAt(HexPoint(f.Screeny, 2, 4))
            Assert.Equal(0, game.Data.UnitObj(0).Y)
            Assert.Equal(ap - 40, game.Data.SFObj(sf).Ap)
            Assert.Contains("out of the reach", game.EditObj.FeedBackString)
            ' A right click drops the order.
            f.ClickAt(HexPoint(f.Screeny, 2, 4), MouseButtons.Right)
            Assert.Equal(0, game.EditObj.OrderType)
        Finally
            Finish(f)
        End Try
    End Sub

    <Fact>
    Public Sub LandAttackWithTwoUnitsIsFoughtShownOnTheCombatScreenAndReturnsToPlay()
        Dim data As DataClass = Scenario(1)
        Dim second As Integer = TestGame.AddInfantry(data, 2, 3, 0, 10)
        Dim f As PlayForm = Playing(data)
        Try
            Dim game As GameClass = GameOf(f)
            f.ClickAt(HexPoint(f.Screeny, 2, 2))
            f.ClickAt(Order(f, "Land attack"))
            Assert.Equal(2, game.EditObj.OrderType)
            f.ClickAt(HexPoint(f.Screeny, 3, 2))
            Assert.Equal(3, game.EditObj.TargetX)
            f.ClickAt(HexPoint(f.Screeny, 2, 3))
            Assert.True(game.EditObj.TempUnitList.CheckIfPresent(second))
            ' The combat tab lists both attackers.
            Assert.Equal(2, BarTitles(f.Screeny).FindAll(Function(t) t = "ATTACKING UNIT").Count)
            Dim sfs() As SFClass = {game.Data.SFObj(game.Data.UnitObj(0).SFList(0)), game.Data.SFObj(game.Data.UnitObj(second).SFList(0))}
            Dim ap() As Integer = {sfs(0).Ap, sfs(1).Ap}
            f.ClickAt(Order(f, "Attack"))
            Assert.IsType(Of CombatScreenClass)(f.Screeny)
            Dim c As CombatClass = game.TempCombat
            Assert.True(c.BattleFought)
            Assert.Equal(2, c.AttList.counter + 1)
            ' Each attacker paid the step in: 20 AP of plain land and RuleVar(4)'s 10 for enemy land.
            Assert.Equal(ap(0) - 30, sfs(0).Ap)
            Assert.Equal(ap(1) - 30, sfs(1).Ap)
            Dim killed As Integer = 0
            For p As Integer = 0 To c.PartCounter
                If Not c.PartAttacker(p) Then killed += c.PartKilled(p)
            Next
            Assert.Equal(If(c.Conquered, 0, 1), game.Data.MapObj(0).HexObj(3, 2).Regime)
            Assert.Equal(c.Conquered, killed = 1)
            f.ClickAt(PartPoint(Of WindowClass)(f.Screeny, "Back to the play screen"))
            Assert.IsType(Of PlayScreenClass)(f.Screeny)
            Assert.Equal(0, game.EditObj.OrderType)
            Assert.Equal(-1, game.EditObj.TargetX)
        Finally
            Finish(f)
        End Try
    End Sub

    <Fact>
    Public Sub AttackRefusesAHexWithoutEnemiesAndUnitsOutOfReachAndCancelDropsIt()
        Dim data As DataClass = Scenario()
        Dim far As Integer = TestGame.AddInfantry(data, 0, 2, 0, 10)
        Dim f As PlayForm = Playing(data)
        Try
            Dim game As GameClass = GameOf(f)
            f.ClickAt(HexPoint(f.Screeny, 2, 2))
            f.ClickAt(Order(f, "Land attack"))
            ' An own hex is no target; the enemy hex is.
            f.ClickAt(HexPoint(f.Screeny, 2, 4))
            Assert.Equal(-1, game.EditObj.TargetX)
            Assert.Contains("No enemy", game.EditObj.FeedBackString)
            f.ClickAt(HexPoint(f.Screeny, 3, 2))
            Assert.Equal(3, game.EditObj.TargetX)
            ' A unit two hexes away can't join the land attack.
            f.ClickAt(HexPoint(f.Screeny, 0, 2))
            Assert.False(game.EditObj.TempUnitList.CheckIfPresent(far))
            Assert.Contains("can't reach", game.EditObj.FeedBackString)
            f.ClickAt(Order(f, "Cancel"))
            Assert.Equal(0, game.EditObj.OrderType)
            Assert.Equal(-1, game.EditObj.TempUnitList.counter)
            Assert.Equal(10, game.Data.SFObj(game.Data.UnitObj(1).SFList(0)).Qty)
        Finally
            Finish(f)
        End Try
    End Sub

    ''' <summary>The strike fires up the guns' AP, so they can't strike again this turn.</summary>
    <Fact>
    Public Sub ArtilleryStrikeKillsOnTheTargetNeverTakesTheHexAndSpendsTheGunsAP()
        Dim data As DataClass = Scenario(1)
        data.AddSFType()
        With data.SFTypeObj(1)
            .Name = "Artillery"
            .ArtRange = 2
            .AttackArt(0) = 100000
            .HitPoints(0) = 20
            .Weight = 1
        End With
        Dim gun As Integer = TestGame.AddInfantry(data, 1, 2, 0, 10)
        data.SFObj(data.UnitObj(gun).SFList(0)).Type = 1
        TestGame.AddInfantry(data, 3, 1, 1, 10)
        Dim f As PlayForm = Playing(data)
        Try
            Dim game As GameClass = GameOf(f)
            ' The infantry offers no artillery; the guns do.
            f.ClickAt(HexPoint(f.Screeny, 2, 2))
            Assert.Equal(-1, Order(f, "Artillery").X)
            f.ClickAt(HexPoint(f.Screeny, 1, 2))
            f.ClickAt(Order(f, "Artillery"))
            f.ClickAt(HexPoint(f.Screeny, 3, 2))
            f.ClickAt(Order(f, "Attack"))
            Assert.IsType(Of CombatScreenClass)(f.Screeny)
            Assert.Equal(-1, game.Data.MapObj(0).HexObj(3, 2).UnitCounter)
            Assert.False(game.TempCombat.Conquered)
            Assert.Equal(1, game.Data.MapObj(0).HexObj(3, 2).Regime)
            ' The enemy at 3,1 is in range too, but the guns have no AP left.
            f.ClickAt(PartPoint(Of WindowClass)(f.Screeny, "Back to the play screen"))
            f.ClickAt(HexPoint(f.Screeny, 1, 2))
            f.ClickAt(Order(f, "Artillery"))
            f.ClickAt(HexPoint(f.Screeny, 3, 1))
            Assert.Equal(-1, game.EditObj.TargetX)
            Assert.Contains("can't reach", game.EditObj.FeedBackString)
        Finally
            Finish(f)
        End Try
    End Sub
End Class
