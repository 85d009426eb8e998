Partial Public Class ProcessingClass
    ''' <summary>
    ''' Applies SetCapForUnit to every unit of the regime whose turn it is and whose PreDef is -1;
    ''' other regimes' units are left untouched.
    ''' </summary>
    Public Sub SetCapForUnitS()
        Dim i As Integer
        For i = 0 To game.Data.UnitCounter
            If game.Data.UnitObj(i).Regime = game.Data.Turn And game.Data.UnitObj(i).PreDef = -1 Then
                game.HandyFunctionsObj.SetCapForUnit(i)
            End If
        Next i
    End Sub
    Public Sub DoSupplySystem()
        Dim i As Integer
        Dim j As Integer
        Dim UnitMap(250) As Coordinate
        Dim tempMapID As Integer, xx As Integer, yy As Integer
        Dim CoordLst As CoordList
        Dim SLst As SimpleList


        Dim SupID As Integer, SupNeed As Integer, tempSupNeed As Integer
        Dim SupLimit As Integer, SupForThisUnit As Integer, ExtraSupLeft As Integer
        Dim SupReservePercent As Single
        Dim Done As Integer
        Dim HOrderAtDeptHead As Integer, HOrder As Integer, LOrder As Integer
        ' SupplyBefore holds each subordinate's requested amount and SupplyMovedTotal what it
        ' actually received; together they give the percentage recorded at the end.
        Dim SupplyBefore(game.Data.UnitCounter) As Integer
        Dim SupplyMovedTotal(game.Data.UnitCounter) As Integer
        Dim HQorder() As Integer
        Dim UnitSuppliesLeft() As Integer
        ' HQAllocated keeps, per subordinate HQ, the value read at its hex when it was supplied;
        ' that HQ adds it to every hex before distributing in turn.
        Dim HQAllocated(game.Data.UnitCounter) As Integer
        Dim SupplyAntiLostFromThisUnit As Integer

        ' With no units there is nothing to index, and the arrays below would be sized from a
        ' negative bound.
        If game.Data.UnitCounter < 0 Then Exit Sub
        ReDim HQorder(game.Data.UnitCounter)
        ReDim UnitSuppliesLeft(game.Data.UnitCounter)

        HOrderAtDeptHead = -1
        For i = 0 To game.Data.UnitCounter
            HQorder(i) = -1
            SupplyMovedTotal(i) = 0
            UnitSuppliesLeft(i) = 0
            ' When RuleVar(322) is 1, every unit's Reserve is cleared, whatever its regime, before
            ' the HQs compute what they can spare.
            If game.Data.RuleVar(322) = 1 Then game.Data.UnitObj(i).Reserve = 0
            If game.Data.UnitObj(i).Regime = game.Data.Turn Then game.Data.UnitObj(i).SupplyInReq = 0

            ' For the active regime, units not given reset SupplyConsume and given units reset
            ' SupplyIn, so these figures start from zero for this turn.
            If game.Data.UnitObj(i).Regime = game.Data.Turn And game.Data.UnitObj(i).PreDef = -1 Then

                If Not game.Data.UnitObj(i).UnitIsGiven Then
                    game.Data.UnitObj(i).SupplyConsume = 0
                Else
                    game.Data.UnitObj(i).SupplyIn = 0
                End If
            End If
        Next i

        Do

            Done = 0

            ' Each pass assigns one depth level. Pass 0 marks top HQs (HQ = -1) as 0, and pass n
            ' marks HQs whose superior got n-1. For a chain A over B over C, passes 0, 1 and 2
            ' assign and pass 3 assigns nothing, ending the loop.
            HOrderAtDeptHead = HOrderAtDeptHead + 1

            For i = 0 To game.Data.UnitCounter
                If game.Data.UnitObj(i).UnitIsGiven = False And game.Data.UnitObj(i).Regime = game.Data.Turn And game.Data.UnitObj(i).IsHQ = True And game.Data.UnitObj(i).PreDef <= -1 Then

                    If HOrderAtDeptHead = 0 Then
                        If game.Data.UnitObj(i).HQ = -1 Then
                            HQorder(i) = 0
                            Done = 1
                        End If
                    Else
                        ' HQorder(i) = -1 keeps an HQ from being given a second depth. An HQ whose
                        ' chain never reaches a top HQ keeps -1 and takes no part in either later
                        ' phase.
                        If game.Data.UnitObj(i).UnitIsGiven = False And game.Data.UnitObj(i).HQ > -1 And HQorder(i) = -1 And game.Data.UnitObj(i).PreDef <= -1 Then
                            SupID = game.Data.UnitObj(i).HQ
                            If HQorder(SupID) = HOrderAtDeptHead - 1 Then
                                Done = 1
                                HQorder(i) = HOrderAtDeptHead
                            End If
                        End If
                    End If

                End If
            Next i
        Loop While Done > 0
        ' The last pass assigned nothing, so stepping back one gives the deepest level used: 2 in
        ' the A, B, C example.
        HOrderAtDeptHead = HOrderAtDeptHead - 1
        LOrder = HOrderAtDeptHead
        ' Bottom-up, deepest level first, so a subordinate HQ's shortfall in UnitSuppliesLeft is
        ' known before its superior adds it to its own need.
        Do While LOrder >= 0
            For i = 0 To game.Data.UnitCounter
                If game.Data.UnitObj(i).UnitIsGiven = False And game.Data.UnitObj(i).Regime = game.Data.Turn And game.Data.UnitObj(i).IsHQ = True And game.Data.UnitObj(i).PreDef <= -1 Then
                    If HQorder(i) = LOrder Then
                        ' Need amount for all substructure
                        SupID = i
                        ' What the HQ can spare is its Supply minus Reserve, floored at zero.
                        SupLimit = game.Data.UnitObj(i).Supply - game.Data.UnitObj(i).Reserve
                        SupNeed = 0
                        If SupLimit < 0 Then SupLimit = 0
                        For j = 0 To game.Data.UnitCounter
                            If game.Data.UnitObj(j).UnitIsGiven = False And game.Data.UnitObj(j).Regime = game.Data.Turn And game.Data.UnitObj(j).HQ = i And game.Data.UnitObj(j).PreDef <= -1 Then
                                If game.Data.UnitObj(j).IsHQ Then
                                    ' Subordinate HQs count only the shortfall they could not
                                    ' cover themselves, while combat units count their full need,
                                    ' which is also stored as their SupplyInReq.
                                    SupNeed = SupNeed + UnitSuppliesLeft(j)
                                    SupplyBefore(j) = UnitSuppliesLeft(j)
                                Else
                                    tempSupNeed = game.HandyFunctionsObj.UnitSupplyNeed(j, True)
                                    SupNeed = SupNeed + tempSupNeed
                                    SupplyBefore(j) = tempSupNeed
                                    game.Data.UnitObj(j).SupplyInReq = tempSupNeed
                                End If
                            End If
                        Next j
                        ' Only non-top HQs scale their subordinates' need by SOSupReqPercent. A
                        ' need of 200 at 50 becomes 100 before the HQ's own need is added.
                        If game.Data.UnitObj(i).HQ <> -1 Then SupNeed = SupNeed * (game.Data.UnitObj(i).SOSupReqPercent / 100)
                        SupNeed = SupNeed + game.HandyFunctionsObj.UnitSupplyNeed(i, False)
                        ' The shortfall passes upward. With 300 to spare and a need of 400,
                        ' UnitSuppliesLeft becomes 100; with a need of 250 it is 0.
                        tempSupNeed = SupLimit - SupNeed
                        If tempSupNeed < 0 Then
                            UnitSuppliesLeft(i) = -tempSupNeed
                        Else
                            UnitSuppliesLeft(i) = 0
                        End If
                        game.Data.UnitObj(i).SupplyInReq = UnitSuppliesLeft(i)
                    End If
                End If
            Next i
            LOrder = LOrder - 1
        Loop
        'Move Supply
        For HOrder = 0 To HOrderAtDeptHead
            For i = 0 To game.Data.UnitCounter
                If game.Data.UnitObj(i).Regime = game.Data.Turn And game.Data.UnitObj(i).IsHQ = True Then
                    If HOrder = HQorder(i) Then
                        ' Unlike the estimate pass, Reserve is not subtracted here; the HQ's whole
                        ' Supply is the limit.
                        SupLimit = game.Data.UnitObj(i).Supply
                        SupNeed = game.HandyFunctionsObj.UnitSupplyNeed(i, False)
                        If SupLimit < 0 Then SupLimit = 0
                        SLst = New SimpleList
                        For j = 0 To game.Data.UnitCounter
                            ' Units with X = -1 are skipped, so units off the map neither add to
                            ' the need nor get an allotment.
                            If game.Data.UnitObj(j).UnitIsGiven = False And game.Data.UnitObj(j).X > -1 And game.Data.UnitObj(j).PreDef <= -1 Then
                                If game.Data.UnitObj(j).Regime = game.Data.Turn And game.Data.UnitObj(j).HQ = i Then
                                    If game.Data.UnitObj(j).IsHQ Then
                                        SupNeed = SupNeed + UnitSuppliesLeft(j)
                                    Else
                                        tempSupNeed = game.HandyFunctionsObj.UnitSupplyNeed(j, True)
                                        SupNeed = SupNeed + tempSupNeed
                                    End If
                                End If
                            End If
                        Next j
                        ' SupplyReq is the subordinates' share only; the HQ's own need is taken
                        ' back out.
                        game.Data.UnitObj(i).SupplyReq = SupNeed - game.HandyFunctionsObj.UnitSupplyNeed(i, False)
                        ' The HQ's own need stays in the divisor, so it lowers the ratio for
                        ' subordinates. With 300 available and 600 needed, the ratio is 0.5.
                        If SupNeed > SupLimit Then
                            SupReservePercent = SupLimit / SupNeed
                        Else
                            SupReservePercent = 1
                        End If
                        For j = 0 To game.Data.UnitCounter
                            If game.Data.UnitObj(j).UnitIsGiven = False And game.Data.UnitObj(j).X > -1 And game.Data.UnitObj(j).PreDef <= -1 Then
                                If game.Data.UnitObj(j).Regime = game.Data.Turn And game.Data.UnitObj(j).HQ = i Then
                                    SupForThisUnit = 0
                                    If game.Data.UnitObj(j).IsHQ = False Then
                                        SupForThisUnit = game.HandyFunctionsObj.UnitSupplyNeed(j, True)
                                    End If
                                    If game.Data.UnitObj(j).IsHQ Then
                                        SupForThisUnit = SupForThisUnit + UnitSuppliesLeft(j)
                                    End If
                                    ' Int truncates, so a request of 81 at ratio 0.5 yields 40.
                                    SupForThisUnit = Int(SupForThisUnit * SupReservePercent)
                                    SLst.Add(j, 0, SupForThisUnit, 0, 0, 0, 0, True)
                                End If
                            End If
                        Next j
                        'Move
                        If SLst.Counter > -1 Then
                            ' An HQ off the map (X = -1) sends nothing, though its subordinates
                            ' were already counted in SupplyReq.
                            If game.Data.UnitObj(i).X > -1 Then

                                ExtraSupLeft = game.Data.RuleVar(99)
                                CoordLst = game.HandyFunctionsObj.MakeMovePrediction2(game.Data.Turn, ExtraSupLeft, 99, game.Data.RuleVar(3), _
                                    game.Data.UnitObj(i).X, game.Data.UnitObj(i).Y, game.Data.UnitObj(i).Map, True, True, True, True, False, True, False, False, False, False, False, 0, False, False, False, False, -1, -1, -1, -1, 0, 9999, -1, 0)
                                ' A value recorded for this HQ when it was itself supplied is
                                ' added to every hex on every map. This makes its subordinates'
                                ' values at least that high before the range and loss thresholds
                                ' below are checked.
                                If HQAllocated(i) > 0 Then
                                    For tempMapID = 0 To game.Data.MapCounter
                                        For xx = 0 To game.Data.MapObj(tempMapID).MapWidth
                                            For yy = 0 To game.Data.MapObj(tempMapID).MapHeight
                                                game.EditObj.TempValue(tempMapID).Value(xx, yy) = game.EditObj.TempValue(tempMapID).Value(xx, yy) + HQAllocated(i)
                                            Next yy
                                        Next xx
                                    Next tempMapID
                                End If
                                For j = 0 To SLst.Counter
                                    ' Data2 = 1 marks a subordinate whose hex value exceeds
                                    ' RuleVar(3); such units receive nothing and their allotment
                                    ' stays in the HQ.
                                    If game.EditObj.TempValue(game.Data.UnitObj(SLst.Id(j)).Map).Value(game.Data.UnitObj(SLst.Id(j)).X, game.Data.UnitObj(SLst.Id(j)).Y) > game.Data.RuleVar(3) Then
                                        SLst.Data2(j) = 1
                                    Else
                                        SLst.Data2(j) = 0
                                    End If
                                Next j
                                ' March to destination
                                For j = 0 To SLst.Counter
                                    If SLst.Data2(j) = 0 Then
                                        SupID = SLst.Id(j)
                                        SupForThisUnit = SLst.Data1(j)
                                        SupLimit = SupForThisUnit
                                        ' The three checks each cut from the full allotment, and a
                                        ' later check that passes overrides an earlier one. An
                                        ' allotment of 100 becomes 75, 50 or 25, not a compounded
                                        ' amount.
                                        If game.EditObj.TempValue(game.Data.UnitObj(SLst.Id(j)).Map).Value(game.Data.UnitObj(SLst.Id(j)).X, game.Data.UnitObj(SLst.Id(j)).Y) > game.Data.RuleVar(51) Then
                                            SupForThisUnit = Int(SupLimit * 0.75)
                                        End If
                                        If game.EditObj.TempValue(game.Data.UnitObj(SLst.Id(j)).Map).Value(game.Data.UnitObj(SLst.Id(j)).X, game.Data.UnitObj(SLst.Id(j)).Y) > game.Data.RuleVar(52) Then
                                            SupForThisUnit = Int(SupLimit * 0.5)
                                        End If
                                        If game.EditObj.TempValue(game.Data.UnitObj(SLst.Id(j)).Map).Value(game.Data.UnitObj(SLst.Id(j)).X, game.Data.UnitObj(SLst.Id(j)).Y) > game.Data.RuleVar(53) Then
                                            SupForThisUnit = Int(SupLimit * 0.25)
                                        End If
                                        ' SupLimit now holds the amount after range loss; this is
                                        ' what the HQ is debited.
                                        SupLimit = SupForThisUnit
                                        SupplyAntiLostFromThisUnit = game.HandyFunctionsObj.GetAntiSupply(game.Data.UnitObj(i).X, game.Data.UnitObj(i).Y, game.Data.UnitObj(i).Map, game.Data.UnitObj(SupID).X, game.Data.UnitObj(SupID).Y, game.Data.UnitObj(SupID).Map)
                                        ' GetAntiSupply yields a percentage taken from the
                                        ' post-range amount. For 75 at 30, Int(22.5) = 22 is lost
                                        ' and 53 arrives.
                                        SupplyAntiLostFromThisUnit = Int(SupForThisUnit * (SupplyAntiLostFromThisUnit / 100))
                                        SupForThisUnit = SupForThisUnit - SupplyAntiLostFromThisUnit
                                        ' The interdicted amount is added to the regime's
                                        ' SASSupplyLost total and is also passed to
                                        ' SetAntiSupplyKills.
                                        game.Data.RegimeObj(game.Data.Turn).SASSupplyLost = game.Data.RegimeObj(game.Data.Turn).SASSupplyLost + SupplyAntiLostFromThisUnit
                                        game.HandyFunctionsObj.SetAntiSupplyKills(game.Data.UnitObj(i).X, game.Data.UnitObj(i).Y, game.Data.UnitObj(i).Map, game.Data.UnitObj(SupID).X, game.Data.UnitObj(SupID).Y, game.Data.UnitObj(SupID).Map, SupplyAntiLostFromThisUnit, 0, 0)

                                        ' HQAllocated is recorded only when RuleVar(324) is 1 and
                                        ' the active regime is not AI; otherwise subordinate HQs
                                        ' distribute on unmodified values.
                                        If game.Data.RuleVar(324) = 1 And game.Data.RegimeObj(game.Data.Turn).AI = False Then
                                            HQAllocated(SupID) = game.EditObj.TempValue(game.Data.UnitObj(SupID).Map).Value(game.Data.UnitObj(SupID).X, game.Data.UnitObj(SupID).Y)
                                        End If
                                        ' Interdicted supply leaves the HQ but reaches no unit,
                                        ' while range loss never leaves the HQ. In the 100 to 75
                                        ' to 53 example, the HQ loses 75 and the unit gains 53.
                                        game.Data.UnitObj(SupID).Supply = game.Data.UnitObj(SupID).Supply + SupForThisUnit
                                        SupplyMovedTotal(SupID) = SupplyMovedTotal(SupID) + SupForThisUnit
                                        game.Data.UnitObj(SupID).SupplyLost = game.Data.UnitObj(SupID).SupplyLost + SupplyAntiLostFromThisUnit
                                        game.Data.UnitObj(SupID).SupplyIn = game.Data.UnitObj(SupID).SupplyIn + SupForThisUnit
                                        game.Data.UnitObj(i).SupplyOut = game.Data.UnitObj(i).SupplyOut + SupLimit
                                        ' Data1 keeps the part of the allotment that did not
                                        ' arrive. For a subordinate HQ, Supply is raised here
                                        ' before its own level is processed.
                                        SLst.Data1(j) = SLst.Data1(j) - SupForThisUnit
                                        game.Data.UnitObj(i).Supply = game.Data.UnitObj(i).Supply - SupLimit
                                    End If
                                Next j
                            End If
                        End If
                    End If
                End If
            Next i
        Next HOrder

        For i = 0 To game.Data.UnitCounter
            If game.Data.UnitObj(i).Regime = game.Data.Turn Then
                If SupplyBefore(i) > 0 Then
                    ' The received share of the request is truncated to a whole percent: 60 of 80
                    ' gives 75. Units with no recorded request get -1.
                    game.Data.UnitObj(i).LastSupplyPercent = Int((SupplyMovedTotal(i) / SupplyBefore(i)) * 100)
                Else
                    game.Data.UnitObj(i).LastSupplyPercent = -1
                End If
            End If
        Next i
    End Sub

End Class
