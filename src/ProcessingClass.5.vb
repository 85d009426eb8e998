Option Strict Off
Option Explicit On

Partial Public Class ProcessingClass

    ''' <summary>
    ''' Runs automatic reinforcement for every HQ of the regime whose turn it is, working from the
    ''' deepest HQs in the command tree up to the top ones. For each HQ it totals what the HQ holds
    ''' beyond its template as a spare pool, builds three reach maps from the HQ's position, and
    ''' lists the nearby historical subordinates and sub-HQs with their replacement percent.
    ''' Repeated passes then give each subordinate one subformation at a time toward its target,
    ''' choosing air, sea, land or direct movement by capacity and reach, and book what cannot be
    ''' delivered. Needs left unmet are collected per HQ and added to that HQ's own need when its
    ''' superior runs. A second series of passes then sends each subordinate's surplus back to the
    ''' HQ. The per-unit lists persist across HQs for the whole run, every move prediction
    ''' overwrites Game.EditObj.TempValue, and all steps go to a log that is saved at the end.
    ''' </summary>
    Public Sub DoAutoReinforce()
        'move reinforcements
        Dim i As Int32
        Dim LevelNr As Int32
        ' Depth of each HQ in the command tree: 0 for a top HQ with no superior, and the parent's
        ' depth plus one below it. Units left at -1 are never processed.
        Dim Level() As Int32
        ' Per-map reach costs from the current HQ, cloned after the prediction whose result is
        ' later checked against AirCap; SPMapMatrix2 is checked against NavyCap and SPMapMatrix3
        ' against LandCap.
        Dim SPMapMatrix() As MapMatrix2
        Dim SPMapMatrix2() As MapMatrix2
        Dim SPMapMatrix3() As MapMatrix2
        ' Set to 1 whenever a ranking pass assigns a depth; a pass that assigns nothing ends the
        ' ranking.
        Dim done1 As Int32
        Dim Level2 As Int32
        ' Spare pool of the HQ being processed. Each entry is keyed by reinforcement type (Id),
        ' move type (Data1) and people (Data2), with Weight in power points and Data3 counting the
        ' subformations merged into it.
        Dim UnitReinforcementList As SimpleList
        Dim ReinforcementList2 As SimpleList
        Dim SOReinfId As Coordinate()
        Dim UnitId As Int32
        Dim IsHistorical As Int32
        Dim ModelMaster As Int32
        Dim SubPart As Int32
        Dim x As Int32
        Dim MoveResult As CoordList
        Dim k As Int32
        Dim sf As Int32
        Dim SfType As Int32
        Dim SfMoveType As Int32
        Dim People As Int32
        Dim ReinforcementType As Int32
        Dim ReinforcementTypeNumber As Int32
        Dim UnitId2 As Int32
        Dim UnitPowerPts() As Int32
        Dim UnitNeed() As Int32
        Dim UnitCanSend() As Int32
        Dim x1 As Int32
        Dim SFNumber, SFNumberTypes As Int32
        Dim CarryWeight As Int32
        Dim ReinforcementList As SimpleList
        ' Indexed by unit: what each subordinate still needs after the latest pass, in the same
        ' keyed power-point form. It is read when unmet needs are handed up to the HQ.
        Dim UnitReinforcementList2 As SimpleList()
        Dim PreDef As Int32
        Dim HQReinforcementList() As Int32
        ' Subordinates of the current HQ that are close enough to take part: Id is the unit,
        ' Weight its reach cost from the HQ, and Data1 its SOReplacementPercent.
        Dim ConstructW As SimpleList
        Dim B As Int32
        Dim A As Int32
        ' Indexed by unit: power points booked for a receiver that its HQ holds but cannot
        ' deliver. These are later deducted from that receiver's need, and the HQ keeps them in
        ' the return phase.
        Dim UnitReinforcementList4 As SimpleList()
        ' Indexed by HQ: the unmet needs of its subordinates, totalled once the HQ could make no
        ' more progress. The HQ's own superior later adds them to this HQ's need.
        Dim UnitReinforcementList3 As SimpleList()
        Dim LL As Int32
        Dim SL As Int32
        Dim w1 As Int32
        Dim TempSfId As Int32
        ' Chosen transfer mode: -2 when none is found, -1 for a direct move, 0 when LandCap
        ' suffices, 1 for NavyCap and 2 for AirCap. The value is passed to DoTransfer.
        Dim Data1 As Int32
        ' Reused flag: it first marks a subordinate as eligible, then marks that a pass changed
        ' something so that another pass runs.
        Dim v1 As Int32

        ' These arrays are sized UnitCounter + 1 so that any unit number can index them; with
        ' UnitCounter at -1 they are empty and the early exit below follows.
        ReDim UnitPowerPts(Game.Data.UnitCounter)
        ReDim UnitNeed(Game.Data.UnitCounter)
        ReDim UnitCanSend(Game.Data.UnitCounter)
        ReDim UnitReinforcementList4(Game.Data.UnitCounter)
        ReDim UnitReinforcementList3(Game.Data.UnitCounter)
        ReDim UnitReinforcementList2(Game.Data.UnitCounter)
        ReDim SOReinfId(250)


        ' With no units there is nothing to rank or move, and no log is written.
        If Game.Data.UnitCounter < 0 Then
            Exit Sub
        End If
        ReDim HQReinforcementList(Game.Data.UnitCounter)
        ReDim Level(Game.Data.UnitCounter)
        ReDim SPMapMatrix2(Game.Data.MapCounter)
        ReDim SPMapMatrix(Game.Data.MapCounter)
        ReDim SPMapMatrix3(Game.Data.MapCounter)
        ' Starts at -1 because the loop increments it before each pass, so the first pass handles
        ' depth 0.
        Level2 = -1
        For i = 0 To Game.Data.UnitCounter
            Level(i) = -1
        Next
        ' Resets the log counter so the entries of this run start from the beginning; WritePLog at
        ' the end saves them.
        plogcounter = -1
        AddPLog("AUTO-REINFORCE")
        ' Each ranking pass gives depth Level2 to every own, non-predef HQ whose superior already
        ' has depth Level2 - 1. Example: top HQ A (HQ = -1) gets 0 in the first pass, its sub-HQ B
        ' gets 1 in the second, B's sub-HQ C gets 2 in the third, and the fourth pass finds
        ' nothing. An HQ whose superior is never ranked, such as one under a non-HQ, keeps -1.
        Do
            done1 = 0
            Level2 = Level2 + 1
            For i = 0 To Game.Data.UnitCounter
                ' Only HQs of the current regime with PreDef <= -1 are ranked; an HQ already
                ' ranked is skipped by the Level(i) = -1 test.
                If Game.Data.UnitObj(i).Regime = Game.Data.Turn And Game.Data.UnitObj(i).IsHQ = True And Game.Data.UnitObj(i).PreDef <= -1 Then
                    If Level2 = 0 Then
                        If Game.Data.UnitObj(i).HQ = -1 Then
                            Level(i) = 0
                            done1 = 1
                        End If
                    ElseIf Game.Data.UnitObj(i).HQ > -1 And Level(i) = -1 And Game.Data.UnitObj(i).PreDef <= -1 Then
                        UnitId = Game.Data.UnitObj(i).HQ
                        If Level(UnitId) = Level2 - 1 Then
                            done1 = 1
                            Level(i) = Level2
                        End If
                    End If
                End If
            Next i
        Loop Until done1 = 0
        ' The last pass assigned nothing, so the deepest depth is one less. In the example above
        ' Level2 ends at 3 and processing starts at 2; with no top HQ it becomes -1 and the loop
        ' below never runs.
        Level2 = Level2 - 1
        ' The deepest HQs go first, so the needs they could not meet (UnitReinforcementList3)
        ' already exist when their superior handles them as subordinates.
        For LevelNr = Level2 To 0 Step -1
            For i = 0 To Game.Data.UnitCounter
                If Game.Data.UnitObj(i).Regime = Game.Data.Turn And Game.Data.UnitObj(i).IsHQ = True And Game.Data.UnitObj(i).PreDef <= -1 Then
                    If Level(i) = LevelNr Then
                        'PROCESS
                        AddPLog("AUTO-REINFORCE CHECKING FOR " & Game.Data.UnitObj(i).Name)
                        ' Builds this HQ's holdings by key. The same (type, move type, people) key
                        ' is used in every list below, so FindNr on its first three fields pairs
                        ' entries across lists.
                        UnitReinforcementList = New SimpleList
                        UnitId = i
                        For sf = 0 To Game.Data.UnitObj(UnitId).SFCount
                            SFNumber = Game.Data.UnitObj(UnitId).SFList(sf)
                            SfType = Game.Data.SFObj(SFNumber).Type
                            ReinforcementType = Game.Data.SFTypeObj(SfType).ReinforcementType
                            SfMoveType = Game.Data.SFObj(SFNumber).MoveType
                            People = Game.Data.SFObj(SFNumber).People
                            ' Weight is Qty times PowerPts; a repeated key adds to Weight and
                            ' increments Data3.
                            x = UnitReinforcementList.FindNr(ReinforcementType, SfMoveType, People, -1, -1, -1)
                            If x > -1 Then
                                UnitReinforcementList.Weight(x) = UnitReinforcementList.Weight(x) + Game.Data.SFObj(SFNumber).Qty * Game.Data.SFTypeObj(SfType).PowerPts
                                UnitReinforcementList.Data3(x) = UnitReinforcementList.Data3(x) + 1
                            Else
                                UnitReinforcementList.Add(ReinforcementType, Game.Data.SFObj(SFNumber).Qty * Game.Data.SFTypeObj(SfType).PowerPts, SfMoveType, People, 1, 0, 0, True)
                            End If
                        Next sf
                        ' Resolves the HQ's template unit by going from the historical unit to its
                        ' ModelMaster, then to the subpart entry, then through GetPreDef. Any
                        ' missing link gives -1, no template is subtracted, and the whole holding
                        ' counts as spare.
                        IsHistorical = Game.Data.UnitObj(i).Historical
                        If IsHistorical > -1 Then
                            ModelMaster = Game.Data.HistoricalUnitObj(IsHistorical).ModelMaster
                            If ModelMaster > -1 Then
                                SubPart = Game.Data.UnitObj(i).HistoricalSubPart
                                If SubPart > -1 Then
                                    UnitId = Game.Data.HistoricalUnitObj(ModelMaster).SubParts(SubPart)
                                Else
                                    UnitId = -1
                                End If
                            Else
                                UnitId = -1
                            End If
                        Else
                            UnitId = -1
                        End If
                        UnitId = Game.HandyFunctionsObj.GetPreDef(UnitId)
                        If UnitId > -1 Then
                            For sf = 0 To Game.Data.UnitObj(UnitId).SFCount
                                SFNumber = Game.Data.UnitObj(UnitId).SFList(sf)
                                SfType = Game.Data.SFObj(SFNumber).Type
                                ReinforcementType = Game.Data.SFTypeObj(SfType).ReinforcementType
                                SfMoveType = Game.Data.SFObj(SFNumber).MoveType
                                People = Game.Data.SFObj(SFNumber).People
                                x = UnitReinforcementList.FindNr(ReinforcementType, SfMoveType, People, -1, -1, -1)
                                ' Staff-bearing subformations of the template are rescaled by the
                                ' HQ's staff level. CarryWeight is the template's staff points as
                                ' a percentage of what the HQ needs; for example, 50 of 100 gives
                                ' 50. If the HQ's staff percent is under 100, the template
                                ' quantity doubles (100/50); if it is over 150, it is multiplied
                                ' by 150/50. Between 100 and 150 it is unchanged. The product is
                                ' rounded back into the integer.
                                CarryWeight = 100 * (Game.HandyFunctionsObj.GetStaffPoints(UnitId) / Game.HandyFunctionsObj.GetStaffNeeded(i))
                                SFNumberTypes = Game.Data.SFObj(SFNumber).Qty
                                If Game.Data.UnitObj(UnitId).IsHQ = True And Game.Data.SFTypeObj(SfType).StaffPts > 0 Then
                                    If Game.HandyFunctionsObj.GetStaffPercent(i, False, 0, 0) < 100 Then
                                        SFNumberTypes = SFNumberTypes * (100 / CarryWeight)
                                    ElseIf Game.HandyFunctionsObj.GetStaffPercent(i, False, 0, 0) > 150 Then
                                        SFNumberTypes = SFNumberTypes * (150 / CarryWeight)
                                    Else
                                    End If
                                End If
                                ' Subtracting the template leaves only what the HQ holds beyond
                                ' it. A key reduced below 1 power point is dropped, and template
                                ' keys the HQ lacks are ignored.
                                If x > -1 Then
                                    UnitReinforcementList.Weight(x) = UnitReinforcementList.Weight(x) - SFNumberTypes * Game.Data.SFTypeObj(SfType).PowerPts
                                    If UnitReinforcementList.Weight(x) < 1 Then
                                        UnitReinforcementList.RemoveNr(x)
                                    End If
                                End If
                            Next sf
                        End If
                        ' Three reach maps are built from the HQ's hex, each prediction capped at
                        ' RuleVar(339), with per-map results read from Game.EditObj.TempValue.
                        ' Each result is cloned because the next prediction overwrites TempValue.
                        MoveResult = Game.HandyFunctionsObj.MakeMovePrediction2(Game.Data.Turn, Game.Data.RuleVar(2), 0, Game.Data.RuleVar(339), Game.Data.UnitObj(i).X, Game.Data.UnitObj(i).Y, Game.Data.UnitObj(i).Map, True, True, True, True, False, True, False, False, False, False, False, 0, False, False, False, False, -1, -1, -1, -1, 0, 9999, -1, 0)
                        For k = 0 To Game.Data.MapCounter
                            SPMapMatrix(k) = Game.EditObj.TempValue(k).Clone
                        Next
                        MoveResult = Game.HandyFunctionsObj.MakeMovePrediction2(Game.Data.Turn, Game.Data.RuleVar(1), 1, Game.Data.RuleVar(339), Game.Data.UnitObj(i).X, Game.Data.UnitObj(i).Y, Game.Data.UnitObj(i).Map, True, True, True, True, False, True, False, False, False, False, False, 0, False, False, False, False, -1, -1, -1, -1, 0, 9999, -1, 0)
                        For k = 0 To Game.Data.MapCounter
                            SPMapMatrix2(k) = Game.EditObj.TempValue(k).Clone
                        Next
                        ' This prediction stays in TempValue and supplies the per-map costs used
                        ' by the proximity test below.
                        MoveResult = Game.HandyFunctionsObj.MakeMovePrediction2(Game.Data.Turn, Game.Data.RuleVar(0), 0, Game.Data.RuleVar(339), Game.Data.UnitObj(i).X, Game.Data.UnitObj(i).Y, Game.Data.UnitObj(i).Map, True, True, True, True, False, True, False, False, False, False, False, 0, False, False, False, False, -1, -1, -1, -1, 0, 9999, -1, 0)
                        For k = 0 To Game.Data.MapCounter
                            SPMapMatrix3(k) = Game.EditObj.TempValue(k).Clone
                        Next
                        ConstructW = New SimpleList
                        For k = 0 To Game.Data.UnitCounter
                            ' Candidates are own, non-predef direct subordinates of this HQ that
                            ' are either historical units with a subpart or HQs.
                            If Game.Data.UnitObj(k).PreDef = -1 And Game.Data.UnitObj(k).Regime = Game.Data.Turn Then
                                If Game.Data.UnitObj(k).HQ = i And (Game.Data.UnitObj(k).Historical > -1 And Game.Data.UnitObj(k).HistoricalSubPart > -1 Or Game.Data.UnitObj(k).IsHQ = True) Then
                                    ' The unit must lie within RuleVar(339) on that last
                                    ' prediction; units beyond it are neither reinforced nor asked
                                    ' to return troops by this HQ.
                                    If Game.EditObj.TempValue(Game.Data.UnitObj(k).Map).Value(Game.Data.UnitObj(k).X, Game.Data.UnitObj(k).Y) <= Game.Data.RuleVar(339) Then
                                        v1 = 1
                                        'i'm close enough
                                    Else
                                        v1 = 0
                                    End If
                                    ' Only historical units are ever added. A non-HQ whose
                                    ' historical unit has no ModelMaster is dropped, since no
                                    ' template can be resolved for it.
                                    If Game.Data.UnitObj(k).Historical > -1 Then
                                        If Game.Data.HistoricalUnitObj(Game.Data.UnitObj(k).Historical).ModelMaster = -1 And Game.Data.UnitObj(k).IsHQ = False Then
                                            v1 = 0
                                            'there's no predef and i'm not hq
                                        End If
                                        If v1 = 1 Then
                                            ConstructW.Add(k, Game.EditObj.TempValue(Game.Data.UnitObj(k).Map).Value(Game.Data.UnitObj(k).X, Game.Data.UnitObj(k).Y), Game.Data.UnitObj(k).SOReplacementPercent, 0, 0, 0, 0, True)
                                        End If
                                    End If
                                End If
                            End If
                        Next
                        ' Sorted on Weight, the reach cost, which sets the order in which
                        ' subordinates are served within each pass.
                        ConstructW.Sort()
                        v1 = 1
                        ' Each pass gives every candidate at most one subformation or one excess
                        ' booking. Passes repeat while any of them changed something, so supply is
                        ' spread one piece at a time rather than filling the first unit
                        ' completely.
                        Do While v1 = 1
                            v1 = 0
                            For A = 0 To ConstructW.Counter
                                UnitId = ConstructW.Id(A)
                                ' Created only once, so the bookings survive across passes and
                                ' across HQs; the list is never reset during the run.
                                If IsNothing(UnitReinforcementList4(UnitId)) Then UnitReinforcementList4(UnitId) = New SimpleList
                                w1 = ConstructW.Weight(A)
                                x1 = ConstructW.Data1(A)
                                IsHistorical = Game.Data.UnitObj(UnitId).Historical
                                If IsHistorical > -1 Then
                                    ModelMaster = Game.Data.HistoricalUnitObj(IsHistorical).ModelMaster
                                    If ModelMaster > -1 Then
                                        SubPart = Game.Data.UnitObj(UnitId).HistoricalSubPart
                                        If SubPart > -1 Then
                                            PreDef = Game.Data.HistoricalUnitObj(ModelMaster).SubParts(SubPart)
                                        Else
                                            PreDef = -1
                                        End If
                                    Else
                                        PreDef = -1
                                    End If
                                Else
                                    PreDef = -1
                                End If
                                ' ReinforcementList becomes the template's holdings for this
                                ' subordinate, and ReinforcementList2 its shortfall against them.
                                ReinforcementList = New SimpleList
                                ReinforcementList2 = New SimpleList
                                ' A unit without a template gets an empty shortfall here; only an
                                ' HQ's handed-up leftovers can give it a need.
                                If PreDef > -1 Then
                                    PreDef = Game.HandyFunctionsObj.GetPreDef(PreDef)
                                    For sf = 0 To Game.Data.UnitObj(PreDef).SFCount
                                        SFNumber = Game.Data.UnitObj(PreDef).SFList(sf)
                                        SfType = Game.Data.SFObj(SFNumber).Type
                                        ReinforcementType = Game.Data.SFTypeObj(SfType).ReinforcementType
                                        SfMoveType = Game.Data.SFObj(SFNumber).MoveType
                                        People = Game.Data.SFObj(SFNumber).People
                                        x = ReinforcementList.FindNr(ReinforcementType, SfMoveType, People, -1, -1, -1)
                                        ' Same staff rescaling as for the HQ above, measured
                                        ' against this subordinate's staff needs; it applies only
                                        ' when the template itself is an HQ.
                                        CarryWeight = 100 * (Game.HandyFunctionsObj.GetStaffPoints(PreDef) / Game.HandyFunctionsObj.GetStaffNeeded(UnitId))
                                        SFNumberTypes = Game.Data.SFObj(SFNumber).Qty
                                        If Game.Data.UnitObj(PreDef).IsHQ = True And Game.Data.SFTypeObj(SfType).StaffPts > 0 Then
                                            If Game.HandyFunctionsObj.GetStaffPercent(UnitId, False, 0, 0) < 100 Then
                                                SFNumberTypes = SFNumberTypes * (100 / CarryWeight)
                                            ElseIf Game.HandyFunctionsObj.GetStaffPercent(UnitId, False, 0, 0) > 150 Then
                                                SFNumberTypes = SFNumberTypes * (150 / CarryWeight)
                                            Else
                                            End If
                                        End If
                                        If x > -1 Then
                                            ReinforcementList.Weight(x) = ReinforcementList.Weight(x) + SFNumberTypes * Game.Data.SFTypeObj(SfType).PowerPts
                                            ReinforcementList.Data3(x) = ReinforcementList.Data3(x) + 1

                                        Else
                                            ReinforcementList.Add(ReinforcementType, SFNumberTypes * Game.Data.SFTypeObj(SfType).PowerPts, SfMoveType, People, 1, 0, 0, True)
                                        End If
                                    Next sf
                                    ' Current holdings are counted only for keys the template also
                                    ' has; anything else the unit carries does not affect its
                                    ' need.
                                    For sf = 0 To Game.Data.UnitObj(UnitId).SFCount
                                        SFNumber = Game.Data.UnitObj(UnitId).SFList(sf)
                                        SfType = Game.Data.SFObj(SFNumber).Type
                                        ReinforcementType = Game.Data.SFTypeObj(SfType).ReinforcementType
                                        SfMoveType = Game.Data.SFObj(SFNumber).MoveType
                                        People = Game.Data.SFObj(SFNumber).People
                                        x = ReinforcementList.FindNr(ReinforcementType, SfMoveType, People, -1, -1, -1)
                                        If x > -1 Then
                                            x = ReinforcementList2.FindNr(ReinforcementType, SfMoveType, People, -1, -1, -1)
                                            If x > -1 Then
                                                ReinforcementList2.Weight(x) = ReinforcementList2.Weight(x) + Game.Data.SFObj(SFNumber).Qty * Game.Data.SFTypeObj(SfType).PowerPts
                                                ReinforcementList2.Data3(x) = ReinforcementList2.Data3(x) + 1

                                            Else
                                                ReinforcementList2.Add(ReinforcementType, Game.Data.SFObj(SFNumber).Qty * Game.Data.SFTypeObj(SfType).PowerPts, SfMoveType, People, 1, 0, 0, True)
                                            End If
                                        End If
                                    Next sf
                                    ' Template keys the unit lacks entirely get a zero entry, so
                                    ' they appear as a full shortfall.
                                    For LL = ReinforcementList.Counter To 0 Step -1
                                        x = ReinforcementList2.FindNr(ReinforcementList.Id(LL), ReinforcementList.Data1(LL), ReinforcementList.Data2(LL), -1, -1, -1)
                                        If x = -1 Then
                                            ReinforcementList2.Add(ReinforcementList.Id(LL), 0, ReinforcementList.Data1(LL), ReinforcementList.Data2(LL), 0, 0, 0, True)
                                        End If
                                    Next LL
                                    ' Turns holdings into a shortfall against SOReplacementPercent
                                    ' of the template. Example: a template of 200 pts at percent
                                    ' 75 gives a target of Int(150) = 150; holding 100 leaves a
                                    ' need of 50, while holding 160 removes the key. Every key
                                    ' here came from ReinforcementList, so the lookup always finds
                                    ' it.
                                    For LL = ReinforcementList2.Counter To 0 Step -1
                                        x = ReinforcementList.FindNr(ReinforcementList2.Id(LL), ReinforcementList2.Data1(LL), ReinforcementList2.Data2(LL), -1, -1, -1)
                                        ReinforcementTypeNumber = ReinforcementList.Weight(x)
                                        SFNumberTypes = ReinforcementList2.Weight(LL)
                                        If SFNumberTypes >= Int(ReinforcementTypeNumber * (x1 / 100)) Then
                                            ReinforcementList2.RemoveNr(LL)
                                        Else
                                            ReinforcementList2.Weight(LL) = Int(ReinforcementTypeNumber * (x1 / 100)) - SFNumberTypes
                                        End If
                                    Next LL
                                    'ReinforcementList2 crossreferenced with ReinforcementList to see what i'd give anyways
                                End If
                                ' A subordinate HQ also asks for the leftovers its own
                                ' subordinates could not get, scaled by the same percent. The same
                                ' amount is added to ReinforcementList, which is handed to
                                ' AutoReinforce_HQwillGive.
                                If Game.Data.UnitObj(UnitId).IsHQ = True Then
                                    If IsNothing(UnitReinforcementList3(UnitId)) = False Then
                                        'add leftovers to pool
                                        For LL = 0 To UnitReinforcementList3(UnitId).Counter
                                            x = ReinforcementList2.FindNr(UnitReinforcementList3(UnitId).Id(LL), UnitReinforcementList3(UnitId).Data1(LL), UnitReinforcementList3(UnitId).Data2(LL), -1, -1, -1)
                                            If x = -1 Then
                                                ReinforcementList2.Add(UnitReinforcementList3(UnitId).Id(LL), Int(UnitReinforcementList3(UnitId).Weight(LL) * (x1 / 100)), UnitReinforcementList3(UnitId).Data1(LL), UnitReinforcementList3(UnitId).Data2(LL), 0, 0, 0, True)
                                            Else
                                                ReinforcementList2.Weight(x) = ReinforcementList2.Weight(x) + Int(UnitReinforcementList3(UnitId).Weight(LL) * (x1 / 100))
                                            End If

                                            x = ReinforcementList.FindNr(UnitReinforcementList3(UnitId).Id(LL), UnitReinforcementList3(UnitId).Data1(LL), UnitReinforcementList3(UnitId).Data2(LL), -1, -1, -1)
                                            If x = -1 Then
                                                ReinforcementList.Add(UnitReinforcementList3(UnitId).Id(LL), Int(UnitReinforcementList3(UnitId).Weight(LL) * (x1 / 100)), UnitReinforcementList3(UnitId).Data1(LL), UnitReinforcementList3(UnitId).Data2(LL), 0, 0, 0, True)
                                            Else
                                                ReinforcementList.Weight(x) = ReinforcementList.Weight(x) + Int(UnitReinforcementList3(UnitId).Weight(LL) * (x1 / 100))
                                            End If
                                        Next
                                    End If
                                End If
                                ' Amounts already booked as undeliverable for this unit are taken
                                ' off its need, so the same shortfall is not pursued again.
                                For LL = UnitReinforcementList4(UnitId).Counter To 0 Step -1
                                    x = ReinforcementList2.FindNr(UnitReinforcementList4(UnitId).Id(LL), UnitReinforcementList4(UnitId).Data1(LL), UnitReinforcementList4(UnitId).Data2(LL), -1, -1, -1)
                                    If x > -1 Then
                                        ReinforcementList2.Weight(x) = ReinforcementList2.Weight(x) - UnitReinforcementList4(UnitId).Weight(LL)
                                        If 1 > ReinforcementList2.Weight(x) Then
                                            ReinforcementList2.RemoveNr(x)
                                        End If
                                    End If
                                Next LL
                                'ReinforcementList is the total pool i can give out
                                UnitReinforcementList2(UnitId) = New SimpleList
                                ' The full need is copied before the filter below, so unmet types
                                ' that this HQ has none of are still handed up to the next HQ.
                                For LL = 0 To ReinforcementList2.Counter
                                    UnitReinforcementList2(UnitId).Add(ReinforcementList2.Id(LL), ReinforcementList2.Weight(LL), ReinforcementList2.Data1(LL), ReinforcementList2.Data2(LL), 0, 0, 0, True)
                                Next LL
                                'now make it just a list of what this unit needs
                                For LL = ReinforcementList2.Counter To 0 Step -1
                                    ReinforcementTypeNumber = ReinforcementList2.Id(LL)
                                    SfMoveType = ReinforcementList2.Data1(LL)
                                    People = ReinforcementList2.Data2(LL)
                                    ' Keys absent from this HQ's spare pool cannot be supplied
                                    ' here and are dropped from the working list.
                                    x = UnitReinforcementList.FindNr(ReinforcementTypeNumber, SfMoveType, People, -1, -1, -1)
                                    If x = -1 Then
                                        'no one gives this SFType for anything
                                        ReinforcementList2.RemoveNr(LL)
                                    End If
                                Next LL
                                ' Sorted by Weight and walked from the last entry down, so the
                                ' order of attempts follows the size of the shortfall.
                                ReinforcementList2.Sort()
                                'now for each type of unit send from HQ in neediness order
                                For SFNumber = ReinforcementList2.Counter To 0 Step -1
                                    ' AutoReinforce_HQwillGive picks a subformation of HQ i for
                                    ' this key. A result above -1 is a candidate, -2 goes straight
                                    ' to the excess booking below, and any other value skips the
                                    ' key.
                                    TempSfId = AutoReinforce_HQwillGive(i, UnitId, ReinforcementList, ReinforcementList2.Id(SFNumber), ReinforcementList2.Data1(SFNumber), ReinforcementList2.Data2(SFNumber))
                                    ' For a non-HQ with a template, both k values where the
                                    ' template has carrying capacity are checked. A non-carrying
                                    ' candidate is rejected if its Weight exceeds the unit's
                                    ' current capacity as returned by GetUnitCarryCap with True.
                                    If TempSfId > -1 AndAlso (PreDef > -1 And Game.Data.UnitObj(UnitId).IsHQ = False) Then
                                        For k = 0 To 1
                                            x = Game.HandyFunctionsObj.GetCarryCapPts(PreDef, k)
                                            x1 = Game.HandyFunctionsObj.GetUnitCarryCap(PreDef, k, False)
                                            If x > 0 And x1 >= 0 Then
                                                If Game.Data.SFTypeObj(Game.Data.SFObj(TempSfId).Type).CarryCap = 0 Then
                                                    If Game.HandyFunctionsObj.GetUnitCarryCap(UnitId, k, True) < Game.Data.SFTypeObj(Game.Data.SFObj(TempSfId).Type).Weight Then
                                                        TempSfId = -1
                                                        Exit For
                                                    End If
                                                End If
                                            End If
                                        Next k
                                    End If
                                    If TempSfId > -1 Or TempSfId = -2 Then
                                        'can get some reinforcement for this unit type... now check TransportMode
                                        'This actually transfers!
                                        Data1 = -2
                                        ' Data1 starts at -2 (no mode); RuleVar(340) = -1 makes a
                                        ' direct move the only mode.
                                        If Game.Data.RuleVar(340) = -1 Then Data1 = -1
                                        If TempSfId > -1 Then
                                            ' RuleVar(340) sets the permitted modes: 2 or 3 allows
                                            ' the AirCap check, 1 or 3 the NavyCap check, and 0 or
                                            ' 3 the LandCap check, tried in that order. Each check
                                            ' needs the HQ's capacity to cover reach cost times
                                            ' item weight; for example, a cost of 4 and a Weight
                                            ' of 10 need a capacity of at least 40. The matching
                                            ' reach map is installed in TempValue.
                                            If (Game.Data.RuleVar(340) = 2 Or Game.Data.RuleVar(340) = 3) And Game.Data.UnitObj(i).AirCap >= SPMapMatrix(Game.Data.UnitObj(UnitId).Map).Value(Game.Data.UnitObj(UnitId).X, Game.Data.UnitObj(UnitId).Y) * Game.Data.SFTypeObj(Game.Data.SFObj(TempSfId).Type).Weight Then
                                                Data1 = 2
                                                Game.EditObj.TempValue = SPMapMatrix
                                            ElseIf (Game.Data.RuleVar(340) = 1 Or Game.Data.RuleVar(340) = 3) And Game.Data.UnitObj(i).NavyCap >= SPMapMatrix2(Game.Data.UnitObj(UnitId).Map).Value(Game.Data.UnitObj(UnitId).X, Game.Data.UnitObj(UnitId).Y) * Game.Data.SFTypeObj(Game.Data.SFObj(TempSfId).Type).Weight Then
                                                Data1 = 1
                                                Game.EditObj.TempValue = SPMapMatrix2
                                            ElseIf (Game.Data.RuleVar(340) = 0 Or Game.Data.RuleVar(340) = 3) And Game.Data.UnitObj(i).LandCap >= SPMapMatrix3(Game.Data.UnitObj(UnitId).Map).Value(Game.Data.UnitObj(UnitId).X, Game.Data.UnitObj(UnitId).Y) * Game.Data.SFTypeObj(Game.Data.SFObj(TempSfId).Type).Weight Then
                                                Data1 = 0
                                                Game.EditObj.TempValue = SPMapMatrix3
                                            End If
                                            'validate if it is really possible to get from i to unitid within carrycap without airfield
                                            Game.EditObj.TempValue2 = Game.EditObj.TempValue.Clone
                                            ' A prediction for the subformation's own move type
                                            ' and Ap, starting from the HQ. If the receiver lies
                                            ' within that Ap, the transfer becomes a direct move
                                            ' (-1) whatever mode was chosen. TempValue is restored
                                            ' afterwards from the copy taken before the
                                            ' prediction.
                                            Game.HandyFunctionsObj.MakeMovePrediction2(Game.Data.Turn, Game.Data.SFTypeObj(Game.Data.SFObj(TempSfId).Type).MoveType, Game.Data.SFTypeObj(Game.Data.SFObj(TempSfId).Type).Theater, Game.Data.SFObj(TempSfId).Ap, Game.Data.UnitObj(i).X, Game.Data.UnitObj(i).Y, Game.Data.UnitObj(i).Map, True, True, False, True, False, False, False, False, False, False, False, 0, False, False, False, False, -1, -1, -1, -1, 0, 9999, -1, 0)
                                            If Game.EditObj.TempValue(Game.Data.UnitObj(UnitId).Map).Value(Game.Data.UnitObj(UnitId).X, Game.Data.UnitObj(UnitId).Y) <= Game.Data.SFObj(TempSfId).Ap Then
                                                Data1 = -1
                                            End If
                                            Game.EditObj.TempValue = Game.EditObj.TempValue2
                                        End If
                                        ' When no mode was found, or AutoReinforce_HQwillGive
                                        ' returned -2, the need is booked as excess instead.
                                        ' Example: a need of 60 against a pool of 40 books 40 and
                                        ' removes the pool key; a need of 30 against a pool of 40
                                        ' books 30 and leaves 10.
                                        If Data1 = -2 Or TempSfId = -2 Then
                                            'add extra units as excess here
                                            Data1 = -2
                                            x = UnitReinforcementList.FindNr(ReinforcementList2.Id(SFNumber), ReinforcementList2.Data1(SFNumber), ReinforcementList2.Data2(SFNumber), -1, -1, -1)
                                            If x > -1 Then
                                                UnitId2 = ReinforcementList2.Weight(SFNumber)
                                                If UnitReinforcementList.Weight(x) < UnitId2 Then UnitId2 = UnitReinforcementList.Weight(x)
                                                UnitReinforcementList.Weight(x) = UnitReinforcementList.Weight(x) - ReinforcementList2.Weight(SFNumber)
                                                If 1 > UnitReinforcementList.Weight(x) Then
                                                    UnitReinforcementList.RemoveNr(x)
                                                End If
                                                ' The need, the log entry and the booking change
                                                ' only when the key is still in the receiver's
                                                ' copied need; the pool was reduced either way.
                                                x1 = UnitReinforcementList2(UnitId).FindNr(ReinforcementList2.Id(SFNumber), ReinforcementList2.Data1(SFNumber), ReinforcementList2.Data2(SFNumber), -1, -1, -1)
                                                If x1 > -1 Then
                                                    UnitReinforcementList2(UnitId).Weight(x1) = UnitReinforcementList2(UnitId).Weight(x1) - UnitId2
                                                    If 1 > UnitReinforcementList2(UnitId).Weight(x1) Then
                                                        UnitReinforcementList2(UnitId).RemoveNr(x1)
                                                    End If
                                                    AddPLog(Game.Data.UnitObj(UnitId).Name & " 's HQ has " & Str(UnitId2) & " power pts of " & Game.Data.TempString(750 + ReinforcementList2.Id(SFNumber)) & ", but not the CAP to send!")
                                                    UnitReinforcementList4(UnitId).Add(ReinforcementList2.Id(SFNumber), UnitId2, ReinforcementList2.Data1(SFNumber), ReinforcementList2.Data2(SFNumber), 0, 0, 0, True)
                                                End If
                                                ' Set even when nothing was booked, so another pass
                                                ' runs with the reduced pool.
                                                v1 = 1
                                            End If
                                        End If
                                        ' Real transfer of one subformation. The receiver's need,
                                        ' and for an HQ also its handed-up leftovers, drop by one
                                        ' item's PowerPts, and keys at or below 0 are removed.
                                        If Data1 > -2 Then
                                            x = UnitReinforcementList2(UnitId).FindNr(Game.Data.SFTypeObj(Game.Data.SFObj(TempSfId).Type).ReinforcementType, Game.Data.SFObj(TempSfId).MoveType, Game.Data.SFObj(TempSfId).People, -1, -1, -1)
                                            If x > -1 Then
                                                UnitReinforcementList2(UnitId).Weight(x) = UnitReinforcementList2(UnitId).Weight(x) - Game.Data.SFTypeObj(Game.Data.SFObj(TempSfId).Type).PowerPts
                                                If UnitReinforcementList2(UnitId).Weight(x) <= 0 Then
                                                    UnitReinforcementList2(UnitId).RemoveNr(x)
                                                End If
                                            End If
                                            If Game.Data.UnitObj(UnitId).IsHQ = True And IsNothing(UnitReinforcementList3(UnitId)) = False Then
                                                x = UnitReinforcementList3(UnitId).FindNr(Game.Data.SFTypeObj(Game.Data.SFObj(TempSfId).Type).ReinforcementType, Game.Data.SFObj(TempSfId).MoveType, Game.Data.SFObj(TempSfId).People, -1, -1, -1)
                                                If x > -1 Then
                                                    UnitReinforcementList3(UnitId).Weight(x) = UnitReinforcementList3(UnitId).Weight(x) - Game.Data.SFTypeObj(Game.Data.SFObj(TempSfId).Type).PowerPts
                                                    If UnitReinforcementList3(UnitId).Weight(x) <= 0 Then
                                                        UnitReinforcementList3(UnitId).RemoveNr(x)
                                                    End If
                                                End If
                                            End If
                                            AddPLog("transfer 1 " & Game.Data.SFTypeObj(Game.Data.SFObj(TempSfId).Type).Name & " to => " & Game.Data.UnitObj(UnitId).Name & ", landcap=" & Str(Game.Data.UnitObj(i).LandCap) & ", railcap=" & Str(Game.Data.UnitObj(i).AirCap) & ", seacap=" & Str(Game.Data.UnitObj(i).NavyCap))
                                            ' The type is read before DoTransfer and used for the
                                            ' pool deduction after it.
                                            UnitId2 = Game.Data.SFObj(TempSfId).Type
                                            ' A direct move passes mode 0 with the sixth argument
                                            ' True; other modes pass the chosen mode with False.
                                            If Data1 = -1 Then
                                                DoTransfer(i, UnitId, 0, TempSfId, 1, True, False, -1, True)
                                            Else
                                                DoTransfer(i, UnitId, Data1, TempSfId, 1, False, False, -1, True)
                                            End If
                                            'taken 1 unit from the pool (increases excess)
                                            x = UnitReinforcementList.FindNr(ReinforcementList2.Id(SFNumber), ReinforcementList2.Data1(SFNumber), ReinforcementList2.Data2(SFNumber), -1, -1, -1)
                                            If x > -1 Then
                                                UnitReinforcementList.Weight(x) = UnitReinforcementList.Weight(x) - Game.Data.SFTypeObj(UnitId2).PowerPts
                                                If UnitReinforcementList.Weight(x) < 1 Then
                                                    UnitReinforcementList.RemoveNr(x)
                                                End If
                                            End If
                                            ' Exit For ends the work on this subordinate for this
                                            ' pass; the next candidate is served, and another pass
                                            ' follows.
                                            v1 = 1
                                            Exit For
                                        End If
                                    End If
                                Next SFNumber
                            Next A
                            ' A pass with no change ends the loop. Every candidate's remaining
                            ' need, taken from the copy made in the last pass, is totalled per key
                            ' into this HQ's UnitReinforcementList3 for its superior to pick up.
                            ' The list is rebuilt rather than added to.
                            If v1 = 0 Then
                                'HQ could not get anything for a unit.  give it to next level HQ if there is one
                                UnitReinforcementList3(i) = New SimpleList
                                For A = 0 To ConstructW.Counter
                                    UnitId = ConstructW.Id(A)
                                    If Game.Data.UnitObj(UnitId).HQ = i Then
                                        For B = 0 To UnitReinforcementList2(UnitId).Counter
                                            AddPLog(Game.Data.UnitObj(UnitId).Name & " could not get " & Str(UnitReinforcementList2(UnitId).Weight(B)) & " power pts of " & Game.Data.TempString(750 + UnitReinforcementList2(UnitId).Id(B)) & " (" & Str(UnitReinforcementList2(UnitId).Data1(B)) & "," & Str(UnitReinforcementList2(UnitId).Data2(B)) & ") passed on to " & Game.Data.UnitObj(i).Name)
                                            x = UnitReinforcementList3(i).FindNr(UnitReinforcementList2(UnitId).Id(B), UnitReinforcementList2(UnitId).Data1(B), UnitReinforcementList2(UnitId).Data2(B), -1, -1, -1)
                                            If x = -1 Then
                                                UnitReinforcementList3(i).Add(UnitReinforcementList2(UnitId).Id(B), UnitReinforcementList2(UnitId).Weight(B), UnitReinforcementList2(UnitId).Data1(B), UnitReinforcementList2(UnitId).Data2(B), 0, 0, 0, True)
                                            Else
                                                UnitReinforcementList3(i).Weight(x) = UnitReinforcementList3(i).Weight(x) + UnitReinforcementList2(UnitId).Weight(B)
                                            End If
                                        Next B
                                    End If
                                Next A
                            End If
                        Loop
                        'return power pts/units you cant use to base HQ
                        AddPLog("RETURN CHECKING FOR " & Game.Data.UnitObj(i).Name)
                        ' Return phase: repeated passes move surplus from each candidate back to
                        ' this HQ, one subformation per candidate per pass, until a pass moves
                        ' nothing.
                        v1 = 1
                        Do While v1 = 1
                            v1 = 0
                            For A = 0 To ConstructW.Counter
                                UnitId = ConstructW.Id(A)
                                w1 = ConstructW.Weight(A)
                                x1 = ConstructW.Data1(A)
                                ' Here ReinforcementList holds what the unit keeps, and
                                ' ReinforcementList2 what it holds beyond that.
                                ReinforcementList = New SimpleList
                                ReinforcementList2 = New SimpleList
                                IsHistorical = Game.Data.UnitObj(UnitId).Historical
                                If IsHistorical > -1 Then
                                    ModelMaster = Game.Data.HistoricalUnitObj(IsHistorical).ModelMaster
                                    If ModelMaster > -1 Then
                                        SubPart = Game.Data.UnitObj(UnitId).HistoricalSubPart
                                        If SubPart > -1 Then
                                            PreDef = Game.Data.HistoricalUnitObj(ModelMaster).SubParts(SubPart)
                                        Else
                                            PreDef = -1
                                        End If
                                    Else
                                        PreDef = -1
                                    End If
                                Else
                                    PreDef = -1
                                End If
                                If PreDef > -1 Then
                                    PreDef = Game.HandyFunctionsObj.GetPreDef(PreDef)
                                    For sf = 0 To Game.Data.UnitObj(PreDef).SFCount
                                        SFNumber = Game.Data.UnitObj(PreDef).SFList(sf)
                                        SfType = Game.Data.SFObj(SFNumber).Type
                                        ReinforcementType = Game.Data.SFTypeObj(SfType).ReinforcementType
                                        SfMoveType = Game.Data.SFObj(SFNumber).MoveType
                                        People = Game.Data.SFObj(SFNumber).People
                                        x = ReinforcementList.FindNr(ReinforcementType, SfMoveType, People, -1, -1, -1)
                                        SFNumberTypes = Game.Data.SFObj(SFNumber).Qty
                                        ' Unlike in the reinforcement phase, the staff rescaling
                                        ' here depends on the subordinate being an HQ, not on the
                                        ' template being one.
                                        If Game.Data.UnitObj(UnitId).IsHQ = True Then
                                            CarryWeight = 100 * (Game.HandyFunctionsObj.GetStaffPoints(PreDef) / Game.HandyFunctionsObj.GetStaffNeeded(UnitId))
                                            If Game.Data.SFTypeObj(SfType).StaffPts > 0 Then
                                                If Game.HandyFunctionsObj.GetStaffPercent(UnitId, False, 0, 0) < 100 Then
                                                    SFNumberTypes = SFNumberTypes * (100 / CarryWeight)
                                                ElseIf Game.HandyFunctionsObj.GetStaffPercent(UnitId, False, 0, 0) > 150 Then
                                                    SFNumberTypes = SFNumberTypes * (150 / CarryWeight)
                                                Else
                                                End If
                                            End If
                                        End If
                                        If x > -1 Then
                                            ReinforcementList.Weight(x) = ReinforcementList.Weight(x) + SFNumberTypes * Game.Data.SFTypeObj(SfType).PowerPts
                                            ReinforcementList.Data3(x) = ReinforcementList.Data3(x) + 1
                                        Else
                                            ReinforcementList.Add(ReinforcementType, SFNumberTypes * Game.Data.SFTypeObj(SfType).PowerPts, SfMoveType, People, 1, 0, 0, True)
                                        End If
                                    Next sf
                                End If
                                ' A historical HQ with no template keeps its returnable
                                ' staff-bearing power points adjusted to its staff level. Under
                                ' 100 percent it keeps more than it has, so nothing is surplus;
                                ' over 150 percent it keeps the 150 percent share. Example: 300
                                ' pts at 200 percent keeps Int(300*150/200) = 225, so 75 become
                                ' surplus. The kept total is filed under the type, move type and
                                ' people values left by the scan.
                                If PreDef = -1 And Game.Data.UnitObj(UnitId).Historical > -1 Then
                                    x = 0
                                    If Game.Data.UnitObj(UnitId).IsHQ = True Then
                                        For sf = 0 To Game.Data.UnitObj(UnitId).SFCount
                                            SFNumber = Game.Data.UnitObj(UnitId).SFList(sf)
                                            SfType = Game.Data.SFObj(SFNumber).Type
                                            If Game.Data.SFTypeObj(SfType).StaffPts > 0 And Game.Data.SFTypeObj(SfType).DontReturnFromHQ = False Then
                                                ReinforcementType = Game.Data.SFTypeObj(SfType).ReinforcementType
                                                If ReinforcementType > -1 Then
                                                    SfMoveType = Game.Data.SFObj(SFNumber).MoveType
                                                    People = Game.Data.SFObj(SFNumber).People
                                                    x = x + Game.Data.SFObj(SFNumber).Qty * Game.Data.SFTypeObj(SfType).PowerPts
                                                End If
                                            End If
                                        Next sf
                                        If x > 0 Then
                                            If Game.HandyFunctionsObj.GetStaffPercent(UnitId, False, 0, 0) < 100 Then
                                                x = Int(x * (100 / Game.HandyFunctionsObj.GetStaffPercent(UnitId, False, 0, 0)))
                                            ElseIf Game.HandyFunctionsObj.GetStaffPercent(UnitId, False, 0, 0) > 150 Then
                                                x = Int(x * (150 / Game.HandyFunctionsObj.GetStaffPercent(UnitId, False, 0, 0)))
                                            Else
                                            End If
                                        End If
                                        ReinforcementList.Add(ReinforcementType, x, SfMoveType, People, 0, 0, 0, True)
                                    End If
                                End If
                                ' Holdings flagged DontReturnFromHQ are never counted, so they are
                                ' never returned.
                                For sf = 0 To Game.Data.UnitObj(UnitId).SFCount
                                    SFNumber = Game.Data.UnitObj(UnitId).SFList(sf)
                                    SfType = Game.Data.SFObj(SFNumber).Type
                                    ReinforcementType = Game.Data.SFTypeObj(SfType).ReinforcementType
                                    SfMoveType = Game.Data.SFObj(SFNumber).MoveType
                                    People = Game.Data.SFObj(SFNumber).People
                                    x = ReinforcementList.FindNr(ReinforcementType, SfMoveType, People, -1, -1, -1)
                                    x = ReinforcementList2.FindNr(ReinforcementType, SfMoveType, People, -1, -1, -1)
                                    If Game.Data.SFTypeObj(SfType).DontReturnFromHQ = False Then
                                        If x > -1 Then
                                            ReinforcementList2.Weight(x) = ReinforcementList2.Weight(x) + Game.Data.SFObj(SFNumber).Qty * Game.Data.SFTypeObj(SfType).PowerPts
                                        Else
                                            ReinforcementList2.Add(ReinforcementType, Game.Data.SFObj(SFNumber).Qty * Game.Data.SFTypeObj(SfType).PowerPts, SfMoveType, People, 1, 0, 0, True)
                                        End If
                                    End If
                                Next sf
                                ' Surplus is holdings minus what is kept; keys falling below 1 are
                                ' dropped, and keys with nothing kept are surplus in full.
                                For LL = 0 To ReinforcementList.Counter
                                    ReinforcementType = ReinforcementList2.FindNr(ReinforcementList.Id(LL), ReinforcementList.Data1(LL), ReinforcementList.Data2(LL), -1, -1, -1)
                                    If ReinforcementType > -1 Then
                                        ReinforcementList2.Weight(ReinforcementType) = ReinforcementList2.Weight(ReinforcementType) - ReinforcementList.Weight(LL)
                                        If 1 > ReinforcementList2.Weight(ReinforcementType) Then
                                            ReinforcementList2.RemoveNr(ReinforcementType)
                                        End If
                                    End If
                                Next LL
                                ' For a subordinate HQ, amounts booked for its own subordinates as
                                ' undeliverable are kept rather than returned.
                                If Game.Data.UnitObj(UnitId).IsHQ = True Then
                                    For SL = 0 To Game.Data.UnitCounter
                                        If Game.Data.UnitObj(SL).HQ = UnitId And IsNothing(UnitReinforcementList4(SL)) = False Then
                                            'decrease redundant power pts (as not all units can use them)
                                            For LL = 0 To UnitReinforcementList4(SL).Counter
                                                x1 = ReinforcementList2.FindNr(UnitReinforcementList4(SL).Id(LL), UnitReinforcementList4(SL).Data1(LL), UnitReinforcementList4(SL).Data2(LL), -1, -1, -1)
                                                If x1 > -1 Then
                                                    ReinforcementList2.Weight(x1) = ReinforcementList2.Weight(x1) - UnitReinforcementList4(SL).Weight(LL)
                                                    If 1 > ReinforcementList2.Weight(x1) Then
                                                        ReinforcementList2.RemoveNr(x1)
                                                    End If
                                                End If
                                            Next LL
                                        End If
                                    Next SL
                                End If
                                For LL = ReinforcementList2.Counter To 0 Step -1
                                    ' AutoReinforce_UnitWillGive picks a subformation of the
                                    ' subordinate for this key; any result not above -1 skips the
                                    ' key.
                                    x = AutoReinforce_UnitWillGive(UnitId, ReinforcementList2.Id(LL), ReinforcementList2.Data1(LL), ReinforcementList2.Data2(LL))
                                    If x > -1 Then
                                        'check transfermode
                                        Data1 = -2
                                        If Game.Data.RuleVar(340) = -1 Then Data1 = -1
                                        ' Same mode choice as for reinforcement, using the HQ's
                                        ' capacities and the reach cost to the subordinate, since
                                        ' the reach maps were made from the HQ.
                                        If (Game.Data.RuleVar(340) = 2 Or Game.Data.RuleVar(340) = 3) And Game.Data.UnitObj(i).AirCap >= SPMapMatrix(Game.Data.UnitObj(UnitId).Map).Value(Game.Data.UnitObj(UnitId).X, Game.Data.UnitObj(UnitId).Y) * Game.Data.SFTypeObj(Game.Data.SFObj(x).Type).Weight Then
                                            Data1 = 2
                                            Game.EditObj.TempValue = SPMapMatrix
                                        ElseIf (Game.Data.RuleVar(340) = 1 Or Game.Data.RuleVar(340) = 3) And Game.Data.UnitObj(i).NavyCap >= SPMapMatrix2(Game.Data.UnitObj(UnitId).Map).Value(Game.Data.UnitObj(UnitId).X, Game.Data.UnitObj(UnitId).Y) * Game.Data.SFTypeObj(Game.Data.SFObj(x).Type).Weight Then
                                            Data1 = 1
                                            Game.EditObj.TempValue = SPMapMatrix2
                                        ElseIf (Game.Data.RuleVar(340) = 0 Or Game.Data.RuleVar(340) = 3) And Game.Data.UnitObj(i).LandCap >= SPMapMatrix3(Game.Data.UnitObj(UnitId).Map).Value(Game.Data.UnitObj(UnitId).X, Game.Data.UnitObj(UnitId).Y) * Game.Data.SFTypeObj(Game.Data.SFObj(x).Type).Weight Then
                                            Data1 = 0
                                            Game.EditObj.TempValue = SPMapMatrix3
                                        End If
                                        'validate if it is really possible to get from i to unitid within carrycap without airfield
                                        Game.EditObj.TempValue2 = Game.EditObj.TempValue.Clone
                                        Game.HandyFunctionsObj.MakeMovePrediction2(Game.Data.Turn, Game.Data.SFTypeObj(Game.Data.SFObj(x).Type).MoveType, Game.Data.SFTypeObj(Game.Data.SFObj(x).Type).Theater, Game.Data.SFObj(x).Ap, Game.Data.UnitObj(i).X, Game.Data.UnitObj(i).Y, Game.Data.UnitObj(i).Map, True, True, False, True, False, False, False, False, False, False, False, 0, False, False, False, False, -1, -1, -1, -1, 0, 9999, -1, 0)
                                        If Game.EditObj.TempValue(Game.Data.UnitObj(UnitId).Map).Value(Game.Data.UnitObj(UnitId).X, Game.Data.UnitObj(UnitId).Y) <= Game.Data.SFObj(x).Ap Then
                                            Data1 = -1
                                        End If
                                        Game.EditObj.TempValue = Game.EditObj.TempValue2
                                        ' Only a found mode moves anything; otherwise the key is
                                        ' skipped and the surplus stays where it is.
                                        If Data1 > -2 Then
                                            AddPLog("(RETURN) transfer 1 " & Game.Data.SFTypeObj(Game.Data.SFObj(x).Type).Name & " FROM " & Game.Data.UnitObj(UnitId).Name & ", landcap=" & Str(Game.Data.UnitObj(i).LandCap) & ", railcap=" & Str(Game.Data.UnitObj(i).AirCap) & ", seacap=" & Str(Game.Data.UnitObj(i).NavyCap))
                                            UnitId2 = Game.Data.SFObj(x).Type
                                            If Data1 = -1 Then
                                                ' Sender and receiver are swapped compared with the
                                                ' reinforcement transfer. The non-direct call passes
                                                ' i as the eighth argument, where the reinforcement
                                                ' call passes -1.
                                                DoTransfer(UnitId, i, 0, x, 1, True, False, -1, True)
                                            Else
                                                DoTransfer(UnitId, i, Data1, x, 1, False, False, i, True)
                                            End If
                                            ' Exit For limits each candidate to one returned
                                            ' subformation per pass.
                                            v1 = 1
                                            Exit For
                                        End If
                                    End If
                                Next LL
                            Next A
                        Loop
                    End If
                End If
            Next i
        Next LevelNr
        ' Saves every log line added since the counter was reset, including the per-HQ checks and
        ' each transfer.
        WritePLog("autoreinforcelog")
    End Sub


End Class
