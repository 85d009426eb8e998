Option Strict Off
Option Explicit On

Imports VB = Microsoft.VisualBasic
Partial Public Class NewAIClass

    'VE is real hex occupy
    'even if it is for HQ related unit, tries to distribute over hexes distant 4 from enemies
    Function getscoreforhexoccupation_enemydistance(ByVal pts As Integer, ByVal makelog As Boolean) As Integer
        Dim unr As Integer
        Dim enr As Integer
        Dim distance As Integer
        Dim ux As Integer
        Dim uy As Integer
        Dim testdist As Integer
        Dim testen As Integer
        Dim exclenemydistance As Integer
        Dim exclpts As Integer
        Dim bestcounter As Integer
        Dim avpower As Integer
        ' Each HQ or TempCategory 3 unit is checked against its planned TempX/TempY hex. The code
        ' searches a square of half-width distance for the nearest enemy-held hex that holds a
        ' threat. The unit loses points that grow as that hex gets closer, and a flat amount more
        ' if it sits in a port. The adjusted pts is returned. The average enemy power is used only
        ' to set the threat threshold, a tenth of the average.
        avpower = GetAverageEnemyUnitPowerPointsAbsolute()
        For ux1 As Integer = 1 To MoveMatrixCounter
            unr = MoveMatrixUnit(ux1)
            If game.Data.UnitObj(unr).IsHQ = True Or game.Data.UnitObj(unr).TempCategory = 3 Then
                bestcounter = 0
                testdist = 0
                testen = 0
                ' The radius is chosen per unit. Group type above 5 gives 10. A TempCategory 3
                ' unit gets 6 and an HQ gets 4, and a positive RuleVar(361) or RuleVar(362)
                ' overrides those. A unit with no AIGroup always gets 4 or RuleVar(362).
                If game.Data.UnitObj(unr).AIGroup > -1 Then
                    If GroupType(game.Data.UnitObj(unr).AIGroup) > 5 Then
                        distance = ROLEARMOUR
                    Else
                        If game.Data.UnitObj(unr).TempCategory = 3 Then
                            distance = 6
                            If game.Data.RuleVar(361) > 0 Then
                                distance = game.Data.RuleVar(361)
                            End If
                        Else
                            distance = 4
                            If game.Data.RuleVar(362) > 0 Then
                                distance = game.Data.RuleVar(362)
                            End If
                        End If
                    End If
                Else
                    distance = 4
                    If game.Data.RuleVar(362) > 0 Then
                        distance = game.Data.RuleVar(362)
                    End If
                End If


                ' 99 exceeds any radius scanned. If no threat is found, the bestcounter <=
                ' distance test below fails and no distance penalty is applied.
                bestcounter = 99

                For ux = game.Data.UnitObj(unr).TempX - distance To game.Data.UnitObj(unr).TempX + distance
                    For uy = game.Data.UnitObj(unr).TempY - distance To game.Data.UnitObj(unr).TempY + distance
                        ' Keeps the square scan inside the map; coordinates past either edge are
                        ' skipped.
                        If ux > -1 And uy > -1 And ux <= game.Data.MapObj(0).MapWidth And uy <= game.Data.MapObj(0).MapHeight Then
                            ' Only hexes not owned by the side whose turn it is are examined for
                            ' threats.
                            If GetRegime(game.Data.MapObj(0).HexObj(ux, uy).Regime) <> GetGameDataTurn() Then
                                If game.Data.MapObj(0).HexObj(ux, uy).UnitCounter > -1 Then
                                    testen = 0
                                    For enr = 0 To game.Data.MapObj(0).HexObj(ux, uy).UnitCounter
                                        ' The first unit above a tenth of average power with
                                        ' SupplyConsume over 50 flags the hex and ends the scan. A
                                        ' strong unit with lower consumption clears the flag but
                                        ' scanning continues. A weaker unit flags the hex only
                                        ' when the moving unit's AIGroup number exceeds 5.
                                        If GetUnitPower(game.Data.MapObj(0).HexObj(ux, uy).UnitList(enr), False, -1, -1, -1, -1, False, 10, False, False, False) > avpower / 10 Then
                                            If game.Data.UnitObj(game.Data.MapObj(0).HexObj(ux, uy).UnitList(enr)).SupplyConsume > STRATEGY_MINIMUMEPATURN Then
                                                testen = 1
                                                Exit For
                                            Else
                                                testen = 0
                                            End If
                                        Else
                                            If game.Data.UnitObj(unr).AIGroup > -1 Then
                                                If game.Data.UnitObj(unr).AIGroup > 5 Then
                                                    testen = 1
                                                    Exit For
                                                End If
                                            End If
                                        End If
                                    Next enr
                                    If testen = 1 Then
                                        ' The hex distance from the unit's planned hex to the
                                        ' threat is computed, and the smallest one over the whole
                                        ' square is kept.
                                        exclenemydistance = game.HandyFunctionsObj.Distance(game.Data.UnitObj(unr).TempX, game.Data.UnitObj(unr).TempY, 0, ux, uy, 0, 9999)
                                        If exclenemydistance < bestcounter Then
                                            bestcounter = exclenemydistance

                                        End If
                                    End If

                                End If

                            End If

                        End If

                    Next uy
                Next ux
                'already occupied nearby enemies?
                If bestcounter <= distance Then
                    ' Units without an AIGroup never take the distance penalty. The penalty is
                    ' (distance + 1 - bestcounter) * exclpts. For example, with distance 4, the
                    ' nearest threat 2 hexes away and exclpts 400, the unit loses 3 * 400 = 1200.
                    If game.Data.UnitObj(unr).AIGroup > -1 Then
                        If GroupType(game.Data.UnitObj(unr).AIGroup) > 5 Then

                            ' The default penalty is 600 for group type above 5 and 400 otherwise.
                            ' A positive RuleVar(363) replaces both.
                            exclpts = 600
                            If game.Data.RuleVar(363) > 0 Then
                                exclpts = game.Data.RuleVar(363)
                            End If
                            If bestcounter <= distance Then
                                pts = pts - (distance + 1 - bestcounter) * exclpts
                                If makelog = True Then AddLog("HQ Distance to Enemy penalty. dist= " & VB.Str(bestcounter) & " , penalty = " & VB.Str((distance + 1 - bestcounter) * exclpts))
                            End If
                        Else
                            exclpts = 400
                            If game.Data.RuleVar(363) > 0 Then
                                exclpts = game.Data.RuleVar(363)
                            End If

                            If bestcounter <= distance Then
                                pts = pts - (distance + 1 - bestcounter) * exclpts
                                If makelog = True Then AddLog("HQ/Air Distance to Enemy penalty. dist= " & VB.Str(bestcounter) & " , penalty = " & VB.Str((distance + 1 - bestcounter) * exclpts))
                            End If
                        End If
                    End If
                End If

                'avoid port hexes
                If game.HandyFunctionsObj.IsHexPort(game.Data.UnitObj(unr).TempX, game.Data.UnitObj(unr).TempY, 0) = True Then
                    If makelog = True Then AddLog("HQ or Air unit in port hex. ")

                    ' The port penalty is 100, or RuleVar(364) when that is positive. It is
                    ' charged independently of any enemy-distance penalty.
                    exclpts = 100
                    If game.Data.RuleVar(364) > 0 Then
                        exclpts = game.Data.RuleVar(364)
                    End If
                    pts = pts - exclpts
                End If
            End If

        Next ux1

        getscoreforhexoccupation_enemydistance = pts
    End Function


    ' this part for enemy-targeted attack
    Function getscoreforhexoccupation_movemarkers(ByVal pts As Integer, ByVal makelog As Boolean) As Integer
        Dim mnr As Integer
        Dim ux1 As Integer
        Dim uy1 As Integer
        Dim unr As Integer
        Dim around(7, 1) As Coordinate
        Dim h As Coordinate
        Dim lAround(5) As Coordinate
        Dim tempold As Integer
        Dim i As Integer
        Dim j As Integer
        Dim templog(2) As String

        Dim hq As Integer
        ' The group HQ's AIAttackStyle picks the scoring mode. Style 1 counts only Weight 3
        ' markers a moved unit stands on. Any other style counts Weight 2 markers on enemy-held
        ' hexes flagged in HexOccupyMatrix.
        hq = GetGroupHQ(OpGroup)

        If game.Data.UnitObj(hq).AIAttackStyle <> 1 Then

            For mnr = 0 To MarkerList.Counter
                If MarkerList.Weight(mnr) = 2 Then
                    h.x = MarkerList.Data1(mnr)
                    h.y = MarkerList.Data2(mnr)
                    If GetRegime(game.Data.MapObj(0).HexObj(h.x, h.y).Regime) <> GetGameDataTurn() Then

                        If HexOccupyMatrix(h.x, h.y) > 0 Then
                            ' The square root dampens large marker values. A Data5 of 10000 adds
                            ' 100, and the result is rounded when stored as an Integer.
                            ux1 = Math.Sqrt(MarkerList.Data5(mnr))
                            If game.Data.RuleVar(266) > 0 Then
                                ' If taking this hex would lift the side's victory points above
                                ' RuleVar(266), the value becomes (ux1 + 200) * 10. For example,
                                ' 100 becomes 3000.
                                If game.HandyFunctionsObj.GetRegimeVP(GetGameDataTurn()) + game.Data.MapObj(0).HexObj(h.x, h.y).VP > game.Data.RuleVar(266) Then
                                    ux1 = ux1 + 200
                                    ux1 = ux1 * 10
                                End If
                            End If

                            If game.Data.RuleVar(359) > 0 Then
                                ' A positive RuleVar(359) acts as a percentage, so 50 halves the
                                ' value.
                                ux1 = (ux1 * game.Data.RuleVar(359)) / 100
                            End If

                            pts = pts + ux1
                            If makelog = True Then AddLog("(" & VB.Str(h.x) & "," & VB.Str(h.y) & ") = " & VB.Str(MarkerList.Data5(mnr)) & " pts")
                        End If

                    End If
                End If
            Next mnr

        End If

        ' Clears ptemp so the heavy-attack pass can credit each hex only once.
        For ux1 = 0 To game.Data.MapObj(0).MapWidth
            For uy1 = 0 To game.Data.MapHeight
                ptemp(ux1, uy1) = 0
            Next uy1
        Next ux1

        'heavy attack, every 2nd marker counts................
        If game.Data.UnitObj(hq).AIAttackStyle = 1 Then

            For mnr = 0 To MarkerList.Counter
                If MarkerList.Weight(mnr) = 3 Then
                    h.x = MarkerList.Data1(mnr)
                    h.y = MarkerList.Data2(mnr)

                    ' The ptemp check skips hexes already credited. It stops both duplicate
                    ' markers and several units on one hex from scoring twice.
                    If ptemp(h.x, h.y) = 0 Then
                        For unr = 1 To MoveMatrixCounter
                            tempold = MoveMatrixUnit(unr)
                            If ptemp(h.x, h.y) = 0 Then
                                ' The unit's planned TempX/TempY position must match the marker
                                ' hex.
                                If game.Data.UnitObj(tempold).TempX = h.x And game.Data.UnitObj(tempold).TempY = h.y Then

                                    ux1 = Math.Sqrt(MarkerList.Data5(mnr))
                                    If game.Data.RuleVar(360) > 0 Then
                                        ' A positive RuleVar(360) acts as a percentage on the
                                        ' square-rooted value.
                                        ux1 = (ux1 * game.Data.RuleVar(360)) / 100
                                    End If
                                    pts = pts + ux1
                                    ptemp(h.x, h.y) = 1
                                    If makelog = True Then AddLog("(" & VB.Str(h.x) & "," & VB.Str(h.y) & ") = " & VB.Str(MarkerList.Data5(mnr)) & " SQRT")
                                End If
                            End If
                        Next
                    End If

                End If
            Next mnr

        End If

        getscoreforhexoccupation_movemarkers = pts
    End Function


    ''' <summary>
    ''' Resets the per-hex matrices and copies hex ownership into TempOwner, then runs
    ''' getscoreforhexoccupation_setmove. The HQ, enemy-distance and marker scorers follow in turn,
    ''' each taking and returning the running total.
    ''' </summary>
    Function GetScoreForHexOccupationAndHQ2(ByRef TempMove As SimpleList, ByVal makelog As Boolean) As Integer
        'VE are now REAL hex occupy, i.e. a good AI should not reach it.
        'here keep side distance from enemies


        Dim pts As Integer
        Dim temp As Integer
        Dim interestedenemy As Boolean
        Dim unr As Integer
        Dim tempold As Integer
        Dim ux1 As Integer
        Dim uy1 As Integer
        Dim hq As Integer

        ' Regrows HexOccupyMatrix when it is smaller than the map in either dimension. ptemp,
        ' ptemp2 and TempOwner are not resized here, so they must already span the map.
        If HexOccupyMatrix.GetUpperBound(0) < game.Data.MapObj(0).MapWidth Then
            ReDim HexOccupyMatrix(game.Data.MapObj(0).MapWidth, game.Data.MapObj(0).MapHeight)
        ElseIf HexOccupyMatrix.GetUpperBound(1) < game.Data.MapObj(0).MapHeight Then
            ReDim HexOccupyMatrix(game.Data.MapObj(0).MapWidth, game.Data.MapObj(0).MapHeight)
        End If

        pts = 0

        hq = GetGroupHQ(OpGroup)

        For ux1 = 0 To game.Data.MapObj(0).MapWidth
            For uy1 = 0 To game.Data.MapObj(0).MapHeight
                HexOccupyMatrix(ux1, uy1) = 0
                ptemp(ux1, uy1) = 0
                ptemp2(ux1, uy1) = 0
                TempOwner(ux1, uy1) = game.Data.MapObj(0).HexObj(ux1, uy1).Regime
            Next uy1
        Next ux1

        ' The matrices are cleared before this call and the three scorers below run after it, so
        ' this order must be kept.
        getscoreforhexoccupation_setmove()

        Dim HQnr As Integer

        HQnr = -1
        For unr = 1 To MoveMatrixCounter
            If game.Data.UnitObj(tempold).IsHQ = True And game.Data.UnitObj(tempold).AIGroup > -1 Then
                HQnr = tempold
            End If
        Next unr
        ' Each scorer adds to or subtracts from pts, so the result can be negative.
        pts = getscoreforhexoccupation_hq(pts, makelog)
        pts = getscoreforhexoccupation_enemydistance(pts, makelog)
        pts = getscoreforhexoccupation_movemarkers(pts, makelog)


        GetScoreForHexOccupationAndHQ2 = pts
    End Function

    ''' <summary>
    ''' Each moved TempCategory 1 unit gets predicted entrenchment points. These are scaled by
    ''' terrain score and relative power, limited per hex, and adjusted for attack style and
    ''' encirclement. A stacking penalty for overfull hexes is then subtracted.
    ''' </summary>
    Public Function GetScoreForEntrench(ByRef TempMove As SimpleList, ByVal makelog As Boolean) As Integer
        Dim pts As Integer
        Dim temp As Integer
        Dim ix As Integer
        Dim iy As Integer
        Dim ix1 As Integer
        Dim iy1 As Integer
        Dim unr As Integer
        Dim around(5) As Coordinate
        Dim lAround(5) As Coordinate

        ' Grows HexOccupyMatrix when it is narrower or shorter than the map. ptemp and ptemp2 must
        ' already cover the whole map.
        If HexOccupyMatrix.GetUpperBound(0) < game.Data.MapObj(0).MapWidth Then
            ReDim HexOccupyMatrix(game.Data.MapObj(0).MapWidth, game.Data.MapObj(0).MapHeight)
        ElseIf HexOccupyMatrix.GetUpperBound(1) < game.Data.MapObj(0).MapHeight Then
            ReDim HexOccupyMatrix(game.Data.MapObj(0).MapWidth, game.Data.MapObj(0).MapHeight)
        End If

        For ix = 0 To game.Data.MapObj(0).MapWidth
            For iy = 0 To game.Data.MapObj(0).MapHeight
                HexOccupyMatrix(ix, iy) = 0
                ptemp(ix, iy) = 0
                ptemp2(ix, iy) = 0
            Next iy
        Next ix
        pts = 0
        Dim hq As Integer
        hq = GetGroupHQ(OpGroup)


        Dim nextopgroupmovearray As Integer
        Dim tempold As Integer
        Dim uengr1 As Integer
        Dim uengr2 As Integer
        Dim i As Integer
        Dim j As Integer
        Dim difference As Coordinate

        Dim testPt As Integer
        Dim temp2 As Integer
        Dim temptarget As Coordinate
        Dim avenemypow As Integer
        avenemypow = GetAverageEnemyUnitPowerPointsAbsolute()
        For unr = 1 To MoveMatrixCounter
            nextopgroupmovearray = unr
            If nextopgroupmovearray > -1 Then
                tempold = MoveMatrixUnit(nextopgroupmovearray)
                If game.Data.UnitObj(tempold).TempCategory = 1 Then
                    'for detection of attack use data.unitobj()
                    difference.x = game.Data.UnitObj(tempold).X
                    difference.y = game.Data.UnitObj(tempold).Y
                    uengr1 = game.Data.UnitObj(tempold).TempX
                    uengr2 = game.Data.UnitObj(tempold).TempY
                    ' A TempX of -1 means no planned move, so the unit's current hex is used
                    ' instead.
                    If uengr1 = -1 Then
                        uengr1 = game.Data.UnitObj(tempold).X
                        uengr2 = game.Data.UnitObj(tempold).Y
                    End If
                    ' A unit staying on its current hex uses the prediction with True, unless it
                    ' is TempAttacked. TempAttacked is set by GetScoreForAttacks and containment.
                    ' Moving or attacked units use the prediction with False.
                    If difference.x = uengr1 And difference.y = uengr2 Then
                        testPt = game.HandyFunctionsObj.GetAverageEntrenchPredict(tempold, True)
                        If game.Data.UnitObj(tempold).TempAttacked = True Then
                            testPt = game.HandyFunctionsObj.GetAverageEntrenchPredict(tempold, False)
                        End If
                    Else
                        testPt = game.HandyFunctionsObj.GetAverageEntrenchPredict(tempold, False)
                    End If
                    If GetAverageUnitPowerPointsAbsolute() > 0 Then
                        ' Points are scaled as testPt / 100 * terrain score * unit power / average
                        ' power. For example, 80 with a terrain score of 50 and average power
                        ' gives 40. The guard prevents division by a zero average.
                        testPt = testPt / 100 * GetTscore(uengr1, uengr2, -1, False, False) * (game.HandyFunctionsObj.GetPowerPtsAbsolute(tempold, False, True) / GetAverageUnitPowerPointsAbsolute)
                    End If
                    If tArea(uengr1, uengr2) = 2 Or tArea(uengr1, uengr2) = 6 Then
                    Else
                        testPt = 0
                    End If
                    ' Each hex's first 200 points count in full, and the excess is reduced to
                    ' excess^0.75. With 150 already banked and 100 new, 50 counts in full and the
                    ' other 50 becomes about 19, giving 69. Past 200 the whole amount is reduced,
                    ' so 100 becomes 32.
                    If ptemp2(uengr1, uengr2) + testPt > 200 Then
                        If ptemp2(uengr1, uengr2) < 200 Then
                            temp2 = 200 - ptemp2(uengr1, uengr2)
                            testPt = temp2 + CInt(Math.Sqrt(((testPt - temp2) ^ 1.5)))
                        Else
                            testPt = CInt(Math.Sqrt(testPt) ^ 1.5)
                        End If
                    End If
                    ptemp2(uengr1, uengr2) = ptemp2(uengr1, uengr2) + testPt
                    ' ptemp2 keeps the full sum. This adjustment removes the part of this unit's
                    ' points that pushed the hex total past 900, and never goes below zero.
                    If ptemp2(uengr1, uengr2) > 900 Then
                        testPt = testPt - (ptemp2(uengr1, uengr2) - 900)
                        If testPt < 0 Then
                            testPt = 0
                        End If
                    End If
                    ' Under attack style 3, entrenchment is scaled by RuleVar(377) percent or
                    ' 3.3%, and counts only where a counterattack is possible. Otherwise it is
                    ' scaled by RuleVar(378) percent or by half.
                    If game.Data.UnitObj(hq).AIAttackStyle = 3 Then
                        If game.Data.RuleVar(377) > 0 Then
                            testPt = (testPt * game.Data.RuleVar(377)) / 100
                        Else
                            testPt = testPt * 0.033
                        End If
                        If CounterAttackPossible(uengr1, uengr2) < 1 Then
                            testPt = 0
                        End If
                    Else
                        If game.Data.RuleVar(378) > 0 Then
                            testPt = (testPt * game.Data.RuleVar(378)) / 100
                        Else
                            testPt = testPt * 0.5
                        End If
                    End If
                    ' TempEncircled 1 keeps an eighth of the points; TempEncircled 2 keeps none.
                    If game.Data.UnitObj(tempold).TempEncircled = 1 Then
                        testPt = testPt / 8
                    End If
                    If game.Data.UnitObj(tempold).TempEncircled = 2 Then
                        testPt = 0
                    End If
                    If makelog = True Then AddLog("<" & game.Data.UnitObj(tempold).Name & "> get " & VB.Str(testPt) & " for entrenchment")
                    pts = pts + testPt
                End If
            End If


            'stacking penalty
            If game.Data.UnitObj(tempold).TempCategory = 1 Then
                temptarget.x = uengr1
                ' The hex's prognosed stacking for this turn is compared with RuleVar(30). The excess
                ' is weighted by the unit's power relative to average. For example, 14 against a limit
                ' of 10 for a unit at twice average power costs 8. It applies only when the planned
                ' hex equals FinalX/FinalY.
                temptarget.y = uengr2
                temp = game.HandyFunctionsObj.GetHexStackPtsPrognosed(temptarget.x, temptarget.y, game.Data.Turn)
                If temp > game.Data.RuleVar(30) Then
                    testPt = temp - game.Data.RuleVar(30)
                    testPt = testPt * (game.HandyFunctionsObj.GetPowerPtsAbsolute(tempold, False, True) / GetAverageUnitPowerPointsAbsolute)
                    If testPt > 0 Then
                        If game.Data.UnitObj(tempold).TempX = game.Data.UnitObj(tempold).FinalX And game.Data.UnitObj(tempold).TempY = game.Data.UnitObj(tempold).FinalY Then
                            If makelog = True Then AddLog("PENALTY <" & game.Data.UnitObj(tempold).Name & "> get " & VB.Str(CInt(testPt / 10)) & " for stacking")
                            ' A positive RuleVar(379) acts as a percentage on the stacking penalty.
                            ' The logged figure is taken before this scaling and divided by 10.
                            If game.Data.RuleVar(379) > 0 Then
                                testPt = (testPt * game.Data.RuleVar(379)) / 100
                            End If
                            pts = pts - testPt
                        End If
                    End If
                End If
            End If

        Next unr


        GetScoreForEntrench = pts

    End Function

    ''' <summary>
    ''' Clears TempArtDam and TempAttacked on every unit. It then scores the air, artillery and
    ''' normal attack markers in turn, each target hex once per type. TempAttacked, set here for
    ''' contained units, is later read by GetScoreForEntrench.
    ''' </summary>
    Public Function GetScoreForAttacks(ByVal Prognosis As Boolean, ByVal MakeLog As Boolean) As Integer
        Dim ix As Integer
        Dim iy As Integer
        Dim i As Integer
        Dim i2 As Integer
        Dim temp As Integer
        Dim temp2 As Coordinate
        Dim pts As Integer
        Dim partmultiplier As Integer
        For u As Integer = 0 To game.Data.UnitCounter
            game.Data.UnitObj(u).TempArtDam = 0
            game.Data.UnitObj(u).TempAttacked = False
        Next u
        For ix = 0 To game.Data.MapObj(0).MapWidth
            For iy = 0 To game.Data.MapObj(0).MapHeight
                ptemp3(ix, iy) = 0
            Next iy
        Next ix

        'air attacks first
        For i = 0 To AirMarkerList.Counter
            If AirMarkerList.Weight(i) = 1 Then
                temp2.x = AirMarkerList.Data3(i)
                temp2.y = AirMarkerList.Data4(i)
                ' Markers with a -1 coordinate have no target and are skipped. AndAlso keeps
                ' ptemp3 from being indexed with -1.
                If temp2.x > -1 And temp2.y > -1 AndAlso ptemp3(temp2.x, temp2.y) = 0 Then
                    ptemp3(temp2.x, temp2.y) = 1
                    temp = GetScoreForAirAttack(temp2.x, temp2.y, Prognosis, MakeLog)
                    ' Data5 acts as a percentage, so a score of 200 with Data5 150 becomes 300
                    ' after Integer rounding.
                    temp = temp * (AirMarkerList.Data5(i) / 100)

                    If temp > 0 Then
                        If MakeLog = True Then AddLog("After score modifcation air= " & VB.Str(temp))

                    End If
                    pts = pts + temp


                End If

            End If

        Next i

        ' Clears ptemp3 again so artillery can score a hex that air already scored.
        For ix = 0 To game.Data.MapObj(0).MapWidth
            For iy = 0 To game.Data.MapObj(0).MapHeight
                ptemp3(ix, iy) = 0
            Next iy
        Next ix

        'artillery attacks now
        For i = 0 To ArtMarkerList.Counter
            If ArtMarkerList.Weight(i) = 1 Then
                temp2.x = ArtMarkerList.Data3(i)
                temp2.y = ArtMarkerList.Data4(i)

                ' Unlike the air pass, coordinates are used directly, so Weight 1 artillery
                ' markers must carry an on-map target.
                If ptemp3(temp2.x, temp2.y) = 0 Then
                    ptemp3(temp2.x, temp2.y) = 1
                    temp = GetScoreForArtAttack(temp2.x, temp2.y, Prognosis, MakeLog)
                    temp = temp * (ArtMarkerList.Data5(i) / 100)
                    If temp > 0 And MakeLog = True Then
                        AddLog("After score modifcation art= " & VB.Str(temp))

                    End If
                    pts = pts + temp


                End If


            End If
        Next i


        'normal attacks now
        For ix = 0 To game.Data.MapObj(0).MapWidth
            For iy = 0 To game.Data.MapObj(0).MapHeight
                ptemp3(ix, iy) = 0
            Next iy
        Next ix
        For i = 0 To MarkerList.Counter
            If MarkerList.Weight(i) = 1 AndAlso MarkerList.Data5(i) > 0 Then

                temp2.x = MarkerList.Data3(i)
                temp2.y = MarkerList.Data4(i)
                ' Several markers can share a target hex. Only the first one with a positive Data5
                ' is scored, using its own multiplier.
                If ptemp3(temp2.x, temp2.y) = 0 Then
                    ptemp3(temp2.x, temp2.y) = 1

                    temp = GetScoreForAttack(temp2.x, temp2.y, Prognosis, MakeLog)
                    ' Containment is the fallback when the attack scores zero, enemy supply at the
                    ' hex exceeds RuleVar(3), and average supply consumption there exceeds 90.
                    ' Every unit in game.EditObj.TempUnitList is then marked TempAttacked.
                    If temp = 0 And SupplyMatrixEnemyReal(temp2.x, temp2.y) > game.Data.RuleVar(3) And GetAverageSupplyConsume(temp2.x, temp2.y) > 90 Then
                        temp = GetScoreForContainment(temp2.x, temp2.y, MakeLog)
                        For unr As Integer = 0 To game.EditObj.TempUnitList.counter
                            game.Data.UnitObj(game.EditObj.TempUnitList.unr(unr)).TempAttacked = True
                        Next unr
                    End If
                    If temp > 0 Then
                        ' Data5 is compressed above 300 to 300 + sqrt(excess) and raised to at
                        ' least 30. Data5 400 becomes 310, so a score of 100 becomes 310 + 155 =
                        ' 465.
                        partmultiplier = MarkerList.Data5(i)
                        If partmultiplier > 300 Then
                            partmultiplier = 300 + CInt(Math.Sqrt(partmultiplier - 300))
                        End If
                        If partmultiplier < 30 Then
                            partmultiplier = 30
                        End If

                        If AreaMatrixNarrow(temp2.x, temp2.y) > 0 Then
                            If AreaIsExtra(AreaMatrixNarrow(temp2.x, temp2.y)) = True Then
                                partmultiplier = partmultiplier + 75
                            End If
                        End If
                        temp = CInt((temp) * (partmultiplier / 100)) + CInt(partmultiplier / 2)

                        If temp > 0 And MakeLog = True Then
                            AddLog("After score modifcation norm= " & VB.Str(temp))

                        End If
                        pts = pts + temp


                    End If
                End If

            End If

        Next i

        GetScoreForAttacks = pts

    End Function


    ''' <summary>
    ''' Containment points are min(1, prognosed attack / current defence) * 50, so they range from 0
    ''' to 50. For example, 300 against 600 gives 25. If either power is zero, the result is zero.
    ''' </summary>
    Function GetScoreForContainment(ByVal ix As Integer, ByVal iy As Integer, ByVal makelog As Boolean) As Integer
        Dim tscore As Integer
        Dim power As Integer
        Dim curdefending As Integer
        Dim hq As Integer

        tscore = 0

        power = GetPrognosedLandAttackPowerPointsOn(ix, iy, False, True, True)
        curdefending = GetCurrentDefendingPowerPointsOn(ix, iy, False, True, False)
        hq = GetGroupHQ(OpGroup)

        If power > 0 And curdefending > 0 Then
            tscore = CInt(Math.Min(1, power / curdefending) * 50)
            If makelog = True Then AddLog("Containment on Hex <" & VB.Str(ix) & "," & VB.Str(iy) & ">, Att= " & VB.Str(power) & ", Def= " & VB.Str(curdefending) & ". Gave points for hypothetical attack = " & VB.Str(tscore))

        End If


        GetScoreForContainment = tscore

    End Function


End Class
