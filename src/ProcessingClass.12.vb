Option Strict Off
Option Explicit On
Partial Public Class ProcessingClass

    ''' <summary>
    ''' Places a location of type loctype at (x, y), replacing any location already there, then
    ''' charges its costs. A non-AI regime pays HQ supply, regime slots and ResPts, and the
    ''' building unit's subformations pay Ap and EP. Pass unr = -1 to build without a unit; then
    ''' the regime is taken from the turn, and no supply or EP is charged.
    ''' </summary>
    Public Function Build(ByVal unr As Integer, ByVal x As Integer, ByVal y As Integer, ByVal map As Integer, ByVal loctype As Integer, Optional ByVal regnr As Integer = -1) As OrderResult

        Dim Dummy As Integer = -1
        Dim q As Integer
        Dim EPCounter As Integer = 0
        Dim OrderResultObj As New OrderResult
        Dim SFId As Integer
        Dim DammageModifier As Single
        Dim LocCounter As Integer
        Dim HQ As Integer
        Dim EPCost As Integer

        OrderResultObj.OK = True
        '---------------------------------------------
        'Preparations
        '---------------------------------------------
        If unr > -1 Then
            ' An explicit regnr wins. Otherwise the unit's regime is used, and without a unit
            ' the regime whose turn it is.
            If regnr = -1 Then
                regnr = game.Data.UnitObj(unr).Regime
            End If
        Else
            regnr = game.Data.Turn
        End If
        ' HQ is the unit itself when it is an HQ, else its parent HQ, and stays -1 without a
        ' unit. It is stored on the new location and is also where the supply walk below
        ' starts.
        HQ = -1
        If unr > -1 Then
            If game.Data.UnitObj(unr).IsHQ Then
                HQ = unr
            Else
                HQ = game.Data.UnitObj(unr).HQ
            End If
        End If
        '---------------------------------------------
        'Are we building on top of something? 
        'In that case we remove the old location
        '---------------------------------------------
        Dummy = game.Data.MapObj(map).HexObj(x, y).Location
        ' The old location is removed first, so the hex ends up pointing only at the new one.
        If Dummy > -1 Then
            game.Data.RemoveLoc(Dummy)
        End If
        '---------------------------------------------
        'Adding the location
        '---------------------------------------------
        Dummy = 0
        '---------------------------------------------
        game.Data.AddLoc(x, y, map)
        ' AddLoc makes the new location the last entry, so game.Data.LocCounter is its index.
        ' Code below the cost loop reads game.Data.LocCounter directly because the local
        ' LocCounter is reused there as a loop index.
        LocCounter = game.Data.LocCounter
        game.Data.MapObj(map).HexObj(x, y).Location = LocCounter
        ' A type with an overdraw landscape also repaints the hex's terrain and sprite.
        If game.Data.LocTypeObj(loctype).OverdrawLTNr > -1 Then
            game.Data.MapObj(map).HexObj(x, y).LandscapeType = game.Data.LocTypeObj(loctype).OverdrawLTNr
            game.Data.MapObj(map).HexObj(x, y).SpriteNr = game.Data.LocTypeObj(loctype).OverdrawSpriteNr
        End If
        game.Data.LocObj(LocCounter).Type = loctype
        game.Data.LocObj(LocCounter).StructuralPts = game.Data.LocTypeObj(loctype).StructuralPts
        ' When RuleVar(819) is above zero, new locations start with no structural points, so
        ' they must be repaired or recover before they are whole.
        If game.Data.RuleVar(819) > 0 Then
            game.Data.LocObj(LocCounter).StructuralPts = 0 'no structural pts
        End If
        If unr > -1 Then
            ' People comes from the unit's own regime when a unit builds, even if a different
            ' regnr was passed.
            game.Data.LocObj(LocCounter).People = game.Data.RegimeObj(game.Data.UnitObj(unr).Regime).People
        Else
            game.Data.LocObj(LocCounter).People = game.Data.RegimeObj(regnr).People
        End If
        game.Data.LocObj(LocCounter).HQ = HQ
        ' AI regimes get locations with no HQ attached, whatever HQ was found above.
        If game.Data.RegimeObj(regnr).AI = True Then game.Data.LocObj(LocCounter).HQ = -1
        '---------------------------------------------
        'Handle the resource drain
        '---------------------------------------------
        If game.Data.RegimeObj(regnr).AI = False Then
            If unr > -1 Then
                ' Supply cost is divided by RuleVar(77) and rounded by CInt; for example 300 /
                ' 100 gives 3. The loop climbs the HQ chain. The first HQ holding at least
                ' that much supply pays it all. If none does, the loop ends at HQ = -1 and no
                ' supply is taken.
                Dim Counter As Integer = CInt(game.Data.LocTypeObj(loctype).SupplyCost / game.Data.RuleVar(77))
                Do While HQ > -1 And Counter > 0
                    If game.Data.UnitObj(HQ).Supply >= Counter Then
                        game.Data.UnitObj(HQ).Supply -= Counter
                        Counter = 0
                    Else
                        HQ = game.Data.UnitObj(HQ).HQ
                    End If
                Loop
            End If
            ' Up to five slot costs per type. A VarType of -1 marks an unused pair, and each
            ' used pair subtracts VarQty from that regime slot.
            For LocCounter = 0 To 4
                If game.Data.LocTypeObj(loctype).VarType(LocCounter) > -1 Then
                    game.Data.RegimeObj(regnr).RegimeSlot(game.Data.LocTypeObj(loctype).VarType(LocCounter)) = game.Data.RegimeObj(regnr).RegimeSlot(game.Data.LocTypeObj(loctype).VarType(LocCounter)) - game.Data.LocTypeObj(loctype).VarQty(LocCounter)
                End If
            Next LocCounter
            game.Data.RegimeObj(regnr).ResPts = game.Data.RegimeObj(regnr).ResPts - game.Data.LocTypeObj(loctype).PPCost
            EPCost = game.Data.LocTypeObj(loctype).EPCost
        End If
        '---------------------------------------------
        'Give name to the new location
        '---------------------------------------------
        game.Data.LocObj(game.Data.LocCounter).Name = game.Data.LocTypeObj(loctype).Name
        '---------------------------------------------
        'Set the people variable for the location
        'to be the indicated special area for the location
        '---------------------------------------------
        If game.Data.LocTypeObj(loctype).SetPeopleToSlotX > -1 Then
            ' The hex's area code in the type's chosen slot becomes the people. It is accepted
            ' only when it lies in 0..PeopleCounter; otherwise the people set above is kept.
            Dummy = game.Data.MapObj(map).HexObj(x, y).AreaCode(game.Data.LocTypeObj(loctype).SetPeopleToSlotX)
            If Dummy > -1 And Dummy <= game.Data.PeopleCounter Then
                game.Data.LocObj(game.Data.LocCounter).People = Dummy
            End If
        End If
        '---------------------------------------------
        'Get the dammage modifier
        '---------------------------------------------
        If unr > -1 Then
            ' SFCount is the last valid index, so the loop is inclusive. Only subformations
            ' with EP above zero lose Ap, floored at 0, and count toward the EP pool.
            For q = 0 To game.Data.UnitObj(unr).SFCount
                SFId = game.Data.UnitObj(unr).SFList(q)
                If game.Data.SFObj(SFId).EP > 0 Then
                    game.Data.SFObj(SFId).Ap = game.Data.SFObj(SFId).Ap - EPCost
                    If 0 > game.Data.SFObj(SFId).Ap Then game.Data.SFObj(SFId).Ap = 0
                    EPCounter = EPCounter + game.Data.SFObj(SFId).EP
                End If
            Next q
            ' The cost's share of the pool: EPCost 20 against 80 EP gives 0.25, so a
            ' subformation with 40 EP drops to 30. The cap at 1 means a cost larger than the
            ' pool empties every subformation's EP and takes no more; without EP it stays 0.
            If EPCounter > 0 Then DammageModifier = EPCost / EPCounter
            If DammageModifier > 1 Then DammageModifier = 1
            '---------------------------------------------
            'Reduce EPs
            '---------------------------------------------
            For q = 0 To game.Data.UnitObj(unr).SFCount
                SFId = game.Data.UnitObj(unr).SFList(q)
                game.Data.SFObj(SFId).EP = game.Data.SFObj(SFId).EP - game.Data.SFObj(SFId).EP * DammageModifier
            Next q
        End If
        '---------------------------------------------
        'Establish entrenchment value for conquering SF
        'if they are that new loaction
        '---------------------------------------------
        For q = 0 To game.Data.MapObj(map).HexObj(x, y).UnitCounter
            SFId = game.Data.MapObj(map).HexObj(x, y).UnitList(q)
            For Dummy = 0 To game.Data.UnitObj(SFId).SFCount
                EPCost = game.Data.UnitObj(SFId).SFList(Dummy)
                If game.Data.SFObj(EPCost).CurrentEntrench < game.HandyFunctionsObj.GetMinimumEntrench(x, y, map, game.Data.SFTypeObj(game.Data.SFObj(EPCost).Type).UnitGroup) Then
                    game.Data.SFObj(EPCost).CurrentEntrench = game.HandyFunctionsObj.GetMinimumEntrench(x, y, map, game.Data.SFTypeObj(game.Data.SFObj(EPCost).Type).UnitGroup)
                End If
            Next Dummy
        Next q
        '---------------------------------------------
        'Set auto-production
        '---------------------------------------------
        If game.Data.LocTypeObj(game.Data.LocObj(game.Data.LocCounter).Type).AutoProd > -1 Then
            game.Data.LocObj(game.Data.LocCounter).Production(0) = game.Data.LocTypeObj(game.Data.LocObj(game.Data.LocCounter).Type).AutoProd
            game.Data.LocObj(game.Data.LocCounter).ProdPercent(0) = 100
            game.Data.LocObj(game.Data.LocCounter).Production(1) = -1
            game.Data.LocObj(game.Data.LocCounter).Production(2) = -1
            game.Data.LocObj(game.Data.LocCounter).Production(3) = -1
            game.Data.LocObj(game.Data.LocCounter).ProdPercent(1) = 0
            game.Data.LocObj(game.Data.LocCounter).ProdPercent(2) = 0
            game.Data.LocObj(game.Data.LocCounter).ProdPercent(3) = 0
            game.HandyFunctionsObj.UpgradeProduction(game.Data.LocCounter)
        End If
        ' Refreshes the production forecast now that the set of locations has changed; the
        ' repair and blow orders do the same.
        LocationProductionPrognosis()
        Return OrderResultObj
    End Function

    ''' <summary>
    ''' Restores part of a damaged location's structural points, in proportion to the engineer
    ''' points unit unr can put in, and then drains that unit's Ap and EP.
    ''' </summary>
    Public Function RepairLocation(ByVal unr As Integer, ByVal x As Integer, ByVal y As Integer, ByVal map As Integer) As OrderResult
        Dim SFId As Integer
        Dim LocId As Integer
        Dim q As Integer
        Dim apspent As Integer
        Dim apavailable As Integer
        Dim EPCost As Integer
        Dim LocType As Integer
        Dim DammagePercent As Single
        Dim Dammage As Integer
        Dim EPCounter As Integer
        Dim DammageModifier As Single
        Dim OrderResultObj As New OrderResult

        OrderResultObj.OK = True
        '---------------------------------------------
        'Settings
        '---------------------------------------------
        LocId = game.Data.MapObj(map).HexObj(x, y).Location
        LocType = game.Data.LocObj(LocId).Type
        ' DammagePercent is the missing fraction of the type's full points; 60 of 100 left
        ' gives 0.4. A type EPCost of 50 then makes a full repair cost 20. The floor of 1
        ' keeps the division below from dividing by zero and makes a nearly whole location
        ' cost at least one point.
        DammagePercent = 1 - CDbl(game.Data.LocObj(LocId).StructuralPts) / CDbl(game.Data.LocTypeObj(LocType).StructuralPts)
        EPCost = CInt(game.Data.LocTypeObj(LocType).EPCost * DammagePercent)
        If EPCost = 0 Then EPCost = 1
        '---------------------------------------------
        'Check how many action points have been spent
        '---------------------------------------------
        apspent = game.HandyFunctionsObj.GetUnitEP(unr)
        If apspent > EPCost Then apspent = EPCost
        DammageModifier = apspent / EPCost
        Dammage = CInt((game.Data.LocTypeObj(LocType).StructuralPts - game.Data.LocObj(LocId).StructuralPts) * DammageModifier)
        ' The message is appended to FeedBackString, so earlier text in it is kept.
        game.EditObj.FeedBackString = game.EditObj.FeedBackString & "We repaired " & Str(Dammage) & " structural points of dammage."
        '---------------------------------------------
        'Raise structural points
        '---------------------------------------------
        game.Data.LocObj(LocId).StructuralPts = game.Data.LocObj(LocId).StructuralPts + Dammage
        ' CInt rounding can push the total past the type's maximum, so it is clamped back.
        If game.Data.LocObj(LocId).StructuralPts > game.Data.LocTypeObj(LocType).StructuralPts Then
            game.Data.LocObj(LocId).StructuralPts = game.Data.LocTypeObj(LocType).StructuralPts
        End If
        '---------------------------------------------
        'Get the dammage modifier
        '---------------------------------------------
        apavailable = apspent
        For q = 0 To game.Data.UnitObj(unr).SFCount
            SFId = game.Data.UnitObj(unr).SFList(q)
            game.Data.SFObj(SFId).Ap = game.Data.SFObj(SFId).Ap - apavailable
            If 0 > game.Data.SFObj(SFId).Ap Then game.Data.SFObj(SFId).Ap = 0
            EPCounter = EPCounter + game.Data.SFObj(SFId).EP
        Next q
        ' A unit whose subformations have no EP at all loses no EP, and the division is
        ' skipped.
        If EPCounter = 0 Then
            DammageModifier = 0
        Else
            ' EP spent over the unit's total EP: 20 of 80 takes 25 percent from every
            ' subformation's EP.
            DammageModifier = apspent / EPCounter
        End If
        If DammageModifier > 1 Then DammageModifier = 1
        '---------------------------------------------
        'Reduce EPs
        '---------------------------------------------
        For q = 0 To game.Data.UnitObj(unr).SFCount
            SFId = game.Data.UnitObj(unr).SFList(q)
            game.Data.SFObj(SFId).EP = game.Data.SFObj(SFId).EP - game.Data.SFObj(SFId).EP * DammageModifier
        Next q
        LocationProductionPrognosis()
        Return OrderResultObj
    End Function

    ''' <summary>
    ''' Seeds regime regnr's last-seen landscape, owner and sprite for every hex on every map
    ''' with the hex's current values. Its remembered view then matches the real map at the
    ''' first load. Both map bounds are inclusive.
    ''' </summary>
    Public Function SetInitialPeek(ByVal regnr As Integer)
        Dim x As Integer
        Dim y As Integer
        Dim q As Integer
        '--------------------------
        'This sub prepares the first
        'map loading
        '--------------------------
        '   First reset the lastseen arrays
        For q = 0 To game.Data.MapCounter
            For x = 0 To game.Data.MapObj(q).MapWidth
                For y = 0 To game.Data.MapObj(q).MapHeight
                    game.Data.MapObj(q).HexObj(x, y).LastLT(regnr) = game.Data.MapObj(q).HexObj(x, y).LandscapeType
                    game.Data.MapObj(q).HexObj(x, y).LastReg(regnr) = game.Data.MapObj(q).HexObj(x, y).Regime
                    game.Data.MapObj(q).HexObj(x, y).LastSpr(regnr) = game.Data.MapObj(q).HexObj(x, y).SpriteNr
                Next y
            Next x
        Next q
    End Function

    ''' <summary>
    ''' Builds a road, a bridge or both across hex side facing of (x, y), charges the regime and
    ''' the unit, and then moves the unit into the neighbouring hex. facing is zero-based; the
    ''' neighbour helpers take facing + 1, and HexFacing's result is shifted back by 1.
    ''' </summary>
    Public Function BuildInfra(ByVal unr As Integer, ByVal x As Integer, ByVal y As Integer, ByVal map As Integer, ByVal facing As Integer) As OrderResult
        Dim SFId As Integer
        Dim q As Integer
        Dim EngPoints As Integer
        Dim apspent As Integer
        Dim IsBridge As Boolean
        Dim LocalIsRoad As Boolean
        Dim Facing2 As Integer
        Dim Usage As String
        Dim EPCounter As Integer
        Dim DammageModifier As Single
        Dim LocLTNr As Integer
        Dim NeighbourXY As Coordinate
        Dim OrderResultObj As New OrderResult

        OrderResultObj.OK = True
        NeighbourXY = game.HandyFunctionsObj.HexNeighbourSameMap(x, y, map, facing + 1)
        ' The terrain of the destination hex, not the origin, supplies the RoadCostModifier
        ' used in every cost below.
        LocLTNr = game.Data.MapObj(map).HexObj(NeighbourXY.x, NeighbourXY.y).LandscapeType
        '---------------------------------------------
        'Settings
        '---------------------------------------------
        If game.Data.MapObj(map).HexObj(x, y).RiverType(facing) > -1 Then
            EngPoints = CInt((game.Data.LandscapeTypeObj(LocLTNr).RoadCostModifier * game.Data.BridgeObj(0).EPCost) * game.Data.RiverTypeObj(game.Data.MapObj(map).HexObj(x, y).RiverType(facing)).BridgeCostModifier)
            IsBridge = True
        End If
        ' With no road, the road cost applies only when no bridge cost was set, so a bridge
        ' never also pays for its road. A road equal to RuleVar(821) is upgraded at
        ' RuleVar(820)'s cost instead. Any other existing road leaves LocalIsRoad False.
        If game.Data.MapObj(map).HexObj(x, y).RoadType(facing) = -1 Then
            If EngPoints = 0 Then EngPoints = CInt(game.Data.LandscapeTypeObj(LocLTNr).RoadCostModifier * game.Data.RoadTypeObj(CInt(game.Data.RuleVar(32))).EPCost)
            LocalIsRoad = True
        ElseIf game.Data.RuleVar(821) = game.Data.MapObj(map).HexObj(x, y).RoadType(facing) Then
            If EngPoints = 0 Then EngPoints = CInt(game.Data.LandscapeTypeObj(LocLTNr).RoadCostModifier * game.Data.RoadTypeObj(CInt(game.Data.RuleVar(820))).EPCost)
            LocalIsRoad = True
        End If
        '---------------------------------------------
        'Check action point cost of the move
        '---------------------------------------------
        NeighbourXY = game.HandyFunctionsObj.HexNeighbourSameMap(x, y, map, facing + 1)
        ' The Ap cost is the preview cost of moving into the neighbour, because the unit does
        ' move there at the end of this order.
        apspent = game.HandyFunctionsObj.MoveApCostPreview(unr, x, y, map, NeighbourXY.x, NeighbourXY.y, NeighbourXY.map, False, False, False, False, False, False, False, False, -1, 0)
        '---------------------------------------------
        'Place the visual bridge marking!
        '---------------------------------------------
        If IsBridge Then
            ' Facing2 is the neighbour's side that faces back. The bridge is flagged on both
            ' hexes so the crossing is seen from either one.
            Facing2 = game.HandyFunctionsObj.HexFacing(NeighbourXY.x, NeighbourXY.y, NeighbourXY.map, x, y, map) - 1
            game.Data.MapObj(map).HexObj(x, y).Bridge(facing) = True
            game.Data.MapObj(map).HexObj(NeighbourXY.x, NeighbourXY.y).Bridge(Facing2) = True
            ' When RuleVar(822) names a slot, the regime whose turn it is pays RuleVar(825)
            ' per bridge. The charge goes to the turn's regime, not to the unit's.
            If game.Data.RuleVar(822) > -1 Then
                game.Data.RegimeObj(game.Data.Turn).RegimeSlot(CInt(game.Data.RuleVar(822))) = game.Data.RegimeObj(game.Data.Turn).RegimeSlot(CInt(game.Data.RuleVar(822))) - game.Data.RuleVar(825)
            End If
        End If
        '---------------------------------------------
        'Place the visual road marking!
        '---------------------------------------------
        If LocalIsRoad Then
            Facing2 = game.HandyFunctionsObj.HexFacing(NeighbourXY.x, NeighbourXY.y, NeighbourXY.map, x, y, map) - 1
            ' A bare side gets road type RuleVar(32) on both hexes. The RuleVar(823) charge is
            ' skipped for bridges, which already paid RuleVar(825). A bridge over a side that
            ' already has the RuleVar(821) road takes this branch and keeps that road
            ' unchanged.
            If game.Data.MapObj(map).HexObj(x, y).RoadType(facing) = -1 Or IsBridge Then
                If game.Data.MapObj(map).HexObj(x, y).RoadType(facing) = -1 Then
                    game.Data.MapObj(map).HexObj(x, y).RoadType(facing) = CInt(game.Data.RuleVar(32))
                    game.Data.MapObj(map).HexObj(NeighbourXY.x, NeighbourXY.y).RoadType(Facing2) = CInt(game.Data.RuleVar(32))
                End If
                If game.Data.RuleVar(822) > -1 And IsBridge = False Then
                    game.Data.RegimeObj(game.Data.Turn).RegimeSlot(CInt(game.Data.RuleVar(822))) = game.Data.RegimeObj(game.Data.Turn).RegimeSlot(CInt(game.Data.RuleVar(822))) - game.Data.RuleVar(823)
                End If
            Else
                ' The upgrade path: both sides become RuleVar(820) and the regime pays
                ' RuleVar(824).
                game.Data.MapObj(map).HexObj(x, y).RoadType(facing) = CInt(game.Data.RuleVar(820))
                game.Data.MapObj(map).HexObj(NeighbourXY.x, NeighbourXY.y).RoadType(Facing2) = CInt(game.Data.RuleVar(820))
                If game.Data.RuleVar(822) > -1 And IsBridge = False Then
                    game.Data.RegimeObj(game.Data.Turn).RegimeSlot(CInt(game.Data.RuleVar(822))) = game.Data.RegimeObj(game.Data.Turn).RegimeSlot(CInt(game.Data.RuleVar(822))) - game.Data.RuleVar(824)
                End If
            End If
        End If
        '---------------------------------------------
        'Reduce engineer action points
        '---------------------------------------------
        For q = 0 To game.Data.UnitObj(unr).SFCount
            SFId = game.Data.UnitObj(unr).SFList(q)
            game.Data.SFObj(SFId).Ap = game.Data.SFObj(SFId).Ap - apspent
            EPCounter = EPCounter + game.Data.SFObj(SFId).EP
        Next q
        ' Engineer cost over the unit's total EP, capped at 1; 30 against 120 EP takes a
        ' quarter of each subformation's EP.
        DammageModifier = EngPoints / EPCounter
        If DammageModifier > 1 Then DammageModifier = 1
        '---------------------------------------------
        'Reduce EPs
        '---------------------------------------------
        For q = 0 To game.Data.UnitObj(unr).SFCount
            SFId = game.Data.UnitObj(unr).SFList(q)
            game.Data.SFObj(SFId).EP = game.Data.SFObj(SFId).EP - game.Data.SFObj(SFId).EP * DammageModifier
        Next q
        '---------------------------------------------
        'Remove the unit from the list (unit has moved now)
        '---------------------------------------------
        game.Data.MapObj(map).HexObj(x, y).RemoveUnitFromList(unr)
        game.Data.StepNr += 1
        '---------------------------------------------
        'Place unit in the hex it built road even if
        'the unit is an enemy. Keep it there until
        'end of turn.
        '---------------------------------------------
        Usage = game.Data.UnitObj(unr).Name & " Constructs road..."
        game.HandyFunctionsObj.HistoryAddHex(x, y, map, game.Data.Turn, 2, 0, unr, Nothing, -1, Usage, -1)
        game.Data.MapObj(map).HexObj(NeighbourXY.x, NeighbourXY.y).AddUnitToList(unr)
        game.Data.UnitObj(unr).X = NeighbourXY.x
        game.Data.UnitObj(unr).Y = NeighbourXY.y
        Usage = ""
        game.HandyFunctionsObj.HistoryAddHex(NeighbourXY.x, NeighbourXY.y, NeighbourXY.map, game.Data.Turn, 2, 0, unr, Nothing, -1, Usage, -1)
        game.HandyFunctionsObj.SetHexReconAndZOCUnitMoves(x, y, map, NeighbourXY.x, NeighbourXY.y, NeighbourXY.map, game.Data.UnitObj(unr).Regime, unr, True, True, True)
        ' FeedBackString is cleared, and only a bridge gets a message.
        game.EditObj.FeedBackString = ""
        If IsBridge Then
            game.EditObj.FeedBackString = "Bridge constructed! Cost was " & Trim(Str(apspent)) & " action points and " & Trim(Str(EngPoints)) & " engineer points."
        End If
        '---------------------------------------------
        'Check if there is a card attached
        '---------------------------------------------
        If game.Data.MapObj(map).HexObj(NeighbourXY.x, NeighbourXY.y).CardUponConquest > -1 Then
            game.EditObj.AreaX = NeighbourXY.x
            game.EditObj.AreaY = NeighbourXY.y
            game.EditObj.AreaMap = map
            If game.Data.RegimeObj(game.Data.Turn).AI Then
                PlayCard(game.Data.MapObj(map).HexObj(NeighbourXY.x, NeighbourXY.y).CardUponConquest)
            Else
                game.EditObj.DoCardSlot = game.Data.MapObj(map).HexObj(NeighbourXY.x, NeighbourXY.y).CardUponConquest
            End If
        End If
        '---------------------------------------------
        'Check for conditional trigger
        '---------------------------------------------
        If game.Data.RuleVar(843) > 0 Then
            game.EventRelatedObj.DoCheckSpecificEvent(CInt(game.Data.RuleVar(843)), -1, -1, -1, -1, -1, -1, -1, -1)
        End If
        Return OrderResultObj
    End Function

    ''' <summary>
    ''' Rolls the unit's blow points against the bridge's defence. On success the bridge is
    ''' removed from both hexes. Either way every subformation pays 50 Ap, floored at 0, and
    ''' loses all its EP. OK reports whether the bridge fell.
    ''' </summary>
    Public Function BlowBridge(ByVal unr As Integer, ByVal x As Integer, ByVal y As Integer, ByVal map As Integer, ByVal facing As Integer) As OrderResult
        Dim SFId As Integer
        Dim OtherFacing As Integer
        Dim q As Integer
        Dim BlowPtsCounter As Integer
        Dim ActualBlowPts As Integer
        Dim BridgeDammage As Integer
        Dim ActualBridgeDammage As Integer
        Dim OrderResultObj As New OrderResult
        Dim NeighbourXY As Coordinate

        NeighbourXY = game.HandyFunctionsObj.HexNeighbourSameMap(x, y, map, facing + 1)
        OtherFacing = game.HandyFunctionsObj.HexFacing(NeighbourXY.x, NeighbourXY.y, NeighbourXY.map, x, y, map) - 1
        ActualBlowPts = Int(game.HandyFunctionsObj.GetBlowBridgePts(unr))
        ' The bridge's defence is RuleVar(7) scaled by the river's BridgeCostModifier and
        ' truncated.
        BridgeDammage = CInt(Int(game.Data.RuleVar(7) * game.Data.RiverTypeObj(game.Data.MapObj(map).HexObj(x, y).RiverType(facing)).BridgeCostModifier))
        ' The unrolled maxima are kept for the feedback text.
        BlowPtsCounter = ActualBlowPts
        ActualBridgeDammage = BridgeDammage
        ' Int(v * Rnd()) gives a whole number from 0 to v - 1, since Rnd is below 1. With 40
        ' blow points against a defence of 20, the rolls are 0..39 and 0..19.
        ActualBlowPts = CInt(Int(ActualBlowPts * Rnd()))
        ActualBridgeDammage = CInt(Int(ActualBridgeDammage * Rnd()))
        game.EditObj.FeedBackString = "Blow attempt score = " & Str(ActualBlowPts) & " (max " & Trim(Str(BlowPtsCounter)) & "), Bridge def score = " & Str(ActualBridgeDammage) & " (max " & Trim(Str(BridgeDammage)) & ")"
        ' A tie goes to the attacker. Only the bridge flags are cleared, and any road on the
        ' side stays.
        If ActualBlowPts >= ActualBridgeDammage Then
            game.Data.MapObj(map).HexObj(x, y).Bridge(facing) = False
            game.Data.MapObj(map).HexObj(NeighbourXY.x, NeighbourXY.y).Bridge(OtherFacing) = False
            For q = 0 To game.Data.UnitObj(unr).SFCount
                SFId = game.Data.UnitObj(unr).SFList(q)
                game.Data.SFObj(SFId).Ap = game.Data.SFObj(SFId).Ap - 50
                game.Data.SFObj(SFId).EP = 0
                If 0 > game.Data.SFObj(SFId).Ap Then game.Data.SFObj(SFId).Ap = 0
            Next q
            game.EditObj.FeedBackString = game.EditObj.FeedBackString & ". Bridge destroyed."
            OrderResultObj.OK = True
            game.Data.StepNr += 1
            ' History is recorded in the unit's regime slot with no unit reference.
            game.HandyFunctionsObj.HistoryAddHex(x, y, map, game.Data.UnitObj(unr).Regime, -1, -1, -1, Nothing, -1, "Bridge is blown.", -1)
        Else
            For q = 0 To game.Data.UnitObj(unr).SFCount
                SFId = game.Data.UnitObj(unr).SFList(q)
                game.Data.SFObj(SFId).Ap = game.Data.SFObj(SFId).Ap - 50
                game.Data.SFObj(SFId).EP = 0
                If 0 > game.Data.SFObj(SFId).Ap Then game.Data.SFObj(SFId).Ap = 0
            Next q
            game.EditObj.FeedBackString = game.EditObj.FeedBackString & ". Bridge survives."
            OrderResultObj.OK = False
            game.Data.StepNr += 1
            game.HandyFunctionsObj.HistoryAddHex(x, y, map, game.Data.UnitObj(unr).Regime, -1, -1, -1, Nothing, -1, "Failed attempt to blow bridge.", -1)
        End If
        Return OrderResultObj
    End Function


    ''' <summary>
    ''' Caps the readiness of unit unr's subformations when the unit stands on a damaged port or
    ''' airfield. Readiness is never raised here.
    ''' </summary>
    Public Sub MaxReadinessRule(ByVal unr As Integer)
        '**************************
        '* Reduce max readiness of ports and airfields by structural points of location
        '**************************
        Dim x As Integer
        Dim y As Integer
        Dim map As Integer
        Dim loc As Integer
        Dim q As Integer
        Dim sf As Integer
        Dim sftype As Integer
        Dim loctype As Integer
        Dim structpts As Integer
        Dim structptsmax As Integer
        Dim maxreadiness As Integer

        x = game.Data.UnitObj(unr).X
        y = game.Data.UnitObj(unr).Y
        map = game.Data.UnitObj(unr).Map
        ' Units with X or Y of -1 are off the map and are left untouched.
        If x = -1 Or y = -1 Then Exit Sub
        loc = game.Data.MapObj(map).HexObj(x, y).Location
        If loc > -1 Then
            loctype = game.Data.LocObj(loc).Type
            structpts = game.Data.LocObj(loc).StructuralPts
            structptsmax = game.Data.LocTypeObj(loctype).StructuralPts
            ' maxreadiness is the surviving share of structural points, truncated; 30 of 80
            ' gives 37. A type with no structural points imposes no cap.
            If structptsmax > 0 Then
                maxreadiness = CInt(Int(100 * (structpts / structptsmax)))
            Else
                maxreadiness = 100
            End If
            ' RuleVar(60) is a floor. With a value of 50, a location at 10 percent still
            ' allows readiness 50.
            If maxreadiness < game.Data.RuleVar(60) Then
                maxreadiness = CInt(game.Data.RuleVar(60))
            End If
            ' At 100 nothing is capped. Ports limit Theater 1 subformations and airfields
            ' limit Theater 2 ones, and a type that is both limits both groups.
            If maxreadiness < 100 Then
                For q = 0 To game.Data.UnitObj(unr).SFCount
                    sf = game.Data.UnitObj(unr).SFList(q)
                    sftype = game.Data.SFObj(sf).Type
                    If game.Data.LocTypeObj(loctype).IsPort Then
                        If game.Data.SFTypeObj(sftype).Theater = 1 Then
                            If game.Data.SFObj(sf).Rdn > maxreadiness Then
                                game.Data.SFObj(sf).Rdn = maxreadiness
                            End If
                        End If
                    End If
                    If game.Data.LocTypeObj(loctype).IsAirfield Then
                        If game.Data.SFTypeObj(sftype).Theater = 2 Then
                            If game.Data.SFObj(sf).Rdn > maxreadiness Then
                                game.Data.SFObj(sf).Rdn = maxreadiness
                            End If
                        End If
                    End If
                Next q
            End If
            If maxreadiness < game.Data.RuleVar(60) Then
                maxreadiness = CInt(game.Data.RuleVar(60))
            End If
        End If
    End Sub

    ''' <summary>
    ''' Uses the unit's blow points to damage the location at (x, y) by a random amount,
    ''' possibly destroying it. Either way every subformation pays 50 Ap, floored at 0, and
    ''' loses all its EP, and OK is always True.
    ''' </summary>
    Public Function BlowLocation(ByVal unr As Integer, ByVal x As Integer, ByVal y As Integer, ByVal map As Integer) As OrderResult
        Dim q As Integer
        Dim ActualBlowPts As Integer
        Dim OrderResultObj As New OrderResult
        Dim LocHex As Integer
        Dim LocId As Integer
        Dim AdvancedBlowPts As Integer
        Dim ApplyBlowPoints As Integer
        Dim Dummy As Integer

        ActualBlowPts = Int(game.HandyFunctionsObj.GetBlowBridgePts(unr))
        LocHex = game.Data.MapObj(map).HexObj(x, y).Location
        LocId = game.Data.LocObj(LocHex).Type
        AdvancedBlowPts = game.HandyFunctionsObj.GetBlowBridgePts(unr)
        ' Invincible types take no damage, but the unit still pays the full cost below.
        If game.Data.LocTypeObj(LocId).Invincible = False Then
            ' Damage is a whole number from 0 to blow points - 1; 40 points deal between 0 and
            ' 39.
            ApplyBlowPoints = CInt(Int(AdvancedBlowPts * Rnd()))
            game.EditObj.FeedBackString = "Loc has " & Str(game.Data.LocObj(LocHex).StructuralPts) & "pts. Dam done to loc: " & Trim(Str(ApplyBlowPoints)) & "."
            game.Data.LocObj(LocHex).StructuralPts = game.Data.LocObj(LocHex).StructuralPts - ApplyBlowPoints
            ' Below 1 point the type decides. OnDestructLT > -1 repaints the terrain and
            ' sprite and removes the location, -2 removes it without repainting, and any other
            ' value keeps it at 0 points as knocked out.
            If 1 > game.Data.LocObj(LocHex).StructuralPts Then
                If game.Data.LocTypeObj(LocId).OnDestructLT > -1 Then
                    game.EditObj.FeedBackString = game.EditObj.FeedBackString & ". Loc destroyed!"
                    ' The hex is found from the location's own X and Y on the given map.
                    game.Data.MapObj(map).HexObj(game.Data.LocObj(LocHex).X, game.Data.LocObj(LocHex).Y).LandscapeType = game.Data.LocTypeObj(LocId).OnDestructLT
                    game.Data.MapObj(map).HexObj(game.Data.LocObj(LocHex).X, game.Data.LocObj(LocHex).Y).SpriteNr = game.Data.LocTypeObj(LocId).OnDestructSpriteNr
                    game.Data.RemoveLoc(LocHex)
                ElseIf game.Data.LocTypeObj(LocId).OnDestructLT = -2 Then
                    game.EditObj.FeedBackString = game.EditObj.FeedBackString & ". Loc destroyed!"
                    game.Data.RemoveLoc(LocHex)
                Else
                    game.EditObj.FeedBackString = game.EditObj.FeedBackString & ". Loc is knocked out!"
                    game.Data.LocObj(LocHex).StructuralPts = 0
                End If
            Else
                game.EditObj.FeedBackString = game.EditObj.FeedBackString & ". Loc down to " & Trim(Str(game.Data.LocObj(LocHex).StructuralPts)) & " pts."
            End If
        End If
        For q = 0 To game.Data.UnitObj(unr).SFCount
            Dummy = game.Data.UnitObj(unr).SFList(q)
            game.Data.SFObj(Dummy).Ap = game.Data.SFObj(Dummy).Ap - 50
            game.Data.SFObj(Dummy).EP = 0
            If 0 > game.Data.SFObj(Dummy).Ap Then game.Data.SFObj(Dummy).Ap = 0
        Next q
        ' Refreshes production, since a location may have lost output or vanished.
        LocationProductionPrognosis()
        OrderResultObj.OK = True
        Return OrderResultObj
    End Function

    ''' <summary>
    ''' Sets Winner to the first regime, in index order, whose VP reaches VPWin, so ties go to
    ''' the lower index. Once Winner is set, or while VPWin is -1, nothing is checked.
    ''' </summary>
    Public Sub CheckForWinner()
        Dim q As Integer

        If game.Data.Winner > -1 Then Exit Sub
        If game.Data.VPWin = -1 Then Exit Sub
        For q = 0 To game.Data.RegimeCounter
            If game.HandyFunctionsObj.GetRegimeVP(q) >= game.Data.VPWin Then
                game.Data.Winner = q
                Exit For
            End If
        Next q
    End Sub

    ''' <summary>
    ''' Raises each damaged location on a hex owned by regnr by its type's AutoRecoverPts, never
    ''' past the type's maximum. Locations at full strength are skipped.
    ''' </summary>
    Public Sub DoAutoRecoverLocations(ByVal regnr As Integer)
        Dim LocCounter As Integer
        Dim Dummy As Integer
        Dim Dummy2 As Integer
        Dim LocType As Integer

        ' LocCounter -1 means there are no locations, and the loop would otherwise read
        ' LocObj(0).
        If game.Data.LocCounter = -1 Then Exit Sub
        For LocCounter = 0 To game.Data.LocCounter
            If game.Data.MapObj(game.Data.LocObj(LocCounter).Map).HexObj(game.Data.LocObj(LocCounter).X, game.Data.LocObj(LocCounter).Y).Regime = regnr Then
                LocType = game.Data.LocObj(LocCounter).Type
                Dummy = game.Data.LocObj(LocCounter).StructuralPts
                Dummy2 = game.Data.LocTypeObj(LocType).StructuralPts
                If Dummy < Dummy2 Then
                    game.Data.LocObj(LocCounter).StructuralPts = game.Data.LocObj(LocCounter).StructuralPts + game.Data.LocTypeObj(LocType).AutoRecoverPts
                    If game.Data.MapObj(game.Data.LocObj(LocCounter).Map).HexObj(game.Data.LocObj(LocCounter).X, game.Data.LocObj(LocCounter).Y).Regime > -1 Then
                        ' Owner is regnr here. If that regime is AI and RuleVar(250) is 1, a
                        ' third of the maximum is added on top: 50 of 100 with 10 recovery
                        ' gives 60, then CInt(60 + 33) gives 93.
                        If game.Data.RegimeObj(game.Data.MapObj(game.Data.LocObj(LocCounter).Map).HexObj(game.Data.LocObj(LocCounter).X, game.Data.LocObj(LocCounter).Y).Regime).AI Then
                            If game.Data.RuleVar(250) = 1 Then
                                game.Data.LocObj(LocCounter).StructuralPts = CInt(game.Data.LocObj(LocCounter).StructuralPts + game.Data.LocTypeObj(LocType).StructuralPts * 0.33)
                            End If
                        End If
                    End If
                    ' Clamps any overshoot from either addition back to the type's maximum.
                    If game.Data.LocObj(LocCounter).StructuralPts > game.Data.LocTypeObj(LocType).StructuralPts Then
                        game.Data.LocObj(LocCounter).StructuralPts = game.Data.LocTypeObj(LocType).StructuralPts
                    End If
                End If
            End If
        Next LocCounter
    End Sub

End Class
