Imports VB = Microsoft.VisualBasic
Imports System
Imports System.IO.Path
Imports ICSharpCode.SharpZipLib.Zip
Imports ICSharpCode.SharpZipLib.Core


Partial Public Class NewAIClass



    ''' <summary>
    ''' Restores the saved groups of the side to move, or builds them from scratch, then assigns
    ''' units in a fixed run of passes. Each pass only claims units whose AIGroup is still -1, so
    ''' earlier passes win: historical HQs, units under a grouped HQ, remaining HQs, direct
    ''' subordinates of those HQs, units in an area around a low-type HQ, and finally one battle
    ''' group per area for whatever is left.
    ''' </summary>
    Public Sub MakeGroups()

        Dim c As Integer
        Dim h As Integer
        Dim h2 As Integer
        Dim his As Integer
        Dim i As Integer
        Dim r As Integer
        Dim g As Integer

        Dim counter1 As Integer

        Dim a As Integer

        Dim x2 As Integer
        Dim y2 As Integer
        Dim v As Integer

        ' Per-call scratch indexed by area number. areaex marks areas that already got a battle
        ' group this call, areatypecount holds that group's index, and AreaMakeGroup holds the
        ' historical HQ group of a wide area.
        Dim areaex(AreaCount) As Integer
        Dim areatypecount(AreaCount) As Integer
        Dim AreaMakeGroup(AreaCount) As Integer
        Dim x As Integer
        Dim y As Integer

        ReDim CorpsSource(GroupCounter)


        ' -1 means no HQ group claims the area yet; only areas 1 and up are set, because every
        ' lookup first requires r > 0.
        For a = 1 To AreaCount
            AreaMakeGroup(a) = -1
        Next a

        ' Saved groups are restored only when the stored counter is above zero. A stored value of
        ' zero or less goes to the rebuild branch, which clears every unit's AIGroup.
        If game.Data.RegimeObj(game.Data.Turn).AIGroupCounter > 0 Then
            GroupCounter = game.Data.RegimeObj(game.Data.Turn).AIGroupCounter
            ReDim GroupType(GroupCounter)
            ReDim GroupHis(GroupCounter)
            ReDim GroupName(GroupCounter)
            ReDim GroupAttack(GroupCounter)
            ReDim GroupDefend(GroupCounter)
            ReDim GroupFallBack(GroupCounter)
            ReDim GroupFollowUp(GroupCounter)
            ReDim TempGroupTarget(GroupCounter)
            ReDim CorpsLoc(GroupCounter)
            ' Copies each saved group's type, name, historical link and last attack, defend,
            ' follow-up and fall-back values from the regime record, indices 0 to GroupCounter.
            For c = 0 To GroupCounter

                GroupType(c) = game.Data.RegimeObj(game.Data.Turn).AIGroupType(c)
                GroupName(c) = game.Data.RegimeObj(game.Data.Turn).AIGroupName(c)
                GroupHis(c) = game.Data.RegimeObj(game.Data.Turn).AIGroupHis(c)
                GroupAttack(c) = game.Data.RegimeObj(game.Data.Turn).AIGroupLastAttack(c)
                GroupDefend(c) = game.Data.RegimeObj(game.Data.Turn).AIGroupLastDefend(c)
                GroupFollowUp(c) = game.Data.RegimeObj(game.Data.Turn).AIGroupLastFollowUp(c)
                GroupFallBack(c) = game.Data.RegimeObj(game.Data.Turn).AIGroupLastFallBack(c)

            Next c

            ' Clears group links that point past the restored count, and HQ links to units that
            ' now belong to another regime, so the later passes never index past the arrays or
            ' attach a unit to a foreign HQ.
            For c = 0 To game.Data.UnitCounter
                If GetRegime(game.Data.UnitObj(c).Regime) = GetGameDataTurn() Then
                    If game.Data.UnitObj(c).PreDef = -1 Then
                        If game.Data.UnitObj(c).AIGroup > GroupCounter Then
                            game.Data.UnitObj(c).AIGroup = -1
                        End If
                        h = game.Data.UnitObj(c).HQ
                        If h > -1 Then
                            If GetRegime(game.Data.UnitObj(h).Regime) <> GetGameDataTurn() Then
                                game.Data.UnitObj(c).HQ = -1
                            End If
                        End If

                    End If
                End If
            Next c

            For a = 0 To game.Data.UnitCounter
                If game.Data.UnitObj(a).PreDef = -1 Then
                    If GetRegime(game.Data.UnitObj(a).Regime) = GetGameDataTurn() And game.Data.UnitObj(a).AIGroup > -1 And game.Data.UnitObj(a).IsHQ = False Then
                        If game.Data.UnitObj(a).TempCategory = 1 Then
                            If game.Data.UnitObj(a).AIGroup > GroupCounter Then
                                game.Data.UnitObj(a).AIGroup = -1
                                AddLog("FOUND ORPHIN UNIT. " & game.Data.UnitObj(a).Name)
                            End If
                        End If
                    End If
                End If
            Next a

            ' Walks downward so that removing group c and shifting the higher groups down never
            ' skips a group that has not been checked yet.
            For c = GroupCounter To 0 Step -1
                h = GetGroupHQ(c)
                ' A group for which GetGroupHQ returns -1 is dropped.
                If h = -1 Then
                    ' Moves every later group down one slot, which overwrites entry c; the last
                    ' slot stays as a stale copy beyond the new GroupCounter.
                    For d = c To GroupCounter - 1
                        GroupType(d) = GroupType(d + 1)
                        GroupName(d) = GroupName(d + 1)
                        GroupAttack(d) = GroupAttack(d + 1)
                        GroupDefend(d) = GroupDefend(d + 1)
                        GroupFallBack(d) = GroupFallBack(d + 1)
                        GroupFollowUp(d) = GroupFollowUp(d + 1)
                        GroupHis(d) = GroupHis(d + 1)
                    Next d
                    GroupCounter = GroupCounter - 1
                    ' Units of the side to move that point at group c are left ungrouped, and those
                    ' at higher groups are lowered by one, so their links follow the shifted entries.
                    For a = 0 To game.Data.UnitCounter
                        If game.Data.UnitObj(a).PreDef = -1 Then
                            If game.Data.UnitObj(a).AIGroup >= c And GetRegime(game.Data.UnitObj(a).Regime) = GetGameDataTurn() Then
                                If game.Data.UnitObj(a).AIGroup = c Then
                                    game.Data.UnitObj(a).AIGroup = -1
                                Else
                                    game.Data.UnitObj(a).AIGroup = game.Data.UnitObj(a).AIGroup - 1
                                End If
                            End If
                        End If
                    Next a
                End If
            Next c


        Else
            ' On a fresh build there can be at most one group per HQ from the next three passes,
            ' so these arrays are sized to UnitCounter. The trim at the end of the method cuts
            ' them back to GroupCounter.
            ReDim GroupType(game.Data.UnitCounter)
            ReDim GroupHis(game.Data.UnitCounter)
            ReDim GroupName(game.Data.UnitCounter)
            ReDim GroupAttack(game.Data.UnitCounter)
            ReDim GroupDefend(game.Data.UnitCounter)
            ReDim GroupFallBack(game.Data.UnitCounter)
            ReDim GroupFollowUp(game.Data.UnitCounter)
            ReDim TempGroupTarget(GroupCounter)
            ReDim CorpsLoc(GroupCounter)
            For a = 0 To AreaCount
                areatypecount(a) = -1
            Next a

            ' Starting at -1 makes the first new group index 0. Every unit of the side to move is
            ' set ungrouped, so all the passes below see it.
            GroupCounter = -1
            For c = 0 To game.Data.UnitCounter
                If GetRegime(game.Data.UnitObj(c).Regime) = GetGameDataTurn() Then
                    game.Data.UnitObj(c).AIGroup = -1
                End If
            Next c


        End If


        ' First pass: each ungrouped historical HQ on the map gets its own group, typed from its
        ' historical record.
        For a = 0 To game.Data.UnitCounter


            'make HQ groups
            'only when not in a group!
            If game.Data.UnitObj(a).PreDef = -1 Then
                If GetRegime(game.Data.UnitObj(a).Regime) = GetGameDataTurn() And game.Data.UnitObj(a).AIGroup = -1 And game.Data.UnitObj(a).X > -1 And game.Data.UnitObj(a).PreDef = -1 And GetRegime(game.Data.UnitObj(a).Regime) = GetGameDataTurn() Then

                    If game.Data.UnitObj(a).Historical > -1 Then
                        If game.Data.UnitObj(a).IsHQ = True Then
                            counter1 = game.Data.UnitObj(a).Historical
                            GroupCounter = GroupCounter + 1
                            GrowGroupArrays()
                            GroupType(GroupCounter) = game.Data.HistoricalUnitObj(counter1).Type
                            GroupHis(GroupCounter) = counter1
                            GroupName(GroupCounter) = game.Data.UnitObj(a).Name
                            game.Data.UnitObj(a).AIGroup = GroupCounter
                            x = game.Data.UnitObj(a).X
                            y = game.Data.UnitObj(a).Y
                            ' When the HQ stands in a wide area and its type is 5 or lower, the
                            ' area is tied to this group. A later HQ in the same area overwrites
                            ' it, so the last one scanned wins.
                            r = AreaMatrixWide(x, y)
                            If r > 0 And GroupType(GroupCounter) <= 5 Then
                                AreaMakeGroup(r) = GroupCounter
                            End If
                        End If
                    End If
                End If
            End If
        Next a

        'make Unit HQ (non AI)groups
        For c = 0 To game.Data.UnitCounter
            If game.Data.UnitObj(c).PreDef = -1 Then
                If game.Data.UnitObj(c).X > -1 And game.Data.UnitObj(c).PreDef = -1 And GetRegime(game.Data.UnitObj(c).Regime) = GetGameDataTurn() Then
                    ' Second pass: ungrouped units on the map join their HQ's group or, lacking an
                    ' HQ, the HQ group of their area.
                    If game.Data.UnitObj(c).AIGroup = -1 Then
                        h = game.Data.UnitObj(c).HQ
                        ' HQs are forced into the else branch, where the IsHQ = False test leaves
                        ' them untouched, so this pass never groups an HQ.
                        If game.Data.UnitObj(c).IsHQ = True Then
                            h = -1
                        End If
                        If h > -1 Then
                            If game.Data.UnitObj(h).AIGroup > -1 Then
                                ' The HQ's group must be of type 5 or lower, unless the unit
                                ' itself has air units; air units can join a group of any type.
                                If GroupType(game.Data.UnitObj(h).AIGroup) <= 5 Or game.HandyFunctionsObj.HasUnitAirSF(c, False, False, False) = True Then
                                    his = game.Data.UnitObj(h).Historical
                                    If his > -1 Then
                                        ' Looks the group up through the HQ's historical index, so
                                        ' only HQs with a historical record can take units here.
                                        g = GetGroup(his)

                                        If g > -1 Then
                                            x = game.Data.UnitObj(c).X
                                            y = game.Data.UnitObj(c).Y
                                            x2 = game.Data.UnitObj(h).X
                                            y2 = game.Data.UnitObj(h).Y
                                            v = 0
                                            ' The unit counts as close when the two hexes share a
                                            ' wide area, when one's narrow area equals the other's
                                            ' wide area, or when they are within 5 hexes. Air
                                            ' units always count as close. For example, a unit 7
                                            ' hexes away in another wide area is left for a later
                                            ' pass.
                                            If AreaMatrixWide(x, y) = AreaMatrixWide(x2, y2) Then v = 1
                                            If AreaMatrixNarrow(x, y) = AreaMatrixWide(x2, y2) Then v = 1
                                            If AreaMatrixWide(x, y) = AreaMatrixNarrow(x2, y2) Then v = 1
                                            If game.HandyFunctionsObj.Distance(x, y, 0, x2, y2, 0, 9999) <= 5 Then v = 1
                                            If game.HandyFunctionsObj.HasUnitAirSF(c, False, False, False) = True Then v = 1
                                            If v = 1 Then
                                                game.Data.UnitObj(c).AIGroup = g
                                            End If

                                        End If


                                    End If
                                End If
                            End If
                        Else
                            ' Only a non-HQ with no HQ at all gets here. Its wide area is tried
                            ' first and its narrow area only when the wide value is below 1, then
                            ' it joins that area's historical HQ group if the first pass set one.
                            If game.Data.UnitObj(c).HQ = -1 And game.Data.UnitObj(c).IsHQ = False Then
                                r = AreaMatrixWide(game.Data.UnitObj(c).X, game.Data.UnitObj(c).Y)
                                If r < 1 Then
                                    r = AreaMatrixNarrow(game.Data.UnitObj(c).X, game.Data.UnitObj(c).Y)
                                End If
                                If r > 0 Then
                                    If AreaMakeGroup(r) > -1 Then
                                        game.Data.UnitObj(c).AIGroup = AreaMakeGroup(r)
                                    End If

                                End If
                            End If
                        End If
                    End If
                End If
            End If
        Next c

        'make HQ(AI) group
        For c = 0 To game.Data.UnitCounter
            If game.Data.UnitObj(c).PreDef = -1 Then
                If GetRegime(game.Data.UnitObj(c).Regime) = GetGameDataTurn() And game.Data.UnitObj(c).AIGroup = -1 And game.Data.UnitObj(c).X > -1 And game.Data.UnitObj(c).PreDef = -1 And GetRegime(game.Data.UnitObj(c).Regime) = GetGameDataTurn() Then


                    ' Third pass: remaining ungrouped HQs, those without a historical record, get
                    ' groups typed by the HQ chain. No HQs below or above gives 6; otherwise 0
                    ' below gives 5, 1 gives 6, 2 gives 7, and more gives 8. For example, an HQ
                    ' with a superior but no subordinate HQs becomes type 5.
                    If game.Data.UnitObj(c).IsHQ = True Then
                        GroupCounter = GroupCounter + 1
                        GrowGroupArrays()
                        h = game.HandyFunctionsObj.HowmanyHQsBelow(c)
                        h2 = game.HandyFunctionsObj.HowmanyHQsAbove(c)
                        If h2 = 0 And h = 0 Then
                            GroupType(GroupCounter) = 6
                        Else
                            If h = 0 Then
                                GroupType(GroupCounter) = 5
                            Else
                                If h = 1 Then
                                    GroupType(GroupCounter) = 6
                                Else
                                    If h = 2 Then
                                        GroupType(GroupCounter) = 7
                                    Else
                                        GroupType(GroupCounter) = 8
                                    End If
                                End If
                            End If
                        End If
                        GroupHis(GroupCounter) = -1
                        GroupName(GroupCounter) = game.Data.UnitObj(c).Name
                        game.Data.UnitObj(c).AIGroup = GroupCounter
                        x = game.Data.UnitObj(c).X
                        y = game.Data.UnitObj(c).Y
                    End If
                End If
            End If
        Next c

        'add rest units
        'and *always* short HQ chains
        For c = 0 To game.Data.UnitCounter
            If game.Data.UnitObj(c).PreDef = -1 Then
                If GetRegime(game.Data.UnitObj(c).Regime) = GetGameDataTurn() And game.Data.UnitObj(c).AIGroup > -1 And game.Data.UnitObj(c).X > -1 And game.Data.UnitObj(c).PreDef = -1 And GetRegime(game.Data.UnitObj(c).Regime) = GetGameDataTurn() Then

                    ' Fourth pass: for HQ groups with GroupHis -1, direct subordinates of that HQ
                    ' (HQ = h) join under the same closeness test as the second pass. Again, units
                    ' of a group above type 5 are added only when they have air units.
                    If game.Data.UnitObj(c).IsHQ = True And GroupHis(game.Data.UnitObj(c).AIGroup) = -1 Then
                        h = c
                        If game.Data.UnitObj(h).AIGroup > -1 Then
                            For i = 0 To game.Data.UnitCounter
                                If GroupType(game.Data.UnitObj(h).AIGroup) <= 5 Or game.HandyFunctionsObj.HasUnitAirSF(i, False, False, False) Then
                                    If game.Data.UnitObj(i).X > -1 And GetRegime(game.Data.UnitObj(i).Regime) = GetGameDataTurn() And game.Data.UnitObj(i).PreDef = -1 Then
                                        If game.Data.UnitObj(i).AIGroup = -1 Then
                                            If game.Data.UnitObj(i).IsHQ = False Then
                                                If game.Data.UnitObj(i).HQ = h Then

                                                    x = game.Data.UnitObj(i).X
                                                    y = game.Data.UnitObj(i).Y
                                                    x2 = game.Data.UnitObj(h).X
                                                    y2 = game.Data.UnitObj(h).Y
                                                    v = 0
                                                    If AreaMatrixWide(x, y) = AreaMatrixWide(x2, y2) Then v = 1
                                                    If AreaMatrixNarrow(x, y) = AreaMatrixWide(x2, y2) Then v = 1
                                                    If AreaMatrixWide(x, y) = AreaMatrixNarrow(x2, y2) Then v = 1
                                                    If game.HandyFunctionsObj.Distance(x, y, 0, x2, y2, 0, 9999) <= 5 Then v = 1
                                                    If game.HandyFunctionsObj.HasUnitAirSF(i, False, False, False) = True Then v = 1
                                                    If v = 1 Then
                                                        game.Data.UnitObj(i).AIGroup = game.Data.UnitObj(c).AIGroup
                                                    End If
                                                End If

                                            End If
                                        End If
                                    End If
                                End If
                            Next i
                        End If
                    End If
                End If
            End If
        Next c

        'make groups around HQ
        For c = 0 To GroupCounter
            ' Fifth pass: groups of type 5 or lower gather any ungrouped non-HQ unit of the side
            ' near their HQ, whatever that unit's own HQ is. Groups are taken in index order, so a
            ' unit close to two HQs joins the lower-numbered group.
            If GroupType(c) <= 5 Then
                h = GetGroupHQ(c)
                If h > -1 Then
                    For a = 0 To game.Data.UnitCounter
                        If game.Data.UnitObj(a).PreDef = -1 Then
                            If game.Data.UnitObj(a).X > -1 And GetRegime(game.Data.UnitObj(a).Regime) = GetGameDataTurn() And game.Data.UnitObj(a).PreDef = -1 Then
                                If game.Data.UnitObj(a).AIGroup = -1 Then
                                    If game.Data.UnitObj(a).IsHQ = False Then


                                        x = game.Data.UnitObj(a).X
                                        y = game.Data.UnitObj(a).Y
                                        x2 = game.Data.UnitObj(h).X
                                        y2 = game.Data.UnitObj(h).Y
                                        v = 0
                                        If AreaMatrixWide(x, y) = AreaMatrixWide(x2, y2) Then v = 1
                                        If AreaMatrixNarrow(x, y) = AreaMatrixWide(x2, y2) Then v = 1
                                        If AreaMatrixWide(x, y) = AreaMatrixNarrow(x2, y2) Then v = 1
                                        ' Unlike the earlier passes, the 5-hex distance rule here
                                        ' applies only to type 1 groups. Other groups need the
                                        ' area match or an air unit.
                                        If GroupType(c) = 1 And game.HandyFunctionsObj.Distance(x, y, 0, x2, y2, 0, 9999) <= 5 Then v = 1
                                        If game.HandyFunctionsObj.HasUnitAirSF(a, False, False, False) = True Then v = 1
                                        If v = 1 Then
                                            game.Data.UnitObj(a).AIGroup = c
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    Next a
                End If
            End If
        Next c


        For c = 0 To game.Data.UnitCounter
            If game.Data.UnitObj(c).PreDef = -1 Then

                'add single units to kg around HQ
                If game.Data.UnitObj(c).X > -1 And game.Data.UnitObj(c).PreDef = -1 And GetRegime(game.Data.UnitObj(c).Regime) = GetGameDataTurn() Then
                    If game.Data.UnitObj(c).AIGroup = -1 Then
                        x = game.Data.UnitObj(c).X
                        y = game.Data.UnitObj(c).Y


                        ' The narrow area is tried first and the wide area is the fallback, the
                        ' reverse of the area lookup in the second pass.
                        r = AreaMatrixNarrow(x, y)
                        If r < 1 Then
                            r = AreaMatrixWide(x, y)
                        End If

                        If r > 0 Then
                            ' The first leftover unit in an area creates the group and records its
                            ' index, and later units in that area join it. For example, three
                            ' leftover units in area 4 end up in one new group. areaex starts at
                            ' zero each call, so each area gets at most one new battle group per
                            ' call.
                            If areaex(r) = 0 Then

                                GroupCounter = GroupCounter + 1
                                ' These arrays may be sized exactly to the previous count, so they
                                ' are grown by one with their contents kept.
                                ReDim Preserve GroupType(GroupCounter)
                                ReDim Preserve GroupHis(GroupCounter)
                                ReDim Preserve GroupName(GroupCounter)
                                ReDim Preserve GroupAttack(GroupCounter)
                                ReDim Preserve GroupDefend(GroupCounter)
                                ReDim Preserve GroupFallBack(GroupCounter)
                                ReDim Preserve GroupFollowUp(GroupCounter)

                                GroupType(GroupCounter) = 1
                                GroupHis(GroupCounter) = -1
                                GroupName(GroupCounter) = "KAMPFGRUPPE " & GetAreaName(r, False)
                                game.Data.UnitObj(c).AIGroup = GroupCounter
                                areaex(r) = 1
                                areatypecount(r) = GroupCounter
                            Else
                                If areatypecount(r) > -1 Then
                                    game.Data.UnitObj(c).AIGroup = areatypecount(r)
                                End If
                            End If
                        End If
                    End If
                End If
            End If
        Next c


        ' Cuts the group arrays to the used count, which drops the unused slots of a fresh build
        ' sized by UnitCounter.
        If GroupCounter > -1 Then
            ReDim Preserve GroupType(GroupCounter)
            ReDim Preserve GroupHis(GroupCounter)
            ReDim Preserve GroupName(GroupCounter)
            ReDim Preserve GroupAttack(GroupCounter)
            ReDim Preserve GroupDefend(GroupCounter)
            ReDim Preserve GroupFallBack(GroupCounter)
            ReDim Preserve GroupFollowUp(GroupCounter)
        End If

        ' With GroupCounter at -1 these become empty arrays, not arrays with one element.
        ReDim CorpsStrength(GroupCounter)
        ReDim CorpsAirStrength(GroupCounter)
        ReDim CorpsTempAirStrength(GroupCounter)
    End Sub

    ' Grows the group arrays, keeping their contents, when GroupCounter is past their end.
    Private Sub GrowGroupArrays()
        If GroupCounter > UBound(GroupType) Then
            ReDim Preserve GroupType(GroupCounter)
            ReDim Preserve GroupHis(GroupCounter)
            ReDim Preserve GroupName(GroupCounter)
            ReDim Preserve GroupAttack(GroupCounter)
            ReDim Preserve GroupDefend(GroupCounter)
            ReDim Preserve GroupFallBack(GroupCounter)
            ReDim Preserve GroupFollowUp(GroupCounter)
        End If
    End Sub

    ''' <summary>
    ''' Sums a strength score for every regime, returns the index of the strongest one, and sets
    ''' ATTACKERRATIO when that is the side to move. The own side's score gets a random factor
    ''' before the comparison.
    ''' </summary>
    Public Function GetLargestArmy() As Integer
        Dim regstrength(game.Data.RegimeCounter) As Integer
        Dim best As Integer
        Dim bestvalue As Integer
        Dim d As Random
        Dim rand As Single
        Dim enemystrength As Integer

        ' The seed depends only on map size, turn and the scenario name's length, so repeated
        ' calls within one turn give the same factor.
        d = New Random(game.Data.MapWidth * game.Data.MapHeight * GetGameDataTurn() * Len(game.Data.Name))
        ' Next(0, 1000) returns 0 to 999, so the factor runs from 0.8 up to about 1.2. For
        ' example, a draw of 500 gives 0.8 + 0.2 = 1.0.
        rand = 0.8 + CSng(d.Next(0, 1000) / 2500)

        For c = 0 To game.Data.UnitCounter
            If GetRegime(game.Data.UnitObj(c).Regime) > -1 And game.Data.UnitObj(c).PreDef = -1 And game.Data.UnitObj(c).X > -1 Then
                ' Each on-map unit adds power weighted a quarter by morale over 50 and three
                ' quarters by experience over 50, each part rounded on its own. For example, power
                ' 100, morale 50 and experience 100 give 25 + 150 = 175.
                regstrength(GetRegime(game.Data.UnitObj(c).Regime)) += CInt(game.HandyFunctionsObj.GetPowerPtsAbsolute(c, False, True) * (game.HandyFunctionsObj.GetAverageMor(c) / 50) * 0.25)
                regstrength(GetRegime(game.Data.UnitObj(c).Regime)) += CInt(game.HandyFunctionsObj.GetPowerPtsAbsolute(c, False, True) * (game.HandyFunctionsObj.GetAverageXp(c) / 50) * 0.75)

            End If
        Next c

        best = 0
        bestvalue = -1
        For c = 0 To game.Data.RegimeCounter

            ' Only the side to move is scaled, and this happens before the comparison, so the
            ' factor can tip which regime counts as strongest.
            If GetRegime(c) = GetGameDataTurn() Then regstrength(c) = CInt(regstrength(c) * rand)

            ' The strict comparison keeps the earlier regime on ties. Because bestvalue starts at
            ' -1, regime 0 wins when every score is zero.
            If regstrength(c) > bestvalue Then
                bestvalue = regstrength(c)
                best = c
            End If
            If GetRegime(c) <> GetGameDataTurn() Then
                ' Enemy strength sums the unscaled scores of all regimes hostile to the side to
                ' move.
                If game.HandyFunctionsObj.IsHostileNotSelf(game.Data.Turn, c) Then
                    enemystrength += regstrength(c)
                End If
            End If
        Next c
        If GetRegime(best) = GetGameDataTurn() Then
            ' For example, own 300 against hostile 200 gives 1.5, while own 150 against two
            ' hostile regimes of 100 each gives 0.75, which is raised to 1. With no hostile
            ' strength the division gives positive infinity, which the floor leaves as it is.
            ATTACKERRATIO = regstrength(GetGameDataTurn) / enemystrength

            If ATTACKERRATIO < 1 Then
                ATTACKERRATIO = 1

            End If

        End If

        Return best

    End Function

    ''' <summary>
    ''' Copies each unit's saved TempGroup back into AIGroup and resets TempGroup to -1, for units
    ''' of every regime. A TempGroup of -1 means nothing was saved, so a second call changes
    ''' nothing.
    ''' </summary>
    Public Sub SetBackTempGroups()
        For d = 0 To game.Data.UnitCounter
            If game.Data.UnitObj(d).TempGroup > -1 Then

                game.Data.UnitObj(d).AIGroup = game.Data.UnitObj(d).TempGroup
                game.Data.UnitObj(d).TempGroup = -1
            End If
        Next d
    End Sub

    Function CanBeStrategiclyTransferred(ByVal unr As Integer) As Boolean

        Return True

    End Function
    ''' <summary>
    ''' Collects the supplied HQs of the regime that have air capacity, weighted by AirCap, and
    ''' after sorting returns the unit in the last list slot, or -1 when none qualify.
    ''' </summary>
    Function GetBestCapHQ(ByVal regnr As Integer) As Integer

        Dim list As New SimpleList

        For c = 0 To game.Data.UnitCounter
            ' The regime is compared directly with regnr, without going through GetRegime as
            ' MakeGroups does.
            If game.Data.UnitObj(c).Regime = regnr And game.Data.UnitObj(c).SupplyIn > 0 And game.Data.UnitObj(c).AirCap > 0 Then
                If game.Data.UnitObj(c).IsHQ = True Then

                    list.Add(c, game.Data.UnitObj(c).AirCap, 0, 0, 0, 0, 0, True)

                End If
            End If


        Next c
        list.Sort()
        ' Counter is the index of the last entry, so -1 means the list is empty.
        If list.Counter >= 0 Then
            Return list.Id(list.Counter)
        Else
            Return -1
        End If


    End Function

End Class
