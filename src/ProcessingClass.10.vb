Partial Public Class ProcessingClass
    ''' <summary>
    ''' Moves Qty of subformation SfNr, or Qty supply points when SfNr is -2, from unit unr to unit
    ''' unrT. The steps run in a fixed order: predict the movement cost, roll interdiction losses,
    ''' move the troops or supply, adjust experience, record history, charge HQ capacity or fuel and
    ''' pollution, then clamp the source's capacities. When MoveMatrixDone is True, the caller must
    ''' already have left a valid prediction from the source in EditObj.TempValue. The method always
    ''' returns an OrderResult with OK set to True.
    ''' </summary>
    Function DoTransfer(ByVal unr As Integer, ByVal unrT As Integer, ByVal theater As Integer, ByVal SfNr As Integer, ByVal Qty As Integer, Optional ByVal OwnPower As Boolean = False, Optional ByVal AddtoHistory As Boolean = True, Optional ByVal byHQ As Integer = -1, Optional ByVal MoveMatrixDone As Boolean = False)
        'OwnPower   - transfer comes from activating  - doesn't need HQ's AP for transfer
        'byHQ       - used when AI activates an HQ
        Dim myResult As New OrderResult

        Dim movecost As Integer
        Dim movecostBase As Integer
        Dim um As Integer
        Dim vr As Integer
        Dim l As Integer
        Dim k As Integer
        Dim n As Integer
        Dim i As Integer
        Dim j As Integer
        Dim g As Integer
        Dim q As Integer
        Dim movecostbackup As Integer
        Dim ThisHQ As Integer
        Dim u As Integer, ktu As Boolean, offtroops As Integer
        Dim uc As Integer
        Dim tempClass As Integer
        Dim FuelCost As Integer

        Dim cx() As Coordinate
        ReDim cx(250)


        Dim mapTh2 As Integer
        Dim aStTh As Integer
        Dim bStTh As Integer
        Dim cStTh As Integer

        Dim TravP As Integer
        Dim SfPe As Integer
        Dim SfXp As Integer
        Dim SfRn As Integer
        Dim SfMo As Integer
        Dim SfAp As Integer
        Dim SfEP As Integer
        Dim SfOf As Integer
        Dim SfDe As Integer
        Dim SfMt As Integer
        Dim Spd As Integer
        Dim SfWe As Integer

        ' Clears the selected subformation and the three TransferLost fields, so callers read only
        ' the losses from this call.
        game.EditObj.SFSelected = -1

        ThisHQ = -1
        game.EditObj.TransferLostQty = 0
        game.EditObj.TransferLostType = -1
        game.EditObj.TransferLostTransports = 0

        ' Picks which HQ pays transport capacity. With an HQ on one side, that HQ pays; with HQs
        ' on both sides, the source pays; with no HQ, nobody pays. A byHQ value of 0 or more
        ' overrides this choice.
        If OwnPower = False Then
            If game.Data.UnitObj(unr).IsHQ = True And game.Data.UnitObj(unrT).IsHQ = False Then ThisHQ = unr
            If game.Data.UnitObj(unr).IsHQ = False And game.Data.UnitObj(unrT).IsHQ = True Then ThisHQ = unrT
            If game.Data.UnitObj(unr).IsHQ = True And game.Data.UnitObj(unrT).IsHQ = True Then ThisHQ = unr
        End If

        If byHQ > -1 Then ThisHQ = byHQ

        ' uc holds the subformation type, or -2 for supply. Later steps branch on it.
        If SfNr = -2 Then
            uc = -2
        Else
            uc = game.Data.SFObj(SfNr).Type
        End If

        ' This call gets the source hex in its first coordinate set now, and in its second set
        ' after all changes. The two calls bracket the transfer.
        game.HandyFunctionsObj.SetHexReconAndZOCUnitMoves(game.Data.UnitObj(unr).X, game.Data.UnitObj(unr).Y, game.Data.UnitObj(unr).Map, -1, -1, -1, game.Data.UnitObj(unr).Regime, unr, False, False, True)

        ' For AI turns only, a troop transfer is first priced as a move on the subformation's own
        ' AP. The prediction leaves per-hex costs in EditObj.TempValue, and the cost at the target
        ' hex is read there. If that cost is no more than the subformation's Ap, the transfer
        ' switches to own power and uses the type's theater. The theater-1 branch always reruns
        ' the prediction, whatever MoveMatrixDone says.
        If game.Data.RegimeObj(game.Data.Turn).AI = True And uc > -1 And OwnPower = False Then
            movecostbackup = 9999
            If game.Data.SFTypeObj(game.Data.SFObj(SfNr).Type).Theater = 2 Then
                If MoveMatrixDone = False Then
                    game.HandyFunctionsObj.MakeMovePrediction2(game.Data.UnitObj(unr).Regime, game.Data.SFTypeObj(uc).MoveType, 2, game.Data.SFObj(SfNr).Ap, game.Data.UnitObj(unr).X, game.Data.UnitObj(unr).Y, game.Data.UnitObj(unr).Map, False, True, False, False, False, False, False, True, False, False, False, 0, False, False, False, False, -1, -1, -1, -1, 0, 9999, -1, 0)
                End If
                movecostbackup = game.EditObj.TempValue(game.Data.UnitObj(unrT).Map).Value(game.Data.UnitObj(unrT).X, game.Data.UnitObj(unrT).Y)
            ElseIf game.Data.SFTypeObj(game.Data.SFObj(SfNr).Type).Theater = 1 Then
                game.HandyFunctionsObj.MakeMovePrediction2(game.Data.UnitObj(unr).Regime, game.Data.SFTypeObj(uc).MoveType, 1, game.Data.SFObj(SfNr).Ap, game.Data.UnitObj(unr).X, game.Data.UnitObj(unr).Y, game.Data.UnitObj(unr).Map, False, True, False, False, False, False, False, True, False, False, False, 0, False, False, False, False, -1, -1, -1, -1, 0, 9999, -1, 0)
                movecostbackup = game.EditObj.TempValue(game.Data.UnitObj(unrT).Map).Value(game.Data.UnitObj(unrT).X, game.Data.UnitObj(unrT).Y)
            Else
                If MoveMatrixDone = False Then
                    game.HandyFunctionsObj.MakeMovePrediction2(game.Data.UnitObj(unr).Regime, game.Data.SFTypeObj(uc).MoveType, game.Data.SFTypeObj(uc).Theater, game.Data.SFObj(SfNr).Ap, game.Data.UnitObj(unr).X, game.Data.UnitObj(unr).Y, game.Data.UnitObj(unr).Map, True, True, False, True, False, False, False, False, False, False, False, 0, False, False, False, False, -1, -1, -1, -1, 0, 9999, -1, 0)
                End If
                movecostbackup = game.EditObj.TempValue(game.Data.UnitObj(unrT).Map).Value(game.Data.UnitObj(unrT).X, game.Data.UnitObj(unrT).Y)
            End If
            If movecostbackup <= game.Data.SFObj(SfNr).Ap Then
                OwnPower = True
                theater = game.Data.SFTypeObj(uc).Theater
            End If
        End If

        ' For HQ-carried transfers, the prediction uses a move type from RuleVar(1), (2) or (0),
        ' depending on theater, with an AP budget of RuleVar(78). The cost is read at the target
        ' hex. When byHQ equals unrT, it is read at the source unit's hex instead.
        If OwnPower = False Then
            If theater = 1 Then
                If MoveMatrixDone = False Then
                    game.HandyFunctionsObj.MakeMovePrediction2(game.Data.UnitObj(unr).Regime, game.Data.RuleVar(1), 1, game.Data.RuleVar(78), game.Data.UnitObj(unr).X, game.Data.UnitObj(unr).Y, game.Data.UnitObj(unr).Map, False, True, False, True, False, False, False, False, False, False, False, 0, False, False, False, False, -1, -1, -1, -1, 0, 9999, -1, 0)
                End If
                If byHQ = unrT Then
                    movecostbackup = game.EditObj.TempValue(game.Data.UnitObj(unr).Map).Value(game.Data.UnitObj(unr).X, game.Data.UnitObj(unr).Y)
                Else
                    movecostbackup = game.EditObj.TempValue(game.Data.UnitObj(unrT).Map).Value(game.Data.UnitObj(unrT).X, game.Data.UnitObj(unrT).Y)
                End If
            ElseIf theater = 2 Then
                If MoveMatrixDone = False Then
                    game.HandyFunctionsObj.MakeMovePrediction2(game.Data.UnitObj(unr).Regime, game.Data.RuleVar(2), 0, game.Data.RuleVar(78), game.Data.UnitObj(unr).X, game.Data.UnitObj(unr).Y, game.Data.UnitObj(unr).Map, True, True, False, True, False, False, False, False, False, False, False, 0, False, False, False, False, -1, -1, -1, -1, 0, 9999, -1, 0)
                End If
                If byHQ = unrT Then
                    movecostbackup = game.EditObj.TempValue(game.Data.UnitObj(unr).Map).Value(game.Data.UnitObj(unr).X, game.Data.UnitObj(unr).Y)
                Else
                    movecostbackup = game.EditObj.TempValue(game.Data.UnitObj(unrT).Map).Value(game.Data.UnitObj(unrT).X, game.Data.UnitObj(unrT).Y)
                End If
            Else
                If MoveMatrixDone = False Then
                    game.HandyFunctionsObj.MakeMovePrediction2(game.Data.UnitObj(unr).Regime, game.Data.RuleVar(0), 0, game.Data.RuleVar(78), game.Data.UnitObj(unr).X, game.Data.UnitObj(unr).Y, game.Data.UnitObj(unr).Map, True, True, False, True, False, False, False, False, False, False, False, 0, False, False, False, False, -1, -1, -1, -1, 0, 9999, -1, 0)
                End If
                movecostbackup = game.EditObj.TempValue(game.Data.UnitObj(unrT).Map).Value(game.Data.UnitObj(unrT).X, game.Data.UnitObj(unrT).Y)
            End If
        Else
            ' An own-power move always reruns the prediction with the type's own move type and Ap,
            ' and also passes uc and Qty. Later fuel costing reads this fresh TempValue.
            theater = game.Data.SFTypeObj(uc).Theater
            If theater = 2 Then
                game.HandyFunctionsObj.MakeMovePrediction2(game.Data.UnitObj(unr).Regime, game.Data.SFTypeObj(uc).MoveType, 2, game.Data.SFObj(SfNr).Ap, game.Data.UnitObj(unr).X, game.Data.UnitObj(unr).Y, game.Data.UnitObj(unr).Map, False, True, False, False, False, False, False, True, False, False, False, 0, False, False, False, False, -1, -1, -1, -1, 0, 9999, uc, Qty)
                movecostbackup = game.EditObj.TempValue(game.Data.UnitObj(unrT).Map).Value(game.Data.UnitObj(unrT).X, game.Data.UnitObj(unrT).Y)
            Else
                game.HandyFunctionsObj.MakeMovePrediction2(game.Data.UnitObj(unr).Regime, game.Data.SFTypeObj(uc).MoveType, game.Data.SFTypeObj(uc).Theater, game.Data.SFObj(SfNr).Ap, game.Data.UnitObj(unr).X, game.Data.UnitObj(unr).Y, game.Data.UnitObj(unr).Map, True, True, False, True, False, False, False, False, False, False, False, 0, False, False, False, False, -1, -1, -1, -1, 0, 9999, uc, Qty)
                movecostbackup = game.EditObj.TempValue(game.Data.UnitObj(unrT).Map).Value(game.Data.UnitObj(unrT).X, game.Data.UnitObj(unrT).Y)
            End If
        End If

        ' um is used as a percentage along the path between the two hexes. For example, um = 30
        ' means a 30% loss rate.
        um = game.HandyFunctionsObj.GetAntiSupply(game.Data.UnitObj(unr).X, game.Data.UnitObj(unr).Y, game.Data.UnitObj(unr).Map, game.Data.UnitObj(unrT).X, game.Data.UnitObj(unrT).Y, game.Data.UnitObj(unrT).Map)

        If um > 0 And OwnPower = False Then
            ' In VB, And binds tighter than Or. This test therefore reads: supply, or naval, or
            ' (land and RuleVar(309) = 1). Air transfers never roll losses here.
            If SfNr = -2 Or theater = 1 Or theater = 0 And game.Data.RuleVar(309) = 1 Then
                ' Lost amount with random rounding. For example, Qty 7 and um 30 give 2.1, so n =
                ' 2. The fraction 0.1 is nonzero, so n becomes 3 with a 30% chance (the chance is
                ' um/100, not the fraction).
                n = Int(Qty * (um / 100))
                If ((Qty * (um / 100)) Mod 1) > 0 Then
                    If Rnd() < um / 100 Then
                        n += 1
                    End If
                End If

                ' k is the number that arrives. The source still loses the full Qty.
                k = Qty - n

                If SfNr = -2 Then
                    game.HandyFunctionsObj.SetAntiSupplyKills(game.Data.UnitObj(unr).X, game.Data.UnitObj(unr).Y, game.Data.UnitObj(unr).Map, game.Data.UnitObj(unrT).X, game.Data.UnitObj(unrT).Y, game.Data.UnitObj(unrT).Map, n, 0, 0)
                Else
                    game.HandyFunctionsObj.SetAntiSupplyKills(game.Data.UnitObj(unr).X, game.Data.UnitObj(unr).Y, game.Data.UnitObj(unr).Map, game.Data.UnitObj(unrT).X, game.Data.UnitObj(unrT).Y, game.Data.UnitObj(unrT).Map, 0, game.Data.SFObj(SfNr).Type, n)
                End If
                ' Published so callers can report the loss; the type is -2 for supply.
                game.EditObj.TransferLostQty = n
                If SfNr = -2 Then
                    game.EditObj.TransferLostType = -2
                Else
                    game.EditObj.TransferLostType = game.Data.SFObj(SfNr).Type
                End If
            Else
                n = 0
                k = Qty
            End If
        Else
            n = 0
            k = Qty
        End If

        If SfNr = -2 Then
            ' Supply cost is the per-hex path cost times Qty times RuleVar(33), floored by Int. It
            ' then jumps straight to the supply branch.
            movecostbackup = Int(movecostbackup * Qty * game.Data.RuleVar(33))
            movecost = movecostbackup
            GoTo skp
        End If

        ' These are local copies of the subformation's stats. They are adjusted below and then
        ' passed to AddTroops3 for the arriving part.
        SfPe = game.Data.SFObj(SfNr).People
        SfXp = game.Data.SFObj(SfNr).Xp
        SfRn = game.Data.SFObj(SfNr).Rdn
        SfMo = game.Data.SFObj(SfNr).Mor
        SfEP = game.Data.SFObj(SfNr).EP
        SfAp = game.Data.SFObj(SfNr).Ap
        SfOf = game.Data.SFObj(SfNr).OffMod
        SfDe = game.Data.SFObj(SfNr).DefMod
        SfMt = game.Data.SFObj(SfNr).MoveType

        ' Within the same hex, the troops keep their current entrenchment, AP and EP unchanged.
        If game.Data.UnitObj(unr).X = game.Data.UnitObj(unrT).X And game.Data.UnitObj(unr).Y = game.Data.UnitObj(unrT).Y Then
            TravP = game.Data.SFObj(SfNr).CurrentEntrench
            GoTo skp2
        End If

        ' Between hexes, entrenchment becomes the target hex's minimum for the type's unit group,
        ' and EP is reset to 0.
        TravP = game.HandyFunctionsObj.GetMinimumEntrench(game.Data.UnitObj(unrT).X, game.Data.UnitObj(unrT).Y, game.Data.UnitObj(unrT).Map, game.Data.SFTypeObj(game.Data.SFObj(SfNr).Type).UnitGroup)
        SfEP = 0

        ' Own-power moves keep their remaining AP, floored at 0. HQ-carried moves arrive with 0
        ' AP.
        If OwnPower = True Then
            SfAp -= movecostbackup
            If 0 > SfAp Then SfAp = 0
            GoTo skp2
        End If
        SfAp = 0
skp2:

        Spd = game.Data.SFTypeObj(uc).Weight
        aStTh = game.Data.SFTypeObj(uc).Theater

        ' Capacity cost scales with the type's weight. For example, a path cost of 12, Qty 3 and
        ' Weight 5 give 180.
        movecost = Int(movecostbackup * Qty * Spd)

        SfWe = game.Data.UnitObj(unr).SupplyConsume

        ' A naval transfer of a naval type into a hex whose landscape is not sea costs no
        ' capacity.
        If theater = 1 And game.Data.SFTypeObj(game.Data.SFObj(SfNr).Type).Theater = 1 Then
            If game.Data.LandscapeTypeObj(game.Data.MapObj(game.Data.UnitObj(unrT).Map).HexObj(game.Data.UnitObj(unrT).X, game.Data.UnitObj(unrT).Y).LandscapeType).IsSea = False Then
                movecost = 0
            End If
        End If

        movecostBase = movecost
skp:
        If SfNr = -2 Then
            ' The target gains only the k points that survive, while the source pays the full Qty.
            game.Data.UnitObj(unrT).Supply = game.Data.UnitObj(unrT).Supply + k
            game.Data.UnitObj(unr).Supply = game.Data.UnitObj(unr).Supply - Qty

            GoTo supplyskip
        End If

        ' Totals the supply-carry capacity of every subformation in the source. This must run
        ' before RemoveTroops, so the leaving troops are still counted.
        For i = 0 To game.Data.UnitObj(unr).SFCount
            j = game.Data.UnitObj(unr).SFList(i)
            tempClass = game.Data.SFTypeObj(game.Data.SFObj(j).Type).SupplyCarry * game.Data.SFObj(j).Qty
            vr += tempClass
        Next
        Dim SuppCarry As Integer = game.Data.SFTypeObj(uc).SupplyCarry
        Dim TransSU As Integer = SuppCarry * Qty

        ' The leaving troops take a share of the source's supply in proportion to their carry
        ' capacity, capped at that capacity. For example, supply 200, vr 100 and TransSU 20 give
        ' 40, which is capped to 20. If vr is 0, u stays 0.
        If vr > 0 Then
            u = Int(game.Data.UnitObj(unr).Supply * (TransSU / vr))
        End If
        If u > TransSU Then
            u = TransSU
        End If

        ' Removes the full Qty, including any interdiction losses. Only k are added back to the
        ' target.
        game.HandyFunctionsObj.RemoveTroops(unr, uc, SfPe, Qty, SfMt)
        game.Data.UnitObj(unr).Supply = game.Data.UnitObj(unr).Supply - u

        If k > 0 Then

            ktu = False

            ' ktu marks a transfer within the same command: a shared HQ, or a direct parent-child
            ' link. It does not apply to staff types going into an HQ, or to transfers between two
            ' HQs.
            If game.Data.UnitObj(unrT).HQ = game.Data.UnitObj(unr).HQ Or game.Data.UnitObj(unr).HQ = unrT Or game.Data.UnitObj(unrT).HQ = unr Then ktu = True
            If game.Data.SFTypeObj(uc).StaffPts > 0 And game.Data.UnitObj(unrT).IsHQ = True Then ktu = False
            If game.Data.UnitObj(unr).IsHQ = True And game.Data.UnitObj(unrT).IsHQ = True Then ktu = False

            ' Within the same command, land types have their readiness scaled by RuleVar(49). They
            ' are added without any staff experience penalty.
            If ktu = True Then
                If aStTh = 0 Then SfRn = SfRn * game.Data.RuleVar(49)
                game.HandyFunctionsObj.AddTroops3(unrT, uc, SfPe, k, SfXp, SfRn, SfAp, SfMo, SfWe, TravP, SfOf, SfDe, SfMt, SfEP)
                GoTo asdadf
            End If

            ' Across commands, land readiness is scaled by RuleVar(50) instead. The receiving HQ
            ' is the target's HQ, or the target itself when it is an HQ.
            If aStTh = 0 Then SfRn = SfRn * game.Data.RuleVar(50)
            Dim havehq As Integer = -1
            Dim ascorebase As Integer = 0
            Dim dscorebase As Integer = 0

            Dim staffPoints As Integer
            Dim staffGroupCh As Integer
            Dim staffPower As Integer

            Dim GroupPowerA As Integer
            Dim GroupDefPowerA As Integer

            Dim x As Integer
            Dim SFid As Integer
            Dim Xp1 As Integer
            Dim Xp2 As Integer
            Dim Xp3 As Integer
            Dim StaffChangeMod As Single

            havehq = game.Data.UnitObj(unrT).HQ
            If game.Data.UnitObj(unrT).IsHQ = True Then havehq = unrT

            If havehq > -1 Then ascorebase = game.HandyFunctionsObj.GetStaffPercent(havehq, False, 0, 0)

            ' The experience penalty applies only on non-AI turns and only when an HQ exists.
            ' RuleVar(36) is the largest fraction of experience that can be lost.
            If havehq > -1 And game.Data.RegimeObj(game.Data.Turn).AI = False Then
                StaffChangeMod = 0

                If game.Data.SFTypeObj(uc).StaffPts > 0 And game.Data.UnitObj(unrT).IsHQ = True Then

                    'staff-points
                    dscorebase = game.HandyFunctionsObj.GetStaffPercent(havehq, False, game.Data.SFTypeObj(uc).StaffPts * k, 0)

                    ' Staff joining an HQ take the full RuleVar(36) penalty if the staff percent
                    ' stays at or below 100. They take none if it was already above 99. Between
                    ' those, they take a share. For example, a percent going from 80 to 120 gives
                    ' staffPoints 40 and staffGroupCh 20, so the penalty is RuleVar(36) × 0.5.
                    If dscorebase <= 100 Then
                        StaffChangeMod = game.Data.RuleVar(36)
                    Else
                        If ascorebase > 99 Then
                            StaffChangeMod = 0
                        Else
                            staffPoints = dscorebase - ascorebase
                            staffGroupCh = dscorebase - 100
                            StaffChangeMod = game.Data.RuleVar(36) * (1 - staffGroupCh / staffPoints)
                        End If
                    End If

                    Xp1 = SfXp
                    ' Experience is reduced with random rounding. For example, Xp 47 with a 0.1
                    ' penalty gives 42.3, which Ceiling makes 43. The draw of 0–99 divided by 100
                    ' exceeds 0.3 in 69 of 100 cases, and in those cases the result is 42.
                    SfXp = Math.Ceiling(SfXp * (1 - StaffChangeMod))
                    If (Xp1 * (1 - StaffChangeMod)) Mod 1 > 0 Then
                        If DrawMod.RandyNumber.Next(0, 100) / 100 > (Xp1 * (1 - StaffChangeMod)) Mod 1 Then SfXp -= 1
                        If 0 > SfXp Then SfXp = 0
                    End If

                ElseIf game.Data.SFTypeObj(uc).StaffPts < 1 Then
                    'power
                    staffPoints = game.HandyFunctionsObj.GetStaffPoints(havehq)
                    GroupPowerA = game.HandyFunctionsObj.GetGroupPowerPoints(havehq)

                    If game.Data.SFTypeObj(uc).Theater = 0 Then
                        GroupDefPowerA = GroupPowerA + game.Data.SFTypeObj(uc).PowerPts * k
                    Else
                        GroupDefPowerA = GroupPowerA
                    End If

                    staffPower = GroupDefPowerA - GroupPowerA
                    If GroupDefPowerA > staffPoints Then
                        staffPower = staffPower - (GroupDefPowerA - staffPoints)
                    End If

                    If staffPower > 0 And staffPoints > 0 Then
                        StaffChangeMod = staffPower / staffPoints * game.Data.RuleVar(36)
                        If game.Data.RuleVar(36) < StaffChangeMod Then StaffChangeMod = game.Data.RuleVar(36)
                    Else
                        StaffChangeMod = 0
                    End If

                    ' In this branch the penalty falls on every staff subformation already in the
                    ' HQ, using the same random rounding and a floor of 0. The arriving troops
                    ' keep their experience.
                    For x = 0 To game.Data.UnitObj(havehq).SFCount
                        SFid = game.Data.UnitObj(havehq).SFList(x)
                        If game.Data.SFTypeObj(game.Data.SFObj(SFid).Type).StaffPts > 0 Then
                            Xp3 = game.Data.SFObj(SFid).Xp
                            Xp2 = Xp3
                            Xp3 = Math.Ceiling(Xp3 * (1 - StaffChangeMod))
                            If (Xp2 * (1 - StaffChangeMod)) Mod 1 > 0 Then
                                If DrawMod.RandyNumber.Next(0, 100) / 100 > (Xp2 * (1 - StaffChangeMod)) Mod 1 Then Xp3 -= 1
                            End If
                            If 0 > Xp3 Then Xp3 = 0
                            game.Data.SFObj(SFid).Xp = Xp3
                        End If
                    Next
                End If
            End If

            game.HandyFunctionsObj.AddTroops3(unrT, uc, SfPe, k, SfXp, SfRn, SfAp, SfMo, SfWe, TravP, SfOf, SfDe, SfMt, SfEP)
asdadf:
            ' LastAP is cleared to -1 on both units, and FreeCombatX/Y on the target.
            game.Data.UnitObj(unr).LastAP = -1
            game.Data.UnitObj(unrT).LastAP = -1
            game.Data.UnitObj(unrT).FreeCombatX = -1
            game.Data.UnitObj(unrT).FreeCombatY = -1

            ' The target receives the carried supply in proportion to survivors. For example, u =
            ' 20, Qty 7 and k = 5 give about 14.3. The lost share is gone.
            game.Data.UnitObj(unrT).Supply = game.Data.UnitObj(unrT).Supply + u * (k / Qty)
        End If
        If AddtoHistory = True Then
            ' StepNr is advanced before both history entries, so they share a step. With fog of
            ' war on, the message omits type, quantity and target.
            game.Data.StepNr += 1

            Dim message As String

            If game.Data.FOWOn = True Then
                message = "Transfer"
            Else
                message = "Transferred " & Str(Qty) & "x " & game.Data.SFTypeObj(uc).Name & " to " & game.Data.UnitObj(unrT).Name & "."
            End If

            game.HandyFunctionsObj.HistoryAddHex(game.Data.UnitObj(unr).X, game.Data.UnitObj(unr).Y, game.Data.UnitObj(unr).Map, game.Data.UnitObj(unr).Regime, 2, 0, unr, Nothing, -1, message, -1)
            game.HandyFunctionsObj.HistoryAddHex(game.Data.UnitObj(unrT).X, game.Data.UnitObj(unrT).Y, game.Data.UnitObj(unrT).Map, game.Data.UnitObj(unr).Regime, 2, 0, unrT, Nothing, -1, message, -1)
        End If
supplyskip:

        ' HQ-carried transfers through interdiction also destroy transporters, scaled by movecost
        ' × um/100. The count is stored for callers.
        If OwnPower = False Then
            If um > 0 And movecost > 0 Then
                game.EditObj.TransferLostTransports = game.HandyFunctionsObj.DoDestroyTransporters(unr, theater, movecost * (um / 100), game.Data.UnitObj(unr).X, game.Data.UnitObj(unr).Y, game.Data.UnitObj(unr).Map, game.Data.UnitObj(unrT).X, game.Data.UnitObj(unrT).Y, game.Data.UnitObj(unrT).Map)
            End If

            ' The paying HQ loses movecost from the capacity pool for the transfer's theater. No
            ' lower bound is applied here.
            If ThisHQ > -1 And OwnPower = False Then
                If theater = 0 Then game.Data.UnitObj(ThisHQ).LandCap = game.Data.UnitObj(ThisHQ).LandCap - movecost
                If theater = 1 Then game.Data.UnitObj(ThisHQ).NavyCap = game.Data.UnitObj(ThisHQ).NavyCap - movecost
                If theater = 2 Then game.Data.UnitObj(ThisHQ).AirCap = game.Data.UnitObj(ThisHQ).AirCap - movecost
            End If
        End If

        l = game.Data.UnitObj(unrT).Map
        ' Own-power fuel is FuelForMove × (path cost ÷ 10), at least FuelForMove, times Qty. For
        ' example, FuelForMove 4, cost 25 and Qty 3 give 30. If the regime slot holds less than
        ' that, nothing is charged and the transfer still stands.
        If OwnPower = True Then
            If game.Data.SFTypeObj(uc).FuelForMove > 0 And game.Data.SFTypeObj(uc).FuelRegimeVar > -1 Then
                FuelCost = game.Data.SFTypeObj(uc).FuelForMove * (game.EditObj.TempValue(l).Value(game.Data.UnitObj(unrT).X, game.Data.UnitObj(unrT).Y) / 10)
                If game.Data.SFTypeObj(uc).FuelForMove > FuelCost Then FuelCost = game.Data.SFTypeObj(uc).FuelForMove
                FuelCost = FuelCost * Qty

                If game.Data.RegimeObj(game.Data.UnitObj(unr).Regime).RegimeSlot(game.Data.SFTypeObj(uc).FuelRegimeVar) >= FuelCost Then
                    game.Data.RegimeObj(game.Data.UnitObj(unr).Regime).RegimeSlot(game.Data.SFTypeObj(uc).FuelRegimeVar) = game.Data.RegimeObj(game.Data.UnitObj(unr).Regime).RegimeSlot(game.Data.SFTypeObj(uc).FuelRegimeVar) - FuelCost
                    game.Data.RegimeObj(game.Data.UnitObj(unr).Regime).TempRegimeSlotPredict(game.Data.SFTypeObj(uc).FuelRegimeVar) = game.Data.RegimeObj(game.Data.UnitObj(unr).Regime).TempRegimeSlotPredict(game.Data.SFTypeObj(uc).FuelRegimeVar) - FuelCost
                    game.Data.UnitObj(unr).FuelUsedMove = game.Data.UnitObj(unr).FuelUsedMove + FuelCost
                End If
            End If
            GoTo skip8
        End If

        Dim pollut As Integer

        If game.Data.RuleVar(852) > 0 And theater = 0 And movecost > 0 Then
            ' Assigning movecost/1000 to an Integer rounds to the nearest whole number, so 2600
            ' gives 3. The result is multiplied by the rule rate and floored at 1. It is then
            ' subtracted from the slot of the regime whose turn it is.
            Dim NewMove As Integer = movecost / 1000
            pollut = Math.Max(1, Int(NewMove * game.Data.RuleVar(852)))
            game.Data.RegimeObj(game.Data.Turn).RegimeSlot(game.Data.RuleVar(851)) -= pollut
        End If
        If game.Data.RuleVar(854) > 0 And theater = 1 And movecost > 0 Then
            Dim NewMove As Integer = movecost / 1000
            pollut = Math.Max(1, Int(NewMove * game.Data.RuleVar(854)))
            game.Data.RegimeObj(game.Data.Turn).RegimeSlot(game.Data.RuleVar(853)) -= pollut
        End If
        If game.Data.RuleVar(856) > 0 And theater = 2 And movecost > 0 Then
            Dim NewMove As Integer = movecost / 1000
            pollut = Math.Max(1, Int(NewMove * game.Data.RuleVar(856)))
            game.Data.RegimeObj(game.Data.Turn).RegimeSlot(game.Data.RuleVar(855)) -= pollut
        End If
skip8:

        ' Applied to the target after the new troops are merged.
        game.ProcessingObj.MaxReadinessRule(unrT)

        ' Recounts the source's remaining capacity: Cap of land types, Cap of naval types, and
        ' RailCap of all types. The totals start at 0. LandCap, NavyCap and AirCap are clamped
        ' down to these, so a source never keeps capacity that its departed troops provided.
        For i = 0 To game.Data.UnitObj(unr).SFCount
            j = game.Data.UnitObj(unr).SFList(i)
            g = game.Data.SFObj(j).Type
            q = game.Data.SFObj(j).Qty
            mapTh2 = game.Data.SFTypeObj(g).Theater
            If mapTh2 = 0 Then
                offtroops = offtroops + game.Data.SFTypeObj(g).Cap * q
            End If
            If mapTh2 = 1 Then
                bStTh = bStTh + game.Data.SFTypeObj(g).Cap * q
            End If
            cStTh = cStTh + game.Data.SFTypeObj(g).RailCap * q
        Next
        If game.Data.UnitObj(unr).LandCap > offtroops Then game.Data.UnitObj(unr).LandCap = offtroops
        If game.Data.UnitObj(unr).AirCap > cStTh Then game.Data.UnitObj(unr).AirCap = cStTh
        If game.Data.UnitObj(unr).NavyCap > bStTh Then game.Data.UnitObj(unr).NavyCap = bStTh

        game.HandyFunctionsObj.SetHexReconAndZOCUnitMoves(-1, -1, 0, game.Data.UnitObj(unr).X, game.Data.UnitObj(unr).Y, game.Data.UnitObj(unr).Map, game.Data.UnitObj(unr).Regime, unr, False, False, True)

        ' If RuleVar(843) is positive, it names an event to check after every transfer.
        If game.Data.RuleVar(843) > 0 Then game.EventRelatedObj.DoCheckSpecificEvent(game.Data.RuleVar(843), -1, -1, -1, -1, -1, -1, -1, -1)

        ' Refreshes the production prognosis after the unit changes. This is the method's only
        ' return path.
        LocationProductionPrognosis()
        myResult.OK = True

        Return myResult
    End Function
End Class
