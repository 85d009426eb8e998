Partial Public Class ProcessingClass

    ''' <summary>
    ''' Applies one turn of production for the regime whose turn it is, in three passes over one
    ''' SimpleList: collect eligible locations, then store each entry's HQ path cost in Data2,
    ''' interdiction percent in Data3 and a blocked flag in Data1, then build every production slot.
    ''' Building delivers output, updates remainders and records statistics. The passes must run in
    ''' this order because pass three reads only the values pass two stored per entry.
    ''' </summary>
    Sub LocationProduction()
        Dim L As Integer
        Dim LIAntiSupply As Integer
        Dim LITemp As Integer
        Dim Np As Integer
        Dim MaxLp As Integer
        Dim LILoop As Integer
        Dim LXp As Integer
        Dim X1Ratio As Single

        Dim ProdPoints As Integer

        Dim HasTheater As Integer

        Dim MaxMovePts As Integer
        Dim MaxSupport As Integer
        Dim LRegime As Integer
        Dim RX As Integer
        Dim RY As Integer
        Dim RMap As Integer
        Dim WasInHQ As Integer
        Dim CoordListObj As CoordList
        Dim RType As Integer
        Dim RNo As Integer
        Dim NewXp As Integer
        Dim RBuildList As New SimpleList()
        Dim RProduction As Integer
        Dim RTotalCost As Integer
        Dim TotalPtCost As Integer
        Dim RTotalProduced As Integer
        Dim PercentProd As Single
        Dim MaxHQSupport As Integer
        Dim CanProduceResult As CanProduceItemResult
        Dim Decrease As Boolean
        Dim KillQty1 As Integer
        Dim KillQty2 As Integer
        Dim PowerPoints1 As Integer
        Dim PowerPoints2 As Integer
        Dim GroupPowerPoints As Integer
        Dim StaffDependentPowerPts As Integer
        Dim PowerPtsPenaltyPercent As Single
        Dim RPeople As Integer
        Dim RMoveType As Integer
        Dim XpMod As Integer
        Dim RUnit As Integer

        ' Read up front for pass three; pass two rereads them for every entry because a human
        ' regime under RuleVar(312) = 1 gets MaxSupport forced to 0.
        MaxHQSupport = game.Data.RuleVar(99)
        MaxSupport = game.Data.RuleVar(3)
        RBuildList = New SimpleList()

        ' LocCounter is the last valid index, so -1 means there are no locations at all.
        If game.Data.LocCounter = -1 Then Exit Sub

        'Build a list of locations to be processed

        For L = 0 To game.Data.LocCounter
            ' Ownership comes from the regime of the hex the location stands on, not from the
            ' location record.
            LRegime = game.Data.MapObj(game.Data.LocObj(L).Map).HexObj(game.Data.LocObj(L).X, game.Data.LocObj(L).Y).Regime
            RType = game.Data.LocObj(L).Type
            ' A location qualifies when the current regime owns its hex and either it has an HQ,
            ' its type needs none, or RuleVar(332) = 1 switches off HQ-based production. So when
            ' RuleVar(332) = 0 and the type is not NoHQ, every entry has HQ > -1, which pass three
            ' relies on when it indexes UnitObj(RUnit).
            If LRegime = game.Data.Turn And (game.Data.LocObj(L).HQ > -1 Or game.Data.RuleVar(332) = 1) Then
                RBuildList.Add(L, game.Data.LocTypeObj(RType).ZOrder, 0, 0, 0, 0, 0, True)
            ElseIf LRegime = game.Data.Turn And (game.Data.LocTypeObj(game.Data.LocObj(L).Type).NoHQ Or game.Data.RuleVar(332) = 1) Then
                RBuildList.Add(L, game.Data.LocTypeObj(RType).ZOrder, 0, 0, 0, 0, 0, True)
            End If
        Next L

        If RBuildList.Counter = -1 Then Exit Sub
        ' Sorted once here; regime slot stocks are spent and checked as the production loop runs,
        ' so entry order affects which locations pass the stock check.
        RBuildList.Sort()

        'Work out antisupply and hexpath to hq

        For L = 0 To RBuildList.Counter
            RNo = RBuildList.Id(L)
            RX = game.Data.LocObj(RNo).X
            RY = game.Data.LocObj(RNo).Y
            RMap = game.Data.LocObj(RNo).Map
            RUnit = game.Data.LocObj(RNo).HQ
            LRegime = game.Data.MapObj(game.Data.LocObj(RNo).Map).HexObj(game.Data.LocObj(RNo).X, game.Data.LocObj(RNo).Y).Regime

            ' Data1 = 1 marks the entry as blocked so pass three zeroes its output; Data2 holds
            ' the path cost from the HQ and Data3 the interdiction percent.
            If RUnit > -1 And Not game.Data.LocTypeObj(game.Data.LocObj(RNo).Type).NoHQ Then
                ' An HQ with X = -1 is not on the map, so the location cannot be linked to it and
                ' builds nothing.
                If game.Data.UnitObj(RUnit).X = -1 Then
                    RBuildList.Data1(L) = 1
                Else
                    MaxHQSupport = game.Data.RuleVar(99)
                    MaxSupport = game.Data.RuleVar(3)
                    If game.Data.RegimeObj(game.Data.Turn).AI = False And game.Data.RuleVar(312) = 1 Then MaxSupport = 0
                    ' Fills game.EditObj.TempValue per hex with the movement cost from the HQ, up
                    ' to the 9999 limit passed in; it must run before TempValue is read below.
                    CoordListObj = game.HandyFunctionsObj.MakeMovePrediction2(game.Data.Turn, MaxHQSupport, 99, MaxSupport, game.Data.UnitObj(RUnit).X, game.Data.UnitObj(RUnit).Y, game.Data.UnitObj(RUnit).Map, True, True, False, True, False, False, False, False, False, False, False, 0, False, False, False, False, -1, -1, -1, -1, 0, 9999, -1, 0)
                    ' A cost under 9999 means the path reached the location; otherwise the entry
                    ' is blocked and gets 9999 as its distance, which also puts it past every
                    ' distance threshold.
                    If game.EditObj.TempValue(RMap).Value(RX, RY) < 9999 Then
                        RBuildList.Data2(L) = game.EditObj.TempValue(RMap).Value(RX, RY)
                        ' The interdiction along the HQ-to-location path, used in pass three as
                        ' the percent of units lost.
                        LIAntiSupply = game.HandyFunctionsObj.GetAntiSupply(game.Data.UnitObj(RUnit).X, game.Data.UnitObj(RUnit).Y, game.Data.UnitObj(RUnit).Map, RX, RY, RMap)
                        RBuildList.Data3(L) = LIAntiSupply
                    Else
                        RBuildList.Data1(L) = 1
                        RBuildList.Data2(L) = 9999
                    End If
                End If
            ElseIf game.Data.LocTypeObj(game.Data.LocObj(RNo).Type).NoHQ Then
                ' NoHQ types have no path, so they suffer neither a distance cut nor interdiction.
                RBuildList.Data2(L) = 0
                RBuildList.Data3(L) = 0
            Else
                If game.Data.RuleVar(332) = 1 Then
                    'if no hq based production, don't worry about it
                Else
                    ' HQ-based production is on but this location has no usable HQ, so it produces
                    ' nothing this turn.
                    RBuildList.Data1(L) = 1
                End If
            End If
        Next L

        'Work out production

        For L = 0 To RBuildList.Counter
            RNo = RBuildList.Id(L)
            RX = game.Data.LocObj(RNo).X
            RY = game.Data.LocObj(RNo).Y
            RMap = game.Data.LocObj(RNo).Map
            RUnit = game.Data.LocObj(RNo).HQ
            ' Same rule as in pass two, so the prediction below is built with the same MaxSupport.
            If game.Data.RegimeObj(game.Data.Turn).AI = False And game.Data.RuleVar(312) = 1 Then MaxSupport = 0
            WasInHQ = game.Data.LocObj(RNo).Type
            ' Rebuilds the move prediction from this location's own HQ before its slots run, so
            ' TempValue reflects this HQ rather than the last one measured in pass two.
            If game.Data.RuleVar(332) = 0 And game.Data.LocTypeObj(WasInHQ).NoHQ = False Then
                CoordListObj = game.HandyFunctionsObj.MakeMovePrediction2(game.Data.Turn, MaxHQSupport, 99, MaxSupport, game.Data.UnitObj(RUnit).X, game.Data.UnitObj(RUnit).Y, game.Data.UnitObj(RUnit).Map, True, True, False, True, False, False, False, False, False, False, False, 0, False, False, False, False, -1, -1, -1, -1, 0, 9999, -1, 0)
            End If

            ' Each location has four production slots, 0 to 3; a slot holding -1 builds nothing
            ' and is skipped entirely, remainder included.
            MaxLp = 3
            For LILoop = 0 To MaxLp
                Np = game.Data.LocObj(RNo).Production(LILoop)
                If Np > -1 Then
                    ' Beyond the RuleVar(51) distance both estimates take the first flag False;
                    ' the same threshold later decides whether the remainder accumulates or is
                    ' replaced. RProduction is the output to deliver, and ProdPoints, the estimate
                    ' with the last flag True, is what the end of the slot compares it against.
                    If RBuildList.Data2(L) > game.Data.RuleVar(51) Then
                        RProduction = Int(game.HandyFunctionsObj.GetEstimatedProduction(LILoop, RNo, False, False, False))
                        ProdPoints = Int(game.HandyFunctionsObj.GetEstimatedProduction(LILoop, RNo, False, False, True))
                    Else
                        RProduction = Int(game.HandyFunctionsObj.GetEstimatedProduction(LILoop, RNo, True, False, False))
                        ProdPoints = Int(game.HandyFunctionsObj.GetEstimatedProduction(LILoop, RNo, True, False, True))
                    End If
                    Decrease = False
                    If Np > -1 Then
                        ' If the regime may not build this item, nothing is delivered and Decrease
                        ' stops the remainder from being updated further down.
                        CanProduceResult = game.HandyFunctionsObj.CanProduceItem(RNo, game.Data.Turn, Np, -1, False, True)
                        If CanProduceResult.result = False Then
                            RProduction = 0
                            Decrease = True
                        End If
                    End If
                    ' PercentProd keeps the distance factor and is handed to AddTroops3 for troops
                    ' placed in the HQ.
                    PercentProd = 1
                    If game.Data.RuleVar(332) = 0 Then
                        ' Distance cut, tested from the furthest threshold down so only one factor
                        ' applies. Example: RProduction 10 with Data2 between RuleVar(52) and
                        ' RuleVar(53) gives 10 * 0.5 = 5; with 7 the 3.5 is converted back to
                        ' Integer by rounding to nearest with ties to even, giving 4.
                        If RBuildList.Data2(L) > game.Data.RuleVar(53) Then
                            RProduction = RProduction * 0.25
                            PercentProd = 0.25
                        ElseIf RBuildList.Data2(L) > game.Data.RuleVar(52) Then
                            RProduction = RProduction * 0.5
                            PercentProd = 0.5
                        ElseIf RBuildList.Data2(L) > game.Data.RuleVar(51) Then
                            RProduction = RProduction * 0.75
                            PercentProd = 0.75
                        End If
                    End If
                    ' Entries blocked in pass two deliver nothing, whatever their distance.
                    If RBuildList.Data1(L) = 1 Then RProduction = 0
                    RTotalCost = RProduction
                    ' RTotalCost becomes the number of item units delivered: output times the
                    ' item's Multiplier, e.g. 5 * 2 = 10.
                    If RTotalCost > 0 Then RTotalCost = RTotalCost * game.Data.ItemTypeObj(Np).Multiplier
                    ' TotalPtCost counts units lost to interdiction; it is added when the
                    ' remainder is charged, so lost units still cost production points.
                    TotalPtCost = 0

                    ' Interdiction only hits supply items and troop types whose Theater is not 1;
                    ' every other item passes through untouched.
                    If RBuildList.Data3(L) > 0 And RTotalCost <> 0 Then
                        If game.Data.ItemTypeObj(Np).IsSFType > -1 Then
                            If game.Data.SFTypeObj(game.Data.ItemTypeObj(Np).IsSFType).Theater <> 1 Then
                                KillQty1 = RTotalCost
                                ' Example: 10 units with Data3 = 25 gives Int(10 * 0.75) = 7, so 3
                                ' are lost, added to SASProdLost and passed to SetAntiSupplyKills.
                                RTotalCost = Int(RTotalCost * (1 - (RBuildList.Data3(L) / 100)))
                                ' If truncation removed nothing, a roll with probability of Data3
                                ' percent removes one unit instead.
                                If KillQty1 = RTotalCost Then
                                    If Rnd() < (RBuildList.Data3(L) / 100) Then
                                        RTotalCost = RTotalCost - 1
                                        TotalPtCost = 1
                                    End If
                                End If
                                If KillQty1 > RTotalCost Then
                                    TotalPtCost = KillQty1 - RTotalCost
                                    game.Data.RegimeObj(game.Data.Turn).SASProdLost(Np) = game.Data.RegimeObj(game.Data.Turn).SASProdLost(Np) + (KillQty1 - RTotalCost)
                                    If game.Data.ItemTypeObj(Np).IsSupply = True Then
                                        game.HandyFunctionsObj.SetAntiSupplyKills(game.Data.UnitObj(RUnit).X, game.Data.UnitObj(RUnit).Y, game.Data.UnitObj(RUnit).Map, RX, RY, RMap, KillQty1 - RTotalCost, 0, 0)
                                    End If
                                    If game.Data.ItemTypeObj(Np).IsSFType > -1 Then
                                        game.HandyFunctionsObj.SetAntiSupplyKills(game.Data.UnitObj(RUnit).X, game.Data.UnitObj(RUnit).Y, game.Data.UnitObj(RUnit).Map, RX, RY, RMap, 0, game.Data.ItemTypeObj(Np).IsSFType, KillQty1 - RTotalCost)
                                    End If
                                    KillQty1 = KillQty1
                                End If
                            End If
                        ElseIf game.Data.ItemTypeObj(Np).IsSupply Then
                            ' Same loss rule as the troop branch. Example: 3 units with Data3 = 40
                            ' gives Int(3 * 0.6) = Int(1.8) = 1, so 2 are lost.
                            KillQty1 = RTotalCost
                            RTotalCost = Int(RTotalCost * (1 - (RBuildList.Data3(L) / 100)))
                            If KillQty1 = RTotalCost Then
                                If Rnd() < (RBuildList.Data3(L) / 100) Then
                                    RTotalCost = RTotalCost - 1
                                    TotalPtCost = 1
                                End If
                            End If
                            If KillQty1 > RTotalCost Then
                                TotalPtCost = KillQty1 - RTotalCost
                                game.Data.RegimeObj(game.Data.Turn).SASProdLost(Np) = game.Data.RegimeObj(game.Data.Turn).SASProdLost(Np) + (KillQty1 - RTotalCost)
                                If game.Data.ItemTypeObj(Np).IsSupply = True Then
                                    game.HandyFunctionsObj.SetAntiSupplyKills(game.Data.UnitObj(RUnit).X, game.Data.UnitObj(RUnit).Y, game.Data.UnitObj(RUnit).Map, RX, RY, RMap, KillQty1 - RTotalCost, 0, 0)
                                End If
                                If game.Data.ItemTypeObj(Np).IsSFType > -1 Then
                                    game.HandyFunctionsObj.SetAntiSupplyKills(game.Data.UnitObj(RUnit).X, game.Data.UnitObj(RUnit).Y, game.Data.UnitObj(RUnit).Map, RX, RY, RMap, 0, game.Data.ItemTypeObj(Np).IsSFType, KillQty1 - RTotalCost)
                                End If
                                KillQty1 = KillQty1
                            End If
                        End If
                    End If

                    If RTotalCost > 0 Then
                        ' RTotalProduced makes sure the slot's units are added to the SProd
                        ' statistics only once, even when the item falls into more than one of the
                        ' categories below.
                        RTotalProduced = 0
                        ' Experience modifier of new troops, clamped to the range 0 to
                        ' RuleVar(81).
                        XpMod = 0 + game.Data.ItemTypeObj(Np).XpMod
                        If XpMod < 0 Then XpMod = 0
                        If XpMod > game.Data.RuleVar(81) Then
                            XpMod = game.Data.RuleVar(81)
                        End If
                        ' People of new troops: the location's by default, the item's PeopleMod
                        ' when that is 0 or more, or the regime's own people when PeopleMod is -2.
                        RPeople = game.Data.LocObj(RNo).People
                        If game.Data.ItemTypeObj(Np).PeopleMod > -1 Then
                            RPeople = game.Data.ItemTypeObj(Np).PeopleMod
                        End If
                        If game.Data.ItemTypeObj(Np).PeopleMod = -2 Then 'Capitol Origin
                            RPeople = game.Data.RegimeObj(game.Data.Turn).People
                        End If
                        ' Starting experience is the location people's BaseMorale toward the
                        ' regime people's group, and it ignores the RPeople override chosen above.
                        NewXp = game.Data.PeopleObj(game.Data.LocObj(RNo).People).BaseMorale(game.Data.PeopleObj(game.Data.RegimeObj(game.Data.Turn).People).PeopleGroup)
                        RMoveType = game.Data.ItemTypeObj(Np).MoveTypeMod

                        ' Regime slot items add their units straight to that regime slot, and this
                        ' runs for NoHQ locations as well.
                        If game.Data.ItemTypeObj(Np).IsRegimeSlot > -1 Then
                            game.Data.RegimeObj(game.Data.Turn).RegimeSlot(game.Data.ItemTypeObj(Np).IsRegimeSlot) = game.Data.RegimeObj(game.Data.Turn).RegimeSlot(game.Data.ItemTypeObj(Np).IsRegimeSlot) + RTotalCost
                            If RTotalProduced = 0 Then
                                game.Data.RegimeObj(LRegime).SProd(Np, game.Data.Round) = game.Data.RegimeObj(LRegime).SProd(Np, game.Data.Round) + RTotalCost
                                RTotalProduced = 1
                            End If
                        End If
                        ' Research points from NoHQ locations are credited here, because the HQ
                        ' branch below is skipped for them.
                        If game.Data.LocTypeObj(WasInHQ).NoHQ = True And game.Data.ItemTypeObj(Np).IsResPt = True Then
                            game.Data.RegimeObj(game.Data.Turn).ResPts = game.Data.RegimeObj(game.Data.Turn).ResPts + RTotalCost
                            If RTotalProduced = 0 Then
                                game.Data.RegimeObj(LRegime).SProd(Np, game.Data.Round) = game.Data.RegimeObj(LRegime).SProd(Np, game.Data.Round) + RTotalCost
                                RTotalProduced = 1
                            End If
                        End If
                        ' An item can consume up to five regime slots at RegimeSlotsCostQty per
                        ' delivered unit; e.g. 4 units at quantity 3 take 12. The deduction is
                        ' made without a stock check; the stock check further down only decides
                        ' whether the remainder is updated.
                        For LIAntiSupply = 0 To 4
                            If game.Data.ItemTypeObj(Np).RegimeSlotsCost(LIAntiSupply) > -1 Then
                                game.Data.RegimeObj(game.Data.Turn).RegimeSlot(game.Data.ItemTypeObj(Np).RegimeSlotsCost(LIAntiSupply)) = game.Data.RegimeObj(game.Data.Turn).RegimeSlot(game.Data.ItemTypeObj(Np).RegimeSlotsCost(LIAntiSupply)) - (RTotalCost * game.Data.ItemTypeObj(Np).RegimeSlotsCostQty(LIAntiSupply))
                            End If
                        Next LIAntiSupply

                        ' Only HQ-linked locations deliver supply, HQ-route research points and
                        ' troops.
                        If game.Data.LocTypeObj(WasInHQ).NoHQ = False Then
                            If game.Data.ItemTypeObj(Np).IsSupply = True Then
                                game.Data.UnitObj(RUnit).Supply = game.Data.UnitObj(RUnit).Supply + RTotalCost
                                game.Data.UnitObj(RUnit).SupplyIn = game.Data.UnitObj(RUnit).SupplyIn + RTotalCost
                                If RTotalProduced = 0 Then
                                    game.Data.RegimeObj(LRegime).SProd(Np, game.Data.Round) = game.Data.RegimeObj(LRegime).SProd(Np, game.Data.Round) + RTotalCost
                                    RTotalProduced = 1
                                End If
                            ElseIf game.Data.ItemTypeObj(Np).IsResPt Then
                                game.Data.RegimeObj(game.Data.Turn).ResPts = game.Data.RegimeObj(game.Data.Turn).ResPts + RTotalCost
                                If RTotalProduced = 0 Then
                                    game.Data.RegimeObj(LRegime).SProd(Np, game.Data.Round) = game.Data.RegimeObj(LRegime).SProd(Np, game.Data.Round) + RTotalCost
                                    RTotalProduced = 1
                                End If
                            ElseIf game.Data.ItemTypeObj(Np).IsSFType > -1 Then
                                ' With HQ-based production troops go into the HQ or, for Theater 1
                                ' types built away from it, into a unit at the location; with
                                ' RuleVar(332) = 1 they go into any fitting unit at the location.
                                If game.Data.RuleVar(332) = 0 Then
                                    MaxMovePts = game.HandyFunctionsObj.GetPowerPtsAbsolute(RUnit, True, True)
                                    If game.Data.SFTypeObj(game.Data.ItemTypeObj(Np).IsSFType).Theater = 0 Then
                                        ' For human regimes, newly built Theater 0 troops can cost
                                        ' the HQ's staff subformations experience.
                                        If game.Data.SFTypeObj(game.Data.ItemTypeObj(Np).IsSFType).StaffPts < 1 And game.Data.RegimeObj(game.Data.Turn).AI = False Then
                                            HasTheater = game.Data.ItemTypeObj(Np).IsSFType
                                            PowerPoints1 = game.HandyFunctionsObj.GetStaffPoints(RUnit)
                                            GroupPowerPoints = game.HandyFunctionsObj.GetGroupPowerPoints(RUnit)
                                            If game.Data.SFTypeObj(HasTheater).Theater = 0 Then
                                                ' PowerPoints1 is the HQ's staff points and
                                                ' PowerPoints2 the group's power after the new
                                                ' units, e.g. group 90 plus 5 units at 4 points each
                                                ' gives 110.
                                                PowerPoints2 = GroupPowerPoints + (game.Data.SFTypeObj(HasTheater).PowerPts * RTotalCost)
                                            Else
                                                PowerPoints2 = GroupPowerPoints
                                            End If
                                            ' Starts as the power being added and is reduced by
                                            ' any excess over the staff points: with staff 100, 20
                                            ' added and a total of 110 it becomes 20 - 10 = 10.
                                            StaffDependentPowerPts = PowerPoints2 - GroupPowerPoints
                                            If PowerPoints2 > PowerPoints1 Then
                                                StaffDependentPowerPts = StaffDependentPowerPts - (PowerPoints2 - PowerPoints1)
                                            End If
                                            If StaffDependentPowerPts > 0 And PowerPoints1 > 0 Then
                                                ' Penalty fraction = added power / staff points *
                                                ' RuleVar(36), capped at RuleVar(36); with 10 and
                                                ' 100 it is 0.1 times RuleVar(36). Nothing added or
                                                ' no staff points means no penalty, which also
                                                ' avoids dividing by zero.
                                                PowerPtsPenaltyPercent = (StaffDependentPowerPts / PowerPoints1) * game.Data.RuleVar(36)
                                                If game.Data.RuleVar(36) < PowerPtsPenaltyPercent Then PowerPtsPenaltyPercent = game.Data.RuleVar(36)
                                            Else
                                                PowerPtsPenaltyPercent = 0
                                            End If
                                            ' Only subformations whose type has staff points lose
                                            ' experience.
                                            For LIAntiSupply = 0 To game.Data.UnitObj(RUnit).SFCount
                                                LITemp = game.Data.UnitObj(RUnit).SFList(LIAntiSupply)
                                                If game.Data.SFTypeObj(game.Data.SFObj(LITemp).Type).StaffPts > 0 Then
                                                    LXp = game.Data.SFObj(LITemp).Xp
                                                    KillQty2 = LXp
                                                    ' Stochastic rounding: Xp 45 at penalty 0.1 gives
                                                    ' 40.5, Ceiling 41 and fractional part 0.5; a
                                                    ' RandyNumber draw of 0.00 to 0.99 above 0.5 drops
                                                    ' it to 40, so it rounds down about half the time.
                                                    ' Whole results stay as they are, and the value is
                                                    ' floored at 0.
                                                    LXp = Math.Ceiling(LXp * (1 - PowerPtsPenaltyPercent))
                                                    X1Ratio = (KillQty2 * (1 - PowerPtsPenaltyPercent)) Mod 1
                                                    If X1Ratio > 0 Then
                                                        If RandyNumber.Next(0, 100) / 100 > X1Ratio Then
                                                            LXp = LXp - 1
                                                        End If
                                                    End If
                                                    If 0 > LXp Then LXp = 0
                                                    game.Data.SFObj(LITemp).Xp = LXp
                                                End If
                                            Next LIAntiSupply
                                        End If
                                    End If
                                    ' Theater 1 troops built away from the HQ's hex need a unit at
                                    ' the location; when none is found the slot delivers nothing
                                    ' but is still recorded in SProd with 0.
                                    If game.Data.SFTypeObj(game.Data.ItemTypeObj(Np).IsSFType).Theater = 1 And (game.Data.LocObj(RNo).X <> game.Data.UnitObj(RUnit).X Or game.Data.LocObj(RNo).Y <> game.Data.UnitObj(RUnit).Y) Then
                                        LIAntiSupply = game.HandyFunctionsObj.GetNavyUnitForProduction(game.Data.LocObj(RNo).X, game.Data.LocObj(RNo).Y, game.Data.LocObj(RNo).Map, game.Data.ItemTypeObj(Np).IsSFType, game.Data.LocObj(RNo).People, RMoveType)
                                        If LIAntiSupply > -1 Then
                                            game.HandyFunctionsObj.AddTroops3(LIAntiSupply, game.Data.ItemTypeObj(Np).IsSFType, RPeople, RTotalCost, XpMod, 100, 0, NewXp, -1, 0, 0, 0, RMoveType, 0)
                                            If game.Data.RegimeObj(game.Data.Turn).AI = True Then
                                                ' AI regimes also receive the supply the new units
                                                ' can carry, SupplyCarry per unit.
                                                game.Data.UnitObj(LIAntiSupply).Supply = game.Data.UnitObj(LIAntiSupply).Supply + (game.Data.SFTypeObj(game.Data.ItemTypeObj(Np).IsSFType).SupplyCarry * RTotalCost)
                                            End If
                                            If RTotalProduced = 0 Then
                                                game.Data.RegimeObj(LRegime).SProd(Np, game.Data.Round) = game.Data.RegimeObj(LRegime).SProd(Np, game.Data.Round) + RTotalCost
                                                RTotalProduced = 1
                                            End If
                                        Else
                                            RProduction = 0
                                            RTotalCost = 0
                                            If RTotalProduced = 0 Then
                                                game.Data.RegimeObj(LRegime).SProd(Np, game.Data.Round) = game.Data.RegimeObj(LRegime).SProd(Np, game.Data.Round) + RTotalCost
                                                RTotalProduced = 1
                                            End If
                                        End If
                                    Else
                                        If game.Data.RegimeObj(game.Data.Turn).AI = True Then
                                            game.Data.UnitObj(RUnit).Supply = game.Data.UnitObj(RUnit).Supply + (game.Data.SFTypeObj(game.Data.ItemTypeObj(Np).IsSFType).SupplyCarry * RTotalCost)
                                        End If
                                        If game.Data.SFTypeObj(game.Data.ItemTypeObj(Np).IsSFType).Theater = 2 Then
                                            game.Data.UnitObj(RUnit).SOInterceptRdnStop = 100
                                        End If
                                        ' Troops placed in the HQ pass 100 * PercentProd, e.g. 50
                                        ' at the half distance factor, where troops sent to other
                                        ' units pass a flat 100.
                                        game.HandyFunctionsObj.AddTroops3(RUnit, game.Data.ItemTypeObj(Np).IsSFType, RPeople, RTotalCost, XpMod, 100 * PercentProd, 0, NewXp, -1, 0, 0, 0, RMoveType, 0)
                                        If RTotalProduced = 0 Then
                                            game.Data.RegimeObj(LRegime).SProd(Np, game.Data.Round) = game.Data.RegimeObj(LRegime).SProd(Np, game.Data.Round) + RTotalCost
                                            RTotalProduced = 1
                                        End If
                                    End If
                                Else
                                    ' Without HQ-based production a fitting unit at the location
                                    ' takes the troops; if none is found nothing is delivered.
                                    LIAntiSupply = game.HandyFunctionsObj.GetAnyUnitForProduction(game.Data.LocObj(RNo).X, game.Data.LocObj(RNo).Y, game.Data.LocObj(RNo).Map, game.Data.ItemTypeObj(Np).IsSFType, game.Data.LocObj(RNo).People, RMoveType)
                                    If LIAntiSupply > -1 Then
                                        game.HandyFunctionsObj.AddTroops3(LIAntiSupply, game.Data.ItemTypeObj(Np).IsSFType, RPeople, RTotalCost, XpMod, 100, 0, NewXp, -1, 0, 0, 0, RMoveType, 0)
                                        If game.Data.RegimeObj(game.Data.Turn).AI = True Then
                                            game.Data.UnitObj(LIAntiSupply).Supply = game.Data.UnitObj(LIAntiSupply).Supply + (game.Data.SFTypeObj(game.Data.ItemTypeObj(Np).IsSFType).SupplyCarry * RTotalCost)
                                        End If
                                        If RTotalProduced = 0 Then
                                            game.Data.RegimeObj(LRegime).SProd(Np, game.Data.Round) = game.Data.RegimeObj(LRegime).SProd(Np, game.Data.Round) + RTotalCost
                                            RTotalProduced = 1
                                        End If
                                    Else
                                        RProduction = 0
                                        RTotalCost = 0
                                        If RTotalProduced = 0 Then
                                            game.Data.RegimeObj(LRegime).SProd(Np, game.Data.Round) = game.Data.RegimeObj(LRegime).SProd(Np, game.Data.Round) + RTotalCost
                                            RTotalProduced = 1
                                        End If
                                    End If
                                End If
                            Else
                                ' Items of no handled category deliver nothing but still count in
                                ' SProd.
                                If RTotalProduced = 0 Then
                                    game.Data.RegimeObj(LRegime).SProd(Np, game.Data.Round) = game.Data.RegimeObj(LRegime).SProd(Np, game.Data.Round) + RTotalCost
                                    RTotalProduced = 1
                                End If
                            End If
                        End If
                    End If
                    'Decrease production points
                    If ProdPoints > RProduction Then
                        ' Points not turned into delivered output, from the distance cut, a
                        ' refused item or a blocked entry, are still charged: ProdPoints 10 with
                        ' RProduction 5 adds 5. The difference is in output, not multiplied by
                        ' Multiplier.
                        RTotalCost = RTotalCost + (ProdPoints - RProduction)
                    End If

                    ' If any consumed regime slot now holds less than ProdPoints times its
                    ' quantity, Decrease skips the remainder update.
                    For LIAntiSupply = 0 To 4
                        If game.Data.ItemTypeObj(Np).RegimeSlotsCost(LIAntiSupply) > -1 Then
                            If game.Data.RegimeObj(game.Data.Turn).RegimeSlot(game.Data.ItemTypeObj(Np).RegimeSlotsCost(LIAntiSupply)) < (ProdPoints * game.Data.ItemTypeObj(Np).RegimeSlotsCostQty(LIAntiSupply)) Then
                                Decrease = True
                            End If
                        End If
                    Next LIAntiSupply

                    ' The remainder carries leftover points to the next turn: points from
                    ' GetProdPtsForLoc minus the charged units (delivered, interdicted and
                    ' undelivered) times ProdWeight.
                    If Decrease = False Then
                        ' When nothing was produced or the HQ is beyond RuleVar(51), the leftover
                        ' is added to the existing remainder so points build up; otherwise the
                        ' remainder is replaced. Example: 12 points available and 10 charged at
                        ' weight 1 leaves 2.
                        If RProduction = 0 Or RBuildList.Data2(L) > game.Data.RuleVar(51) Then
                            game.Data.LocObj(RNo).ProdPointRemainder(LILoop) = game.Data.LocObj(RNo).ProdPointRemainder(LILoop) + (game.HandyFunctionsObj.GetProdPtsForLoc(RNo, LILoop, False) - ((RTotalCost + TotalPtCost) * game.Data.ItemTypeObj(Np).ProdWeight))
                        Else
                            game.Data.LocObj(RNo).ProdPointRemainder(LILoop) = game.HandyFunctionsObj.GetProdPtsForLoc(RNo, LILoop, True) - ((RTotalCost + TotalPtCost) * game.Data.ItemTypeObj(Np).ProdWeight)
                        End If
                    End If
                    ' Remainders never stay negative, including an old value kept because Decrease
                    ' was set.
                    If 0 > game.Data.LocObj(RNo).ProdPointRemainder(LILoop) Then game.Data.LocObj(RNo).ProdPointRemainder(LILoop) = 0
                End If
            Next LILoop
        Next L

        ' After all locations, a positive RuleVar(843) names an event that is checked once.
        If game.Data.RuleVar(843) > 0 Then
            game.EventRelatedObj.DoCheckSpecificEvent(game.Data.RuleVar(843), -1, -1, -1, -1, -1, -1, -1, -1)
        End If
    End Sub

    ''' <summary>
    ''' Forecasts the next production step for the current regime without delivering anything: it
    ''' fills each location's TempProdPredict per slot and the regime's TempRegimeSlotPredict,
    ''' TempRegimeSlotIncrease and LastTempRegimeSlotPredict. Distance cuts and interdiction are
    ''' left out, and the live RegimeSlot array serves as scratch space and is restored at the end.
    ''' </summary>
    Sub LocationProductionPrognosis()
        Dim j As Integer

        Dim L As Integer
        Dim LIAntiSupply As Integer
        Dim LITemp As Integer
        Dim Np As Integer
        Dim MaxLp As Integer
        Dim MaxMovePts As Integer
        Dim MaxSupport As Integer

        Dim RType As Integer
        Dim RNo As Integer
        Dim RBuildList As New SimpleList()
        Dim RProduction As Integer
        Dim LIPredict As Integer
        Dim RRegime As Integer
        Dim CanProduceResult As CanProduceItemResult
        Dim Decrease As Boolean
        Dim LRegimeSlot() As Integer
        Dim REditSlot() As Integer
        Dim RX As Integer
        Dim RY As Integer
        Dim RMap As Integer
        Dim RUnit As Integer


        MaxLp = 3
        MaxMovePts = game.Data.RuleVar(0)
        MaxSupport = game.Data.RuleVar(3)
        RBuildList = New SimpleList()

        If game.Data.LocCounter = -1 Then Exit Sub

        'Build a list of locations to be processed

        For L = 0 To game.Data.LocCounter
            RRegime = game.Data.MapObj(game.Data.LocObj(L).Map).HexObj(game.Data.LocObj(L).X, game.Data.LocObj(L).Y).Regime
            RType = game.Data.LocObj(L).Type
            ' Same eligibility rule as in LocationProduction, with an extra test that the hex has
            ' an owner.
            If RRegime = game.Data.Turn And (game.Data.LocObj(L).HQ > -1 Or game.Data.RuleVar(332) = 1) Then
                If RRegime <> -1 Then RBuildList.Add(L, game.Data.LocTypeObj(RType).ZOrder, 0, 0, 0, 0, 0, True)
            ElseIf RRegime = game.Data.Turn And (game.Data.LocTypeObj(game.Data.LocObj(L).Type).NoHQ Or game.Data.RuleVar(332) = 1) Then
                If RRegime <> -1 Then RBuildList.Add(L, game.Data.LocTypeObj(RType).ZOrder, 0, 0, 0, 0, 0, True)
            End If
        Next L

        If RBuildList.Counter = -1 Then Exit Sub
        RBuildList.Sort()
        ' Both arrays cover regime slots 0 to 499: LRegimeSlot sums forecast gains and REditSlot
        ' keeps the live stocks for restoring.
        ReDim LRegimeSlot(499)
        ReDim REditSlot(499)
        ' The snapshot is only taken after round 0 and while a regime has the turn; the restore at
        ' the end uses the same condition.
        If game.Data.Round > 0 And game.Data.Turn > -1 Then
            For L = 0 To 499
                REditSlot(L) = game.Data.RegimeObj(game.Data.Turn).RegimeSlot(L)
            Next L
        End If

        'Work out antisupply and hexpath to hq

        For L = 0 To RBuildList.Counter
            RNo = RBuildList.Id(L)
            RX = game.Data.LocObj(RNo).X
            RY = game.Data.LocObj(RNo).Y
            RMap = game.Data.LocObj(RNo).Map
            RUnit = game.Data.LocObj(RNo).HQ
            RRegime = game.Data.MapObj(game.Data.LocObj(RNo).Map).HexObj(game.Data.LocObj(RNo).X, game.Data.LocObj(RNo).Y).Regime
            ' No path or interdiction is measured; Data2 and Data3 are just zeroed, so the
            ' forecast works with full output.
            RBuildList.Data2(L) = 0
            LIAntiSupply = 0
            RBuildList.Data3(L) = 0


        Next L


        'Work out production

        For L = 0 To RBuildList.Counter
            RNo = RBuildList.Id(L)
            RRegime = game.Data.MapObj(game.Data.LocObj(RNo).Map).HexObj(game.Data.LocObj(RNo).X, game.Data.LocObj(RNo).Y).Regime
            RX = game.Data.LocObj(RNo).X
            RY = game.Data.LocObj(RNo).Y
            RMap = game.Data.LocObj(RNo).Map
            RUnit = game.Data.LocObj(RNo).HQ
            RType = game.Data.LocObj(RNo).Type

            For LIAntiSupply = 0 To MaxLp
                ' Cleared first so empty or non-producing slots show 0.
                game.Data.LocObj(RNo).TempProdPredict(LIAntiSupply) = 0

                Np = game.Data.LocObj(RNo).Production(LIAntiSupply)

                If Np > -1 Then
                    ' Both estimates take the first flag True, as real production does for
                    ' locations within RuleVar(51).
                    RProduction = Int(game.HandyFunctionsObj.GetEstimatedProduction(LIAntiSupply, RNo, True, False, False))
                    LIPredict = Int(game.HandyFunctionsObj.GetEstimatedProduction(LIAntiSupply, RNo, True, False, True))

                    If Np > -1 Then
                        CanProduceResult = game.HandyFunctionsObj.CanProduceItem(RNo, RRegime, Np, -1, False, True)
                        If CanProduceResult.result = False Then
                            RProduction = 0
                            Decrease = True
                        End If
                    End If

                    If RBuildList.Data1(L) = 1 Then RProduction = 0
                    LITemp = RProduction
                    ' Forecast units = output times Multiplier, e.g. 6 * 2 = 12, stored in
                    ' TempProdPredict.
                    If LITemp > 0 Then LITemp = LITemp * game.Data.ItemTypeObj(Np).Multiplier

                    If LITemp > 0 Then
                        game.Data.LocObj(RNo).TempProdPredict(LIAntiSupply) = LITemp
                        ' The gain summed for the regime slot is the units already
                        ' multiplied, so 12 units at Multiplier 2 add 12.
                        If game.Data.ItemTypeObj(Np).IsRegimeSlot > -1 Then
                            LRegimeSlot(game.Data.ItemTypeObj(Np).IsRegimeSlot) = LRegimeSlot(game.Data.ItemTypeObj(Np).IsRegimeSlot) + LITemp
                        End If
                    End If
                    ' Costs are taken from the live RegimeSlot array so later locations see the
                    ' reduced stock, as in real production; they are based on LIPredict, not on
                    ' the forecast units.
                    If RRegime = game.Data.Turn And LIPredict > 0 And game.Data.Round > 0 Then
                        For j = 0 To 4
                            If game.Data.ItemTypeObj(Np).RegimeSlotsCost(j) > -1 Then
                                game.Data.RegimeObj(game.Data.Turn).RegimeSlot(game.Data.ItemTypeObj(Np).RegimeSlotsCost(j)) = game.Data.RegimeObj(game.Data.Turn).RegimeSlot(game.Data.ItemTypeObj(Np).RegimeSlotsCost(j)) - (LIPredict * game.Data.ItemTypeObj(Np).RegimeSlotsCostQty(j))
                            End If
                        Next j
                    End If
                End If
            Next LIAntiSupply
        Next L

        ' Publishes the forecast and puts the live stocks back: TempRegimeSlotPredict gets each
        ' stock after all forecast costs, TempRegimeSlotIncrease the summed gains and RegimeSlot
        ' its saved value, while LastTempRegimeSlotPredict copies the new prediction.
        If game.Data.Round > 0 And game.Data.Turn > -1 Then
            For L = 0 To 499
                game.Data.RegimeObj(game.Data.Turn).TempRegimeSlotPredict(L) = game.Data.RegimeObj(game.Data.Turn).RegimeSlot(L)
                game.Data.RegimeObj(game.Data.Turn).TempRegimeSlotIncrease(L) = LRegimeSlot(L)
                game.Data.RegimeObj(game.Data.Turn).RegimeSlot(L) = REditSlot(L)
                game.Data.RegimeObj(game.Data.Turn).LastTempRegimeSlotPredict(L) = game.Data.RegimeObj(game.Data.Turn).TempRegimeSlotPredict(L)
            Next L
        End If
    End Sub
End Class
