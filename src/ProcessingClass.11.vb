Option Strict Off
Option Explicit On

Partial Public Class ProcessingClass

    ''' <summary>
    ''' Moves unit unrS to hex (tarx, tary, tarmap) using the transport capacity of unit unrH, whose
    ''' pool is chosen by theater (0 LandCap, 1 NavyCap, 2 AirCap). Returns an OrderResult with OK
    ''' set to True; no failure case is reported here, so the caller must already have checked that
    ''' the transfer is allowed.
    ''' </summary>
    Public Function DoStrategicTransfer(ByVal unrH As Integer, ByVal unrS As Integer, ByVal theater As Integer, ByVal tarx As Integer, ByVal tary As Integer, ByVal tarmap As Integer)
        '1 = Carrier, 2=Airfield, 0=city
        'Carried(new) = Carried(old) - Cap(demand)

        Dim Antisupply1, Antisupply2, Antisupply3, demand, i, x, y, map, sup, j As Integer
        Dim result As OrderResult
        Dim coord(250) As Coordinate
        result = New OrderResult
        Dim STemp As Integer


        ' Only AI regimes get the loss counters reset here. For a human player the old values stay
        ' until an interdiction step below overwrites them.
        If game.Data.RegimeObj(game.Data.Turn).AI = True Then
            game.EditObj.TransferLostQty = 0
            game.EditObj.TransferLostType = -1
            game.EditObj.TransferLostTransports = 0
        End If

        ' When this branch is taken, no capacity is used, no interdiction applies and demand stays
        ' 0. Because every point charge further down needs demand > 0, the AI transfer is then
        ' free apart from the move itself.
        If game.Data.RegimeObj(game.Data.Turn).AI = True And game.Data.RuleVar(253) = 1 Then
        Else

            ' The two styles differ in where the prediction starts. Rule variable 350 at zero
            ' starts it at the transporter and charges distance to both the target and the
            ' transferred unit. Otherwise it starts at the transferred unit and charges only the
            ' distance to the target.
            If game.Data.RuleVar(350) = 0 Then
                'old 2.0 style
                If theater = 1 Then 'carrier
                    ' The movement-type rule variable (1 for carrier, 2 for airfield, 0 for city)
                    ' and the third argument (1 only for carrier) are the only things that differ
                    ' between the three theater branches. Demand is then read from the TempValue
                    ' grids that the prediction fills.
                    game.HandyFunctionsObj.MakeMovePrediction2(game.Data.UnitObj(unrH).Regime, game.Data.RuleVar(1), 1, game.Data.RuleVar(78), game.Data.UnitObj(unrH).X, game.Data.UnitObj(unrH).Y, game.Data.UnitObj(unrH).Map, True, True, False, True, False, False, False, False, False, False, False, 0, False, False, False, False, -1, -1, -1, -1, 0, 9999, -1, 0)
                    demand = game.EditObj.TempValue(tarmap).Value(tarx, tary)
                    ' Old style sums two legs. For example, 40 at the target plus 10 at the unit's
                    ' hex gives demand 50 before the flat addition and the weight factor.
                    demand = demand + game.EditObj.TempValue(game.Data.UnitObj(unrS).Map).Value(game.Data.UnitObj(unrS).X, game.Data.UnitObj(unrS).Y)
                ElseIf theater = 2 Then 'airfield
                    game.HandyFunctionsObj.MakeMovePrediction2(game.Data.UnitObj(unrH).Regime, game.Data.RuleVar(2), 0, game.Data.RuleVar(78), game.Data.UnitObj(unrH).X, game.Data.UnitObj(unrH).Y, game.Data.UnitObj(unrH).Map, True, True, False, True, False, False, False, False, False, False, False, 0, False, False, False, False, -1, -1, -1, -1, 0, 9999, -1, 0)
                    demand = game.EditObj.TempValue(tarmap).Value(tarx, tary)
                    demand = demand + game.EditObj.TempValue(game.Data.UnitObj(unrS).Map).Value(game.Data.UnitObj(unrS).X, game.Data.UnitObj(unrS).Y)
                Else    'City
                    game.HandyFunctionsObj.MakeMovePrediction2(game.Data.UnitObj(unrH).Regime, game.Data.RuleVar(0), 0, game.Data.RuleVar(78), game.Data.UnitObj(unrH).X, game.Data.UnitObj(unrH).Y, game.Data.UnitObj(unrH).Map, True, True, False, True, False, False, False, False, False, False, False, 0, False, False, False, False, -1, -1, -1, -1, 0, 9999, -1, 0)
                    demand = game.EditObj.TempValue(tarmap).Value(tarx, tary)
                    demand = demand + game.EditObj.TempValue(game.Data.UnitObj(unrS).Map).Value(game.Data.UnitObj(unrS).X, game.Data.UnitObj(unrS).Y)
                End If

            Else
                'new 3.0 style

                If theater = 1 Then 'carrier
                    ' The prediction is still run as the transporter's regime, but from the
                    ' transferred unit's own position.
                    game.HandyFunctionsObj.MakeMovePrediction2(game.Data.UnitObj(unrH).Regime, game.Data.RuleVar(1), 1, game.Data.RuleVar(78), game.Data.UnitObj(unrS).X, game.Data.UnitObj(unrS).Y, game.Data.UnitObj(unrS).Map, True, True, False, True, False, False, False, False, False, False, False, 0, False, False, False, False, -1, -1, -1, -1, 0, 9999, -1, 0)
                    demand = game.EditObj.TempValue(tarmap).Value(tarx, tary)
                ElseIf theater = 2 Then 'airfield
                    game.HandyFunctionsObj.MakeMovePrediction2(game.Data.UnitObj(unrH).Regime, game.Data.RuleVar(2), 0, game.Data.RuleVar(78), game.Data.UnitObj(unrS).X, game.Data.UnitObj(unrS).Y, game.Data.UnitObj(unrS).Map, True, True, False, True, False, False, False, False, False, False, False, 0, False, False, False, False, -1, -1, -1, -1, 0, 9999, -1, 0)
                    demand = game.EditObj.TempValue(tarmap).Value(tarx, tary)
                Else    'City
                    game.HandyFunctionsObj.MakeMovePrediction2(game.Data.UnitObj(unrH).Regime, game.Data.RuleVar(0), 0, game.Data.RuleVar(78), game.Data.UnitObj(unrS).X, game.Data.UnitObj(unrS).Y, game.Data.UnitObj(unrS).Map, True, True, False, True, False, False, False, False, False, False, False, 0, False, False, False, False, -1, -1, -1, -1, 0, 9999, -1, 0)
                    demand = game.EditObj.TempValue(tarmap).Value(tarx, tary)
                End If

            End If

            ' A flat amount is added before scaling, so even a zero-distance transfer costs
            ' something when rule variable 351 is positive. Example: demand 50 plus 5 is 55; with
            ' a unit weight of 2.5, Int(137.5) gives 137.
            demand = demand + game.Data.RuleVar(351)
            demand = Int(demand * game.HandyFunctionsObj.GetUnitWeight(unrS, True))
            STemp = demand

            ' Interdiction applies to carrier transfers always, and to city transfers only when
            ' rule variable 309 is 1; airfield transfers never take these losses.
            If theater = 1 Or (theater = 0 And game.Data.RuleVar(309) = 1) Then
                'Do transporters

                Antisupply1 = game.HandyFunctionsObj.GetAntiSupply(game.Data.UnitObj(unrH).X, game.Data.UnitObj(unrH).Y, game.Data.UnitObj(unrH).Map, tarx, tary, tarmap)
                ' The first leg's interdiction value is kept in Antisupply2, because Antisupply1
                ' is reused for the second leg. Both are needed after capacity is deducted to size
                ' transporter losses.
                Antisupply2 = Antisupply1

                ' DoDestroyRandom removes part of the transferred unit along the
                ' transporter-to-target path, and its return value becomes the reported lost
                ' quantity.
                If Antisupply1 > 0 Then
                    game.EditObj.TransferLostQty = game.HandyFunctionsObj.DoDestroyRandom(unrS, -1, Antisupply1, game.Data.UnitObj(unrH).X, game.Data.UnitObj(unrH).Y, game.Data.UnitObj(unrH).Map, tarx, tary, tarmap)
                End If
                ' The second leg runs from the transporter to the transferred unit's current hex.
                ' It is computed before the unit is moved, so it still sees the origin position.
                Antisupply1 = game.HandyFunctionsObj.GetAntiSupply(game.Data.UnitObj(unrH).X, game.Data.UnitObj(unrH).Y, game.Data.UnitObj(unrH).Map, game.Data.UnitObj(unrS).X, game.Data.UnitObj(unrS).Y, game.Data.UnitObj(unrS).Map)
                Antisupply3 = Antisupply1

                If Antisupply1 > 0 Then
                    game.EditObj.TransferLostQty = If(Antisupply2 > 0, game.EditObj.TransferLostQty, 0) + game.HandyFunctionsObj.DoDestroyRandom(unrS, -1, Antisupply1, game.Data.UnitObj(unrH).X, game.Data.UnitObj(unrH).Y, game.Data.UnitObj(unrH).Map, game.Data.UnitObj(unrS).X, game.Data.UnitObj(unrS).Y, game.Data.UnitObj(unrS).Map)
                End If
            End If


            'Update Transporter inventory
            If theater = 0 Then
                ' Capacity is reduced by the full demand, including the weight factor, and is not
                ' checked here against going below zero.
                game.Data.UnitObj(unrH).LandCap = game.Data.UnitObj(unrH).LandCap - demand
            ElseIf theater = 1 Then
                game.Data.UnitObj(unrH).NavyCap = game.Data.UnitObj(unrH).NavyCap - demand
            ElseIf theater = 2 Then
                game.Data.UnitObj(unrH).AirCap = game.Data.UnitObj(unrH).AirCap - demand
            End If

            ' Antisupply2 and Antisupply3 are locals that default to zero, so transporters are
            ' only destroyed when the interdiction block above ran with a positive value. Example:
            ' demand 137 at 20 gives Int(27.4) = 27 for that leg.
            If Antisupply2 > 0 Then
                ' This assignment sets the transporter loss count, and the second leg adds to it,
                ' so the reported total covers both legs.
                game.EditObj.TransferLostTransports = game.HandyFunctionsObj.DoDestroyTransporters(unrH, theater, Int(demand * (Antisupply2 / 100)), game.Data.UnitObj(unrH).X, game.Data.UnitObj(unrH).Y, game.Data.UnitObj(unrH).Map, tarx, tary, tarmap)
            End If
            If Antisupply3 > 0 Then
                game.EditObj.TransferLostTransports = game.EditObj.TransferLostTransports + game.HandyFunctionsObj.DoDestroyTransporters(unrH, theater, Int(demand * (Antisupply3 / 100)), game.Data.UnitObj(unrH).X, game.Data.UnitObj(unrH).Y, game.Data.UnitObj(unrH).Map, game.Data.UnitObj(unrS).X, game.Data.UnitObj(unrS).Y, game.Data.UnitObj(unrS).Map)
            End If

        End If

        'move unit
        game.Data.MapObj(game.Data.UnitObj(unrS).Map).HexObj(game.Data.UnitObj(unrS).X, game.Data.UnitObj(unrS).Y).RemoveUnitFromList(unrS)
        ' The origin coordinates are saved before being overwritten, because the recon/ZOC update
        ' and the first history entry below need the hex the unit left.
        x = game.Data.UnitObj(unrS).X
        y = game.Data.UnitObj(unrS).Y
        map = game.Data.UnitObj(unrS).Map
        game.Data.UnitObj(unrS).X = tarx
        game.Data.UnitObj(unrS).Y = tary
        game.Data.UnitObj(unrS).Map = tarmap
        game.Data.MapObj(tarmap).HexObj(tarx, tary).AddUnitToList(unrS)
        ' Recon and zone-of-control are updated from the vacated hex. This runs after the unit has
        ' been removed from that hex's list and added to the target list.
        game.HandyFunctionsObj.SetHexReconAndZOCUnitMoves(x, y, map, -1, -1, -1, game.Data.UnitObj(unrS).Regime, unrS, False, False, True)

        ' StepNr is advanced once for the transfer, and both history entries, one for the origin
        ' and one for the target, share it.
        game.Data.StepNr = game.Data.StepNr + 1
        game.HandyFunctionsObj.HistoryAddHex(x, y, map, game.Data.UnitObj(unrS).Regime, -1, -1, -1, Nothing, -1, "Strategic Transfer...", -1)
        game.HandyFunctionsObj.HistoryAddHex(tarx, tary, tarmap, game.Data.UnitObj(unrS).Regime, -1, -1, -1, Nothing, -1, "Strategic Transfer...", -1)


        ' SFCount is the highest index in SFList, so -1 means the unit has no subformations and
        ' the loop is skipped.
        If game.Data.UnitObj(unrS).SFCount > -1 Then
            'CP/Rdn readiness loss
            For i = 0 To game.Data.UnitObj(unrS).SFCount
                j = game.Data.UnitObj(unrS).SFList(i)
                ' Action points and EP are zeroed, so transferred subformations cannot act again
                ' this turn.
                game.Data.SFObj(j).Ap = 0
                game.Data.SFObj(j).EP = 0
                ' Entrenchment is reset to the minimum allowed at the target hex for the
                ' subformation's unit group, not carried over from the origin.
                game.Data.SFObj(j).CurrentEntrench = game.HandyFunctionsObj.GetMinimumEntrench(tarx, tary, tarmap, game.Data.SFTypeObj(game.Data.SFObj(j).Type).UnitGroup)
                ' Readiness is scaled by rule variable 131 as a multiplier, and MaxReadinessRule
                ' is applied to the whole unit afterwards.
                game.Data.SFObj(j).Rdn = game.Data.SFObj(j).Rdn * game.Data.RuleVar(131)
            Next i
        End If

        ' The transferred unit's own transport capacities are cleared, so it cannot itself carry
        ' another transfer after arriving.
        game.Data.UnitObj(unrS).LandCap = 0
        game.Data.UnitObj(unrS).NavyCap = 0
        game.Data.UnitObj(unrS).AirCap = 0
        game.Data.UnitObj(unrS).FreeCombatX = -1
        game.Data.UnitObj(unrS).FreeCombatY = -1
        ' The readiness cap is enforced only after the subformation readiness has been scaled.
        game.ProcessingObj.MaxReadinessRule(unrS)

        'Play card upon conquest
        If game.Data.MapObj(tarmap).HexObj(tarx, tary).CardUponConquest > -1 Then
            ' The Area coordinates are set before the card is played or queued, so the card runs
            ' with the target hex as its location.
            game.EditObj.AreaX = tarx
            game.EditObj.AreaY = tary
            game.EditObj.AreaMap = tarmap
            ' AI regimes play the conquest card at once. For a human, it is only placed in
            ' DoCardSlot for the interface to handle later.
            If game.Data.RegimeObj(game.Data.Turn).AI = True Then
                PlayCard(game.Data.MapObj(tarmap).HexObj(tarx, tary).CardUponConquest)
            Else
                game.EditObj.DoCardSlot = game.Data.MapObj(tarmap).HexObj(tarx, tary).CardUponConquest
            End If
        End If

        ' The points are charged to the regime whose turn it is, at a rate per 1000 demand with a
        ' floor of 1. CInt rounds first, then the result is multiplied. Example: demand 2600 at
        ' rate 2 gives CInt(2.6) = 3, so 6 points; demand 400 gives CInt(0.4) = 0, raised to 1.
        If game.Data.RuleVar(852) > 0 And theater = 0 And demand > 0 Then
            'AP upon transfer
            sup = Math.Max(1, Int(CInt(demand / 1000) * game.Data.RuleVar(852)))
            game.Data.RegimeObj(game.Data.Turn).RegimeSlot(game.Data.RuleVar(851)) = game.Data.RegimeObj(game.Data.Turn).RegimeSlot(game.Data.RuleVar(851)) - sup
        End If
        ' The same per-1000 charge applies to carrier transfers, using rule variables 854 for the
        ' rate and 853 for the slot. Airfield transfers are charged only by the third block.
        If game.Data.RuleVar(854) > 0 And theater = 1 And demand > 0 Then
            'FP upon transfer
            sup = Math.Max(1, Int(CInt(demand / 1000) * game.Data.RuleVar(854)))
            game.Data.RegimeObj(game.Data.Turn).RegimeSlot(game.Data.RuleVar(853)) = game.Data.RegimeObj(game.Data.Turn).RegimeSlot(game.Data.RuleVar(853)) - sup
        End If

        ' The same per-1000 charge applies to airfield transfers, using rule variables 856 for the
        ' rate and 855 for the slot.
        If game.Data.RuleVar(856) > 0 And theater = 2 And demand > 0 Then
            'IP upon transfer
            sup = Math.Max(1, Int(CInt(demand / 1000) * game.Data.RuleVar(856)))
            game.Data.RegimeObj(game.Data.Turn).RegimeSlot(game.Data.RuleVar(855)) = game.Data.RegimeObj(game.Data.Turn).RegimeSlot(game.Data.RuleVar(855)) - sup
        End If

        'Check for event
        If game.Data.RuleVar(843) > 0 Then
            ' Rule variable 843 holds an event number that is checked after every strategic
            ' transfer, with no unit or hex context passed.
            game.EventRelatedObj.DoCheckSpecificEvent((game.Data.RuleVar(843)), -1, -1, -1, -1, -1, -1, -1, -1)
        End If
        result.OK = True

        ' The production prognosis is recomputed because capacities, hex contents and regime slots
        ' may all have changed.
        LocationProductionPrognosis()

        DoStrategicTransfer = result
    End Function


    ''' <summary>
    ''' Buys research field resnr for regime regnr and pays with the cost valued for people pplnr's
    ''' PeopleGroup. Returns OK False with an error string if the pool cannot cover the cost,
    ''' leaving all state untouched. On success it marks the field as owned and fires any pending
    ''' model-improvement events for that regime's unit types.
    ''' </summary>
    Function BuyResearch(ByVal pplnr As Integer, ByVal regnr As Integer, ByVal resnr As Integer) As OrderResult

        Dim i As Integer
        Dim newregnr As Integer = regnr
        Dim result As OrderResult
        Dim pointcheck As Integer
        result = New OrderResult

        ' The price is the people group's base cost scaled by the global ResCostMod and then
        ' truncated. Example: 50 × 1.2 = 60; 50 × 1.25 gives Int(62.5) = 62.
        pointcheck = Int(game.Data.ResearchObj(resnr).PointCost(game.Data.PeopleObj(pplnr).PeopleGroup) * game.Data.ResCostMod)

        ' A CostType of -1 pays from the regime's ResPts. Any other CostType is used as an index
        ' into RegimeSlot, so that slot must exist.
        If game.Data.ResearchObj(resnr).CostType = -1 Then
            If pointcheck > game.Data.RegimeObj(regnr).ResPts Then
                result.ErrorString = "Not enough Research Pts."
                result.OK = False
                BuyResearch = result
                Exit Function
            End If
        Else
            If pointcheck > game.Data.RegimeObj(regnr).RegimeSlot(game.Data.ResearchObj(resnr).CostType) Then
                result.ErrorString = "Not enough Research Pts."
                result.OK = False
                BuyResearch = result
                Exit Function
            End If
        End If

        ' The deduction uses the same pool that the check above used, so it cannot drive that pool
        ' below zero.
        If game.Data.ResearchObj(resnr).CostType = -1 Then
            game.Data.RegimeObj(regnr).ResPts = game.Data.RegimeObj(regnr).ResPts - pointcheck
        Else
            game.Data.RegimeObj(regnr).RegimeSlot(game.Data.ResearchObj(resnr).CostType) = game.Data.RegimeObj(regnr).RegimeSlot(game.Data.ResearchObj(resnr).CostType) - pointcheck
        End If

        ' The field is marked as owned before the event loop, so event handlers run after the
        ' research is already held.
        game.Data.RegimeObj(newregnr).ResField(resnr) = True

        result.OK = True

        Dim ItemType, SFTypeID, FirstNr, SecondNr As Integer

        ' Only unit types with a model (ModelID of 0 or more) that belong to this regime are
        ' considered. FirstNr and SecondNr are always passed as 0, and ItemType and SFTypeID
        ' identify the type for the event.
        For i = 0 To game.Data.SFTypeCounter
            If game.Data.SFTypeObj(i).ModelID >= 0 And game.Data.SFTypeObj(i).ModelRegime = newregnr Then
                ItemType = game.Data.SFTypeObj(i).ModelItemType
                SFTypeID = i
                FirstNr = 0
                SecondNr = 0
                ' An event fires only when auto-improvement is on for this field, no improvement
                ' has fired yet (ModelLastState is 0), and an event number above 0 is set.
                If game.Data.SFTypeObj(i).ModelAutoImprovement(resnr) = True Then
                    If game.Data.SFTypeObj(i).ModelLastState(resnr) = 0 And (game.Data.SFTypeObj(i).ModelImproveEvent(resnr) > 0) Then
                        If game.Data.RegimeObj(newregnr).ResField(resnr) = True Then
                            game.EventRelatedObj.DoCheckSpecificEvent(game.Data.SFTypeObj(i).ModelImproveEvent(resnr), -1, -1, -1, -1, SFTypeID, FirstNr, SecondNr, ItemType)
                            ' ModelLastState is set to 1, so a later purchase of the same field
                            ' cannot fire the improvement for this unit type again.
                            game.Data.SFTypeObj(i).ModelLastState(resnr) = 1
                        End If
                    End If
                End If
            End If
        Next i
        BuyResearch = result
    End Function


    ''' <summary>
    ''' Puts regnr and onregnr at war (relation 0) and resolves the results on the map. Battles are
    ''' fought where hostile units now share a hex, and hexes are taken where they do not. Returns
    ''' OK False with "Already at war" if the pair was already at war. Otherwise it returns OK True
    ''' with ErrorString holding the number of battles fought, or an empty string if there were
    ''' none.
    ''' </summary>
    Public Function DeclareWar(ByVal regnr As Integer, ByVal onregnr As Integer, Optional ByVal HideMessage As Boolean = False, Optional ByVal Recurse As Boolean = False) As OrderResult
        Dim h, i, mapCounter, coordCounter, unitCounter, occupycounter As Integer
        Dim tempunitNr As Integer
        Dim battleCounter As Integer
        Dim myReturn As OrderResult
        Dim combatcheck As Integer
        Dim cc As Coordinate
        myReturn = New OrderResult

        ' Only the top-level call charges the war cost and drags vassals in. The recursive calls
        ' pass Recurse True, so the cascade goes only one level deep and the cost is charged once.
        If Recurse = False Then
            'war subsidy if that variable is larger than 0
            'reduce war subsidy
            If game.Data.RuleVar(818) > 0 Then
                ' The cost from rule variable 818 comes out of the declarer's research points and
                ' is clamped so ResPts never ends below zero.
                game.Data.RegimeObj(regnr).ResPts = game.Data.RegimeObj(regnr).ResPts - game.Data.RuleVar(818)
                If 0 > game.Data.RegimeObj(regnr).ResPts Then game.Data.RegimeObj(regnr).ResPts = 0
            End If

            ' Each vassal of the declarer joins the war against onregnr, and also against each of
            ' onregnr's vassals it is not yet at war with. The cascade runs even when regnr itself
            ' is already at war with onregnr.
            For h = 0 To game.Data.RegimeCounter
                'first lets make sure that all members of our uberregime if at war with us are also at war with our ally
                If game.Data.RegimeObj(h).UberRegime = regnr Then
                    If game.Data.RegimeObj(h).RegimeRel(onregnr) <> 0 Then
                        DeclareWar(h, onregnr, HideMessage, True)
                        For i = 0 To game.Data.RegimeCounter
                            If game.Data.RegimeObj(i).UberRegime = onregnr Then
                                If game.Data.RegimeObj(h).RegimeRel(i) <> 0 Then
                                    DeclareWar(h, i, HideMessage, True)
                                End If
                            End If
                        Next i
                    End If
                End If
            Next h
            ' The declarer also goes to war with each of onregnr's vassals directly.
            For i = 0 To game.Data.RegimeCounter
                If game.Data.RegimeObj(i).UberRegime = onregnr Then
                    If game.Data.RegimeObj(regnr).RegimeRel(i) <> 0 Then
                        DeclareWar(regnr, i, HideMessage, True)
                    End If
                End If
            Next i
        End If

        ' This check comes after the cascade, so an "Already at war" result can still follow
        ' vassal declarations made above.
        If game.Data.RegimeObj(regnr).RegimeRel(onregnr) = 0 Then
            myReturn.ErrorString = "Already at war"
            myReturn.OK = False
            DeclareWar = myReturn
            Exit Function
        End If

        ' Whether the two were allied must be read before the relation is overwritten, because it
        ' selects the backstab message.
        Dim wasAllied As Boolean = (game.Data.RegimeObj(regnr).RegimeRel(onregnr) = 2)

        ' Relations are kept symmetric, and any pending offers in both directions are cleared.
        game.Data.RegimeObj(regnr).RegimeRel(onregnr) = 0

        game.Data.RegimeObj(onregnr).RegimeRel(regnr) = 0

        game.Data.RegimeObj(regnr).RegimeOffer(onregnr) = 0
        game.Data.RegimeObj(onregnr).RegimeOffer(regnr) = 0

        ' HideMessage is passed down to recursive calls, so vassal declarations show a message
        ' exactly when the top-level one does.
        If HideMessage = False Then
            If wasAllied Then
                game.HandyFunctionsObj.AddMessageForAll(game.Data.RegimeObj(regnr).Name & " backstabs its ally " & game.Data.RegimeObj(onregnr).Name & " and declares war.", -1, 1, "")
            Else
                game.HandyFunctionsObj.AddMessageForAll(game.Data.RegimeObj(regnr).Name & " declares war on " & game.Data.RegimeObj(onregnr).Name, -1, 1, "")
            End If
        End If


        ' Every hex on every map is checked. Hexes not owned by the declarer are handled in the
        ' first branch, and the declarer's own hexes in the Else branch.
        For mapCounter = 0 To game.Data.MapCounter
            For i = 0 To game.Data.MapObj(mapCounter).MapWidth
                For h = 0 To game.Data.MapObj(mapCounter).MapHeight
                    ' A hex counts as enemy ground when it has no owner (Regime -1) or its owner
                    ' is at war with the declarer.
                    If game.Data.MapObj(mapCounter).HexObj(i, h).Regime <> regnr Then
                        'list hexes in enemy territory
                        combatcheck = 0
                        If game.Data.MapObj(mapCounter).HexObj(i, h).Regime > -1 Then
                            If game.Data.RegimeObj(regnr).RegimeRel(game.Data.MapObj(mapCounter).HexObj(i, h).Regime) = 0 Then
                                combatcheck = 1
                            End If
                        Else
                            combatcheck = 1
                        End If

                        'hexes with no hexregimes are by default treated as enemy
                        If combatcheck = 1 Then
                            'find an enemy unit
                            tempunitNr = -1
                            ' tempunitNr ends as the last unit in the hex whose regime is at war
                            ' with the declarer, or -1 if there is none.
                            For unitCounter = 0 To game.Data.MapObj(mapCounter).HexObj(i, h).UnitCounter
                                occupycounter = game.Data.MapObj(mapCounter).HexObj(i, h).UnitList(unitCounter)
                                If regnr <> game.Data.UnitObj(occupycounter).Regime Then
                                    If game.Data.RegimeObj(regnr).RegimeRel(game.Data.UnitObj(occupycounter).Regime) = 0 Then tempunitNr = occupycounter
                                End If
                            Next unitCounter

                            ' Only the first declarer unit found in the hex decides what happens.
                            ' Both outcomes leave the loop, so each hex gets at most one battle or
                            ' one seizure.
                            For coordCounter = 0 To game.Data.MapObj(mapCounter).HexObj(i, h).UnitCounter
                                occupycounter = game.Data.MapObj(mapCounter).HexObj(i, h).UnitList(coordCounter)
                                If game.Data.UnitObj(occupycounter).Regime = regnr Then
                                    ' A battle needs an enemy that is both visible to the declarer
                                    ' and at war with it. If either condition fails, the
                                    ' declarer's unit takes the hex instead.
                                    If game.HandyFunctionsObj.VisibleEnemyUnitsInHex(i, h, mapCounter, regnr, True, False, False) = True And tempunitNr > -1 Then
                                        'do battle
                                        game.TempCombat = New CombatClass(game)
                                        cc = New Coordinate
                                        cc.x = i
                                        cc.y = h
                                        cc.map = mapCounter
                                        game.EditObj.TempUnitList = New UnitList
                                        ' find all units and add them
                                        For unitCounter = 0 To game.Data.MapObj(mapCounter).HexObj(i, h).UnitCounter
                                            occupycounter = game.Data.MapObj(mapCounter).HexObj(i, h).UnitList(unitCounter)
                                            If regnr = game.Data.UnitObj(occupycounter).Regime Then
                                                If game.Data.RegimeObj(game.Data.UnitObj(occupycounter).Regime).RegimeRel(game.Data.UnitObj(tempunitNr).Regime) = 0 Then
                                                    game.EditObj.TempUnitList.add(occupycounter, -1)
                                                End If
                                            End If
                                        Next unitCounter
                                        ' The attackers are all declarer units in the hex that are
                                        ' at war with tempunitNr's regime, and the battle is
                                        ' fought on the spot at the shared hex.
                                        game.TempCombat.Init(cc, 1, game.EditObj.TempUnitList, 31)
                                        game.TempCombat.DoBattle()
                                        game.TempCombat.EndBattle()
                                        battleCounter = battleCounter + 1
                                        ' Leaving the loop after the battle stops a second battle
                                        ' in the same hex, even if more declarer units follow in
                                        ' the list.
                                        Exit For
                                    Else
                                        ' Sea hexes are never given a new owner, but a history
                                        ' entry is still written for them.
                                        If Not game.Data.LandscapeTypeObj(game.Data.MapObj(mapCounter).HexObj(i, h).LandscapeType).IsSea = True Then game.Data.MapObj(mapCounter).HexObj(i, h).Regime = regnr
                                        game.Data.StepNr = game.Data.StepNr + 1
                                        game.HandyFunctionsObj.HistoryAddHex(i, h, mapCounter, -1, -1, -1, -1, Nothing, -1, "Hex occupied after declaration of war", -1)
                                        Exit For
                                    End If
                                End If
                            Next coordCounter
                        End If
                    Else
                        ' hex belongs to the country declaring war not the country being declared war on
                        For coordCounter = 0 To game.Data.MapObj(mapCounter).HexObj(i, h).UnitCounter
                            ' Here the declarer owns the hex, so it is the target's units standing
                            ' inside it that act. The first unit at war with the declarer triggers
                            ' either a battle or a seizure.
                            occupycounter = game.Data.MapObj(mapCounter).HexObj(i, h).UnitList(coordCounter)
                            If game.Data.RegimeObj(regnr).RegimeRel(game.Data.UnitObj(occupycounter).Regime) = 0 Then
                                ' Visibility is tested from that enemy unit's regime, so the
                                ' battle happens only if it can see the declarer's forces in the
                                ' hex.
                                If game.HandyFunctionsObj.VisibleEnemyUnitsInHex(i, h, mapCounter, game.Data.UnitObj(occupycounter).Regime, True, False, False) = True Then
                                    'do battle
                                    game.TempCombat = New CombatClass(game)
                                    cc = New Coordinate
                                    cc.x = i
                                    cc.y = h
                                    cc.map = mapCounter
                                    game.EditObj.TempUnitList = New UnitList
                                    ' find all units and add them
                                    For unitCounter = 0 To game.Data.MapObj(mapCounter).HexObj(i, h).UnitCounter
                                        occupycounter = game.Data.MapObj(mapCounter).HexObj(i, h).UnitList(unitCounter)
                                        ' The side is built from every non-declarer unit in the
                                        ' hex whose regime is at war with the declarer, so allies
                                        ' of the target can join.
                                        If regnr <> game.Data.UnitObj(occupycounter).Regime Then
                                            If game.Data.RegimeObj(game.Data.UnitObj(occupycounter).Regime).RegimeRel(regnr) = 0 Then
                                                game.EditObj.TempUnitList.add(occupycounter, -1)
                                            End If
                                        End If
                                    Next unitCounter
                                    ' This battle mirrors the other branch, with the target's side
                                    ' listed as the attacking units.
                                    game.TempCombat.Init(cc, 1, game.EditObj.TempUnitList, 31)
                                    game.TempCombat.DoBattle()
                                    game.TempCombat.EndBattle()
                                    battleCounter = battleCounter + 1
                                    Exit For
                                Else
                                    ' With no visible opposition, the hex passes to the enemy
                                    ' unit's regime unless it is sea.
                                    If Not game.Data.LandscapeTypeObj(game.Data.MapObj(mapCounter).HexObj(i, h).LandscapeType).IsSea = True Then game.Data.MapObj(mapCounter).HexObj(i, h).Regime = game.Data.UnitObj(occupycounter).Regime
                                    game.Data.StepNr = game.Data.StepNr + 1
                                    game.HandyFunctionsObj.HistoryAddHex(i, h, mapCounter, -1, -1, -1, -1, Nothing, -1, "Hex occupied after declaration of war", -1)
                                    Exit For
                                End If
                            End If
                        Next coordCounter
                    End If
                Next h
            Next i
        Next mapCounter

        ' After all battles and seizures, zone-of-control conquest is applied to every hex for
        ' every regime, so ownership reflects the new war state.
        For mapCounter = 0 To game.Data.MapCounter
            For coordCounter = 0 To game.Data.MapObj(mapCounter).MapWidth
                For unitCounter = 0 To game.Data.MapObj(mapCounter).MapHeight
                    For regnr = 0 To game.Data.RegimeCounter
                        game.HandyFunctionsObj.DoZOCConquest(coordCounter, unitCounter, mapCounter, regnr)
                    Next regnr
                Next unitCounter
            Next coordCounter
        Next mapCounter

        ' Str adds a leading space before positive numbers, and Trim removes it, so three battles
        ' give "3".
        If battleCounter > 0 Then
            myReturn.ErrorString = Trim(Str(battleCounter))
        Else
            myReturn.ErrorString = ""
        End If
        myReturn.OK = True
        DeclareWar = myReturn
    End Function

    ''' <summary>
    ''' Sets the relation between regnr and onregnr to peace (1) in both directions and clears
    ''' pending offers. It first extends the peace to vassals exactly as DeclareWar does. It returns
    ''' OK False with "Already at peace" if the pair is already at peace. No hexes or units are
    ''' changed.
    ''' </summary>
    Public Function MakePeace(ByVal regnr As Integer, ByVal onregnr As Integer, Optional ByVal HideMessage As Boolean = False, Optional ByVal Recurse As Boolean = False) As OrderResult
        Dim myReturn As OrderResult
        myReturn = New OrderResult

        Dim temploop As Integer
        Dim tempvar As Integer

        ' Vassals of regnr make peace with onregnr and with onregnr's vassals, and regnr makes
        ' peace with onregnr's vassals. The recursive calls pass Recurse True, so they do not
        ' cascade again.
        If Recurse = False Then
            For temploop = 0 To game.Data.RegimeCounter
                If game.Data.RegimeObj(temploop).UberRegime = regnr Then
                    If game.Data.RegimeObj(temploop).RegimeRel(onregnr) <> 1 Then
                        MakePeace(temploop, onregnr, HideMessage, True)
                        For tempvar = 0 To game.Data.RegimeCounter
                            If game.Data.RegimeObj(tempvar).UberRegime = onregnr Then
                                If game.Data.RegimeObj(temploop).RegimeRel(tempvar) <> 1 Then
                                    MakePeace(temploop, tempvar, HideMessage, True)
                                End If
                            End If
                        Next tempvar
                    End If
                End If
            Next temploop
            For temploop = 0 To game.Data.RegimeCounter
                If game.Data.RegimeObj(temploop).UberRegime = onregnr Then
                    If game.Data.RegimeObj(regnr).RegimeRel(temploop) <> 1 Then
                        MakePeace(regnr, temploop, HideMessage, True)

                    End If
                End If
            Next temploop
        End If


        ' The check comes after the cascade, so vassals can be brought to peace even when the
        ' top-level pair already was.
        If game.Data.RegimeObj(regnr).RegimeRel(onregnr) = 1 Then
            myReturn.ErrorString = "Already at peace"
            myReturn.OK = False
            MakePeace = myReturn
            Exit Function
        End If

        If HideMessage = False Then game.HandyFunctionsObj.AddMessageForAll(game.Data.RegimeObj(regnr).Name & " makes peace with " & game.Data.RegimeObj(onregnr).Name, -1, 1, "")

        ' Both directions are written so the relation stays symmetric. A former alliance is also
        ' replaced by 1 here.
        game.Data.RegimeObj(regnr).RegimeRel(onregnr) = 1
        game.Data.RegimeObj(onregnr).RegimeRel(regnr) = 1

        game.Data.RegimeObj(regnr).RegimeOffer(onregnr) = 0
        game.Data.RegimeObj(onregnr).RegimeOffer(regnr) = 0

        myReturn.OK = True
        MakePeace = myReturn
    End Function

    ''' <summary>
    ''' Sets the relation to alliance (2) in both directions, after first extending it to both
    ''' sides' vassals in the same one-level cascade used for war and peace. It returns OK False
    ''' with "Already Allied" if the pair is already allied. This can turn an existing war straight
    ''' into an alliance.
    ''' </summary>
    Public Function MakeAlliance(ByVal regnr As Integer, ByVal onregnr As Integer, Optional ByVal HideMessage As Boolean = False, Optional ByVal recurse As Boolean = False) As OrderResult
        Dim myReturn As OrderResult
        myReturn = New OrderResult

        Dim h As Integer

        ' Only the top-level call cascades, and vassals that already hold relation 2 with the
        ' relevant regime are skipped.
        If recurse = False Then

            Dim occupygraph As Integer


            For occupygraph = 0 To game.Data.RegimeCounter
                If game.Data.RegimeObj(occupygraph).UberRegime = regnr Then
                    If game.Data.RegimeObj(occupygraph).RegimeRel(onregnr) <> 2 Then
                        MakeAlliance(occupygraph, onregnr, HideMessage, True)
                        For h = 0 To game.Data.RegimeCounter
                            If game.Data.RegimeObj(h).UberRegime = onregnr Then
                                If game.Data.RegimeObj(occupygraph).RegimeRel(h) <> 2 Then
                                    MakeAlliance(occupygraph, h, HideMessage, True)
                                End If
                            End If
                        Next h
                    End If
                End If
            Next occupygraph
            For occupygraph = 0 To game.Data.RegimeCounter
                If game.Data.RegimeObj(occupygraph).UberRegime = onregnr Then
                    If game.Data.RegimeObj(regnr).RegimeRel(occupygraph) <> 2 Then
                        MakeAlliance(regnr, occupygraph, HideMessage, True)
                    End If
                End If
            Next occupygraph
        End If

        ' This check runs after the vassal alliances are made, so they are formed even when the
        ' top-level pair was already allied.
        If game.Data.RegimeObj(regnr).RegimeRel(onregnr) = 2 Then
            myReturn.ErrorString = "Already Allied"
            myReturn.OK = False
            MakeAlliance = myReturn
            Exit Function
        End If

        If HideMessage = False Then game.HandyFunctionsObj.AddMessageForAll(game.Data.RegimeObj(regnr).Name & " makes alliance with " & game.Data.RegimeObj(onregnr).Name, -1, 1, "")

        ' The relation is written in both directions, and both pending offers are cleared as in
        ' the other relation changes.
        game.Data.RegimeObj(regnr).RegimeRel(onregnr) = 2
        game.Data.RegimeObj(onregnr).RegimeRel(regnr) = 2

        game.Data.RegimeObj(regnr).RegimeOffer(onregnr) = 0
        game.Data.RegimeObj(onregnr).RegimeOffer(regnr) = 0

        myReturn.OK = True
        MakeAlliance = myReturn
    End Function


End Class
