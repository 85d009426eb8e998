Imports VB = Microsoft.VisualBasic
Partial Public Class NewAIClass

    ''' <summary>
    ''' Returns penalty points for the planned end hexes of our moving units. For each hex, enemy
    ''' attack power is compressed, our blocking units' defence is taken off, and the result is
    ''' weighed against our defence there and raised for HQs, special categories and large stacks.
    ''' Enemy units that would join several attacks then lower the total, since they cannot strike
    ''' everywhere at once.
    ''' </summary>
    Function GetCounterAttackScore(ByRef tempMove As SimpleList, ByVal makelog As Boolean) As Integer
        Dim clinx, cliny As Integer
        Dim i, k, e, f, g As Integer
        Dim j, atpow, defpow, r As Integer
        Dim APPol As Integer
        Dim tempareaperunit As Integer
        Dim tempareapenalty, tsc, pentotal As Integer
        Dim c As Integer
        Dim z As Integer
        Dim tc As Coordinate
        Dim ttc As sCoordinate
        Dim clin, openc As Integer
        Dim eunit, ownunit, unitpower As Integer
        Dim attmult, powshare, countshare, redfactor As Single
        Dim atime As Integer
        Dim count() As Integer
        Dim redpts() As Integer
        Dim totpower As Integer
        ' Per enemy unit: count is the number of scored attacks it joins; redpts sums how far the
        ' attacking stack exceeds RuleVar(30) in those attacks.
        ReDim redpts(game.Data.UnitCounter)
        ReDim count(game.Data.UnitCounter)
        For i = 0 To game.Data.UnitCounter
            ptempb(i) = False
        Next i
        c = GetGroupHQ(OpGroup) 'get hq
        ' The grid is re-created only when the map outgrows it in width or height; its contents
        ' are zeroed below in either case.
        If CounterAttackPossible.GetUpperBound(0) < game.Data.MapObj(0).MapWidth Then
            ReDim CounterAttackPossible(game.Data.MapObj(0).MapWidth, game.Data.MapObj(0).MapHeight)
        ElseIf CounterAttackPossible.GetUpperBound(1) < game.Data.MapObj(0).MapHeight Then
            ReDim CounterAttackPossible(game.Data.MapObj(0).MapWidth, game.Data.MapObj(0).MapHeight)
        End If
        For clinx = 0 To game.Data.MapObj(0).MapWidth
            For cliny = 0 To game.Data.MapObj(0).MapHeight
                ptemp(clinx, cliny) = 0
                CounterAttackPossible(clinx, cliny) = 0
            Next cliny
        Next clinx

        If makelog = True Then AddLog("Enemy Counter Attacks")

        For i = 0 To game.Data.UnitCounter
            ' Units not of the side to move lose their planned position, so only enemies given an
            ' attack hex by the route loop below carry one.
            If GetRegime(game.Data.UnitObj(i).Regime) <> GetGameDataTurn() Then
                game.Data.UnitObj(i).TempX = -1
                game.Data.UnitObj(i).TempY = -1
            End If
        Next i

        'ptemp stores which units are there
        For e = 0 To game.Data.MapObj(0).MapWidth
            For f = 0 To game.Data.MapObj(0).MapHeight
                ' Counter-ownership starts as the planned ownership; only hexes losing a strong
                ' counterattack are changed later.
                TempCounterOwner(e, f) = TempOwner(e, f)
                ptemp(e, f) = -1
            Next f
        Next e

        ' Each planned unit is recorded at its end hex, or at its current hex when it has no
        ' planned move; a later slot on the same hex overwrites an earlier one.
        For i = 1 To MoveMatrixCounter
            z = MoveMatrixUnit(i)
            e = game.Data.UnitObj(z).TempX
            f = game.Data.UnitObj(z).TempY
            If e = -1 Then
                e = game.Data.UnitObj(z).X
                f = game.Data.UnitObj(z).Y
            End If
            ptemp(e, f) = z
        Next i

        For i = 1 To MoveMatrixCounter 'calc the max value attacking each unit
            z = MoveMatrixUnit(i)

            e = game.Data.UnitObj(z).TempX
            f = game.Data.UnitObj(z).TempY
            If e = -1 Then e = game.Data.UnitObj(z).X : f = game.Data.UnitObj(z).Y

            ' totpower sums the defence of our units standing on enemy routes into this hex.
            totpower = 0

            ' Blocker flags restart per target hex, so one of our units can weaken attacks on
            ' several hexes but only once on each.
            For j = 0 To game.Data.UnitCounter
                ptempb(j) = False
            Next j

            If e > -1 And f > -1 Then
                ' Skips a hex that an earlier unit of the same stack already scored.
                If CounterAttackPossible(e, f) = 0 Then

                    For r = 1 To EnemyMatrixCounter
                        eunit = EnemyMatrixUnit(r)
                        game.Data.UnitObj(eunit).TempX = -1
                        game.Data.UnitObj(eunit).TempY = -1
                        game.Data.UnitObj(eunit).TempSlot = -1
                        tempareapenalty = 0
                        openc = 0
                        ' Time budget for the enemy: GetAverageRdn plus 25, capped at 100, when
                        ' SupplyConsume is above 80, otherwise GetAverageRdn with a floor of 10;
                        ' e.g. 60 gives 85 or 60.
                        If game.Data.UnitObj(eunit).SupplyConsume > 80 Then
                            atime = System.Math.Min(100, game.HandyFunctionsObj.GetAverageRdn(eunit) + 25)
                        Else
                            atime = System.Math.Max(10, game.HandyFunctionsObj.GetAverageRdn(eunit))
                        End If
                        If EnemyMatrix(r, e, f) <= atime Then
                            openc = 1
                            tc.x = e
                            tc.y = f
                            tc.onmap = True

                            ' Units for which HasUnitAirSF is true are never counted as
                            ' counterattackers.
                            If game.HandyFunctionsObj.HasUnitAirSF(eunit, False, False, False) Then
                                openc = 0
                            End If
                            ' Walks the enemy's route back from our hex to its own hex. Each step
                            ' onto a hex we hold with a planned unit adds that hex's defence once.
                            ' If the chain breaks before reaching the enemy, openc ends at 0 and
                            ' the enemy is not counted.
                            Do While openc = 1 And Not (tc.x = game.Data.UnitObj(eunit).X And tc.y = game.Data.UnitObj(eunit).Y)
                                openc = 0
                                If EnemyMatrixCameFrom(r, tc.x, tc.y).onmap = True Then
                                    ttc = EnemyMatrixCameFrom(r, tc.x, tc.y)
                                    tc.x = ttc.x
                                    tc.y = ttc.y
                                    tc.onmap = ttc.onmap
                                    openc = 1
                                    If GetRegime(TempOwner(tc.x, tc.y)) = GetGameDataTurn() Then
                                        ownunit = ptemp(tc.x, tc.y)
                                        If ownunit > -1 Then
                                            If ptempb(ownunit) = False Then
                                                tempareapenalty = tempareapenalty + GetPrognosedAndRealDefendingPowerPointsOn(tc.x, tc.y, True, True)
                                                ptempb(ownunit) = True
                                            End If
                                        End If
                                    End If
                                Else
                                    tc.onmap = False
                                    tc.x = -1
                                End If
                            Loop
                        End If
                        ' A counted enemy is placed on the hex it would attack from, the step just
                        ' before our hex, with TempSlot holding its slot.
                        If openc = 1 Then
                            ttc = EnemyMatrixCameFrom(r, e, f)
                            tc.x = ttc.x
                            tc.y = ttc.y
                            tc.onmap = ttc.onmap
                            game.Data.UnitObj(eunit).TempX = tc.x
                            game.Data.UnitObj(eunit).TempY = tc.y
                            game.Data.UnitObj(eunit).TempSlot = r
                            totpower = totpower + tempareapenalty
                        End If
                    Next r

                    atpow = GetPrognosedEnemyLandAttackPowerPointsOn(e, f, False, True) 'can they attack us
                    pentotal = GetPrognosedEnemyStackPointsOn(e, f, False, True)

                    ' Each band compresses the value already compressed by the bands before it;
                    ' e.g. 1000 becomes 910, then 788, then 702, then 701.
                    If atpow > 100 Then atpow = 100 + CInt((atpow - 100) * 0.9)
                    If atpow > 300 Then atpow = 300 + CInt((atpow - 300) * 0.8)
                    If atpow > 500 Then atpow = 500 + CInt((atpow - 500) * 0.7)
                    If atpow > 700 Then atpow = 700 + CInt((atpow - 700) * 0.6)
                    If atpow > 900 Then atpow = 900 + CInt((atpow - 900) * 0.5)
                    If atpow > 1300 Then atpow = 1300 + CInt((atpow - 1300) * 0.4)
                    If atpow > 1700 Then atpow = 1700 + CInt((atpow - 1700) * 0.3)

                    ' Net attack after our blockers' defence is subtracted, never below 0.
                    tsc = atpow - totpower
                    If 0 > tsc Then tsc = 0

                    ' defpow sums the defence of our planned units on this hex; r, reused here,
                    ' sums their APPol values for the odds multiplier below.
                    defpow = 0
                    r = 0
                    unitpower = 0
                    For k = 0 To MoveMatrixCounter
                        z = MoveMatrixUnit(k)
                        tempareaperunit = 0
                        APPol = 0
                        If game.Data.UnitObj(z).TempX = e And game.Data.UnitObj(z).TempY = f Then
                            ' Categories 2, 5 and 3 are measured with the fourth argument True,
                            ' all others with False.
                            If game.Data.UnitObj(z).TempCategory = 2 Or game.Data.UnitObj(z).TempCategory = 5 Or _
                            game.Data.UnitObj(z).TempCategory = 3 Then
                                tempareaperunit = GetPrognosedDefendingPowerPointsOn(e, f, True, True, z, True)
                                APPol = GetPrognosedDefendingPowerPointsOn(e, f, False, True, z, True)
                            Else
                                tempareaperunit = GetPrognosedDefendingPowerPointsOn(e, f, True, False, z, True)
                                APPol = GetPrognosedDefendingPowerPointsOn(e, f, False, False, z, True)
                            End If
                            g = GetPrognosedDefendingPowerPointsOn(e, f, False, True, z, True)
                            ' The fraction g/APPol of a unit's defence is cut to 10% for
                            ' categories 2 and 5, 20% for HQs and category 4, and 5% for category
                            ' 3; e.g. 100 points at g/APPol = 0.5 in category 2 gives 50 + 5 = 55.
                            If g <= APPol And APPol > 0 Then
                                If game.Data.UnitObj(z).IsHQ Then tempareaperunit = CInt(tempareaperunit * (1.0# - (g / APPol)) + 0.2 * tempareaperunit * (g / APPol))
                                If game.Data.UnitObj(z).TempCategory = 2 Then tempareaperunit = CInt(tempareaperunit * (1.0# - (g / APPol)) + 0.1 * tempareaperunit * (g / APPol))
                                If game.Data.UnitObj(z).TempCategory = 5 Then tempareaperunit = CInt(tempareaperunit * (1.0# - (g / APPol)) + 0.1 * tempareaperunit * (g / APPol))
                                If game.Data.UnitObj(z).TempCategory = 4 Then tempareaperunit = CInt(tempareaperunit * (1.0# - (g / APPol)) + 0.2 * tempareaperunit * (g / APPol))
                                If game.Data.UnitObj(z).TempCategory = 3 Then tempareaperunit = CInt(tempareaperunit * (1.0# - (g / APPol)) + 0.05 * tempareaperunit * (g / APPol))
                            End If
                        End If
                        ' Only units that add defence contribute to unitpower, the base for the
                        ' per-unit shares used further down.
                        If tempareaperunit > 0 Then
                            unitpower = unitpower + game.Data.UnitObj(z).TempUnitPower
                        End If
                        defpow = defpow + tempareaperunit
                        r = r + APPol
                    Next k

                    attmult = 1
                    ' A floor of 1 keeps the divisions by defpow defined; attmult above 3 is
                    ' compressed, so 6 becomes 2 + sqrt(4) = 4.
                    If defpow = 0 Then defpow = 1
                    If r > defpow Then attmult = r / defpow
                    If attmult > 3 Then attmult = 2 + Math.Sqrt(attmult - 2)

                    ' Raises the net attack by 30%, 20% or 10% when GetTscore for the hex reaches
                    ' 300, 200 or 100.
                    If GetTscore(e, f, -1, True, False) >= 300 Then
                        tsc = CInt(tsc * 1.3)
                    ElseIf GetTscore(e, f, -1, True, False) >= 200 Then
                        tsc = CInt(tsc * 1.2)
                    ElseIf GetTscore(e, f, -1, True, False) >= 100 Then
                        tsc = CInt(tsc * 1.1)
                    End If

                    ' Attack rating from 0 to 100: attack over defence, capped at 5, times 20;
                    ' e.g. 300 against 200 gives 30.
                    clin = CInt(System.Math.Min(5, tsc / defpow) * 20)
                    If clin >= ATTACK_MINIMUM_ACTUAL_ATTACK Then 'note this time only...if you want counter attacks counted, it has to be a REAL attack
                        ' Every enemy unit listed in TempUnitList is counted as joining this
                        ' attack, and redpts gains the amount by which pentotal exceeds
                        ' RuleVar(30).
                        cliny = CInt(game.Data.RuleVar(30))
                        For clinx = 0 To game.EditObj.TempUnitList.counter
                            r = game.EditObj.TempUnitList.unr(clinx)
                            If r > -1 Then
                                count(r) = count(r) + 1
                                If pentotal > cliny Then
                                    redpts(r) = redpts(r) + (pentotal - cliny)
                                End If
                            End If
                        Next clinx

                        ' The hex is given to the last counted enemy's regime in TempCounterOwner.
                        If clin >= ATTACK_MINIMUM_ACTUAL_ATTACK * 2 Then
                            TempCounterOwner(e, f) = game.Data.UnitObj(eunit).Regime
                        End If

                        ' Raises the rating by each unit's share of unitpower: times 8 for an HQ,
                        ' 4 for categories 2, 5 and 4, and 12 for category 3. Each step builds on
                        ' the already raised value; e.g. 40 with an HQ holding half the power
                        ' becomes 40 + 160 = 200.
                        If unitpower > 0 Then
                            For clinx = 0 To MoveMatrixCounter
                                z = MoveMatrixUnit(clinx)
                                If game.Data.UnitObj(z).TempX = e And game.Data.UnitObj(z).TempY = f Then
                                    If game.Data.UnitObj(z).IsHQ Then clin = clin + CInt(clin * 8 * (game.Data.UnitObj(z).TempUnitPower / unitpower))
                                    If game.Data.UnitObj(z).TempCategory = 2 Then clin = clin + CInt(clin * 4 * (game.Data.UnitObj(z).TempUnitPower / unitpower))
                                    If game.Data.UnitObj(z).TempCategory = 5 Then clin = clin + CInt(clin * 4 * (game.Data.UnitObj(z).TempUnitPower / unitpower))
                                    If game.Data.UnitObj(z).TempCategory = 4 Then clin = clin + CInt(clin * 4 * (game.Data.UnitObj(z).TempUnitPower / unitpower))
                                    If game.Data.UnitObj(z).TempCategory = 3 Then clin = clin + CInt(clin * 12 * (game.Data.UnitObj(z).TempUnitPower / unitpower))
                                End If
                            Next clinx
                        End If

                        ' Applies the odds multiplier found from r against defpow.
                        clin = CInt(CSng(clin * attmult))

                        'large target bonus
                        cliny = GetPrognosedDefendingPowerPointsOnOnlyPower(e, f)
                        ' The threshold is 80 unless RuleVar(384) sets one; a defence of 160
                        ' against 80 doubles the rating.
                        atpow = 80
                        If game.Data.RuleVar(384) > 0 Then atpow = CInt(game.Data.RuleVar(384))
                        If cliny > atpow Then
                            clin = CInt(clin * (cliny / atpow))
                            If makelog = True Then
                                AddLog("Large Target Bonus. " & VB.Str(100 * (cliny / atpow) - 100) & "% extra pts!")
                            End If
                        End If
                        If makelog = True Then
                            AddLog("EASY ROUTE Counterattack on <" & VB.Str(e) & "," & VB.Str(f) & ">.  With att = " & _
                                VB.Str(tsc) & " vs def = " & VB.Str(defpow) & ". Is " & VB.Str(clin) & _
                                " points. (tscore=" & VB.Str(GetTscore(e, f, -1, False, False)) & ")")
                        End If
                        If makelog = True And game.EditObj.TempUnitList.counter > -1 Then
                            For g = 0 To game.EditObj.TempUnitList.counter
                                AddLog("-WITH " & game.Data.UnitObj(game.EditObj.TempUnitList.unr(g)).Name)
                            Next g
                        End If
                        ' The rating is added both to the total result and to the hex, which also
                        ' marks the hex as scored.
                        getcounterattackscore = getcounterattackscore + clin
                        CounterAttackPossible(e, f) = CounterAttackPossible(e, f) + clin
                    Else
                        If makelog = True Then AddLog("NO easy counterattack on <" & VB.Str(e) & "," & VB.Str(f) & ">.  With att = " & VB.Str(tsc) & " vs def = " & VB.Str(defpow) & ". Is " & VB.Str(clin) & " points. (tscore=" & VB.Str(GetTscore(e, f, -1, False, False)) & ")")
                    End If
                End If
            End If
        Next i
        ' atime is reused as the total TempUnitPower of all enemy units that join any counted
        ' attack.
        atime = 0
        For i = 0 To game.Data.UnitCounter
            If count(i) > 0 Then atime = atime + game.Data.UnitObj(i).TempUnitPower
        Next i
        If makelog = True Then AddLog("Counterattack score before reduction = " & VB.Str(getcounterattackscore))
        ' Each enemy joining more than one attack removes score x its power share x 1/count /
        ' ((average redpts + 100) / 100). For example, 1000 x 0.5 x 0.5 / 1.5 gives 167; at least
        ' 1 is removed, later reductions use the already reduced total, and it never goes below 0.
        For i = 0 To game.Data.UnitCounter
            If count(i) > 1 Then
                powshare = CSng(game.Data.UnitObj(i).TempUnitPower / atime)
                countshare = CSng(1.0# / count(i))
                redfactor = CSng(((redpts(i) / count(i)) + 100) / 100)
                atpow = CInt(CSng(getcounterattackscore * powshare * countshare / redfactor))
                If atpow = 0 Then atpow = 1

                If makelog = True Then AddLog("Reduction for " & game.Data.UnitObj(i).Name & " " & VB.Str(atpow))
                getcounterattackscore = getcounterattackscore - atpow
                If 0 > getcounterattackscore Then getcounterattackscore = 0
            End If
        Next i
        If makelog = True Then AddLog("Counterattack score FINAL = " & VB.Str(getcounterattackscore))
    End Function
     ''' <summary>
     ''' Rewards planned moves for closing in on marker hexes. Each tempMove entry holds a move slot
     ''' in Data1 and a marker index in Data2. Each of the four marker lists is matched to unit
     ''' categories, and each marker's value is scaled by the share of distance closed and by how
     ''' many units close in.
     ''' </summary>
     Function GetScoreForMovingIn(ByRef tempMove As SimpleList, ByVal makelog As Boolean) As Integer
        Dim i, atpow, atpow2, atpow3, openc As Integer
        Dim g As Integer
        Dim c As Integer 'group hq
        Dim k, kk, dist1, dist2, closecount, outcount, ourhexes As Integer
        c = GetGroupHQ(OpGroup) 'get hq
        For g = 0 To 3
            Dim MarkerListE As SimpleList
            If g = 0 Then MarkerListE = MarkerList
            If g = 1 Then MarkerListE = ArtMarkerList
            If g = 2 Then MarkerListE = AirMarkerList
            If g = 3 Then MarkerListE = EngineerMarkerList
            For k = 0 To MarkerListE.Counter
                dist1 = 0
                dist2 = 0
                ourhexes = 0
                atpow2 = 0
                atpow3 = 0
                closecount = 0
                outcount = 0
                For i = 0 To tempMove.Counter
                    kk = MoveMatrixUnit(tempMove.Data1(i))
                    openc = 0
                    ' List 0 takes category 1, plus category 4 while no engineer markers exist;
                    ' list 1 takes categories 2 and 5; list 2 takes category 3; list 3 takes
                    ' category 4.
                    If g = 0 Then If game.Data.UnitObj(kk).TempCategory = 1 Or (EngineerMarkerList.Counter = -1 And game.Data.UnitObj(kk).TempCategory = 4) Then openc = 1
                    If g = 1 And game.Data.UnitObj(kk).TempCategory = 2 Then openc = 1
                    If g = 1 And game.Data.UnitObj(kk).TempCategory = 5 Then openc = 1
                    If g = 2 And game.Data.UnitObj(kk).TempCategory = 3 Then openc = 1
                    If g = 3 Then If game.Data.UnitObj(kk).TempCategory = 4 And EngineerMarkerList.Counter > -1 Then openc = 1
                    ' A strategic move that ends on a hex without a road never counts toward a
                    ' marker.
                    If game.Data.UnitObj(kk).TempStrategic And Not game.HandyFunctionsObj.HasHexRoad(game.Data.UnitObj(kk).TempX, game.Data.UnitObj(kk).TempY, 0) Then openc = 0
                    If openc = 1 Then
                        If tempMove.Data2(i) = k Then
                            If game.Data.UnitObj(kk).TempAttacked = False Then
                                atpow3 = game.HandyFunctionsObj.Distance(game.Data.UnitObj(kk).X, game.Data.UnitObj(kk).Y, 0, MarkerListE.Data1(k), MarkerListE.Data2(k), 0, 9999)
                                dist2 = game.HandyFunctionsObj.Distance(game.Data.UnitObj(kk).TempX, game.Data.UnitObj(kk).TempY, 0, MarkerListE.Data1(k), MarkerListE.Data2(k), 0, 9999)
                                ourhexes = ourhexes + 1
                                ' ourhexes counts every matching unit, but only units ending
                                ' nearer than they started add their start and end distances to
                                ' dist1 and atpow2.
                                If atpow3 > dist2 Then
                                    dist1 = dist1 + atpow3
                                    atpow2 = atpow2 + dist2
                                    closecount = closecount + 1
                                    ' outcount counts closing units starting where tArea is 0 or
                                    ' less, and only for markers with a positive value.
                                    If tArea(game.Data.UnitObj(kk).X, game.Data.UnitObj(kk).Y) <= 0 Then If MarkerListE.Data5(k) > 0 Then outcount = outcount + 1
                                End If
                            End If
                        End If
                    End If
                Next i
                ' Base value is sqrt(Data5 x 10 x sqrt(ourhexes)); e.g. 250 with 4 units gives
                ' sqrt(5000) = 71, and values above 100 are compressed, so 400 becomes 152.
                If MarkerListE.Data5(k) > -1 Then atpow = CInt(System.Math.Sqrt(MarkerListE.Data5(k) * 10 * Math.Sqrt(ourhexes))) Else atpow = 0

                If atpow > 100 Then atpow = 100 + CInt(Math.Sqrt(atpow - 100) * 3)
                ' Multiplies by 10 x outcount/closecount, rounded to an integer; 1 of 2 units from
                ' outside gives x5.
                If outcount > 0 Then atpow = atpow * CInt(10 * (outcount / closecount))
                If dist1 = 0 Then
                    'if there is no change in distance then using this army will do NO good
                    atpow = 0
                Else
                    ' Keeps the fraction of distance closed, with at least 1 point left; e.g.
                    ' total start distance 10 and end distance 4 keeps 60%.
                    If dist1 > atpow2 Then
                        If atpow > 0 Then
                            atpow = CInt(atpow * (1.0# - atpow2 / dist1))
                            If atpow = 0 Then atpow = 1
                        End If
                        ' The factor works out to sqrt(closecount); 4 closing units double the
                        ' score.
                        If closecount > 1 Then atpow = CInt(atpow * System.Math.Sqrt(Math.Max(1, Math.Sqrt(closecount) * Math.Sqrt(closecount))))
                        ' Under attack style 3 of the group HQ, a marker whose Weight is not 1 and
                        ' whose hex is held by the side to move or an ally shrinks to sqrt(atpow x
                        ' min(3, atpow)), so 100 becomes 17.
                        If game.Data.UnitObj(c).AIAttackStyle = 3 Then
                            If MarkerListE.Weight(k) <> 1 Then If game.HandyFunctionsObj.IsAlliedOrSelf(game.Data.Turn, game.Data.MapObj(0).HexObj(MarkerListE.Data1(k), MarkerListE.Data2(k)).Regime, False) Then atpow = CInt(Math.Sqrt(atpow * Math.Min(3, atpow)))
                        End If
                        If makelog = True Then AddLog("Normal Marker #" & Str(k) & ", startsit=" & VB.Str(dist1) & "hex , enddist=" & VB.Str(atpow2) & "hex, closecount=" & VB.Str(closecount) & " MOVING IN SCORE =" & VB.Str(atpow))
                    End If
                End If
                GetScoreForMovingIn = GetScoreForMovingIn + atpow
            Next k
        Next g
    End Function
    ''' <summary>
    ''' Lowers pts by HQ penalties and returns the result, which can go below 0. Planned HQs pay for
    ''' supply, missing roads and AdvanceAxisMatrix at their end hex. The whole group then pays when
    ''' its units' average HQ power, and their power under the group's own HQ, fall below 100. It
    ''' also sets TempAverageHQPower.
    ''' </summary>
    Function getscoreforhexoccupation_hq(ByVal pts As Integer, ByVal makelog As Boolean) As Integer
        Dim test1, tempc, zmu, avghq As Integer
        Dim k, sum, avgsf, OurHQ As Integer
        Dim Unit1, openc As Integer
        Dim hqx, hqy, tx, ty As Integer
        OurHQ = GetGroupHQ(OpGroup)
        For zmu = 1 To MoveMatrixCounter
            tempc = zmu
            If tempc > -1 Then
                Unit1 = MoveMatrixUnit(tempc)
                hqx = game.Data.UnitObj(Unit1).X
                hqy = game.Data.UnitObj(Unit1).Y
                tx = game.Data.UnitObj(Unit1).TempX
                ty = game.Data.UnitObj(Unit1).TempY
                If game.Data.UnitObj(Unit1).IsHQ = True And game.Data.UnitObj(Unit1).AIGroup > -1 Then
                    sum = 0
                    ' Supply penalties stack: half the value up to RuleVar(51), then 200, plus 500
                    ' above RuleVar(52), plus 1250 above RuleVar(53), for up to 1950.
                    If SupplyMatrixReal(tx, ty) <= game.Data.RuleVar(51) Then sum = sum + CInt(SupplyMatrixReal(tx, ty) / 2)
                    If SupplyMatrixReal(tx, ty) > game.Data.RuleVar(51) Then sum = sum + 200
                    If SupplyMatrixReal(tx, ty) > game.Data.RuleVar(52) Then sum = sum + 500
                    If SupplyMatrixReal(tx, ty) > game.Data.RuleVar(53) Then sum = sum + 1250
                    If game.HandyFunctionsObj.HasHexRoad(tx, ty, 0) = False Then
                        sum = sum + 1000
                    End If
                    If AdvanceAxisMatrix(tx, ty) < 0 Then
                        sum = sum + STRATEGY_MINIMUMEPATURN
                    End If
                    If AdvanceAxisMatrix(tx, ty) > 0 Then
                        sum = sum + STRATEGY_MINIMUMEPATURN * AdvanceAxisMatrix(tx, ty)
                    End If
                    ' RuleVar(365), when positive, scales this HQ's penalty as a percentage, so 50
                    ' halves it.
                    If game.Data.RuleVar(365) > 0 Then sum = CInt(sum * game.Data.RuleVar(365) / 100)
                    pts = pts - sum
                    If makelog = True Then AddLog(" After supply+advance penalties = " & VB.Str(pts))
                End If
            End If
        Next zmu
        ' Counts the units under the group HQ other than category 3. Their Gethqpow values are
        ' summed, and so are their Gethqpowifhqis values against the group HQ; a result below 1
        ' becomes a penalty of 10 per hex of distance to that HQ.
        For k = 0 To game.Data.UnitCounter
            If game.Data.UnitObj(k).HQ = OurHQ Then
                If game.Data.UnitObj(k).TempCategory <> 3 Then
                    openc = openc + 1
                    sum = game.HandyFunctionsObj.Gethqpow(k, True)
                    avghq = avghq + sum
                    If OurHQ > -1 Then
                        sum = game.HandyFunctionsObj.Gethqpowifhqis(k, OurHQ, True)
                        If sum < 1 Then
                            'penalty for hq not being on the primary hq
                            sum = 0 - 10 * game.HandyFunctionsObj.Distance(game.Data.UnitObj(k).X, game.Data.UnitObj(k).Y, 0, game.Data.UnitObj(OurHQ).X, game.Data.UnitObj(OurHQ).Y, 0, 9999)
                        End If
                        avgsf = avgsf + sum
                    End If
                End If
            End If
        Next k
        sum = 0
        test1 = game.HandyFunctionsObj.GetGroupPowerPoints(OurHQ)
        TempAverageHQPower = 0

        ' The penalty is the group's power points times the missing share of 100 average HQ power;
        ' e.g. 1000 points at an average of 60 costs 400.
        If openc > 0 Then
            TempAverageHQPower = CInt(avghq / openc)
            avghq = CInt(avghq / openc)
            If avghq < 100 Then
                sum = test1 - CInt(test1 * (avghq / 100))
            Else
                sum = 0
            End If
        End If
        ' RuleVar(366), when positive, scales both group penalties as a percentage.
        If game.Data.RuleVar(366) > 0 Then sum = CInt(sum * game.Data.RuleVar(366) / 100)
        pts = pts - sum
        If makelog = True Then AddLog(VB.Str(pts) & " penalty points due to REAL HQ (" & VB.Str(avghq) & " average hqpow)")
        If OurHQ > -1 And openc > 0 Then
            ' Uses half the group power; a negative average raises it, so 500 at -30 costs 650,
            ' while 0 to 99 lowers it as above.
            test1 = CInt(test1 / 2)
            avgsf = CInt(avgsf / openc)
            If avgsf < 0 Then
                sum = CInt(test1 + test1 * (Math.Abs(avgsf) / 100))
            ElseIf avgsf < 100 Then
                sum = test1 - CInt(test1 * (avgsf / 100))
            Else
                sum = 0
            End If
            If game.Data.RuleVar(366) > 0 Then sum = CInt(sum * game.Data.RuleVar(366) / 100)
            pts = pts - sum
            If makelog = True Then AddLog(VB.Str(pts) & " penalty points due to OPTIMAL OWN GROUP HQ (" & VB.Str(avgsf) & " average hqpow)")
        End If
        getscoreforhexoccupation_hq = pts
    End Function
    ''' <summary>
    ''' Marks the hexes each planned non-air move would take. Each route is walked back from the end
    ''' hex toward the unit's start, and the start hex itself is never walked. Every walked hex not
    ''' held by the side to move is counted in HexOccupyMatrix and given to that side in TempOwner.
    ''' So is any neighbour that has no defence in itself or its own neighbours and has Location -1
    ''' or less. When the route's first step enters another side's hex with units, nothing is
    ''' marked.
    ''' </summary>
    Sub getscoreforhexoccupation_setmove()
        Dim test1, tempc, zmu As Integer
        Dim c, nom As Integer
        Dim round As Coordinate
        Dim Unit1 As Integer
        Dim hqx, hqy, tx, ty As Integer
        Dim Bp2nd, Bp3rd As Coordinate
        Dim Bp4th As sCoordinate
        For zmu = 1 To MoveMatrixCounter
            tempc = zmu
            If tempc > -1 Then
                Unit1 = MoveMatrixUnit(tempc)
                hqx = game.Data.UnitObj(Unit1).X
                hqy = game.Data.UnitObj(Unit1).Y
                tx = game.Data.UnitObj(Unit1).TempX
                ty = game.Data.UnitObj(Unit1).TempY
                'real location
                If tx = -1 Then
                    tx = game.Data.UnitObj(Unit1).X
                    ty = game.Data.UnitObj(Unit1).Y
                    If tx = -1 Then
                        MsgBox("-1 in getscorehexoccup_setmove")
                        End
                    End If
                End If

                If game.Data.UnitObj(Unit1).TempCategory <> 3 Then
                    ' Bp3rd is reset on every step, so after this loop it reflects only the last
                    ' hex walked, the route hex next to the unit's start. It is set when that hex
                    ' is not held by the side to move and holds units.
                    Do 'for tempx,tempy
                        Bp3rd.onmap = False
                        If GetRegime(game.Data.MapObj(0).HexObj(tx, ty).Regime) <> GetGameDataTurn() Then
                            If game.Data.MapObj(0).HexObj(tx, ty).UnitCounter > -1 Then
                                Bp3rd.x = tx
                                Bp3rd.y = ty
                                Bp3rd.onmap = True
                            End If
                        End If
                        Bp4th = MoveMatrixCameFrom(tempc, tx, ty)
                        Bp2nd.x = Bp4th.x
                        Bp2nd.y = Bp4th.y
                        Bp2nd.onmap = Bp4th.onmap
                        tx = Bp2nd.x
                        ty = Bp2nd.y
                        'real location loop
                    Loop While Bp2nd.onmap And MoveMatrixCameFrom(tempc, tx, ty).onmap And Not (hqx = tx And hqy = ty)

                    tx = game.Data.UnitObj(Unit1).TempX
                    ty = game.Data.UnitObj(Unit1).TempY
                    If tx = -1 Then
                        tx = game.Data.UnitObj(Unit1).X
                        ty = game.Data.UnitObj(Unit1).Y
                        If tx = -1 Then
                            MsgBox("-1 in getscorehexoccup_setmove 2")
                            End
                        End If
                    End If
                    Do 'for tempx,tempy
                        ' While Bp3rd is set, hexes are skipped until the walk reaches it; since
                        ' that hex is the last one walked, such a route marks nothing.
                        If Bp3rd.onmap = False Then
                            If GetRegime(game.Data.MapObj(0).HexObj(tx, ty).Regime) <> GetGameDataTurn() Then
                                HexOccupyMatrix(tx, ty) = HexOccupyMatrix(tx, ty) + 1
                                TempOwner(tx, ty) = GetGameDataTurn()
                            End If
                            For c = 1 To 6
                                round = game.HandyFunctionsObj.HexNeighbour(tx, ty, 0, c)
                                If round.onmap AndAlso GetRegime(game.Data.MapObj(0).HexObj(round.x, round.y).Regime) <> GetGameDataTurn() Then
                                    ' The neighbour's current defence plus that of each of its own
                                    ' neighbours not held by the side to move; only a total of 0
                                    ' lets the neighbour be taken.
                                    test1 = GetCurrentDefendingPowerPointsOn(round.x, round.y, False, False, False)
                                    For nom = 1 To 6
                                        Bp2nd = game.HandyFunctionsObj.HexNeighbour(round.x, round.y, 0, nom)
                                        If Bp2nd.onmap AndAlso GetRegime(game.Data.MapObj(0).HexObj(Bp2nd.x, Bp2nd.y).Regime) <> GetGameDataTurn() Then
                                            test1 = test1 + GetCurrentDefendingPowerPointsOn(Bp2nd.x, Bp2nd.y, False, False, False)
                                        End If
                                    Next nom
                                    If test1 = 0 And game.Data.MapObj(0).HexObj(round.x, round.y).Location <= -1 Then
                                        HexOccupyMatrix(round.x, round.y) = HexOccupyMatrix(round.x, round.y) + 1
                                        TempOwner(round.x, round.y) = GetGameDataTurn()
                                    End If
                                End If
                            Next c
                        ElseIf tx = Bp3rd.x And ty = Bp3rd.y Then 'the first hex has enemies, stops at the first hex
                            Bp3rd.onmap = False
                        End If
                        Bp4th = MoveMatrixCameFrom(tempc, tx, ty)
                        Bp2nd.x = Bp4th.x
                        Bp2nd.y = Bp4th.y
                        Bp2nd.onmap = Bp4th.onmap
                        tx = Bp2nd.x
                        ty = Bp2nd.y
                    Loop While Bp2nd.onmap And MoveMatrixCameFrom(tempc, tx, ty).onmap And Not (hqx = tx And hqy = ty)
                End If
            End If
        Next zmu
    End Sub

End Class
