''' <summary>
''' Scenario events: EventRelatedClass runs an event's command lines (checks, executes, variables,
''' loops) the way DoCheckEvents and DoCheckSpecificEvent read them, and its executes reach the
''' rest of the game (combat, historical units, the calendar).
''' </summary>
Public Class EventTests
    ' Command types as DoCheckSpecificEvent reads them.
    Private Const T_CHECK As Integer = 1, T_ENDCHECK As Integer = 2, T_EXEC As Integer = 3, T_SETVAR As Integer = 4, T_LOOPER As Integer = 5, T_ENDLOOP As Integer = 6
    ' Operand kinds as GetVarValue reads them.
    Private Const TEMPVAR As Integer = 1, REGIMEVAR As Integer = 2, GAMEVAR As Integer = 3, REAL As Integer = 4, NEGATIVE As Integer = 5

    ''' <summary>Appends a command line of the given type to event e.</summary>
    Private Function Line(ByVal data As DataClass, ByVal e As Integer, ByVal type As Integer) As CommandClass
        With data.EventObj(e)
            .CommandCounter += 1
            ReDim Preserve .CommandList(.CommandCounter)
            .CommandList(.CommandCounter) = New CommandClass(0)
            .CommandList(.CommandCounter).type = type
            Return .CommandList(.CommandCounter)
        End With
    End Function

    ''' <summary>Fills the operand at column offset off of row item: kind, value and (regime slot) slot.</summary>
    Private Sub Operand(ByVal c As CommandClass, ByVal item As Integer, ByVal off As Integer, ByVal kind As Integer, ByVal value As Integer, Optional ByVal slot As Integer = 0)
        c.Data(item, 1 + off) = CStr(kind)
        c.Data(item, 2 + off) = CStr(value)
        c.Data(item, 3 + off) = CStr(slot)
    End Sub

    ''' <summary>A plain number as operand: REAL when not negative, else the negative value kind.</summary>
    Private Sub Number(ByVal c As CommandClass, ByVal item As Integer, ByVal off As Integer, ByVal value As Integer)
        Operand(c, item, off, If(value < 0, NEGATIVE, REAL), value)
    End Sub

    ''' <summary>Item row item holds a variable (kind 1 item).</summary>
    Private Sub VarItem(ByVal c As CommandClass, ByVal item As Integer, ByVal kind As Integer, ByVal value As Integer, Optional ByVal slot As Integer = 0)
        c.Data(item, 0) = "1"
        Operand(c, item, 0, kind, value, slot)
    End Sub

    ''' <summary>Item row item holds check code (kind 2 item) with its number arguments.</summary>
    Private Sub CheckItem(ByVal c As CommandClass, ByVal item As Integer, ByVal code As Integer, ByVal ParamArray args() As Integer)
        c.Data(item, 0) = "2"
        c.Data(item, 1) = CStr(code)
        For k As Integer = 0 To args.Length - 1
            Number(c, item, 3 * (k + 1), args(k))
        Next
    End Sub

    ''' <summary>An execute line of type id with number arguments.</summary>
    Private Function Exec(ByVal data As DataClass, ByVal e As Integer, ByVal id As Integer, ByVal ParamArray args() As Integer) As CommandClass
        Dim c As CommandClass = Line(data, e, T_EXEC)
        c.Data(0, 1) = CStr(id)
        For k As Integer = 0 To args.Length - 1
            Number(c, 0, 3 * (k + 1), args(k))
        Next
        Return c
    End Function

    ''' <summary>A check line: item 0 (filled by the caller) compared by side (1 greater, 2 less, 3 equal) with item 2.</summary>
    Private Function Check(ByVal data As DataClass, ByVal e As Integer, ByVal side As Integer) As CommandClass
        Dim c As CommandClass = Line(data, e, T_CHECK)
        c.Data(1, 1) = CStr(side)
        Return c
    End Function

    ''' <summary>A set-variable line: target (1 temp, 2 regime slot, 3 game slot, 7 temp string) op (1 set, 2 add, 3 sub, 4 div, 5 mul); item 2 by the caller.</summary>
    Private Function SetVar(ByVal data As DataClass, ByVal e As Integer, ByVal target As Integer, ByVal nr As Integer, ByVal op As Integer, Optional ByVal slot As Integer = 0) As CommandClass
        Dim c As CommandClass = Line(data, e, T_SETVAR)
        c.Data(0, 1) = CStr(target)
        c.Data(0, 2) = CStr(nr)
        c.Data(0, 3) = CStr(slot)
        c.Data(1, 1) = CStr(op)
        Return c
    End Function

    ''' <summary>TestGame.TwoRegimes with no event called after moves and battles (rule 843 off).</summary>
    Private Function Scenario() As GameClass
        Dim game As GameClass = TestGame.TwoRegimes()
        game.Data.RuleVar(843) = 0
        Return game
    End Function

    ' Job 1: an event whose checks hold runs its executes; one whose checks fail changes nothing.
    <Fact>
    Public Sub EventRunsItsExecutesOnlyWhenItsChecksHold()
        Dim game As GameClass = Scenario()
        Dim data As DataClass = game.Data
        TestGame.AddTemplate(data, 0, 5)
        data.RegimeObj(0).RegimeSlot(5) = 7
        data.AddLocType()
        data.AddLoc(4, 4, 0)
        data.MapObj(0).HexObj(4, 4).Location = 0
        For e As Integer = 0 To 1
            data.AddEvent()
            ' Check: regime 0 slot 5 = 7 (holds) or = 8 (fails).
            Dim c As CommandClass = Check(data, e, 3)
            VarItem(c, 0, REGIMEVAR, 0, 5)
            VarItem(c, 2, REAL, 7 + e)
            Exec(data, e, 114, 1, 3, 42 + e)            ' regime 1 slot 3 = 42
            Exec(data, e, 174, 5 + e, 5, 0)             ' hex 5,5 to regime 0
            Exec(data, e, 6, 0, 1, 1 + e, 0).DataString = "Guards"  ' unit from template 0 at 1,1
            Exec(data, e, 176, 1)                       ' remove unit 1 (Red's)
            Exec(data, e, 2, 1, -1, 0, 0).DataString = "Hello " & e ' message to Red
            Exec(data, e, 148, 4, 4)                    ' work on hex 4,4
            Exec(data, e, 184, 1, 0, 60 + e, 1)         ' its town's slot 1 makes item 0 at 60%
            Line(data, e, T_ENDCHECK)
        Next

        game.EventRelatedObj.DoCheckEvents(0)

        Assert.Equal(42, data.RegimeObj(1).RegimeSlot(3))
        Assert.Equal(0, data.MapObj(0).HexObj(5, 5).Regime)
        Assert.Equal(1, data.MapObj(0).HexObj(6, 5).Regime)
        ' Units 0 (Blue), template, new unit; Red's unit is gone.
        Assert.Equal(2, data.UnitCounter)
        Assert.Equal("Guards", data.UnitObj(2).Name)
        Assert.Equal(0, data.UnitObj(2).Regime)
        Assert.Equal(-1, data.UnitObj(2).PreDef)
        Assert.Equal(5, data.SFObj(data.UnitObj(2).SFList(0)).Qty)
        Assert.Equal(0, data.MapObj(0).HexObj(1, 1).UnitCounter)
        Assert.Equal(2, data.MapObj(0).HexObj(1, 1).UnitList(0))
        Assert.Equal(-1, data.MapObj(0).HexObj(1, 2).UnitCounter)
        Assert.Equal(-1, data.MapObj(0).HexObj(3, 2).UnitCounter)
        Assert.Equal(0, data.RegimeObj(1).MessCounter)
        Assert.Equal("Hello 0", data.RegimeObj(1).MessString(0))
        Assert.Equal(-1, data.RegimeObj(0).MessCounter)
        Assert.Equal(0, data.LocObj(0).Production(1))
        Assert.Equal(60, data.LocObj(0).ProdPercent(1))
    End Sub

    ' Job 2: checks nest and skip to their own end, loops run over numbers and over the regimes,
    ' and set-variable lines work on temp, regime and game variables.
    <Fact>
    Public Sub ChecksLoopsAndVariablesFlowAsTheInterpreterReadsThem()
        Dim game As GameClass = Scenario()
        Dim data As DataClass = game.Data
        For i As Integer = 1 To 3
            data.GameSlot(i) = 0
        Next
        data.AddEvent()
        Dim c As CommandClass
        ' For temp 2 = 1 To 4: temp 1 += temp 2; if temp 2 > 2 then game 1 += 1; if temp 2 < 3 then game 2 += 1.
        c = Line(data, 0, T_LOOPER)
        c.Data(0, 0) = "2"
        VarItem(c, 1, REAL, 1)
        VarItem(c, 2, REAL, 4)
        VarItem(SetVar(data, 0, 1, 1, 2), 2, TEMPVAR, 2)
        c = Check(data, 0, 1)
        VarItem(c, 0, TEMPVAR, 2)
        VarItem(c, 2, REAL, 2)
        VarItem(SetVar(data, 0, 3, 1, 2), 2, REAL, 1)
        Line(data, 0, T_ENDCHECK)
        c = Check(data, 0, 2)
        VarItem(c, 0, TEMPVAR, 2)
        VarItem(c, 2, REAL, 3)
        VarItem(SetVar(data, 0, 3, 2, 2), 2, REAL, 1)
        Line(data, 0, T_ENDCHECK)
        Line(data, 0, T_ENDLOOP)
        ' For temp 3 = 0 To the last regime: regime (temp 3) slot 1 = temp 1 * (temp 3 + 1); a message to it.
        c = Line(data, 0, T_LOOPER)
        c.Data(0, 0) = "3"
        VarItem(c, 1, REAL, 0)
        CheckItem(c, 2, 37)
        VarItem(SetVar(data, 0, 1, 4, 1), 2, TEMPVAR, 3)
        VarItem(SetVar(data, 0, 1, 4, 2), 2, REAL, 1)
        VarItem(SetVar(data, 0, 1, 4, 5), 2, TEMPVAR, 1)
        c = Exec(data, 0, 114, 0, 1, 0)
        Operand(c, 0, 3, TEMPVAR, 3)
        Operand(c, 0, 9, TEMPVAR, 4)
        c = Exec(data, 0, 2, 0, -1, 0, 0)
        Operand(c, 0, 3, TEMPVAR, 3)
        c.DataString = "Turn"
        Line(data, 0, T_ENDLOOP)
        ' A failing check skips a nested check that would hold, up to its own end: game 3 stays 0.
        c = Check(data, 0, 3)
        VarItem(c, 0, REAL, 1)
        VarItem(c, 2, REAL, 2)
        c = Check(data, 0, 3)
        VarItem(c, 0, REAL, 1)
        VarItem(c, 2, REAL, 1)
        VarItem(SetVar(data, 0, 3, 3, 1), 2, REAL, 99)
        Line(data, 0, T_ENDCHECK)
        Line(data, 0, T_ENDCHECK)
        ' Regime variable arithmetic: regime 1 slot 2 = 7, then divided by 2 (rounds down), then less game 1.
        VarItem(SetVar(data, 0, 2, 1, 1, 2), 2, REAL, 7)
        VarItem(SetVar(data, 0, 2, 1, 4, 2), 2, REAL, 2)
        VarItem(SetVar(data, 0, 2, 1, 3, 2), 2, GAMEVAR, 1)

        game.EventRelatedObj.DoCheckSpecificEvent(0)

        Assert.Equal(2, data.GameSlot(1))
        Assert.Equal(2, data.GameSlot(2))
        Assert.Equal(0, data.GameSlot(3))
        Assert.Equal(10, data.RegimeObj(0).RegimeSlot(1))
        Assert.Equal(20, data.RegimeObj(1).RegimeSlot(1))
        Assert.Equal(1, data.RegimeObj(1).RegimeSlot(2))
        Assert.Equal(0, data.RegimeObj(0).MessCounter)
        Assert.Equal(0, data.RegimeObj(1).MessCounter)
        Assert.Equal("Turn", data.RegimeObj(1).MessString(0))
    End Sub

    ' Job 3: a unit an event puts on a hex held by an enemy fights for it through CombatClass.
    <Fact>
    Public Sub UnitAddedOnEnemyHexFightsThroughCombat()
        Dim game As GameClass = Scenario()
        Dim data As DataClass = game.Data
        TestGame.AddTemplate(data, 0, 40)
        data.SFObj(data.UnitObj(1).SFList(0)).Qty = 1
        data.AddEvent()
        Exec(data, 0, 6, 0, 3, 2, 0).DataString = "Storm"

        game.EventRelatedObj.DoCheckSpecificEvent(0)

        Assert.NotNull(game.TempCombat)
        Assert.True(game.TempCombat.BattleFought)
        Assert.Equal(0, game.TempCombat.AttReg)
        Assert.Equal(1, game.TempCombat.DefReg)
        Assert.Equal(0, game.TempCombat.WinnerRegime)
        ' Red's unit is destroyed and removed, the hex is taken, and the battle is in the history.
        Assert.Equal(2, data.UnitCounter)
        Assert.Equal("Storm", data.UnitObj(2).Name)
        Assert.Equal(0, data.MapObj(0).HexObj(3, 2).Regime)
        Assert.Equal(0, data.MapObj(0).HexObj(3, 2).UnitCounter)
        Assert.Equal(2, data.MapObj(0).HexObj(3, 2).UnitList(0))
        Dim st As HistoryStepClass = data.RegimeObj(0).HistoryStep(data.RegimeObj(0).HistoryStepCounter)
        Assert.Equal(0, st.LossAttReg)
        Assert.Equal(1, st.LossDefReg)
    End Sub

    ' Job 3: an event adds a historical unit (an instance of a model, one unit per filled slot)
    ' and a later event removes every unit of that instance.
    <Fact>
    Public Sub HistoricalUnitIsAddedAndRemovedByEvents()
        Dim game As GameClass = Scenario()
        Dim data As DataClass = game.Data
        TestGame.AddTemplate(data, 0, 6)
        TestGame.AddTemplate(data, 1, 3)
        data.AddHistoricalUnit()
        With data.HistoricalUnitObj(0)
            .Name = "Rifle Division"
            .SubParts(0) = 0
            .SubParts(1) = 1
        End With
        data.AddEvent()
        Exec(data, 0, 110, 1, 1, data.HistoricalUnitObj(0).ID, 0)

        game.EventRelatedObj.DoCheckSpecificEvent(0)

        Assert.Equal(1, data.HistoricalUnitCounter)
        Assert.Equal(0, data.HistoricalUnitObj(1).ModelMaster)
        Assert.Equal("1st Rifle Division", data.HistoricalUnitObj(1).Name)
        Assert.Equal(5, data.UnitCounter)
        For u As Integer = 4 To 5
            Assert.Equal(1, data.UnitObj(u).Historical)
            Assert.Equal(u - 4, data.UnitObj(u).HistoricalSubPart)
            Assert.Equal("1st Rifle Division", data.UnitObj(u).Name)
            Assert.Equal(0, data.UnitObj(u).Regime)
            Assert.Equal(1, data.UnitObj(u).X)
        Next
        Assert.Equal(3, data.SFObj(data.UnitObj(5).SFList(0)).Qty)
        Assert.Equal(1, data.MapObj(0).HexObj(1, 1).UnitCounter)

        data.AddEvent()
        Exec(data, 1, 111, data.HistoricalUnitObj(1).ID)
        game.EventRelatedObj.DoCheckSpecificEvent(1)

        Assert.Equal(3, data.UnitCounter)
        Assert.Equal(-1, data.MapObj(0).HexObj(1, 1).UnitCounter)
        Assert.Equal(0, data.UnitObj(2).PreDef)
        Assert.Equal(1, data.UnitObj(3).PreDef)
    End Sub

    ' Job 3: an event sets the date so that the current round falls on it, as the date checks read it.
    <Fact>
    Public Sub ChangeDateMakesTheCurrentRoundFallOnTheGivenDay()
        Dim game As GameClass = Scenario()
        Dim data As DataClass = game.Data
        data.Round = 3
        data.AlternateRound = 7
        data.StartData = New Date(1939, 9, 1)
        data.AddEvent()
        Exec(data, 0, 153, 15, 6, 1940)
        For k As Integer = 1 To 3
            CheckItem(SetVar(data, 0, 1, k, 1), 2, 19 - k)
        Next

        game.EventRelatedObj.DoCheckSpecificEvent(0)

        Assert.Equal(15, data.TempVar(1))
        Assert.Equal(6, data.TempVar(2))
        Assert.Equal(1940, data.TempVar(3))
        Assert.Equal(New Date(1940, 6, 1), data.StartData)
    End Sub

    ' Job 2: DoCheckEvents runs only the unblocked events of its check mode (and of the category
    ' rule 815 names); an event that blocks itself runs once.
    <Fact>
    Public Sub DoCheckEventsPicksEventsByModeCategoryAndBlock()
        Dim game As GameClass = Scenario()
        Dim data As DataClass = game.Data
        data.GameSlot(1) = 0
        For e As Integer = 0 To 3
            data.AddEvent()
            VarItem(SetVar(data, e, 3, 1, 2), 2, REAL, CInt(10 ^ e))
        Next
        data.EventObj(1).CheckMode = 1
        data.EventObj(2).Category = 2
        data.EventObj(3).Category = 3
        Exec(data, 3, 12)
        data.RuleVar(815) = 0

        game.EventRelatedObj.DoCheckEvents(0)
        game.EventRelatedObj.DoCheckEvents(0)
        Assert.Equal(2 * 1 + 2 * 100 + 1000, data.GameSlot(1))
        Assert.True(data.EventObj(3).Blocked)

        data.RuleVar(815) = 2
        game.EventRelatedObj.DoCheckEvents(0)
        Assert.Equal(2 * 1 + 3 * 100 + 1000, data.GameSlot(1))
    End Sub

    ' Job 2: a function call hands temp variables 0, 1, 4, 5 and 900-999 to the event named, gets
    ' 900-999 back, and finds the caller's other temp variables as they were.
    <Fact>
    Public Sub CalledFunctionGetsParametersAndReturnsTopTempVariables()
        Dim game As GameClass = Scenario()
        Dim data As DataClass = game.Data
        data.AddEvent()
        data.AddEvent()
        data.EventObj(1).Name = "Double"
        ' Double: temp 900 = temp 0 * 2 + temp 901; temp 7 = 99.
        VarItem(SetVar(data, 1, 1, 900, 1), 2, TEMPVAR, 0)
        VarItem(SetVar(data, 1, 1, 900, 5), 2, REAL, 2)
        VarItem(SetVar(data, 1, 1, 900, 2), 2, TEMPVAR, 901)
        VarItem(SetVar(data, 1, 1, 7, 1), 2, REAL, 99)
        ' Caller: temp 0 = 21, temp 901 = 3, temp 7 = 5, call "double", game 1 = temp 900, game 2 = temp 7.
        VarItem(SetVar(data, 0, 1, 0, 1), 2, REAL, 21)
        VarItem(SetVar(data, 0, 1, 901, 1), 2, REAL, 3)
        VarItem(SetVar(data, 0, 1, 7, 1), 2, REAL, 5)
        Dim c As CommandClass = Exec(data, 0, 162)
        c.Data(0, 4) = "8"
        c.Data(0, 5) = "double"
        VarItem(SetVar(data, 0, 3, 1, 1), 2, TEMPVAR, 900)
        VarItem(SetVar(data, 0, 3, 2, 1), 2, TEMPVAR, 7)

        game.EventRelatedObj.DoCheckSpecificEvent(0)

        Assert.Equal(45, data.GameSlot(1))
        Assert.Equal(5, data.GameSlot(2))
    End Sub

    ' A unit an event hands to another regime takes the hex it stands on for that regime.
    <Fact>
    Public Sub UnitChangingRegimeTakesTheHexItStandsOn()
        Dim game As GameClass = Scenario()
        Dim data As DataClass = game.Data
        data.AddEvent()
        Exec(data, 0, 133, 0, 1)

        game.EventRelatedObj.DoCheckSpecificEvent(0)

        Assert.Equal(1, data.UnitObj(0).Regime)
        Assert.Equal(1, data.MapObj(0).HexObj(2, 2).Regime)
        Assert.Equal(0, data.MapObj(0).HexObj(1, 0).Regime)
    End Sub
End Class
