Option Strict Off
Option Explicit On
Partial Public Class EventRelatedClass

    Public Sub ExecRemoveStringListRow(ByVal dat1 As Integer, ByVal dat2 As Integer, ByVal dat3 As Integer, ByVal dat4 As Integer, ByVal datastring As String)
        Dim t As Integer

        ' GetStringListByID turns the list ID in dat1 into an array index. A result of -1 means no
        ' list has that ID, and the method then does nothing. dat3, dat4 and datastring are not
        ' used.
        t = game.HandyFunctionsObj.GetStringListByID(dat1)
        If t = -1 Then Exit Sub

        ' A negative row index is rejected here before RemoveRow is reached. The upper bound is
        ' compared against the list's Length, so on a list of Length 10, dat2 = 3 removes row 3
        ' and dat2 = 11 is ignored.
        If dat2 < 0 Or dat2 > game.Data.StringListObj(t).Length Then Exit Sub
        game.Data.StringListObj(t).RemoveRow(dat2)
    End Sub


    Public Sub ExecRemoveStringListCol(ByVal dat1 As Integer, ByVal dat2 As Integer, ByVal dat3 As Integer, ByVal dat4 As Integer, ByVal datastring As String)
        Dim t As Integer

        t = game.HandyFunctionsObj.GetStringListByID(dat1)
        If t = -1 Then Exit Sub

        ' Same guard as the row variant, but dat2 is a column index, checked against Width instead
        ' of Length.
        If dat2 < 0 Or dat2 > game.Data.StringListObj(t).Width Then Exit Sub
        game.Data.StringListObj(t).RemoveCol(dat2)
    End Sub


    Public Sub ExecChangeAIDefense(ByVal reg As Integer, ByVal x As Integer, ByVal y As Integer, ByVal pow As Integer, ByVal datastring As String)
        'change defense ambitions for a regime
        If IsNothing(game.Data.RegimeObj(reg).AIDefense(0)) = True Then
            ' The matrix is created lazily on first use and sized from map 0's width and height.
            ' Later calls for the same regime reuse it. Only slot 0 of AIDefense is ever touched
            ' here.
            game.Data.RegimeObj(reg).AIDefense(0) = New MapMatrix2(game.Data.MapObj(0).MapWidth, game.Data.MapObj(0).MapHeight)
        End If
        ' The value is overwritten, not added to, so a later call on the same hex replaces the
        ' earlier value.
        game.Data.RegimeObj(reg).AIDefense(0).Value(x, y) = pow
    End Sub

    Public Sub ExecGiveCommanderXP(ByVal dat1 As Integer, ByVal dat2 As Integer, ByVal dat3 As Integer, ByVal dat4 As Integer, ByVal datastring As String)
        'change commander XP score, dat1=unitnr, dat2=xp
        Dim id As Integer

        ' Experience is stored on the historical unit that unit dat1 points to, not on the unit
        ' itself. A unit with Historical = -1 has nowhere to store it and is skipped.
        id = game.Data.UnitObj(dat1).Historical
        If id = -1 Then Exit Sub

        ' dat2 may be negative. The total is clamped at zero but has no upper limit. Example: Xp
        ' 10 with dat2 = -25 gives -15, which is then set to 0.
        game.Data.HistoricalUnitObj(id).Xp = game.Data.HistoricalUnitObj(id).Xp + dat2
        If game.Data.HistoricalUnitObj(id).Xp < 0 Then game.Data.HistoricalUnitObj(id).Xp = 0
    End Sub

    ''' <summary>
    ''' All the work is delegated to RecruitOfficer. dat3, dat4 and datastring are ignored.
    ''' </summary>
    Public Sub ExecCreateCommander(ByVal dat1 As Integer, ByVal dat2 As Integer, ByVal dat3 As Integer, ByVal dat4 As Integer, ByVal datastring As String)
        'create commander for unitnr, dat1
        'dat2=historicalnr (leave -1 for random)
        game.ProcessingObj.RecruitOfficer(dat1, False, -1, dat2)
    End Sub

    Public Sub ExecMoveUnit(ByVal dat1 As Integer, ByVal dat2 As Integer, ByVal dat3 As Integer, ByVal dat4 As Integer, ByVal datastring As String)
        'move unit to another hex, unit nr is dat1, and new coords are dat2 and dat3 (x,y)

        Dim nx As Integer = dat2
        Dim ny As Integer = dat3
        Dim unr As Integer = dat1
        Dim oldreg As Integer
        Dim CombatDone As Boolean

        ' The owner is read before anything changes because it drives the relation test, the enemy
        ' check and the capture at the destination.
        oldreg = game.Data.UnitObj(unr).Regime
        ' Recon and ZOC are updated from the old position to the new one. This must happen before
        ' X, Y and Map are overwritten below, because the call is given the unit's current
        ' coordinates as the origin.
        game.HandyFunctionsObj.SetHexReconAndZOCUnitMoves(game.Data.UnitObj(unr).X, game.Data.UnitObj(unr).Y, game.Data.UnitObj(unr).Map, nx, ny, game.EditObj.EventMap, oldreg, unr, False, False, True)
        ' The unit leaves its old hex's list while its stored X and Y still name that hex. Doing
        ' this after the coordinate update would remove it from the wrong hex. The old hex is
        ' looked up on EventMap, not on the unit's stored Map.
        game.Data.MapObj(game.EditObj.EventMap).HexObj(game.Data.UnitObj(unr).X, game.Data.UnitObj(unr).Y).RemoveUnitFromList(unr)
        game.HandyFunctionsObj.HistoryAddHex(game.Data.UnitObj(unr).X, game.Data.UnitObj(unr).Y, game.EditObj.EventMap, -1, -1, -1, -1, Nothing, -1, "Unit is removed from hex", -1)
        game.Data.MapObj(game.EditObj.EventMap).HexObj(nx, ny).AddUnitToList(unr)
        game.Data.UnitObj(unr).X = nx
        game.Data.UnitObj(unr).Y = ny
        game.Data.UnitObj(unr).Map = game.EditObj.EventMap

        ' A hex with Regime -1 has no owner, so there is no relation to check.
        If game.Data.MapObj(game.EditObj.EventMap).HexObj(nx, ny).Regime > -1 Then
            ' Relation code 2 between the mover and the hex owner sets CombatDone. The method then
            ' returns right after placement, with no battle, no capture, no StepNr increment and
            ' no history entry for the destination.
            If game.Data.RegimeObj(oldreg).RegimeRel(game.Data.MapObj(game.EditObj.EventMap).HexObj(nx, ny).Regime) = 2 Then CombatDone = True
        End If

        ' Moving into a hex the unit's own regime already owns also ends here, so only the
        ' placement and the removal history entry happen.
        If game.Data.MapObj(game.EditObj.EventMap).HexObj(nx, ny).Regime = oldreg Or CombatDone = True Then
            Exit Sub
        End If
        ' If enemy units are visible in the hex, a battle is fought with this one unit as the only
        ' listed unit. The hex is not captured by this method on this path; whatever the combat
        ' does decides the outcome.
        If game.HandyFunctionsObj.VisibleEnemyUnitsInHex(nx, ny, game.EditObj.EventMap, oldreg, True, False, False) = True Then
            game.TempCombat = New CombatClass(game)
            Dim dummy As Coordinate
            dummy = New Coordinate
            dummy.x = nx
            dummy.y = ny
            ' TempUnitList is replaced on EditObj rather than kept local, so any earlier contents
            ' are discarded before the battle.
            game.EditObj.TempUnitList = New UnitList()
            game.EditObj.TempUnitList.add(unr, -1)
            game.TempCombat.Init(dummy, 1, game.EditObj.TempUnitList, 31)
            ' DoBattle and then EndBattle are called back to back on the same CombatClass
            ' instance. Init must come first so the battle knows its hex and units.
            game.TempCombat.DoBattle()
            game.TempCombat.EndBattle()
            Exit Sub
        End If

        'hex moved into is empty of enemy regimes, so we can capture it now
        If game.Data.LandscapeTypeObj(game.Data.MapObj(game.EditObj.EventMap).HexObj(nx, ny).LandscapeType).IsSea = False Then
            game.Data.MapObj(game.EditObj.EventMap).HexObj(nx, ny).Regime = oldreg
        End If
        ' StepNr advances only on this capture path, not after a battle or an early exit.
        game.Data.StepNr = game.Data.StepNr + 1
        game.HandyFunctionsObj.HistoryAddHex(nx, ny, game.EditObj.EventMap, -1, -1, -1, -1, Nothing, -1, "Unit is moved to this hex", -1)
    End Sub

    Public Sub ExecMoveHistoricalUnit(ByVal his As Integer, ByVal dat2 As Integer, ByVal dat3 As Integer, ByVal dat4 As Integer, ByVal datastring As String)
        'move all units of historical unit his or dat4 (and units whose HQ belongs to dat4) to hex dat2,dat3
        Dim nx As Integer = dat2
        Dim ny As Integer = dat3
        Dim ihr As Integer
        Dim oldreg As Integer
        Dim clx As Coordinate
        Dim CombatDone As Boolean
        Dim MoveThisUnit As Integer

        ' Both arguments arrive as historical IDs and are replaced by array indexes. After these
        ' two lines, his and dat4 are compared against each unit's Historical index.
        If his > -1 Then his = game.HandyFunctionsObj.GetHistoricalUnitByID(his)
        If dat4 > -1 Then dat4 = game.HandyFunctionsObj.GetHistoricalUnitByID(dat4)

        ' Every unit slot is scanned, and a unit is moved if any one of the three tests below
        ' selects it. A unit matching more than one test is still moved only once.
        For u2 = 0 To game.Data.UnitCounter
            MoveThisUnit = 0
            CombatDone = False
            ' Direct matches on his or dat4 skip units whose PreDef is not -1.
            If game.Data.UnitObj(u2).Historical = his And his > -1 And game.Data.UnitObj(u2).PreDef = -1 Then
                MoveThisUnit = 1
            End If
            If game.Data.UnitObj(u2).Historical = dat4 And dat4 > -1 And game.Data.UnitObj(u2).PreDef = -1 Then
                MoveThisUnit = 1
            End If
            ' Units whose HQ unit belongs to historical dat4 are also selected, which pulls in
            ' subordinates attached to that HQ.
            If game.Data.UnitObj(u2).HQ > -1 Then
                If game.Data.UnitObj(game.Data.UnitObj(u2).HQ).Historical = dat4 And dat4 > -1 Then
                    MoveThisUnit = 1
                End If
            End If
            ' Each selected unit goes through the same sequence as ExecMoveUnit. Continue For is
            ' used where that method exits, so the remaining units are still processed.
            If MoveThisUnit = 1 Then
                ihr = u2
                oldreg = game.Data.UnitObj(ihr).Regime
                game.HandyFunctionsObj.SetHexReconAndZOCUnitMoves(game.Data.UnitObj(ihr).X, game.Data.UnitObj(ihr).Y, game.Data.UnitObj(ihr).Map, nx, ny, game.EditObj.EventMap, oldreg, ihr, False, False, True)
                game.Data.MapObj(game.EditObj.EventMap).HexObj(game.Data.UnitObj(ihr).X, game.Data.UnitObj(ihr).Y).RemoveUnitFromList(ihr)
                game.HandyFunctionsObj.HistoryAddHex(game.Data.UnitObj(ihr).X, game.Data.UnitObj(ihr).Y, game.EditObj.EventMap, -1, -1, -1, -1, Nothing, -1, "Unit is removed from hex", -1)


                game.Data.MapObj(game.EditObj.EventMap).HexObj(nx, ny).AddUnitToList(ihr)
                game.Data.UnitObj(ihr).X = nx
                game.Data.UnitObj(ihr).Y = ny
                game.Data.UnitObj(ihr).Map = game.EditObj.EventMap

                If game.Data.MapObj(game.EditObj.EventMap).HexObj(nx, ny).Regime > -1 Then
                    If game.Data.RegimeObj(oldreg).RegimeRel(game.Data.MapObj(game.EditObj.EventMap).HexObj(nx, ny).Regime) = 2 Then CombatDone = True
                End If

                ' All selected units go to the same hex. Once an earlier unit has captured it,
                ' later units of the same regime meet Regime = oldreg here and are only placed.
                If game.Data.MapObj(game.EditObj.EventMap).HexObj(nx, ny).Regime = oldreg Or CombatDone = True Then
                    Continue For
                End If

                ' Each unit that meets visible enemies fights its own separate battle. A later
                ' unit arriving in the same hex faces whatever the earlier battle left there.
                If game.HandyFunctionsObj.VisibleEnemyUnitsInHex(nx, ny, game.EditObj.EventMap, oldreg, True, False, False) = True Then
                    game.TempCombat = New CombatClass(game)
                    clx = New Coordinate
                    clx.x = nx
                    clx.y = ny
                    game.EditObj.TempUnitList = New UnitList()
                    game.EditObj.TempUnitList.add(ihr, -1)
                    game.TempCombat.Init(clx, 1, game.EditObj.TempUnitList, 31)
                    game.TempCombat.DoBattle()
                    game.TempCombat.EndBattle()
                    Continue For
                End If

                'hex moved into is empty of enemy regimes, so we can capture it now
                If game.Data.LandscapeTypeObj(game.Data.MapObj(game.EditObj.EventMap).HexObj(nx, ny).LandscapeType).IsSea = False Then
                    game.Data.MapObj(game.EditObj.EventMap).HexObj(nx, ny).Regime = oldreg
                End If
                game.Data.StepNr = game.Data.StepNr + 1
                game.HandyFunctionsObj.HistoryAddHex(nx, ny, game.EditObj.EventMap, -1, -1, -1, -1, Nothing, -1, "Unit is moved to this hex", -1)
            End If
        Next
    End Sub

    Public Sub ExecChangeUnitRegime(ByVal dat1 As Integer, ByVal dat2 As Integer, ByVal dat3 As Integer, ByVal dat4 As Integer, ByVal datastring As String)
        'change the owner of a unit
        Dim nx As Integer = game.Data.UnitObj(dat1).X
        Dim ny As Integer = game.Data.UnitObj(dat1).Y
        Dim unr As Integer = dat1
        Dim oldreg As Integer
        Dim newreg As Integer
        Dim CombatDone As Boolean
        Dim clx As Coordinate

        oldreg = game.Data.UnitObj(unr).Regime
        ' ZOC is removed at the unit's current hex under the old regime, before Regime is
        ' overwritten, because GetUnitZOC and RemoveZOCPts work from the values the unit has at
        ' this moment.
        game.HandyFunctionsObj.RemoveZOCPts(game.Data.UnitObj(unr).X, game.Data.UnitObj(unr).Y, game.Data.UnitObj(unr).Map, game.HandyFunctionsObj.GetUnitZOC(unr), oldreg)

        game.Data.UnitObj(unr).Regime = dat2
        newreg = dat2
        ' The origin arguments are -1, so recon and ZOC are only added at nx, ny on the unit's map
        ' under the new regime. The unit's X, Y and Map are not changed by this method.
        game.HandyFunctionsObj.SetHexReconAndZOCUnitMoves(-1, -1, -1, nx, ny, game.Data.UnitObj(unr).Map, dat2, unr, False, False, True)

        ' From here on, the relation test, the enemy check and the capture run for the new regime,
        ' on EventMap, in the same way as in ExecMoveUnit.
        If game.Data.MapObj(game.EditObj.EventMap).HexObj(nx, ny).Regime > -1 Then
            If game.Data.RegimeObj(newreg).RegimeRel(game.Data.MapObj(game.EditObj.EventMap).HexObj(nx, ny).Regime) = 2 Then CombatDone = True
        End If

        If game.Data.MapObj(game.EditObj.EventMap).HexObj(nx, ny).Regime = newreg Or CombatDone = True Then
            Exit Sub
        End If

        ' If the new owner sees enemy units in the hex, the unit is put into a battle there on its
        ' own, and the hex is not captured directly.
        If game.HandyFunctionsObj.VisibleEnemyUnitsInHex(nx, ny, game.EditObj.EventMap, newreg, True, False, False) = True Then
            game.TempCombat = New CombatClass(game)
            clx = New Coordinate
            clx.x = nx
            clx.y = ny
            game.EditObj.TempUnitList = New UnitList()
            game.EditObj.TempUnitList.add(unr, -1)
            game.TempCombat.Init(clx, 1, game.EditObj.TempUnitList, 31)
            game.TempCombat.DoBattle()
            game.TempCombat.EndBattle()
            Exit Sub
        End If

        'hex moved into is empty of enemy regimes, so we can capture it now
        If game.Data.LandscapeTypeObj(game.Data.MapObj(game.EditObj.EventMap).HexObj(nx, ny).LandscapeType).IsSea = False Then
            game.Data.MapObj(game.EditObj.EventMap).HexObj(nx, ny).Regime = newreg
        End If
        game.Data.StepNr = game.Data.StepNr + 1
        game.HandyFunctionsObj.HistoryAddHex(nx, ny, game.EditObj.EventMap, -1, -1, -1, -1, Nothing, -1, "Unit changes regime", -1)
    End Sub


    ''' <summary>
    ''' The default move cost is overwritten with no bounds check on the landscape index dat1 or the
    ''' movement type dat2.
    ''' </summary>
    Public Sub ExecChangeLandscapeMovementCost(ByVal dat1 As Integer, ByVal dat2 As Integer, ByVal dat3 As Integer, ByVal dat4 As Integer, ByVal datastring As String)
        're-defines default movementcost of landscape dat1 for movement type dat2 to dat3
        game.Data.LandscapeTypeObj(dat1).MoveCost(dat2) = dat3
    End Sub
    Public Sub ExecModifyHitPoints(ByVal dat1 As Integer, ByVal dat2 As Integer, ByVal dat3 As Integer, ByVal dat4 As Integer, ByVal datastring As String)
        'alter the hitpoints of SF groups
        'eg if dat3 is 200, 200% (double power)
        For i = 0 To game.Data.SFTypeCounter
            ' Both filters must pass. dat1 picks one SF type or -1 for all, and dat2 picks one
            ' unit group or -1 for all. Scaling compounds over calls: two calls with 200 give four
            ' times the original.
            If (i = dat1 Or dat1 = -1) AndAlso (dat2 = -1 Or game.Data.SFTypeObj(i).UnitGroup = dat2) Then
                ' Example: DefPower 30 with dat3 = 50 becomes 30 * 0.5 = 15.
                game.Data.SFTypeObj(i).DefPower = game.Data.SFTypeObj(i).DefPower * (dat3 / 100)
            End If
        Next
    End Sub
    Public Sub ExecModifyAirOverrule(ByVal dat1 As Integer, ByVal dat2 As Integer, ByVal dat3 As Integer, ByVal dat4 As Integer, ByVal datastring As String)
        For i = 0 To game.Data.SFTypeCounter
            ' Same type and group filter as the other Modify methods. dat3 is a percentage, so 100
            ' leaves AirAPRule unchanged.
            If (i = dat1 Or dat1 = -1) AndAlso (dat2 = -1 Or game.Data.SFTypeObj(i).UnitGroup = dat2) Then
                game.Data.SFTypeObj(i).AirAPRule = game.Data.SFTypeObj(i).AirAPRule * (dat3 / 100)
            End If
        Next
    End Sub
    Public Sub ExecModifyEntrenchment(ByVal dat1 As Integer, ByVal dat2 As Integer, ByVal dat3 As Integer, ByVal dat4 As Integer, ByVal datastring As String)
        'alter the entrenchment rate of SF groups
        'eg if dat3 is 200, 200% (double power)
        For i = 0 To game.Data.SFTypeCounter
            If (i = dat1 Or dat1 = -1) AndAlso (dat2 = -1 Or game.Data.SFTypeObj(i).UnitGroup = dat2) Then
                ' Example: EntrenchPower 20 with dat3 = 150 gives 30.
                game.Data.SFTypeObj(i).EntrenchPower = game.Data.SFTypeObj(i).EntrenchPower * (dat3 / 100)
            End If
        Next
    End Sub
    Public Sub ExecModifySupplyStore(ByVal dat1 As Integer, ByVal dat2 As Integer, ByVal dat3 As Integer, ByVal dat4 As Integer, ByVal datastring As String)
        'alter the supply capacity of SF groups
        'eg if dat3 is 200, 200% (double power)
        For i = 0 To game.Data.SFTypeCounter
            If (i = dat1 Or dat1 = -1) AndAlso (dat2 = -1 Or game.Data.SFTypeObj(i).UnitGroup = dat2) Then
                ' A dat3 of 0 sets SupplyCarry to zero for every matched type.
                game.Data.SFTypeObj(i).SupplyCarry = game.Data.SFTypeObj(i).SupplyCarry * (dat3 / 100)
            End If
        Next
    End Sub
    Public Sub ExecModifyAttackScore(ByVal dat1 As Integer, ByVal dat2 As Integer, ByVal dat3 As Integer, ByVal dat4 As Integer, ByVal datastring As String)
        'alter the attack score of SF groups
        'dat1=sftype
        'dat2=sf group
        'dat3=target infantry(ranged) or artillery(melee)
        'dat4 = modification percentage i.e. 200= double effect
        Dim i, j As Integer
        For i = 0 To game.Data.SFTypeCounter
            If (i = dat1 Or dat1 = -1) AndAlso (dat2 = -1 Or game.Data.SFTypeObj(i).UnitGroup = dat2) Then
                ' Each of the 100 target slots is considered. dat3 = -1 scales them all, and any
                ' other value scales only that one slot.
                For j = 0 To 99
                    If j = dat3 Or dat3 = -1 Then
                        ' AttackArt is converted to Integer before and after scaling. Example:
                        ' AttackArt 7 with dat4 = 150 gives 10.5, which CInt rounds to the even
                        ' value 10.
                        game.Data.SFTypeObj(i).AttackArt(j) = CInt(CInt(game.Data.SFTypeObj(i).AttackArt(j)) * (dat4 / 100))
                        ' The same percentage is applied to the power against unprotected and
                        ' against protected targets. Example: 40 with dat4 = 150 becomes 60.
                        game.Data.SFTypeObj(i).AttackPower(j) = game.Data.SFTypeObj(i).AttackPower(j) * (dat4 / 100)
                        game.Data.SFTypeObj(i).AttackPowerDef(j) = game.Data.SFTypeObj(i).AttackPowerDef(j) * (dat4 / 100)
                    End If
                Next
            End If
        Next
    End Sub


    Public Sub ExecModifyUnitSupply(ByVal dat1 As Integer, ByVal dat2 As Integer, ByVal dat3 As Integer, ByVal dat4 As Integer, ByVal datastring As String)
        'add strategic supply points to units
        'dat1 = regime
        'dat2 = unit nr
        'both of these equal -1 as wildcard
        'dat3 = percentage modifier eg 150% of original value
        'dat4 = value to add or subtract
        For i = 0 To game.Data.UnitCounter
            ' The unit filter and the regime filter must both pass. With both set to -1, every
            ' unit in the list is changed.
            If (dat2 = i Or dat2 = -1) AndAlso (dat1 = game.Data.UnitObj(i).Regime Or dat1 = -1) Then
                ' The unit's supply is scaled first, then offset, then capped at the unit's store.
                ' Example: Supply 100, dat3 = 150, dat4 = -20 gives 150, then 130, then 120 if
                ' UnitSupplyStore is 120. Only an upper cap is applied.
                game.Data.UnitObj(i).Supply = game.Data.UnitObj(i).Supply * (dat3 / 100)
                game.Data.UnitObj(i).Supply = game.Data.UnitObj(i).Supply + dat4
                If game.Data.UnitObj(i).Supply > game.HandyFunctionsObj.UnitSupplyStore(i, -1) Then game.Data.UnitObj(i).Supply = game.HandyFunctionsObj.UnitSupplyStore(i, -1)
            End If
        Next
    End Sub


    Public Sub ExecRemoveUnit(ByVal dat1 As Integer, ByVal dat2 As Integer, ByVal dat3 As Integer, ByVal dat4 As Integer, ByVal datastring As String)
        'remove all units for a regime
        Dim tempint As Integer
        ' The list is walked from the top down, so the indexes still to be visited stay valid even
        ' if RemoveUnit shifts entries above the removed one.
        For i = game.Data.UnitCounter To 0 Step -1
            If game.Data.UnitObj(i).Regime = dat1 Then
                ' The unit's position is saved before removal so the history entry can be written
                ' for the hex it occupied after the unit is gone.
                tempint = game.Data.UnitObj(i).X
                Dim tempint2 As Integer = game.Data.UnitObj(i).Y
                Dim tempint3 As Integer = game.Data.UnitObj(i).Map
                ' Units off the map (X or Y of -1) and PreDef units of the regime are left in
                ' place.
                If tempint > -1 And tempint2 > -1 And game.Data.UnitObj(i).PreDef = -1 Then
                    game.Data.RemoveUnit(i, game)
                    game.HandyFunctionsObj.HistoryAddHex(tempint, tempint2, tempint3, game.Data.Turn, -1, -1, -1, Nothing, -1, "", -1)
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Only a flag is set on regime regnr. The other parameters are not used.
    ''' </summary>
    Public Sub ExecLoad_HistoricalTransfer(ByVal regnr As Integer, ByVal dat2 As Integer, ByVal perhex As Integer, ByVal tmod As Integer, ByVal datastring As String)
        'ask user to transfer units from another scenario
        game.Data.RegimeObj(regnr).LoadTransferHistorical = True
    End Sub

    Public Sub ExecChangeCommander(ByVal dat1 As Integer, ByVal dat2 As Integer, ByVal dat3 As Integer, ByVal dat4 As Integer, ByVal datastring As String)
        'changes commander of unit dat1 to the general of historical unit dat2

        'dat2 should be historicalnr
        Dim id As Integer = game.Data.UnitObj(dat1).Historical
        If id = -1 Then Exit Sub

        Dim nr As Integer = game.HandyFunctionsObj.GetHistoricalUnitByID(dat2)
        If nr = -1 Then
            Exit Sub
        End If

        game.Data.HistoricalUnitObj(id).OverdrawFileName = game.Data.HistoricalUnitObj(nr).OverdrawFileName
        game.Data.HistoricalUnitObj(id).CombatMod = game.Data.HistoricalUnitObj(nr).CombatMod
        game.Data.HistoricalUnitObj(id).MoraleMod = game.Data.HistoricalUnitObj(nr).MoraleMod
        game.Data.HistoricalUnitObj(id).StaffSize = game.Data.HistoricalUnitObj(nr).StaffSize
        game.Data.HistoricalUnitObj(id).CommanderName = game.Data.HistoricalUnitObj(nr).CommanderName
        game.Data.HistoricalUnitObj(id).CommanderFileName = game.Data.HistoricalUnitObj(nr).CommanderFileName
        game.Data.HistoricalUnitObj(id).PP = game.Data.HistoricalUnitObj(nr).PP
        game.Data.HistoricalUnitObj(id).Descript = game.Data.HistoricalUnitObj(nr).Descript
        game.Data.HistoricalUnitObj(id).Xp = game.Data.HistoricalUnitObj(nr).Xp
        game.Data.HistoricalUnitObj(id).AutoEventCounter = game.Data.HistoricalUnitObj(nr).AutoEventCounter
        game.Data.HistoricalUnitObj(id).DeckCardCounter = game.Data.HistoricalUnitObj(nr).DeckCardCounter
        ' The hand is emptied: the counter goes to -1 and the array becomes a one-element
        ' placeholder. Deck and auto-event data, by contrast, are copied from the source.
        game.Data.HistoricalUnitObj(id).HandCardCounter = -1
        game.Data.HistoricalUnitObj(id).HandCard = New Integer(0) {}
        Dim ty As Integer
        ' New arrays are allocated with Counter + 1 slots, and values are copied element by
        ' element, so the target gets its own arrays. Example: a counter of 2 gives arrays indexed
        ' 0 to 2. A counter of -1 leaves a one-element placeholder.
        If game.Data.HistoricalUnitObj(id).AutoEventCounter > -1 Then
            game.Data.HistoricalUnitObj(id).AutoEvent = New Integer(game.Data.HistoricalUnitObj(id).AutoEventCounter) {}
            game.Data.HistoricalUnitObj(id).AutoChance = New Integer(game.Data.HistoricalUnitObj(id).AutoEventCounter) {}
            For ty = 0 To game.Data.HistoricalUnitObj(id).AutoEventCounter
                game.Data.HistoricalUnitObj(id).AutoEvent(ty) = game.Data.HistoricalUnitObj(nr).AutoEvent(ty)
                game.Data.HistoricalUnitObj(id).AutoChance(ty) = game.Data.HistoricalUnitObj(nr).AutoChance(ty)
            Next
        Else
            game.Data.HistoricalUnitObj(id).AutoEvent = New Integer(0) {}
            game.Data.HistoricalUnitObj(id).AutoChance = New Integer(0) {}
        End If
        If game.Data.HistoricalUnitObj(id).DeckCardCounter > -1 Then
            game.Data.HistoricalUnitObj(id).DeckCard = New Integer(game.Data.HistoricalUnitObj(id).DeckCardCounter) {}
            game.Data.HistoricalUnitObj(id).DeckChance = New Integer(game.Data.HistoricalUnitObj(id).DeckCardCounter) {}
            For ty = 0 To game.Data.HistoricalUnitObj(id).DeckCardCounter
                game.Data.HistoricalUnitObj(id).DeckCard(ty) = game.Data.HistoricalUnitObj(nr).DeckCard(ty)
                game.Data.HistoricalUnitObj(id).DeckChance(ty) = game.Data.HistoricalUnitObj(nr).DeckChance(ty)
            Next
        Else
            game.Data.HistoricalUnitObj(id).DeckCard = New Integer(0) {}
            game.Data.HistoricalUnitObj(id).DeckChance = New Integer(0) {}
        End If
        ' Sprites are reloaded last, after the file names above have been copied, so they reflect
        ' the new commander.
        game.Data.HistoricalUnitObj(id).LoadSprites()
    End Sub

    Public Sub ExecSetSupplyMatrix(ByVal x As Integer, ByVal y As Integer, ByVal slot As Integer, ByVal reg As Integer, ByVal datastring As String)
        Dim i, j As Integer

        ' Nothing is computed unless the source hex x, y is held by regime reg or by an ally of
        ' it.
        If game.HandyFunctionsObj.IsAlliedOrSelf(game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).Regime, reg, False) = False Then Exit Sub

        ' The prediction fills EditObj.TempValue for the event map with a value per hex,
        ' calculated from the source hex x, y for regime reg.
        game.HandyFunctionsObj.MakeMovePrediction2(reg, CInt(game.Data.RuleVar(99)), 99, CInt(game.Data.RuleVar(3)), x, y, game.EditObj.EventMap, True, True, True, True, True, True, False, False, False, False, True, 0, False, False, False, False, -1, -1, -1, -1, 0, 9999, -1, 0)
        For i = 0 To game.Data.MapObj(game.EditObj.EventMap).MapWidth
            For j = 0 To game.Data.MapObj(game.EditObj.EventMap).MapHeight
                ' Each hex keeps the smaller of its current slot value and the new prediction, so
                ' repeated calls from different sources leave the lowest value. Example: a slot
                ' value of 30 and a prediction of 12 become 12, and a later prediction of 20
                ' leaves it at 12.
                If game.Data.MapObj(game.EditObj.EventMap).HexObj(i, j).AreaCode(slot) > game.EditObj.TempValue(game.EditObj.EventMap).Value(i, j) Then
                    game.Data.MapObj(game.EditObj.EventMap).HexObj(i, j).AreaCode(slot) = game.EditObj.TempValue(game.EditObj.EventMap).Value(i, j)
                End If
            Next
        Next
    End Sub
    Public Sub ExecSetMatrix(ByVal slot As Integer, ByVal op As Integer, ByVal dat3 As Integer, ByVal dat4 As Integer, ByVal datastring As String)
        'make a supply matrix value wider
        'slot = slot in matrix stack
        Dim i, j, k As Integer
        Dim modhex, ocode As Integer
        Dim todo As Integer = 1
        Dim tempc As Coordinate
        ' Passes repeat until one full sweep of the map changes nothing. Values only increase, and
        ' no value can exceed the largest existing one, so the loop ends.
        While todo = 1
            todo = 0
            For i = 0 To game.Data.MapObj(game.EditObj.EventMap).MapWidth
                For j = 0 To game.Data.MapObj(game.EditObj.EventMap).MapHeight
                    modhex = game.Data.MapObj(game.EditObj.EventMap).HexObj(i, j).AreaCode(slot)
                    ' Only positive values spread. Each one offers value - 1 to all six
                    ' neighbours, and a neighbour takes it only if that is higher than what it
                    ' holds. Example: a lone 5 gives its ring of neighbours 4, the next ring 3,
                    ' and so on out to 1. op, dat3 and dat4 are unused.
                    If modhex > 0 Then
                        For k = 1 To 6
                            tempc = game.HandyFunctionsObj.HexNeighbour(i, j, 0, k)
                            If tempc.onmap = True Then
                                ocode = game.Data.MapObj(game.EditObj.EventMap).HexObj(tempc.x, tempc.y).AreaCode(slot)
                                Dim tint As Integer
                                tint = modhex - 1
                                If tint > ocode Then
                                    game.Data.MapObj(game.EditObj.EventMap).HexObj(tempc.x, tempc.y).AreaCode(slot) = modhex - 1
                                    todo = 1
                                End If
                            End If
                        Next
                    End If
                Next
            Next
        End While
    End Sub
    Public Sub ExecClearMatrix(ByVal slot As Integer, ByVal v As Integer, ByVal dat3 As Integer, ByVal dat4 As Integer, ByVal datastring As String)
        'clear a supply matrix (subsequent ExecSetMatrix will then center on this hex)
        Dim i, j As Integer
        For i = 0 To game.Data.MapObj(game.EditObj.EventMap).MapWidth
            For j = 0 To game.Data.MapObj(game.EditObj.EventMap).MapHeight
                ' ExecSetSupplyMatrix only ever lowers a slot's values and ExecSetMatrix only
                ' raises them, so the v written here is the starting value that those later calls
                ' work from.
                game.Data.MapObj(game.EditObj.EventMap).HexObj(i, j).AreaCode(slot) = v
            Next
        Next
    End Sub

    Public Sub ExecSetUnterRegime(ByVal reg As Integer, ByVal reg2 As Integer, ByVal dat3 As Integer, ByVal dat4 As Integer, ByVal datastring As String)
        'set higher regime for a regime
        'reg = subject regime
        game.Data.RegimeObj(reg).UberRegime = reg2
    End Sub
    Public Sub ExecSetCardXY(ByVal x As Integer, ByVal y As Integer, ByVal dat3 As Integer, ByVal dat4 As Integer, ByVal datastring As String)
        'set working X and Y coordinate for subsequent card requirements or effects
        game.EditObj.AreaX = x
        game.EditObj.AreaY = y
        ' The map is taken from EventMap at call time, so the working coordinates stay tied to the
        ' map that was active when the event ran.
        game.EditObj.AreaMap = game.EditObj.EventMap
    End Sub


    Public Sub ExecRemoveTroopsFromHistorical(ByVal x As Integer, ByVal y As Integer, ByVal dat3 As Integer, ByVal dat4 As Integer, ByVal datastring As String)
        'allow user to take troops from historical to here
        game.EditObj.RemoveReinforce(x) = y
    End Sub

    Public Sub ExecSetHistoricalCounter(ByVal dat1 As Integer, ByVal dat2 As Integer, ByVal dat3 As Integer, ByVal dat4 As Integer, ByVal datastring As String)
        Dim tint As Integer

        ' The ID in dat1 is resolved to an index. A result of -1 means no match, and the method
        ' returns without changing anything.
        tint = game.HandyFunctionsObj.GetHistoricalUnitByID(dat1)
        If tint = -1 Then Exit Sub

        game.Data.HistoricalUnitObj(tint).NameCounter = dat2
    End Sub
    Public Sub ExecSetHistoricalUnitHQ(ByVal dat1 As Integer, ByVal dat2 As Integer, ByVal dat3 As Integer, ByVal dat4 As Integer, ByVal datastring As String)
        'set HQ for all units linked to a historical unit
        Dim huid As Integer

        huid = game.HandyFunctionsObj.GetHistoricalUnitByID(dat1)
        If huid = -1 Then Exit Sub
        ' With dat3 > 0, the HQ is found as the unit belonging to historical ID dat3. Otherwise
        ' dat2 is taken as the HQ unit's index as given.
        If dat3 > 0 Then
            dat2 = game.HandyFunctionsObj.GetUnitByHistorical(game.HandyFunctionsObj.GetHistoricalUnitByID(dat3)) 'find matching unit for historical unit dat3
        Else
            dat2 = dat2 'use unit nr explicitly
        End If

        For i = 0 To game.Data.UnitCounter
            ' Every unit linked to that historical entry, PreDef or not, gets the same HQ.
            If game.Data.UnitObj(i).Historical = huid Then
                game.Data.UnitObj(i).HQ = dat2
            End If
        Next
    End Sub

    Public Sub ExecAddAntiSupply(ByVal x As Integer, ByVal y As Integer, ByVal reg As Integer, ByVal pts As Integer, ByVal datastring As String)

        'dat4 = amount to damage landscape
        game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).DammageToInfra = game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).DammageToInfra + pts
        game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).DammagePerRegime(reg) = game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).DammagePerRegime(reg) + pts
    End Sub
    Public Sub ExecQuit(ByVal tempint3 As Integer, ByVal tempint2 As Integer, ByVal tempint As Integer, ByVal pts As Integer, ByVal datastring As String)
        ' This only raises a flag; the game ends wherever DoQuit is read. All the parameters are
        ' unused.
        game.EditObj.DoQuit = True
    End Sub
    Public Sub ExecAIStance(ByVal tempint3 As Integer, ByVal tempint2 As Integer, ByVal tempint As Integer, ByVal pts As Integer, ByVal datastring As String)
        ' tempint3 is the regime index and tempint2 the new stance. The other parameters are
        ' ignored.
        game.Data.RegimeObj(tempint3).AIStance = tempint2
    End Sub
    Public Sub ExecReduceLandInitialEntrench(ByVal dat1 As Integer, ByVal dat2 As Integer, ByVal tempint As Integer, ByVal pts As Integer, ByVal datastring As String)
        'dat1=landscape type
        '%base
        For tint1 = 0 To game.Data.LandscapeTypeCounter
            If tint1 = dat1 Or dat1 = -1 Then
                For tint3 = 0 To 99
                    ' Only positive bonuses in the 100 slots are scaled; zero and negative ones
                    ' are left untouched. Example: 25 with dat2 = 50 gives 12.5, which CInt rounds
                    ' to the even value 12.
                    If game.Data.LandscapeTypeObj(tint1).DefBonus(tint3) > 0 Then
                        game.Data.LandscapeTypeObj(tint1).DefBonus(tint3) = CInt(game.Data.LandscapeTypeObj(tint1).DefBonus(tint3) * (dat2 / 100))
                    End If
                Next
            End If
        Next
    End Sub
    Public Sub ExecSetSpecial(ByVal typ As Integer, ByVal spr As Integer, ByVal x As Integer, ByVal y As Integer, ByVal datastring As String)
        game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).SpecialType = typ
        game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).SpecialSprite = spr
    End Sub
    Public Sub ExecReduceAntiStructural(ByVal dat1 As Integer, ByVal dat2 As Integer, ByVal tempint As Integer, ByVal pts As Integer, ByVal datastring As String)
        For i = 0 To game.Data.SFTypeCounter
            ' Unlike the Modify methods, there is no unit-group filter here. Only dat1 selects the
            ' SF type, or -1 selects all.
            If i = dat1 Or dat1 = -1 Then
                game.Data.SFTypeObj(i).AntiStrucPts = game.Data.SFTypeObj(i).AntiStrucPts * (dat2 / 100)
            End If
        Next
    End Sub
    Public Sub ExecReduceTroops(ByVal dat1 As Integer, ByVal dat2 As Integer, ByVal dat3 As Integer, ByVal dat4 As Integer, ByVal datastring As String)
        'this kills a random # of people
        'dat1 = SFType (-1 is wildcard)
        'dat2 = people (-1 is wildcard)
        'dat3 = minimum kill %
        'dat4 = random range in %
        'if value dat1 matches, apply % to kill per SF
        Dim i, j, tint2, tint3 As Integer
        For i = 0 To game.Data.UnitCounter
            ' PreDef units are skipped.
            If game.Data.UnitObj(i).PreDef = -1 Then
                For j = 0 To game.Data.UnitObj(i).SFCount
                    tint3 = game.Data.UnitObj(i).SFList(j)
                    If game.Data.SFObj(tint3).Type = dat1 Or dat1 = -1 Then
                        If game.Data.SFObj(tint3).People = dat2 Or dat2 = -1 Then
                            ' The kill percentage is drawn anew for each matching SF: dat3 plus
                            ' CInt of Rnd times dat4, so it lies between dat3 and dat3 + dat4.
                            ' Example: dat3 = 10, dat4 = 20 and Rnd 0.5 give 20%, and a Qty of 50
                            ' becomes 40.
                            tint2 = dat3
                            tint2 = tint2 + CInt(Rnd() * dat4)
                            game.Data.SFObj(tint3).Qty = game.Data.SFObj(tint3).Qty * ((100 - tint2) / 100)
                            ' Qty never drops below 1, so this method never wipes out an SF
                            ' entirely.
                            If 1 > game.Data.SFObj(tint3).Qty Then game.Data.SFObj(tint3).Qty = 1
                        End If
                    End If
                Next
            End If
        Next
    End Sub

    Public Sub ExecSFTypeAllHP(ByVal dat1 As Integer, ByVal dat2 As Integer, ByVal dat3 As Integer, ByVal dat4 As Integer, ByVal datastring As String)
        'change defpower of sf item
        'dat1=sftypenr
        'dat2=val
        game.Data.SFTypeObj(dat1).DefPower = dat2
    End Sub
    Public Sub ExecSFTypePower(ByVal dat1 As Integer, ByVal dat2 As Integer, ByVal dat3 As Integer, ByVal dat4 As Integer, ByVal datastring As String)
        'change attack power of sf item for weaponslot 'dat2'
        'dat1=sftypenr
        'dat2=target (-1 for all)
        'dat3=power vs unprotected
        'dat4=power vs protected
        If dat2 > -1 Then
            game.Data.SFTypeObj(dat1).AttackPower(dat2) = dat3
            game.Data.SFTypeObj(dat1).AttackPowerDef(dat2) = dat4
        Else
            For tint = 0 To 99
                game.Data.SFTypeObj(dat1).AttackPower(tint) = dat3
                game.Data.SFTypeObj(dat1).AttackPowerDef(tint) = dat4
            Next
        End If
    End Sub

    Public Sub ExecSFTypedescription(ByVal dat1 As Integer, ByVal dat2 As String, ByVal dat3 As Integer, ByVal dat4 As Integer, ByVal datastring As String)
        'change description of sftype
        'dat1=sftype
        'dat2=new description
        game.Data.SFTypeObj(dat1).Description = dat2
    End Sub
    Public Sub ExecSFTypelogo(ByVal dat1 As Integer, ByVal dat2 As Integer, ByVal dat3 As String, ByVal dat4 As Integer, ByVal datastring As String)
        'change logo string of sftype
        'dat1=sftype
        'dat2=logo slot
        'dat3=logo string
        game.Data.SFTypeObj(dat1).LogoString(dat2) = dat3
    End Sub
    Public Sub ExecSFTypeHP(ByVal dat1 As Integer, ByVal dat2 As Integer, ByVal dat3 As Integer, ByVal dat4 As Integer, ByVal datastring As String)
        'change hitpoints of sf item for combat vs group 'dat2'
        'dat1=sftypenr
        'dat2=target (-1 for all)
        'dat3=HP vs unprotected
        'dat4=HP vs protected
        If dat2 > -1 Then
            game.Data.SFTypeObj(dat1).HitPoints(dat2) = dat3
            game.Data.SFTypeObj(dat1).HitPointsDef(dat2) = dat4
        Else
            For tint = 0 To 99
                game.Data.SFTypeObj(dat1).HitPoints(tint) = dat3
                game.Data.SFTypeObj(dat1).HitPointsDef(tint) = dat4
            Next
        End If

    End Sub

    Public Sub ExecSFTypeMoveType(ByVal dat1 As Integer, ByVal dat2 As Integer, ByVal dat3 As Integer, ByVal dat4 As Integer, ByVal datastring As String)
        'change movetype of sf item
        'dat1=sftypenr
        'dat2=type nr
        game.Data.SFTypeObj(dat1).MoveType = dat2
    End Sub
    Public Sub ExecSFTypeMoveRedux(ByVal dat1 As Integer, ByVal dat2 As Integer, ByVal dat3 As Integer, ByVal dat4 As Integer, ByVal datastring As String)
        'change movereductionrate of SF item
        game.Data.SFTypeObj(dat1).MoveRedux = dat2
    End Sub
    Public Sub ExecSFTypeModelLastState(ByVal dat1 As Integer, ByVal dat2 As Integer, ByVal dat3 As Integer, ByVal dat4 As Integer, ByVal datastring As String)
        'change modellaststate of sf item
        'dat1=sftypenr
        'dat2=upgradelevel
        'dat3=modelstatus
        game.Data.SFTypeObj(dat1).ModelLastState(dat2) = dat3
    End Sub
    Public Sub ExecItemTypeCost(ByVal dat1 As Integer, ByVal dat2 As Integer, ByVal dat3 As Integer, ByVal dat4 As Integer, ByVal datastring As String)
        'changes the production cost of Itemtype  dat1
        'dat1=itemtype
        'dat2=0 for production weight, 1-5 for regime slot cost
        'dat3=value
        'dat4=regime slot (-1 to keep)
        If dat2 = 0 Then
            game.Data.ItemTypeObj(dat1).ProdWeight = dat3
        ElseIf dat2 > 0 And dat2 < 6 Then
            ' Example: dat2 = 3 edits slot index 2.
            dat2 = dat2 - 1
            game.Data.ItemTypeObj(dat1).RegimeSlotsCostQty(dat2) = dat3
            ' A regime index is accepted only in the range 0 to 499. Otherwise the slot keeps its
            ' current regime.
            If dat4 > -1 And dat4 <= 499 Then game.Data.ItemTypeObj(dat1).RegimeSlotsCost(dat2) = dat4
            ' A quantity of 0 resets the slot's regime to -1 afterwards, overriding any dat4 just
            ' written.
            If dat3 = 0 Then
                game.Data.ItemTypeObj(dat1).RegimeSlotsCost(dat2) = -1
            End If
        End If
    End Sub
    Public Sub ExecSFTypeFuelUse(ByVal dat1 As Integer, ByVal dat2 As Integer, ByVal dat3 As Integer, ByVal dat4 As Integer, ByVal datastring As String)
        'change fuel consumption
        game.Data.SFTypeObj(dat1).FuelForMove = dat2
        game.Data.SFTypeObj(dat1).FuelForAttack = dat3
    End Sub
    Public Sub ExecSetRegimePeople(ByVal dat1 As Integer, ByVal dat2 As Integer, ByVal dat3 As Integer, ByVal dat4 As Integer, ByVal datastring As String)
        'change people of a regime
        'dat1=regimenr
        'dat2=people group
        'dat3=officer group
        If dat2 > -1 Then game.Data.RegimeObj(dat1).People = dat2
        If dat3 > -1 Then game.Data.RegimeObj(dat1).OfficerPool = dat3
    End Sub
End Class
