Option Strict Off
Option Explicit On
Partial Public Class NewAIClass

    ''' <summary>
    ''' Walks every area of the current area group in index order and runs three phases on it:
    ''' resolve friendly attacks arriving there, move corps into it once it is empty, then test
    ''' whether hostile neighbours would retake it. All results are written straight into
    ''' class-level arrays such as CorpsTempStrength, CorpsLoc, CorpsMoveProgress, AreaEnemy and
    ''' AreaOwner. A corps moved or weakened while one area is handled is therefore seen in that
    ''' state when later areas are handled. straty is only read, to find a corps' next waypoint.
    ''' </summary>
    Public Sub GetStrategyScore_Attacks(ByRef straty As SimpleList, ByVal round As Integer, ByVal makelog As Boolean)
        ' Under Option Strict Off, a fractional result stored in one of these Integer variables is
        ' rounded to the nearest whole number, with ties going to the even number. For example,
        ' 3.5 becomes 4 and 12.5 becomes 12. Many of the scalings below depend on this.
        Dim i, k, leftdam, g, bool, pri, tempbord, j, z, strcounter As Integer
        Dim temps, enemystrength, targ, leftdam2 As Integer
        Dim enemyneighb As Integer
        Dim temptemp As Single
        Dim pow, friendlyneighbourcount As Integer
        Dim reg As Integer
        Dim ratio As Single
        Dim neigh, neighcounter As Integer
        Dim totdam, totdam2 As Integer
        Dim maxstep, tempsp As Integer
        Dim temp, tempdam As Integer
        Dim part As Single
        Dim turn, counterattack, reatreat, nooffriendly, foundneigh As Integer
        Dim coreneigh, coredef, noofcore, coreenemystrength, coregot As Integer
        Dim orgpow, found, enemystrength2 As Integer
        Dim tempe As Integer

        ' Areas are numbered from 1 here, while corps are numbered from 0 up to GroupCounter.
        For j = 1 To AreaCount
            If AreaGroup(j) <> CurrentAreaGroup Then GoTo keeploop
            'first look to see if any attacks are coming in
            pow = 0
            ' These are per-area accumulators. nooffriendly counts the distinct areas attacks come
            ' from, and tempsp sums air support.
            nooffriendly = 0
            friendlyneighbourcount = GetAreaNeighbourCount(j)
            tempsp = 0
            ' StrTempCorps and StrTempCorpsMod are class fields rebuilt for each area. A counter
            ' of -1 means no corps has joined the attack on this area yet.
            StrTempCorpsCounter = -1
            For i = 0 To GroupCounter
                ' A corps counts only if it targets this area and stands in an area owned by the
                ' current side or an ally.
                If CorpsTarget(i) <> j Or Not game.HandyFunctionsObj.IsAlliedOrSelf(AreaOwner(CorpsLoc(i)), GetGameDataTurn(), False) Then GoTo Keepli
                ' A corps reduced to zero earlier in this call, in battle or by a counterattack,
                ' cannot attack again.
                If CorpsTempStrength(i) <= 0 Then GoTo Keepli
                bool = 0
                ' Fallback chain for the crossing cost: narrow, then normal, then wide, then broad
                ' border. A value of 0, or above 99 (above 98 before the broad step), moves on to
                ' the next kind. For example, narrow 0, normal 120 and wide 40 give 40.
                tempbord = AreaNarrowBorder(CorpsLoc(i), CorpsTarget(i))
                If tempbord = 0 Or tempbord > 99 Then tempbord = AreaBorder(CorpsLoc(i), CorpsTarget(i))
                If tempbord = 0 Or tempbord > 99 Then tempbord = AreaWideBorder(CorpsLoc(i), CorpsTarget(i))
                If tempbord = 0 Or tempbord > 98 Then tempbord = AreaBroadBorder(CorpsLoc(i), CorpsTarget(i))
                If tempbord = 0 Then
                    'no reaction
                    tempbord = tempbord
                    bool = 1
                End If
                ' On a corps' first leg, a precomputed path distance replaces the border cost. The
                ' friendly table is used when the target's centre hex belongs to an ally,
                ' otherwise the other table. Rows are indexed by corps, so the upper-bound test
                ' keeps the lookup inside the array.
                If CorpsMove(i) = 1 Then
                    If game.HandyFunctionsObj.IsAlliedOrSelf(GetRegime(game.Data.MapObj(0).HexObj(AreaCenter(CorpsTarget(i)).x, AreaCenter(CorpsTarget(i)).y).Regime), GetGameDataTurn(), False) Then
                        If HisAreaDistanceFriendly.GetUpperBound(0) >= i Then
                            If HisAreaDistanceFriendly(i, CorpsTarget(i)) < 9999 Then
                                ' The distance is scaled down by 20 and rounded. A distance of 250
                                ' gives 12.5, which becomes 12.
                                tempbord = (HisAreaDistanceFriendly(i, CorpsTarget(i)) / 20)
                            ElseIf Not AreaIsExtra(CorpsLoc(i)) Then
                                ' 9999 marks no known path. An area that is not an extra area then
                                ' gets the high cost 99. An extra area falls back to the border
                                ' chain instead.
                                tempbord = 99
                            Else
                                tempbord = AreaNarrowBorder(CorpsLoc(i), CorpsTarget(i))
                                If tempbord = 0 Or tempbord > 99 Then tempbord = AreaBorder(CorpsLoc(i), CorpsTarget(i))
                                If tempbord = 0 Or tempbord > 99 Then tempbord = AreaWideBorder(CorpsLoc(i), CorpsTarget(i))
                                If tempbord = 0 Or tempbord > 98 Then tempbord = AreaBroadBorder(CorpsLoc(i), CorpsTarget(i))
                            End If
                        Else
                            tempbord = AreaNarrowBorder(CorpsLoc(i), CorpsTarget(i))
                            If tempbord = 0 Or tempbord > 99 Then tempbord = AreaBorder(CorpsLoc(i), CorpsTarget(i))
                            If tempbord = 0 Or tempbord > 99 Then tempbord = AreaWideBorder(CorpsLoc(i), CorpsTarget(i))
                            If tempbord = 0 Or tempbord > 98 Then tempbord = AreaBroadBorder(CorpsLoc(i), CorpsTarget(i))
                        End If
                    Else
                        If HisAreaDistance.GetUpperBound(0) >= i Then
                            If HisAreaDistance(i, CorpsTarget(i)) < 9999 Then
                                tempbord = (HisAreaDistance(i, CorpsTarget(i)) / 20)
                            ElseIf Not AreaIsExtra(CorpsLoc(i)) Then
                                tempbord = 99
                            Else
                                tempbord = AreaNarrowBorder(CorpsLoc(i), CorpsTarget(i))
                                If tempbord = 0 Or tempbord > 99 Then tempbord = AreaBorder(CorpsLoc(i), CorpsTarget(i))
                                If tempbord = 0 Or tempbord > 99 Then tempbord = AreaWideBorder(CorpsLoc(i), CorpsTarget(i))
                                If tempbord = 0 Or tempbord > 98 Then tempbord = AreaBroadBorder(CorpsLoc(i), CorpsTarget(i))
                            End If
                        Else
                            tempbord = AreaNarrowBorder(CorpsLoc(i), CorpsTarget(i))
                            If tempbord = 0 Or tempbord > 99 Then tempbord = AreaBorder(CorpsLoc(i), CorpsTarget(i))
                            If tempbord = 0 Or tempbord > 99 Then tempbord = AreaWideBorder(CorpsLoc(i), CorpsTarget(i))
                            If tempbord = 0 Or tempbord > 98 Then tempbord = AreaBroadBorder(CorpsLoc(i), CorpsTarget(i))
                        End If
                    End If
                End If
                ' From round 2 onward, a strategic corps heading into an area with FriendlySupply
                ' equal to 1 needs only one point of progress.
                If round > 1 And CorpsStrategic(i) And FriendlySupply(j) = 1 Then
                    If makelog Then Me.AddLog(GroupName(i) & " HAS STRATEGIC SPEED")
                    tempbord = 1
                ElseIf CorpsStrategic(i) And FriendlySupply(j) = 0 Then

                End If
                If makelog Then Me.AddLog(GroupName(i) & ". FROM: " & GetAreaName(CorpsLoc(i), True) & ". TOO: " & GetAreaName(j, True) + ". Move progress is " & Str(CorpsMoveProgress(i)) & " of " & Str(tempbord))
                ' A corps joins the fight once it has covered 66% of the crossing cost, or is less
                ' than 5 points short, provided its own area is supplied. For example, with a cost
                ' of 30 and progress of 20, 20 is at least 19.8, so it joins.
                If (CorpsMoveProgress(i) >= tempbord * 0.66 Or tempbord - CorpsMoveProgress(i) < 5) And FriendlySupply(CorpsLoc(i)) > 0 Then
                    If bool = 1 Then
                        bool = bool
                    End If
                    coredef = CorpsTempStrength(i)
                    ' Air support adds CorpsAirEffect percent of the corps' air strength. For
                    ' example, 50 percent of 30 gives 15.
                    tempsp += CInt(CorpsAirEffect(i) / 100 * CorpsTempAirStrength(i))
                    ' Any stance other than 3 halves the contribution, rounded to a whole number.
                    If CorpsStance(i) <> 3 Then coredef *= 0.5
                    ' When rule variable 813 is 0 or 1, the contribution is divided by the current
                    ' regime's AIConservative. A value of 2 halves it.
                    If game.Data.RuleVar(813) = 0 Or game.Data.RuleVar(813) = 1 Then coredef *= 1 / game.Data.RegimeObj(game.Data.Turn).AIConservative
                    StrTempCorpsCounter += 1
                    ' Both lists grow by one slot per joining corps. Preserve keeps the entries
                    ' already recorded for this area.
                    ReDim Preserve StrTempCorps(StrTempCorpsCounter)
                    ReDim Preserve StrTempCorpsMod(StrTempCorpsCounter)
                    ' Arrival factor by progress against cost: at least 133% gives 1, at least
                    ' 100% gives 0.75, at least 82% gives 0.5, otherwise 0.25. For example, cost
                    ' 30 and progress 25: 25 is at least 24.6, so 0.5. The factor is stored so
                    ' that losses can later be split by the same weighting.
                    If CorpsMoveProgress(i) >= tempbord * 1.33 Then
                        coredef *= 1
                        StrTempCorpsMod(StrTempCorpsCounter) = 1
                    ElseIf CorpsMoveProgress(i) >= tempbord * 1 Then
                        coredef *= 0.75
                        StrTempCorpsMod(StrTempCorpsCounter) = 0.75
                    ElseIf CorpsMoveProgress(i) >= tempbord * 0.82 Then
                        coredef *= 0.5
                        StrTempCorpsMod(StrTempCorpsCounter) = 0.5
                    ElseIf CorpsMoveProgress(i) >= tempbord * 0.66 Or tempbord - CorpsMoveProgress(i) < 5 Then
                        coredef *= 0.25
                        StrTempCorpsMod(StrTempCorpsCounter) = 0.25
                    End If
                    pow += coredef
                    StrTempCorps(StrTempCorpsCounter) = i

                    ' StrCurSides is filled from index 1 with distinct source areas, so
                    ' nooffriendly ends up as the number of directions the attack comes from.
                    found = 0
                    For k = 1 To nooffriendly
                        If StrCurSides(k) = CorpsLoc(i) Then found = 1
                    Next k
                    If found = 0 Then
                        nooffriendly += 1
                        StrCurSides(nooffriendly) = CorpsLoc(i)
                    End If
                End If
Keepli:
            Next i
            ' Without incoming power, both the battle and the move pass are skipped for this area.
            If pow > 0 Then
                ' When the current regime already owns the area, no battle is fought and only the
                ' move pass below runs.
                If GetRegime(AreaOwner(j)) = GetGameDataTurn() Then
                    'choose to defend area
                    reg = AreaOwner(j) 'decides what side will be fight for the area
                Else
                    If makelog Then Me.AddLog("GOT " & Str(pow) & " : " & Str(AreaEnemy(j)) & " ON " & GetAreaName(j, True))
                    If makelog Then Me.AddLog("Enemy strength before battle: " & Str(AreaEnemy(j)))
                    ' orgpow keeps the power before the flank bonus. The bonus changes only the
                    ' ratio, while the damage below is computed from orgpow.
                    orgpow = pow
                    ' Bonus for attacking from several sides. For example, 4 source areas out of 5
                    ' neighbours fail the first test (4 is not above 4) but pass the second, so
                    ' pow is multiplied by 1 + 0.75 × 4/5 = 1.6.
                    If friendlyneighbourcount > 4 And nooffriendly > 4 Then
                        pow = pow * (1 + (1 * (nooffriendly / friendlyneighbourcount)))
                    ElseIf friendlyneighbourcount > 3 And nooffriendly > 3 Then
                        pow = pow * (1 + (0.75 * (nooffriendly / friendlyneighbourcount)))
                    ElseIf friendlyneighbourcount > 2 And nooffriendly > 2 Then
                        pow = pow * (1 + (0.5 * (nooffriendly / friendlyneighbourcount)))
                    ElseIf friendlyneighbourcount > 1 And nooffriendly > 1 Then
                        pow = pow * (1 + (0.25 * (nooffriendly / friendlyneighbourcount)))
                    End If
                    enemystrength = AreaEnemy(j)
                    ' An empty area counts as the maximum ratio 10, which also avoids dividing by
                    ' zero.
                    If AreaEnemy(j) = 0 Then
                        ratio = 10
                    Else
                        ratio = pow / enemystrength
                    End If
                    ' In rounds 1 and 2, each joining corps remembers the best ratio it has seen.
                    ' This ratio is taken before the defender's modifiers are applied.
                    For i = 0 To StrTempCorpsCounter
                        If ratio > CorpsTopRatio(StrTempCorps(i)) And round <= 2 Then CorpsTopRatio(StrTempCorps(i)) = ratio
                    Next i

                    If AreaDefensive(j) > 0 Then
                        ' AreaDefensive is a percentage bonus. A value of 50 multiplies the enemy
                        ' by 1.5.
                        enemystrength = enemystrength * ((100 + (AreaDefensive(j))) / 100)
                        If makelog Then Me.AddLog("Enemy after AreaDefensive = " & Str(enemystrength))
                    End If
                    If StrAreaEntrench(j) > 0 Then
                        ' Half of the enemy strength stays as it is, and the other half is raised
                        ' by whole steps of entrenchment / 100. For example, strength 100 with
                        ' entrenchment 160 gives CInt(1.6) = 2, so 50 + 300/2 = 200. Entrenchment
                        ' of 40 rounds to 0 steps and changes nothing.
                        enemystrength = CInt(enemystrength / 2) + CInt((enemystrength + (enemystrength * CInt(StrAreaEntrench(j) / 100))) / 2)
                        If makelog Then Me.AddLog("Enemy after Entrench = " & Str(enemystrength))
                    End If
                    If EnemySupply(j) < 1 Then
                        ' An unsupplied defender fights at 20%.
                        enemystrength *= 0.2
                        If makelog Then Me.AddLog("Enemy after No-supply = " & Str(enemystrength))
                    End If
                    totdam2 = 0
                    ' The ratio is recomputed after the modifiers. If they rounded a small nonzero
                    ' enemy down to 0, the division gives infinity, which the cap on the next line
                    ' reduces to 10.
                    If AreaEnemy(j) = 0 Then
                        ratio = 10
                    Else
                        ratio = pow / enemystrength
                    End If
                    If ratio > 10 Then ratio = 10
                    ' In the first two rounds, air support adds 2 × tempsp / max(tempsp, pow),
                    ' which is at most 2. For example, tempsp 50 and pow 200 add 0.5.
                    If tempsp > 0 And round <= 2 Then
                        ratio += (tempsp * 2) / Math.Max(tempsp, pow)
                        If makelog Then Me.AddLog("Ratio after Air = " & Str(ratio))
                    End If
                    ' At a ratio of 1 or below, this battle costs neither side anything.
                    If ratio > 1 Then
                        ' The divisor falls as the ratio rises: ratio 4 gives 6/2 = 3, and ratio 9
                        ' or more gives 2. Entrenchment, area defence and rule variable 394 then
                        ' raise it, and it is scaled by 0.66. For example, orgpow 300 at ratio 4
                        ' with no modifiers gives 300 / 1.98, about 152 defender losses.
                        temptemp = (6 / Math.Sqrt(Math.Min(9, ratio)))
                        If makelog Then Me.AddLog("TSng For defender casualties = " & Str(temptemp))
                        If StrAreaEntrench(j) > 150 Then
                            temptemp *= 1.66
                            If makelog Then Me.AddLog("TSng For defender casualties after entrench= " & Str(temptemp))
                        ElseIf StrAreaEntrench(j) > 100 Then
                            temptemp *= 1.44
                            If makelog Then Me.AddLog("TSng For defender casualties after entrench= " & Str(temptemp))
                        ElseIf StrAreaEntrench(j) > STRATEGY_MINIMUMEPATURN Then
                            temptemp *= 1.22
                            If makelog Then Me.AddLog("TSng For defender casualties after entrench= " & Str(temptemp))
                        End If

                        If AreaDefensive(j) > 150 Then
                            temptemp *= 1.66
                            If makelog Then Me.AddLog("TSng For defender casualties after areadef= " & Str(temptemp))
                        ElseIf AreaDefensive(j) > 100 Then
                            temptemp *= 1.44
                            If makelog Then Me.AddLog("TSng For defender casualties after areadef= " & Str(temptemp))
                        ElseIf AreaDefensive(j) > STRATEGY_MINIMUMEPATURN Then
                            temptemp *= 1.22
                            If makelog Then Me.AddLog("TSng For defender casualties after areadef= " & Str(temptemp))
                        End If

                        If game.Data.RuleVar(394) > 0 Then
                            temptemp *= game.Data.RuleVar(394)
                            If makelog Then Me.AddLog("TSng For defender casualties after rulevar394= " & Str(temptemp))
                        End If
                        temptemp *= 0.66
                        If makelog Then Me.AddLog("TSng For defender casualties after *0.66 = " & Str(temptemp))

                        totdam = (orgpow / temptemp)

                        ' The same divisor is rebuilt to give totdam2, the losses taken by the
                        ' attacking corps.
                        temptemp = (6 / Math.Sqrt(Math.Min(9, ratio)))
                        If StrAreaEntrench(j) > 150 Then
                            temptemp *= 1.66
                        ElseIf StrAreaEntrench(j) > 100 Then
                            temptemp *= 1.44
                        ElseIf StrAreaEntrench(j) > STRATEGY_MINIMUMEPATURN Then
                            temptemp *= 1.22
                        End If

                        If AreaDefensive(j) > 150 Then
                            temptemp *= 1.66
                        ElseIf AreaDefensive(j) > 100 Then
                            temptemp *= 1.44
                        ElseIf AreaDefensive(j) > STRATEGY_MINIMUMEPATURN Then
                            temptemp *= 1.22
                        End If

                        If game.Data.RuleVar(394) > 0 Then
                            temptemp *= game.Data.RuleVar(394)
                        End If

                        temptemp *= 0.66
                        If makelog Then Me.AddLog("TSng For defender casualties after *0.66 = " & Str(temptemp))

                        totdam2 = (orgpow / temptemp)
                    Else
                        totdam = 0
                        totdam2 = 0
                    End If
                    ' Defender losses cannot exceed what is there, and the attacker's losses
                    ' shrink in the same proportion. For example, totdam 150 against 100 enemy
                    ' multiplies totdam2 by two thirds.
                    If totdam > AreaEnemy(j) Then
                        totdam2 *= CSng(AreaEnemy(j) / totdam)
                        totdam = AreaEnemy(j)
                    End If

                    AreaEnemy(j) -= totdam
                    If totdam2 > orgpow Then totdam2 = orgpow

                    If makelog Then Me.AddLog("ratio: " & Str(ratio) & " totdam = " & Str(totdam2) & ", totdam2 = " & Str(totdam))
                    If makelog Then Me.AddLog("Enemy strength after: " & Str(AreaEnemy(j)))
                    If makelog Then Me.AddLog("Friendly strength after: " & Str(orgpow - totdam2))
                    ' Attacker losses are shared by each corps' strength times its arrival factor,
                    ' divided by pow. For example, with no flank bonus, pow 200, totdam2 100 and a
                    ' weighted share of 100, the corps loses 50.
                    For i = 0 To StrTempCorpsCounter
                        g = StrTempCorps(i)
                        If makelog Then Me.AddLog(GroupName(g) & " LOSES " & Str(CInt(totdam2 * ((CorpsTempStrength(g) * StrTempCorpsMod(i)) / pow))))
                        leftdam = 0
                        If pow > 0 Then
                            ' leftdam is the same share but capped at the corps' remaining
                            ' strength. It accumulates in CorpsPowerLeft, while the strength
                            ' itself is reduced by the uncapped amount and floored at 0 further
                            ' down.
                            leftdam = (totdam2 * ((CorpsTempStrength(g) * StrTempCorpsMod(i)) / pow))
                        End If
                        If leftdam > CorpsTempStrength(g) Then
                            leftdam = CorpsTempStrength(g)
                        End If
                        If pow > 0 Then
                            CorpsTempStrength(g) -= CInt(totdam2 * ((CorpsTempStrength(g) * StrTempCorpsMod(i)) / pow))
                        End If
                        If pow > 0 Then CorpsPowerLeft(g) += leftdam
                        ' Only the first area a corps fights over is recorded.
                        If CorpsFirstAreaBattle(g) = 0 Then
                            CorpsFirstAreaBattle(g) = j
                        End If
                        If 0 > CorpsTempStrength(g) Then
                            CorpsTempStrength(g) = 0
                        End If
                    Next i
                    ' The floor at 0 lets the move pass below treat a fully beaten area as free.
                    If 0 >= AreaEnemy(j) Then
                        AreaEnemy(j) = 0
                    End If
                End If
                'now move if target area is free
                For i = 0 To GroupCounter
                    ' Every corps targeting this area is checked, including corps that did not
                    ' join the battle. The crossing cost is recomputed the same way as above,
                    ' except that the first-leg fallback without a distance table here starts at
                    ' the normal border rather than the narrow one.
                    If CorpsTarget(i) = j And AreaEnemy(j) <= 0 Then
                        tempbord = AreaNarrowBorder(CorpsLoc(i), j)
                        If tempbord = 0 Or tempbord > 99 Then tempbord = AreaBorder(CorpsLoc(i), j)
                        If tempbord = 0 Or tempbord > 99 Then tempbord = AreaWideBorder(CorpsLoc(i), j)
                        If tempbord = 0 Or tempbord > 98 Then tempbord = AreaBroadBorder(CorpsLoc(i), j)
                        If tempbord = 0 Then
                            'no reaction
                            tempbord = tempbord
                        End If
                        If CorpsMove(i) = 1 Then
                            If game.HandyFunctionsObj.IsAlliedOrSelf(GetRegime(game.Data.MapObj(0).HexObj(AreaCenter(j).x, AreaCenter(j).y).Regime), GetGameDataTurn(), False) Then
                                If HisAreaDistanceFriendly.GetUpperBound(0) >= i Then
                                    If HisAreaDistanceFriendly(i, j) < 9999 Then
                                        tempbord = (HisAreaDistanceFriendly(i, j) / 20)
                                    ElseIf Not AreaIsExtra(CorpsLoc(i)) Then
                                        tempbord = 99
                                    Else
                                        tempbord = AreaNarrowBorder(CorpsLoc(i), CorpsTarget(i))
                                        If tempbord = 0 Or tempbord > 99 Then tempbord = AreaBorder(CorpsLoc(i), CorpsTarget(i))
                                        If tempbord = 0 Or tempbord > 99 Then tempbord = AreaWideBorder(CorpsLoc(i), CorpsTarget(i))
                                        If tempbord = 0 Or tempbord > 98 Then tempbord = AreaBroadBorder(CorpsLoc(i), CorpsTarget(i))
                                    End If
                                Else
                                    tempbord = AreaBorder(CorpsLoc(i), j)
                                    If tempbord = 0 Then tempbord = AreaWideBorder(CorpsLoc(i), j)
                                    If tempbord = 0 Or tempbord > 98 Then tempbord = AreaBroadBorder(CorpsLoc(i), j)
                                End If
                            Else
                                If HisAreaDistance.GetUpperBound(0) >= i Then
                                    If HisAreaDistance(i, j) < 9999 Then
                                        tempbord = (HisAreaDistance(i, j) / 20)
                                    ElseIf Not AreaIsExtra(CorpsLoc(i)) Then
                                        tempbord = 99
                                    Else
                                        tempbord = AreaNarrowBorder(CorpsLoc(i), CorpsTarget(i))
                                        If tempbord = 0 Or tempbord > 99 Then tempbord = AreaBorder(CorpsLoc(i), CorpsTarget(i))
                                        If tempbord = 0 Or tempbord > 99 Then tempbord = AreaWideBorder(CorpsLoc(i), CorpsTarget(i))
                                        If tempbord = 0 Or tempbord > 98 Then tempbord = AreaBroadBorder(CorpsLoc(i), CorpsTarget(i))
                                    End If
                                Else
                                    tempbord = AreaBorder(CorpsLoc(i), j)
                                    If tempbord = 0 Then tempbord = AreaWideBorder(CorpsLoc(i), j)
                                    If tempbord = 0 Or tempbord > 98 Then tempbord = AreaBroadBorder(CorpsLoc(i), j)
                                End If
                            End If
                        End If
                        If round > 1 And CorpsStrategic(i) And FriendlySupply(j) = 1 Then
                            If makelog Then Me.AddLog(GroupName(i) & " HAS STRATEGIC SPEED")
                            tempbord = 1
                        ElseIf CorpsStrategic(i) And FriendlySupply(j) = 0 Then

                        End If
                        ' The corps enters once it has the full cost. The surplus progress is
                        ' carried over for further moves.
                        If CorpsMoveProgress(i) >= tempbord Then
                            CorpsLoc(i) = j
                            CorpsMoveProgress(i) -= tempbord
                            ' reg holds the owner before the move, so the code can tell a conquest
                            ' from a move inside its own territory.
                            reg = AreaOwner(j)
                            If Not game.HandyFunctionsObj.IsAlliedOrSelf(GetRegime(AreaOwner(j)), GetGameDataTurn(), False) Then
                                AreaOwner(j) = GetRegime(game.Data.Turn)
                                If makelog Then Me.AddLog("CONQUERED AREA!!")
                            End If
                            ' When the area was already owned by the current regime, the corps
                            ' keeps marching along its strategy entry. Data1 to Data5 of the entry
                            ' found for this corps give the areas for legs 1 to 5. It moves on
                            ' while the next waypoint is its own area and its progress covers that
                            ' border, and progress resets to 0 after each hop.
                            If GetRegime(reg) = GetGameDataTurn() Then
                                Do

                                    temp = -1
                                    CorpsMove(i) += 1
                                    tempe = straty.FindNr(i, -1, -1, -1, -1, -1)
                                    ' After leg 5, none of these match, temp stays -1, and the
                                    ' else branch below ends the march.
                                    If CorpsMove(i) = 1 Then temp = straty.Data1(tempe)
                                    If CorpsMove(i) = 2 Then temp = straty.Data2(tempe)
                                    If CorpsMove(i) = 3 Then temp = straty.Data3(tempe)
                                    If CorpsMove(i) = 4 Then temp = straty.Data4(tempe)
                                    If CorpsMove(i) = 5 Then temp = straty.Data5(tempe)
                                    If temp > 0 And temp <> CorpsLoc(i) Then
                                        If GetRegime(AreaOwner(temp)) = GetGameDataTurn() Then
                                            tempbord = AreaBorder(CorpsLoc(i), temp)
                                            If tempbord = 0 Then tempbord = AreaWideBorder(CorpsLoc(i), temp)
                                            If tempbord = 0 Then tempbord = AreaBroadBorder(CorpsLoc(i), temp)
                                            ' A strategic corps from round 2 onward moving into a
                                            ' supplied own area crosses at zero cost.
                                            If round > 1 And CorpsStrategic(i) And FriendlySupply(temp) = 1 Then
                                                tempbord = 0
                                            ElseIf CorpsStrategic(i) And FriendlySupply(temp) = 0 Then

                                            End If
                                            If CorpsMoveProgress(i) >= tempbord Then
                                                CorpsLoc(i) = temp
                                                CorpsMoveProgress(i) = 0
                                                If 0 > CorpsMoveProgress(i) Then CorpsMoveProgress(i) = 0
                                            Else
                                                temp = -1
                                            End If
                                        Else
                                            temp = -1
                                        End If
                                    Else
                                        ' With no further waypoint, leftover progress is dropped.
                                        temp = -1
                                        CorpsMoveProgress(i) = 0
                                    End If
                                Loop Until temp <= 0
                            Else
                                ' After conquering, the corps stops for this round. Its leg
                                ' counter still advances, and its progress is capped at 4.
                                CorpsMove(i) += 1
                                If CorpsMoveProgress(i) > 4 Then CorpsMoveProgress(i) = 4
                            End If
                        End If
                    End If
                Next i
            End If
            'another battle fase to see if enemy wants to attack this area
            If round >= 5 And Not Meeting And Attacker = True And Not game.Data.RuleVar(386) = 1 And round Mod 2 <> 0 Then GoTo Keepli4
            ' Only areas held by the current regime whose centre hex is also its own are tested
            ' for a counterattack.
            If GetRegime(AreaOwner(j)) <> GetRegime(game.Data.MapObj(0).HexObj(AreaCenter(j).x, AreaCenter(j).y).Regime) Or GetGameDataTurn() <> GetRegime(AreaOwner(j)) Then GoTo Keepli4
            pow = 0
            enemystrength = 0
            coreneigh = 0
            coredef = 0
            pri = 0
            ratio = 0
            z = 0
            ' Possible counterattackers are areas in the same group that share a narrow border,
            ' are hostile, still have troops and have EnemySupplyGone of 1 or less.
            For i = 1 To AreaCount
                If AreaGroup(i) <> CurrentAreaGroup Then GoTo Keepli3
                If i = j Then GoTo Keepli3
                If AreaNarrowBorder(j, i) = 0 Then GoTo Keepli3
                If GetRegime(AreaOwner(i)) = GetGameDataTurn() Then GoTo Keepli3
                If EnemySupplyGone(i) > 1 Then GoTo Keepli3
                If game.HandyFunctionsObj.IsHostileNotSelf2(GetGameDataTurn(), GetRegime(AreaOwner(i))) = False Then GoTo Keepli3
                If AreaEnemy(i) <= 0 Then GoTo Keepli3
                ' StrCounterAttack rises by 4 each time this pair is checked and acts as a
                ' build-up clock. It is compared below with the border cost minus rule variable
                ' 831. For example, with border 10 and rule variable 0, the full share counts from
                ' the third check, when the clock reaches 12, on the ordinary branch.
                StrCounterAttack(i, j) += 4
                ' A neighbour counts only if its fuzzy-VP neighbour count is positive, which also
                ' keeps the divisors below nonzero.
                If GetAreaEnemyNeighbourCountFuzzyVP(i) > 0 Then
                    z += 1
                    ' Up to 8 attack directions and their owners are recorded for this area.
                    ' Recording is skipped once a counter step exists but the first direction slot
                    ' is 0.
                    If Not (AreaCounterStep(j) > 0 And AreaCounterDirections(j, 1) = 0) Then
                        If z < 9 Then AreaCounterDirections(j, z) = i
                        If z < 9 Then AreaCounterRegime(j, z) = AreaOwner(i)
                    End If

                    ' For a narrow border without a bridge, the full share needs the clock to
                    ' reach ROLEARMOUR plus the border. Reaching only the border gives 20%. When
                    ' rule variable 826 is 0 and the AI is not attacking, reaching half the border
                    ' gives 10%. A share is AreaEnemy(i) × AreaFuzzyVP(j) / neighbour count. For
                    ' example, 300 × 2 / 6 = 100.
                    If AreaNarrowBorder(j, i) > 0 And AreaBorderNoBridge(j, i) < 1 Then
                        If StrCounterAttack(i, j) - game.Data.RuleVar(831) >= ROLEARMOUR + AreaBorder(j, i) Then
                            enemystrength += CInt((AreaEnemy(i) * AreaFuzzyVP(j)) / GetAreaEnemyNeighbourCountFuzzyVP(i))
                        ElseIf StrCounterAttack(i, j) - game.Data.RuleVar(831) >= 0 + AreaBorder(j, i) Then
                            enemystrength += CInt(0.2 * CInt((AreaEnemy(i) * AreaFuzzyVP(j)) / GetAreaEnemyNeighbourCountFuzzyVP(i)))
                        ElseIf game.Data.RuleVar(826) = 0 And Attacker = False Then
                            If StrCounterAttack(i, j) - game.Data.RuleVar(831) >= (AreaBorder(j, i) / 2) Then enemystrength += CInt(0.1 * CInt((AreaEnemy(i) * AreaFuzzyVP(j)) / GetAreaEnemyNeighbourCountFuzzyVP(i)))
                        End If

                    Else

                        If StrCounterAttack(i, j) - game.Data.RuleVar(831) >= AreaBorder(j, i) Then
                            enemystrength += CInt((AreaEnemy(i) * AreaFuzzyVP(j)) / GetAreaEnemyNeighbourCountFuzzyVP(i))
                        ElseIf game.Data.RuleVar(826) = 0 And Attacker = False Then
                            If StrCounterAttack(i, j) - game.Data.RuleVar(831) >= (AreaBorder(j, i) / 2) Then enemystrength += CInt(0.1 * CInt((AreaEnemy(i) * AreaFuzzyVP(j)) / GetAreaEnemyNeighbourCountFuzzyVP(i)))
                        End If
                    End If
                End If

Keepli3:
            Next
            ' When the AI is not the attacker, the expected threat is raised by 40%.
            If Attacker = False Then enemystrength *= 1.4
            If StrAreaNegPow(j) <> 0 Then
                ' StrAreaNegPow always adds to the threat. z is made at least 1 so that the
                ' move-in stage has a nonzero divisor.
                enemystrength += Math.Abs(StrAreaNegPow(j))

                If z = 0 Then z = 1

            End If
            'end of calculating area into counterattack
            If enemystrength > AreaCounterPower(j) And round + 1 > AreaCounterStep(j) Then
                AreaCounterPower(j) = enemystrength
                If AreaCounterStep(j) = 0 Then
                    AreaCounterStep(j) = round
                End If
            End If

            ' Defence is built from corps standing in the area. coredef sums their raw strength
            ' for sharing losses later. pow applies entrenchment as a percentage bonus, and
            ' applies 0.66 when the stance is not 1 and there is no target, and 0.2 when the area
            ' is unsupplied.
            For i = 0 To GroupCounter
                If CorpsLoc(i) <> j Then GoTo Keepli5
                tempdam = CorpsTempStrength(i)
                coredef += tempdam
                tempdam *= CSng((100 + CorpsEntrench(i)) / 100)
                If CorpsLoc(i) > -1 And CorpsTarget(i) > -1 Then
                    If CorpsTarget(i) <> CorpsLoc(i) And GetRegime(AreaOwner(CorpsTarget(i))) = GetGameDataTurn() Then
                        'turn to 0 to prevent broken green flanks and so on
                        tempdam = 0
                    End If
                End If
                If CorpsStance(i) <> 1 And CorpsTarget(i) < 1 Then tempdam *= 0.66
                If FriendlySupply(j) < 1 Then tempdam *= 0.2
                pow += tempdam
Keepli5:
            Next
            If AreaDefensive(j) > 0 Then pow *= ((100 + AreaDefensive(j)) / 100)
            ' ratio is threat over defence. With no defence but a threat it is 10, and it is then
            ' capped at 9.
            If pow = 0 And enemystrength > 0 Then
                ratio = 10
            ElseIf enemystrength > 0 And pow > 0 Then
                ratio = enemystrength / pow
            Else
                ratio = 0
            End If
            leftdam = 0
            leftdam2 = 0
            If ratio > 9 Then ratio = 9
            If ratio > 5 And ratio < 8 Then
                ratio = ratio
            End If
            ' In attacker mode, the defender loses E / (6 / √ratio) and the enemy loses E / (6 /
            ' √min(2, ratio)). For example, ratio 4 gives E/3 and about E/4.24. Otherwise the
            ' divisor is 13 / ratio^0.9, so ratio 4 gives about E/3.73.
            If ratio > 1 Then
                If Attacker = True Then
                    temptemp = (6 / Math.Sqrt(Math.Min(9, ratio)))
                    If game.Data.RuleVar(395) > 0 Then temptemp *= game.Data.RuleVar(395)
                    leftdam = (enemystrength / temptemp)
                    temptemp = (6 / Math.Sqrt(Math.Min(2, ratio)))
                    If game.Data.RuleVar(395) > 0 Then temptemp *= game.Data.RuleVar(395)
                    leftdam2 = (enemystrength / temptemp)
                Else
                    temptemp = (13 / Math.Sqrt(Math.Pow(Math.Min(9, ratio), 1.8)))
                    If game.Data.RuleVar(395) > 0 Then temptemp *= game.Data.RuleVar(395)
                    leftdam = (enemystrength / temptemp)
                    temptemp = (13 / Math.Sqrt(Math.Pow(Math.Min(2, ratio), 1.8)))
                    If game.Data.RuleVar(395) > 0 Then temptemp *= game.Data.RuleVar(395)
                    leftdam2 = (enemystrength / temptemp)
                End If
            ElseIf ratio > 0.5 Or StrAreaNegPow(j) > 0 Then
                temptemp = 6
                If game.Data.RuleVar(395) > 0 Then temptemp *= game.Data.RuleVar(395)
                leftdam = (enemystrength / temptemp)
                temptemp = (6 * ratio)
                If game.Data.RuleVar(395) > 0 Then temptemp *= game.Data.RuleVar(395)
                leftdam2 = (enemystrength / temptemp)
            Else
                leftdam = 0
                leftdam2 = 0
            End If
            ' Rule variable 829, when positive, divides both losses.
            If game.Data.RuleVar(829) > 0 Then
                leftdam = (leftdam / game.Data.RuleVar(829))
                leftdam2 = (leftdam2 / game.Data.RuleVar(829))
            End If
            ' With no defence at all, the counterattacking neighbours lose nothing.
            If pow = 0 Then leftdam2 = 0

            If leftdam > 0 And makelog = True Then Me.AddLog("COUNTERATTACK on " & GetAreaName(j, True) & ". powon= " & Str(enemystrength) & ", powdef=" & Str(pow) & " (core=" & Str(coredef) & ", neighbours=" & Str(coreneigh) & ". CAUSES " & Str(leftdam) & " dammage on defender.  And " & Str(leftdam2) & " dammage on attacker. (ratio is " & Str(ratio) & ")")

            ' Defender losses are shared by strength over coreneigh + coredef, and coreneigh is 0
            ' on this path. temp sums the survivors, so a temp of 0 after the loop means no
            ' counted corps was left standing.
            If leftdam > 0 Then
                temp = 0
                reg = -1
                enemystrength2 = 0
                pri = 0
                temps = 0
                orgpow = enemystrength
                enemystrength = 0
                For i = 0 To GroupCounter
                    ' A coredef of 0 or less skips every corps, which keeps the division below
                    ' nonzero.
                    If CorpsLoc(i) <> j Or coredef <= 0 Then GoTo Keepli6
                    pri = 1
                    If CorpsLoc(i) > -1 And CorpsTarget(i) > -1 Then
                        ' A corps passing through towards another own area takes no losses here,
                        ' matching the zero defence it was given above.
                        If CorpsTarget(i) <> CorpsLoc(i) And GetRegime(AreaOwner(CorpsTarget(i))) = GetGameDataTurn() Then
                            pri = 0
                        End If
                    End If
                    If pri = 1 Then
                        tempbord = (leftdam * (CorpsTempStrength(i) / (coreneigh + coredef)))
                        temps += tempbord
                        tempdam = tempbord
                        If tempdam > CorpsTempStrength(i) Then tempdam = CorpsTempStrength(i)
                        CorpsTempStrength(i) -= tempbord
                        CorpsPowerLeft(i) += tempdam
                        If CorpsFirstAreaBattle(i) = 0 Then
                            CorpsFirstAreaBattle(i) = j
                        End If
                        If CorpsTempStrength(i) < 0 Then
                            temps += CorpsTempStrength(i)
                        End If
                        If 0 > CorpsTempStrength(i) Then
                            CorpsTempStrength(i) = 0
                        End If
                        temp += CorpsTempStrength(i)
                    End If
Keepli6:
                Next
                If leftdam2 > 0 And z = 1 Then
                    leftdam2 = leftdam2
                End If
                ' z is reset to count only the neighbours that actually suffer losses.
                z = 0
                ' Enemy losses are split by each neighbour's share of orgpow, the threat before
                ' losses. reg ends up as the owner of the last hostile neighbour found.
                For i = 1 To AreaCount
                    If i = j Then GoTo Keepli7
                    If AreaBorder(j, i) = 0 Then GoTo Keepli7
                    If orgpow <= 0 Then GoTo Keepli7
                    If GetRegime(AreaOwner(i)) = GetGameDataTurn() Then GoTo Keepli7
                    If game.HandyFunctionsObj.IsHostileNotSelf2(GetGameDataTurn(), GetRegime(AreaOwner(i))) = False Then GoTo Keepli7
                    If AreaOwner(i) > -1 Then reg = AreaOwner(i)
                    leftdam = 0
                    If AreaNarrowBorder(j, i) > 0 And AreaBorderNoBridge(j, i) < 1 Then
                        If StrCounterAttack(i, j) - game.Data.RuleVar(831) >= AreaBorder(j, i) + ROLEARMOUR Then
                            leftdam = (leftdam2 * (((AreaEnemy(i) * AreaFuzzyVP(j)) / Math.Max(1, GetAreaEnemyNeighbourCountFuzzyVP(i))) / orgpow))
                        ElseIf StrCounterAttack(i, j) - game.Data.RuleVar(831) >= AreaBorder(j, i) Then
                            leftdam = (leftdam2 * ((AreaEnemy(i) * 0.2 * AreaFuzzyVP(j) / Math.Max(1, GetAreaEnemyNeighbourCountFuzzyVP(i))) / orgpow))
                        ElseIf game.Data.RuleVar(826) = 0 And Attacker = False Then
                            If StrCounterAttack(i, j) - game.Data.RuleVar(831) >= (AreaBorder(j, i) / 2) Then leftdam = (leftdam2 * ((AreaEnemy(i) * 0.1 * AreaFuzzyVP(j) / Math.Max(1, GetAreaEnemyNeighbourCountFuzzyVP(i))) / orgpow))
                        End If
                    Else
                        If StrCounterAttack(i, j) - game.Data.RuleVar(831) >= AreaBorder(j, i) Then
                            leftdam = (leftdam2 * (((AreaEnemy(i) * AreaFuzzyVP(j)) / Math.Max(1, GetAreaEnemyNeighbourCountFuzzyVP(i))) / orgpow))
                        ElseIf game.Data.RuleVar(826) = 0 And Attacker = False Then
                            If StrCounterAttack(i, j) - game.Data.RuleVar(831) >= (AreaBorder(j, i) / 2) Then leftdam = (leftdam2 * ((AreaEnemy(i) * 0.1 * AreaFuzzyVP(j) / Math.Max(1, GetAreaEnemyNeighbourCountFuzzyVP(i))) / orgpow))
                        End If
                    End If
                    ' When the clock condition holds, the loss is applied, the survivor's share is
                    ' added to enemystrength, and the neighbour is counted in z.
                    If (Attacker = False And StrCounterAttack(i, j) - game.Data.RuleVar(831) >= (AreaBorder(j, i) / 2)) Or StrCounterAttack(i, j) - game.Data.RuleVar(831) >= AreaBorder(j, i) Then
                        AreaEnemy(i) -= leftdam
                        If makelog Then Me.AddLog(GetAreaName(i, True) & " LOSES " & Str(leftdam))
                        If AreaEnemy(i) < 0 Then AreaEnemy(i) = 0
                        enemystrength += CInt((AreaEnemy(i) * AreaFuzzyVP(j)) / Math.Max(1, GetAreaEnemyNeighbourCountFuzzyVP(i)))
                        z += 1
                    End If

Keepli7:
                Next

                ' With no hostile neighbour, the last awake regime that is not an ally in index
                ' order becomes the new owner, and the full original threat counts as moving in.
                If reg = -1 Then
                    'force change to a neighbour country
                    For i = 0 To game.Data.RegimeCounter
                        If game.Data.RegimeObj(i).Sleep = False Then
                            If game.HandyFunctionsObj.IsAlliedOrSelf(i, GetGameDataTurn(), False) = False Then
                                reg = i
                                enemystrength2 = orgpow
                                enemystrength = orgpow
                                If enemystrength2 > 0 Then
                                    z = 1
                                End If
                            End If
                        End If
                    Next
                End If
                ' The area falls only if no defending corps survived, there is a regime to take
                ' it, the enemy has power left, and at least one attacking neighbour was counted.
                If temp = 0 And reg > -1 And enemystrength > 0 And z > 0 Then
                    'move in
                    If makelog Then Me.AddLog("COUNTERATTACK ON " & GetAreaName(j, True) & " SUCCEEDS!!! ENEMY TROOPS MOVE IN. " & Str((enemystrength) / z) & " points move in.")
                    For i = 0 To GroupCounter
                        If CorpsLoc(i) <> j Or coredef <= 0 Then GoTo Keepli8
                        pri = 1
                        If CorpsLoc(i) > -1 And CorpsTarget(i) > -1 Then
                            If CorpsTarget(i) <> CorpsLoc(i) And GetRegime(AreaOwner(CorpsTarget(i))) = GetGameDataTurn() Then
                                pri = 0
                            End If
                        End If
                        ' Corps that were only passing through continue to their own target area
                        ' with progress reset, so they are not left in the lost area.
                        If pri = 0 Then
                            CorpsLoc(i) = CorpsTarget(i)
                            CorpsMoveProgress(i) = 0
                            If makelog Then Me.AddLog("MOVED FRIENDLY " + GroupName(i) & " TO " & GetAreaName(CorpsTarget(i), True))
                        End If
Keepli8:
                    Next
                    For i = 1 To AreaCount
                        If i = j Then GoTo Keepli9
                        If AreaBorder(j, i) = 0 Then GoTo Keepli9
                        If GetRegime(AreaOwner(i)) = GetGameDataTurn() Then GoTo Keepli9
                        If game.HandyFunctionsObj.IsHostileNotSelf2(GetGameDataTurn(), GetRegime(AreaOwner(i))) = False Then GoTo Keepli9
                        ' Each hostile neighbour sends its weighted share of half the surviving
                        ' power divided by z, capped at what it holds. For example, enemystrength
                        ' 200, z 2 and a weighted share of 100 give 50 × 100/200 = 25.
                        leftdam = (enemystrength / 2 / z) * (CInt((AreaEnemy(i) * AreaFuzzyVP(j)) / Math.Max(GetAreaEnemyNeighbourCountFuzzyVP(i), 1)) / enemystrength)
                        If leftdam > AreaEnemy(i) Then leftdam = AreaEnemy(i)
                        AreaEnemy(i) -= leftdam
                        If makelog And leftdam > 0 Then Me.AddLog("FROM " + GetAreaName(i, True) & " : " & Str(leftdam))
                        enemystrength2 += leftdam
                        If AreaEnemy(i) < 0 Then AreaEnemy(i) = 0
                        ' A neighbour with no other enemy neighbours moves its whole remaining
                        ' force in.
                        If GetAreaEnemyNeighbourCount(i) = 0 Then
                            enemystrength2 += AreaEnemy(i)
                            If makelog And leftdam > 0 Then Me.AddLog("ALL FROM " + GetAreaName(i, True) & " : " & Str(AreaEnemy(i)))
                            AreaEnemy(i) = 0
                        End If
Keepli9:
                    Next
                    ' Ownership flips to reg, and the area's enemy strength becomes the total that
                    ' moved in.
                    AreaOwner(j) = reg
                    AreaEnemy(j) = enemystrength2
                    enemystrength2 = 0
                    ' Any remaining neighbour not owned by the current regime that has no enemy
                    ' neighbours also empties into the captured area.
                    For i = 1 To AreaCount
                        If i = j Then GoTo Keepli10
                        If AreaBorder(j, i) = 0 Then GoTo Keepli10
                        If GetRegime(AreaOwner(i)) = GetGameDataTurn() Then GoTo Keepli10
                        If GetAreaEnemyNeighbourCount(i) > 0 Then GoTo Keepli10
                        enemystrength2 += AreaEnemy(i)
                        AreaEnemy(i) = 0
Keepli10:
                    Next
                    If enemystrength2 > 0 Then
                        AreaEnemy(j) += enemystrength2
                    End If
                End If
            End If

Keepli4:
keeploop:
        Next j
    End Sub

End Class
