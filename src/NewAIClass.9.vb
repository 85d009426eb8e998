Option Strict Off
Option Explicit On

Imports VB = Microsoft.VisualBasic
Partial Public Class NewAIClass


    ''' <summary>
    ''' Picks the group whose area promises the most among groups that share forgroup's HQ chain. It
    ''' returns -1 at once when forgroup's HQ has historical type 8, and returns forgroup itself
    ''' when no group scores above zero.
    ''' </summary>
    Public Function GetHighestFuzzyVPGroup(ByVal forgroup As Integer) As Integer
        Dim hqid As Integer
        Dim i As Integer
        Dim k As Integer
        Dim newvp As Integer
        Dim checkhq As Integer
        Dim areaid As Integer
        Dim AreaValue As Integer


        GetHighestFuzzyVPGroup = -1


        checkhq = TempGroupHQ(forgroup)
        hqid = checkhq

        ' Climbs from forgroup's HQ through up to three superior HQs, one step for each level
        ' whose historical type is below 7. If the first superior link is -1, hqid ends as -1 and
        ' the filter below then accepts every group.
        If hqid > -1 Then
            If game.Data.UnitObj(hqid).Historical > -1 Then
                If game.Data.HistoricalUnitObj(game.Data.UnitObj(hqid).Historical).Type = 8 Then
                    Return -1
                Else
                    'armymajor bumps down to corp
                    If game.Data.HistoricalUnitObj(game.Data.UnitObj(hqid).Historical).Type < 7 Then
                        hqid = game.Data.UnitObj(checkhq).HQ
                        If hqid > -1 Then
                            If game.Data.UnitObj(hqid).Historical > -1 Then
                                If game.Data.HistoricalUnitObj(game.Data.UnitObj(hqid).Historical).Type < 7 Then
                                    If game.Data.UnitObj(hqid).HQ > -1 Then
                                        'armymajor bumps down to division
                                        hqid = game.Data.UnitObj(hqid).HQ
                                        If hqid > -1 Then
                                            If game.Data.UnitObj(hqid).Historical > -1 Then
                                                If game.Data.HistoricalUnitObj(game.Data.UnitObj(hqid).Historical).Type < 7 Then
                                                    If game.Data.UnitObj(hqid).HQ > -1 Then
                                                        'armymajor bumps down to brigade
                                                        hqid = game.Data.UnitObj(hqid).HQ
                                                    End If
                                                End If
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    End If
                End If
            End If
        Else
            ' A group with no HQ also lets every group compete.
            hqid = -1
        End If

        newvp = 0

        For i = 0 To GroupCounter
            ' Only groups of type 5 or less compete.
            If GroupType(i) <= 5 Then
                k = TempGroupHQ(i)
                If k > -1 Then
                    ' Accepts groups in hqid's chain as judged by IsUnitInHQChain, groups directly
                    ' under hqid, or any group when hqid is -1.
                    If (game.HandyFunctionsObj.IsUnitInHQChain(k, hqid) Or (hqid = -1 Or hqid = game.Data.UnitObj(k).HQ)) Then
                        ' An attacker is judged by its target area, a defender by its current
                        ' location.
                        If Attacker = True Then
                            areaid = TempGroupTarget(i)
                        Else
                            areaid = CorpsLoc(i)
                        End If

                        If areaid > -1 Then

                            If GetRegime(game.Data.MapObj(0).HexObj(AreaCenter(areaid).X, AreaCenter(areaid).Y).Regime) <> GetGameDataTurn() Then

                                ' Score for an area not held by this turn's regime: the square
                                ' root of its fuzzy VP, plus one, times a tenth of its strength,
                                ' then times the root of the group's strength. For example, fuzzy
                                ' VP 16, area strength 200 and group strength 400 give
                                ' (1+4)*20=100, then 100*20=2000. CInt rounds halves to even, so a
                                ' strength of 25 gives 2.
                                AreaValue = (1 + CInt(System.Math.Sqrt(AreaFuzzyVP(areaid)))) * CInt(AreaStrength(areaid) / 10)
                                ' The product is a Double and is rounded back into the Integer
                                ' AreaValue, because Option Strict is Off.
                                AreaValue = (AreaValue * System.Math.Sqrt(CorpsStrength(i)))

                                ' The strict comparison keeps the earlier group on a tie. Since
                                ' newvp starts at 0, a zero score never wins.
                                If AreaValue > newvp Then
                                    GetHighestFuzzyVPGroup = i
                                    newvp = AreaValue
                                End If

                            Else
                                ' Own-held areas count only for a defender and are scored by full
                                ' group strength; for example, fuzzy VP 9 and strength 300 give
                                ' (1+3)*300=1200. An attacker ignores groups whose area it already
                                ' holds.
                                If Attacker = False Then
                                    AreaValue = (1 + CInt(System.Math.Sqrt(AreaFuzzyVP(areaid)))) * CorpsStrength(i)
                                    If AreaValue > newvp Then
                                        GetHighestFuzzyVPGroup = i
                                        newvp = AreaValue
                                    End If
                                End If
                            End If
                        End If
                    End If
                End If
            End If
        Next i

        If GetHighestFuzzyVPGroup = -1 Then
            GetHighestFuzzyVPGroup = forgroup
        End If

    End Function

    ''' <summary>
    ''' Spreads the VP of hostile areas outside the current front onto the front areas that lie
    ''' nearest to them across narrow borders. Each front area keeps the largest share it is
    ''' offered.
    ''' </summary>
    Sub SetAreaExtraVP()

        Dim i As Integer
        Dim j As Integer
        Dim f As Integer
        Dim bordercount As Integer

        ReDim AreaExtraVP(AreaCount)
        Dim AreaQueue(AreaCount) As SimpleList

        Dim k As Integer
        Dim newvalue As Integer

        Dim tempextravp() As Integer
        Dim hexshown() As Boolean
        Dim hexchecked() As Boolean

        Dim broadarea() As Integer

        ReDim tempextravp(AreaCount)
        ReDim hexshown((AreaCount))
        ReDim hexchecked((AreaCount))
        ReDim broadarea((AreaCount))

        ReDim Preserve OldExtraVP(AreaCount)


        Dim extravp As Integer

        ' A defender gets no bonuses at all; only AreaQueue is set up.
        If Attacker = False Then
            For i = 1 To AreaCount
                AreaExtraVP(i) = 0
                AreaQueue(i) = New SimpleList
            Next i
            Exit Sub
        End If

        If AreaGroupRound > 1 Then
            For i = 1 To AreaCount
                AreaQueue(i) = New SimpleList
                If AreaGroup(i) = CurrentAreaGroup Then
                    ' Later rounds start front areas at a third of their best earlier bonus,
                    ' rounded to the nearest integer: 10 gives 3 and 5 gives 2.
                    AreaExtraVP(i) = OldExtraVP(i) / 3
                Else
                    AreaExtraVP(i) = 0
                End If
            Next i
        Else
            For i = 1 To AreaCount
                AreaExtraVP(i) = 0
                AreaQueue(i) = New SimpleList
            Next i
        End If

        Dim a As Integer

        a = 1

        For i = 1 To AreaCount

            ' The source value is the area's map VP plus the regime's AI VP layer at its centre
            ' hex.
            extravp = game.Data.MapObj(0).HexObj(AreaCenter(i).X, AreaCenter(i).Y).VP
            extravp = extravp + game.Data.RegimeObj(GetGameDataTurn).AIVP(0).Value(AreaCenter(i).X, AreaCenter(i).Y)

            If game.HandyFunctionsObj.IsHostileNotSelf(game.Data.Turn, game.Data.MapObj(0).HexObj(AreaCenter(i).X, AreaCenter(i).Y).Regime) = True Then
                ' Only hostile areas with a positive value outside the current front act as
                ' sources.
                If AreaGroup(i) <> CurrentAreaGroup And extravp > 0 Then

                    ' The search marks restart for each source: hexshown holds the frontier and
                    ' hexchecked holds the areas already expanded.
                    ReDim tempextravp(AreaCount)
                    ReDim hexshown((AreaCount))
                    ReDim hexchecked((AreaCount))

                    a = 1
                    k = 0

                    tempextravp(i) = extravp
                    hexshown((i)) = True
                    hexchecked((i)) = True

                    ' Runs until a pass adds nothing new or a frontier area that touches the front
                    ' is reached. Areas marked during a pass with a higher index than j are
                    ' expanded in that same pass, so the walk is not strictly level by level.
                    Do While a = 1 And k = 0
                        a = 0
                        For j = 1 To AreaCount
                            If hexshown((j)) = True Then
                                ' Counts the front areas that share a narrow border with frontier
                                ' area j.
                                bordercount = 0
                                For f = 1 To AreaCount
                                    If AreaGroup(f) = CurrentAreaGroup Then
                                        If AreaNarrowBorder(j, f) > 0 Then
                                            bordercount = bordercount + 1
                                        End If
                                    End If
                                Next f

                                If bordercount > 0 Then
                                    ' The full source value is split evenly among those front
                                    ' neighbours, floored and never below 1. For example, a value
                                    ' of 10 over 3 neighbours gives 3 each, and a value of 2 over
                                    ' 3 gives 1. The share does not shrink with distance from the
                                    ' source.
                                    newvalue = ((VB.Int(extravp / bordercount)))
                                    newvalue = System.Math.Max(newvalue, 1)

                                    For f = 1 To AreaCount
                                        If AreaGroup(f) = CurrentAreaGroup Then
                                            If AreaNarrowBorder(j, f) > 0 Then
                                                ' A front area keeps the larger of its current bonus
                                                ' and this share, so values from several sources
                                                ' never add up.
                                                If newvalue > AreaExtraVP(f) Then
                                                    AreaExtraVP(f) = newvalue
                                                    broadarea(f) = i
                                                End If
                                            End If
                                        End If
                                    Next f

                                    ' The first frontier area that touches the front ends this
                                    ' source's search, and frontier areas later in the pass are
                                    ' not checked.
                                    k = 1
                                    Exit For

                                Else
                                    ' With no front neighbour yet, the frontier grows to unvisited
                                    ' narrow-border neighbours whose hostility matches j's.
                                    ' Starting from a hostile source, the walk therefore crosses
                                    ' only hostile areas.
                                    For f = 1 To AreaCount
                                        If Not hexchecked((f)) And Not hexshown((f)) Then
                                            If AreaNarrowBorder(j, f) > 0 Then
                                                If game.HandyFunctionsObj.IsHostileNotSelf(game.Data.Turn, game.Data.MapObj(0).HexObj(AreaCenter(j).X, AreaCenter(j).Y).Regime) = game.HandyFunctionsObj.IsHostileNotSelf(game.Data.Turn, game.Data.MapObj(0).HexObj(AreaCenter(f).X, AreaCenter(f).Y).Regime) Then
                                                    hexshown((f)) = True
                                                    a = 1
                                                Else
                                                    f = f
                                                End If
                                            End If
                                        End If
                                    Next f

                                End If

                                ' Once expanded, j leaves the frontier for good.
                                hexshown((j)) = False
                                hexchecked((j)) = True
                            End If
                        Next j

                    Loop
                End If
            End If
        Next i

        ' OldExtraVP only ever grows and holds each area's best bonus across calls.
        For i = 1 To AreaCount
            If AreaExtraVP(i) > OldExtraVP(i) Then
                OldExtraVP(i) = AreaExtraVP(i)
            End If
        Next i


    End Sub

    ''' <summary>
    ''' Builds the fronts. Each front is seeded by an own area and a bordering hostile area, then
    ''' grown with ungrouped areas close to all its members. Areas left over afterwards join the
    ''' nearest front.
    ''' </summary>
    Public Sub SetInitialAreaGroups()


        Dim i As Integer
        Dim j As Integer
        Dim k As Integer
        Dim f As Integer
        Dim narround As Integer
        Dim currcount As Integer
        Dim allneargrounded As Integer
        Dim areaqueue2 As SimpleList
        Dim nowadded As Integer
        Dim allwithin As Integer
        Dim hexfound() As Integer

        ReDim AreaGroup(AreaCount)
        ReDim hexfound(AreaCount)

        AreaGroupRound = 0

        CurrentAreaGroup = 0

        AreaGroupCount = 0

        ' When rule 267 is set, fronts come straight from the centre hex's area code in that slot,
        ' and AreaGroupCount becomes the highest code. Areas with code 0 stay in group 0, and no
        ' growing or logging follows.
        If game.Data.RuleVar(267) > 0 Then
            For i = 1 To AreaCount
                If game.Data.MapObj(0).HexObj(AreaCenter(i).X, AreaCenter(i).Y).AreaCode(game.Data.RuleVar(267)) > 0 Then
                    If game.Data.MapObj(0).HexObj(AreaCenter(i).X, AreaCenter(i).Y).AreaCode(game.Data.RuleVar(267)) > AreaGroupCount Then
                        AreaGroupCount = game.Data.MapObj(0).HexObj(AreaCenter(i).X, AreaCenter(i).Y).AreaCode(game.Data.RuleVar(267))
                    End If
                    AreaGroup(i) = game.Data.MapObj(0).HexObj(AreaCenter(i).X, AreaCenter(i).Y).AreaCode(game.Data.RuleVar(267))
                Else
                    AreaGroup(i) = 0
                End If
            Next i
            Exit Sub
        End If

        ' Growth rings go from 2 up to allneargrounded steps.
        narround = 1
        allneargrounded = 4

        currcount = 0
        ' Each pass creates at most one front and then rescans from area 1. The loop ends on a
        ' pass that finds no seed.
        Do While narround = 1

            narround = 0
            areaqueue2 = New SimpleList

            For i = 1 To AreaCount
                ' A seed is the first own, ungrouped area that has an ungrouped hostile area one
                ' narrow-border step away.
                If GetRegime(AreaOwner(i)) = GetGameDataTurn And AreaGroup(i) = 0 Then
                    For j = 1 To AreaCount
                        If GetAreaNarrowBorderSteps(i, j, 1) = 1 Then
                            If game.HandyFunctionsObj.IsHostileNotSelf(game.Data.Turn, AreaOwner(j)) And AreaGroup(j) = 0 Then
                                areaqueue2.Add(i, 0, 0, 0, 0, 0, 0, True)
                                areaqueue2.Add(j, 0, 0, 0, 0, 0, 0, True)
                                narround = 1
                                currcount = currcount + 1
                                AreaGroupCount = currcount
                                AreaGroup(i) = currcount
                                AreaGroup(j) = currcount
                                Exit For
                            End If
                        End If
                    Next j

                    ' narround was cleared at the start of the pass, so this fires only for the
                    ' area that just seeded.
                    If narround = 1 Then
                        nowadded = 1
                        k = 1
                        Do While nowadded = 1
                            nowadded = 0
                            k = k + 1
                            ' Ring k admits ungrouped areas within k steps of the seed and within
                            ' k steps of every member already queued. Members added earlier in the
                            ' same ring also constrain later candidates. Growth ends on a ring
                            ' that adds nothing, or after ring 4.
                            If k <= allneargrounded Then
                                For f = 1 To AreaCount
                                    If AreaGroup(f) = 0 AndAlso areaqueue2.FindNr(f, -1, -1, -1, -1, -1) = -1 Then
                                        If GetAreaNarrowBorderSteps(i, f, k) <= k Then
                                            allwithin = 1
                                            For j = 0 To areaqueue2.Counter
                                                If GetAreaNarrowBorderSteps(f, areaqueue2.Id(j), k) > k Then
                                                    allwithin = 0
                                                End If
                                            Next j
                                            If allwithin = 1 Then
                                                nowadded = 1
                                                areaqueue2.Add(f, 0, 0, 0, 0, 0, 0, True)
                                                AreaGroup(f) = currcount
                                            End If

                                        End If
                                    End If

                                Next f
                            End If
                        Loop

                        Exit For
                    End If
                End If

            Next i
        Loop

        ' With no seed anywhere, every area falls into a single front numbered 1.
        If AreaGroupCount = 0 Then
            For i = 1 To AreaCount
                AreaGroup(i) = 1
                AreaGroupCount = 1
            Next i
        End If

        ReDim hexfound((AreaCount))

        ' Areas not owned by this turn's regime and still ungrouped join the front of whichever
        ' grouped area within 3 steps sorts first on step count. hexfound stops freshly placed
        ' areas from passing their front on to others in this sweep.
        For i = 1 To AreaCount
            If GetRegime(AreaOwner(i)) <> GetGameDataTurn AndAlso AreaGroup(i) = 0 Then
                areaqueue2 = New SimpleList
                For j = 1 To AreaCount
                    If AreaGroup(j) > 0 And hexfound((j)) = 0 Then
                        If GetAreaNarrowBorderSteps(i, j, 3) <= 3 Then
                            areaqueue2.Add(j, GetAreaNarrowBorderSteps(i, j, 3), 0, 0, 0, 0, 0, True)
                        End If
                    End If
                Next j
                areaqueue2.Sort()
                If areaqueue2.Counter > -1 Then
                    AreaGroup(i) = AreaGroup(areaqueue2.Id(0))
                    hexfound((i)) = 1
                End If
            End If
        Next i

        ReDim hexfound(AreaCount)

        ' Own areas that are still ungrouped join the front of the grouped area that sorts first
        ' on steps. No step cutoff applies here, so any grouped area qualifies.
        For i = 1 To AreaCount
            If GetRegime(AreaOwner(i)) = GetGameDataTurn AndAlso AreaGroup(i) = 0 Then
                areaqueue2 = New SimpleList
                For j = 1 To AreaCount
                    If AreaGroup(j) > 0 And hexfound((j)) = 0 Then
                        areaqueue2.Add(j, GetAreaNarrowBorderSteps(i, j, 9), 0, 0, 0, 0, 0, True)
                    End If
                Next j
                areaqueue2.Sort()
                If areaqueue2.Counter > -1 Then
                    AreaGroup(i) = AreaGroup(areaqueue2.Id(0))
                    hexfound((i)) = 1
                End If
            End If
        Next i

        ' Logs each front's area names, starting with group 0, which holds the areas left
        ' unassigned.
        AddLog("AREAGROUPS INFO : ")
        For j = 0 To AreaGroupCount
            AddLog("AREAGROUP " & Str(j))
            For i = 1 To AreaCount
                If AreaGroup(i) = j Then
                    AddLog("-" & GetAreaName(i, True))
                End If
            Next i
        Next j

    End Sub

    ''' <summary>
    ''' Walks the fronts in increasing order and lets each one absorb the neighbouring front it
    ''' borders most heavily. Fronts are renumbered so their numbers stay 1 to AreaGroupCount.
    ''' </summary>
    Sub MergeAreaGroups()

        Dim i As Integer
        Dim j As Integer
        Dim g As Integer
        Dim k As Integer

        Dim f As Integer

        Dim targetgroup As Integer
        Dim areafound As SimpleList


        i = 0

        ' AreaGroupCount shrinks on every merge, so each front absorbs at most one neighbour per
        ' visit, and later fronts may find their number changed.
        Do While (i < AreaGroupCount)

            i = i + 1

            areafound = New SimpleList

            For j = 1 To AreaGroupCount
                If i <> j Then
                    For k = 1 To AreaCount

                        If AreaGroup(k) = i Then
                            For g = 1 To AreaCount
                                If AreaGroup(g) = j Then

                                    ' Each pair of narrowly bordering areas adds 100 to j's
                                    ' weight, or only ROLEARMOUR when j is lower-numbered. Broad
                                    ' borders add 20 or 2. For example, for front 2, three narrow
                                    ' pairs with front 1 give 30, while one pair with front 3
                                    ' gives 100.
                                    If AreaNarrowBorder(k, g) > 0 Then
                                        f = areafound.FindNr(j, -1, -1, -1, -1, -1)
                                        Dim powercheck As Integer = 100
                                        If j < i Then powercheck = ROLEARMOUR

                                        If f = -1 Then
                                            areafound.Add(j, powercheck, 0, 0, 0, 0, 0, True)
                                        Else
                                            areafound.Weight(f) = areafound.Weight(f) + powercheck
                                        End If

                                    End If

                                    If AreaBroadBorder(k, g) > 0 Then
                                        f = areafound.FindNr(j, -1, -1, -1, -1, -1)
                                        Dim powercheck As Integer = STRATEGY_MOVEDIVIDER
                                        If j < i Then powercheck = 2

                                        If f = -1 Then
                                            areafound.Add(j, powercheck, 0, 0, 0, 0, 0, True)
                                        Else
                                            areafound.Weight(f) = areafound.Weight(f) + powercheck
                                        End If

                                    End If


                                End If

                            Next g
                        End If

                    Next k
                End If
            Next j

            If areafound.Counter > -1 Then

                areafound.Sort()

                ' The entry that Sort leaves last becomes the front to absorb.
                targetgroup = areafound.Id(areafound.Counter)

                ' Target areas take number i, then every number above the target drops by one.
                ' When the target is lower, front i drops too: with i=3 and target 1, areas of
                ' front 1 become 3 and then 2, areas of front 3 become 2, and areas of front 2
                ' become 1.
                For k = 1 To AreaCount
                    If AreaGroup(k) = targetgroup Then
                        AreaGroup(k) = i
                    End If
                    If AreaGroup(k) > targetgroup Then
                        AreaGroup(k) = AreaGroup(k) - 1
                    End If
                Next k
                AreaGroupCount = AreaGroupCount - 1

            End If

        Loop

        AddLog("AFTER MERGE - AREAGROUPS INFO : ")
        For j = 0 To AreaGroupCount
            AddLog("AREAGROUP " & Str(j))
            For i = 1 To AreaCount
                If AreaGroup(i) = j Then
                    AddLog("-" & GetAreaName(i, True))
                End If
            Next i
        Next j

        WriteLog()

    End Sub

    ''' <summary>
    ''' Prepares a strategy evaluation. It chooses attack or defence, records each area's owner,
    ''' resets the per-group arrays, puts every area in one front and gathers per-area power data
    ''' from the map.
    ''' </summary>
    Public Sub SetFindBestStrategyStuff()

        Dim i As Integer
        Dim k As Integer
        Dim z As Integer
        Dim areaid As Integer
        Dim maxarea((AreaCount)) As Integer


        Meeting = False

        ' By default the AI attacks only when the largest army belongs to this turn's regime;
        ' AIStance 1, 2 and 3 then override that choice.
        If GetRegime(GetLargestArmy()) = GetGameDataTurn Then
            Attacker = True
        Else
            Attacker = False
        End If
        If game.Data.RegimeObj(GetGameDataTurn).AIStance = 1 Then Attacker = True
        If game.Data.RegimeObj(GetGameDataTurn).AIStance = 2 Then Attacker = False
        If game.Data.RegimeObj(GetGameDataTurn).AIStance = 3 Then
            Attacker = True
            Meeting = True
        End If

        ReDim AreaOwner(AreaCount)

        ' AreaOwner stores the centre hex's regime, which SetInitialAreaGroups later reads.
        For i = 1 To AreaCount
            AreaOwner(i) = game.Data.MapObj(0).HexObj(AreaCenter(i).X, AreaCenter(i).Y).Regime
        Next i

        ReDim CorpsStrategic(GroupCounter)
        ReDim CorpsPowerLeft(GroupCounter)


        ' Runs only after AreaOwner and the per-group arrays are freshly set.
        GetStrategyScore_Prepare_TroopsPlace()

        ReDim AreaGroup(AreaCount)

        ' Every area, index 0 included, starts in front 1 here.
        For i = 0 To AreaCount
            AreaGroup(i) = 1
        Next i

        TempTotVP = GetTotalVPonMap(False)
        TempCurVP = GetStartVPonMap(False)

        TempPowerAbove = New SimpleList

        ' Scans columns, then rows. For each area only the first hex found with TempPowerAbove
        ' above zero is listed, with weight 1 and that hex's power and multiplier. maxarea blocks
        ' later hexes of the same area, and hexes with an area id of 0 or less are skipped.
        For k = 0 To game.Data.MapObj(0).MapWidth
            For z = 0 To game.Data.MapObj(0).MapHeight
                If game.Data.MapObj(0).HexObj(k, z).TempPowerAbove > 0 Then
                    areaid = AreaMatrixNarrow(k, z)
                    If areaid > 0 Then
                        If maxarea(areaid) = 0 Then
                            maxarea(areaid) = 1
                            TempPowerAbove.Add(areaid, 1, game.Data.MapObj(0).HexObj(k, z).TempPowerAbove, game.Data.MapObj(0).HexObj(k, z).TempPowerMulti, 0, 0, 0, True)
                        End If
                    End If
                End If
            Next z
        Next k


    End Sub

End Class
