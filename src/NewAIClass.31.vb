Option Strict Off
Option Explicit On
Partial Public Class NewAIClass

    ''' <summary>
    ''' Scores one tactical plan. Every unit slot 1 to MoveMatrixCounter first stands on its own hex;
    ''' each plan entry with Weight 1 or more then puts the unit of slot Data1 on hex Data3, Data4
    ''' (TempX, TempY) with marker Data2. The plan is worth the hex occupation and HQ score, the
    ''' attack score (with prognosis), the entrenchment score, the moving-in score and the reconquest
    ''' score, less the enemy counter attack score. Attacks are scored first, as the counter attack
    ''' and entrenchment scorers read the TempAttacked flags the attack scorer sets, and counter
    ''' attacks before entrenchment, which reads the CounterAttackPossible grid they fill.
    ''' </summary>
    Public Function GetMoveScore(ByRef TempMove As SimpleList, ByVal makelog As Boolean) As Integer
        Dim i, slot, unr As Integer
        Dim pts, part As Integer

        For slot = 1 To MoveMatrixCounter
            unr = MoveMatrixUnit(slot)
            If unr > -1 Then
                game.Data.UnitObj(unr).TempX = game.Data.UnitObj(unr).X
                game.Data.UnitObj(unr).TempY = game.Data.UnitObj(unr).Y
            End If
        Next
        For i = 0 To TempMove.Counter
            slot = TempMove.Data1(i)
            If slot > -1 And TempMove.Weight(i) >= 1 Then
                unr = MoveMatrixUnit(slot)
                If unr > -1 Then
                    game.Data.UnitObj(unr).TempX = TempMove.Data3(i)
                    game.Data.UnitObj(unr).TempY = TempMove.Data4(i)
                    MoveMatrixUnitMarker(slot) = TempMove.Data2(i)
                End If
            End If
        Next

        part = GetScoreForHexOccupationAndHQ2(TempMove, makelog)
        If makelog Then AddLog("MOVESCORE: hex occupation and HQ = " & Str(part))
        pts = part
        part = GetScoreForAttacks(True, makelog)
        If makelog Then AddLog("MOVESCORE: attacks = " & Str(part))
        pts = pts + part
        part = GetCounterAttackScore(TempMove, makelog)
        If makelog Then AddLog("MOVESCORE: enemy counter attacks = -" & Str(part))
        pts = pts - part
        part = GetScoreForEntrench(TempMove, makelog)
        If makelog Then AddLog("MOVESCORE: entrench = " & Str(part))
        pts = pts + part
        part = GetScoreForMovingIn(TempMove, makelog)
        If makelog Then AddLog("MOVESCORE: moving in = " & Str(part))
        pts = pts + part
        part = GetScoreForReconquestOfImportance()
        If makelog Then AddLog("MOVESCORE: reconquest = " & Str(part))
        pts = pts + part
        If makelog Then AddLog("MOVESCORE TOTAL = " & Str(pts))
        Return pts
    End Function

    ''' <summary>
    ''' True for a placed, non-predefined unit of the side to move in group grp, of TempCategory
    ''' category (-1 = any).
    ''' </summary>
    Private Function IsCorpsUnit(ByVal unr As Integer, ByVal grp As Integer, ByVal category As Integer) As Boolean
        If game.Data.UnitObj(unr).PreDef <> -1 Or game.Data.UnitObj(unr).X < 0 Then Return False
        If GetRegime(game.Data.UnitObj(unr).Regime) <> GetGameDataTurn() Then Return False
        If game.Data.UnitObj(unr).AIGroup <> grp Then Return False
        If category > -1 And game.Data.UnitObj(unr).TempCategory <> category Then Return False
        Return True
    End Function

    ''' <summary>
    ''' Average hex (map 0) of the placed units of the side to move in group grp, of TempCategory
    ''' category (-1 = all). With OnUnit the hex of the group's unit nearest to that average is
    ''' returned instead, so the result is a hex a unit really stands on. onmap is False when the
    ''' group has no such unit.
    ''' </summary>
    Public Function GetAverageCorpsUnitCoord(ByVal grp As Integer, ByVal category As Integer, ByVal OnUnit As Boolean) As Coordinate
        Dim i, n, sx, sy, d, best As Integer
        Dim result As New Coordinate
        result.onmap = False
        result.map = 0
        For i = 0 To game.Data.UnitCounter
            If IsCorpsUnit(i, grp, category) Then
                n += 1
                sx += game.Data.UnitObj(i).X
                sy += game.Data.UnitObj(i).Y
            End If
        Next
        If n = 0 Then Return result
        result.x = CInt(sx / n)
        result.y = CInt(sy / n)
        result.onmap = True
        If OnUnit Then
            best = 99999
            For i = 0 To game.Data.UnitCounter
                If IsCorpsUnit(i, grp, category) Then
                    d = game.HandyFunctionsObj.Distance(result.x, result.y, 0, game.Data.UnitObj(i).X, game.Data.UnitObj(i).Y, 0, 9999)
                    If d < best Then
                        best = d
                        result.x = game.Data.UnitObj(i).X
                        result.y = game.Data.UnitObj(i).Y
                    End If
                End If
            Next
        End If
        Return result
    End Function

    ''' <summary>
    ''' Average absolute power points of the placed, non-predefined, non-HQ units of the side to
    ''' move (0 when it has none).
    ''' </summary>
    Public Function GetAverageUnitPowerPointsAbsolute() As Integer
        Dim i, n As Integer
        Dim sum As Long
        For i = 0 To game.Data.UnitCounter
            If game.Data.UnitObj(i).PreDef = -1 And game.Data.UnitObj(i).X > -1 And game.Data.UnitObj(i).IsHQ = False Then
                If GetRegime(game.Data.UnitObj(i).Regime) = GetGameDataTurn() Then
                    n += 1
                    sum += game.HandyFunctionsObj.GetPowerPtsAbsolute(i, False, True)
                End If
            End If
        Next
        If n = 0 Then Return 0
        Return CInt(sum / n)
    End Function

    ''' <summary>
    ''' Average absolute power points of the placed, non-predefined, non-HQ units of the regimes
    ''' that are neither the side to move nor its allies (0 when there are none).
    ''' </summary>
    Public Function GetAverageEnemyUnitPowerPointsAbsolute() As Integer
        Dim i, n As Integer
        Dim sum As Long
        For i = 0 To game.Data.UnitCounter
            If game.Data.UnitObj(i).PreDef = -1 And game.Data.UnitObj(i).X > -1 And game.Data.UnitObj(i).IsHQ = False Then
                If Not game.HandyFunctionsObj.IsAlliedOrSelf(GetRegime(game.Data.UnitObj(i).Regime), GetGameDataTurn(), False) Then
                    n += 1
                    sum += game.HandyFunctionsObj.GetPowerPtsAbsolute(i, False, True)
                End If
            End If
        Next
        If n = 0 Then Return 0
        Return CInt(sum / n)
    End Function

    ''' <summary>
    ''' Number of placed units of the side to move that sit in group grp only temporarily, i.e. were
    ''' lent to it by another group (TempGroup above -1).
    ''' </summary>
    Public Function GetAbsoluteTempUnits(ByVal grp As Integer) As Integer
        Dim i, n As Integer
        For i = 0 To game.Data.UnitCounter
            If IsCorpsUnit(i, grp, -1) AndAlso game.Data.UnitObj(i).TempGroup > -1 Then n += 1
        Next
        Return n
    End Function

    ''' <summary>
    ''' Share in percent (0 to 100) of the units of the group being moved (OpGroup) that were lent to
    ''' it temporarily; 0 for an empty group.
    ''' </summary>
    Public Function GetPercentTempUnits() As Integer
        Dim total As Integer = GetGroupUnits(OpGroup)
        If total < 1 Then Return 0
        Return CInt(100 * GetAbsoluteTempUnits(OpGroup) / total)
    End Function

    ''' <summary>
    ''' The area (AreaMatrixNarrow) in which most units of group grp stand; the area of the group's
    ''' HQ decides a tie, and 0 (no area) is returned when none of its units stands in an area.
    ''' </summary>
    Public Function GetStartArea(ByVal grp As Integer) As Integer
        Dim i, a, best, hq As Integer
        Dim count(AreaCount) As Integer
        For i = 0 To game.Data.UnitCounter
            If IsCorpsUnit(i, grp, -1) Then
                a = AreaMatrixNarrow(game.Data.UnitObj(i).X, game.Data.UnitObj(i).Y)
                If a > 0 And a <= AreaCount Then count(a) += 1
            End If
        Next
        best = 0
        hq = GetGroupHQ(grp)
        If hq > -1 AndAlso game.Data.UnitObj(hq).X > -1 Then
            a = AreaMatrixNarrow(game.Data.UnitObj(hq).X, game.Data.UnitObj(hq).Y)
            If a > 0 And a <= AreaCount AndAlso count(a) > 0 Then best = a
        End If
        For a = 1 To AreaCount
            If count(a) > count(best) Or (best = 0 And count(a) > 0) Then best = a
        Next
        Return best
    End Function

    ''' <summary>
    ''' Share of the enemy strength in the current area group that the simulation has destroyed so
    ''' far: 1 - sum AreaEnemy / sum AreaStartEnemy, from 0 (nothing destroyed) to 1 (all gone); 1
    ''' when there was no enemy at the start.
    ''' </summary>
    Public Function GetStrategyScoreForEnemyLeft() As Single
        Dim a As Integer
        Dim startsum, leftsum As Long
        For a = 1 To AreaCount
            If AreaGroup(a) = CurrentAreaGroup Then
                startsum += AreaStartEnemy(a)
                leftsum += Math.Max(0, AreaEnemy(a))
            End If
        Next
        If startsum <= 0 Then Return 1
        If leftsum > startsum Then leftsum = startsum
        Return CSng(1 - leftsum / startsum)
    End Function

    ''' <summary>
    ''' Enemy strength destroyed in the simulation (start less left, over the current area group)
    ''' against the strength the corps lost (start less simulated strength), each plus 1, kept
    ''' between 0.1 and 10; 1 means even losses.
    ''' </summary>
    Public Function GetStrategyScoreForKillRatio() As Single
        Dim a, g As Integer
        Dim killed, lost As Long
        Dim r As Single
        For a = 1 To AreaCount
            If AreaGroup(a) = CurrentAreaGroup Then
                killed += Math.Max(0, AreaStartEnemy(a) - AreaEnemy(a))
            End If
        Next
        For g = 0 To GroupCounter
            lost += Math.Max(0, corpsstartStrength(g) - CorpsTempStrength(g))
        Next
        r = CSng((killed + 1) / (lost + 1))
        If r > 10 Then r = 10
        If r < 0.1 Then r = 0.1
        Return r
    End Function

    ''' <summary>
    ''' Share of the land corps' start strength (GroupType up to 5, in the current area group) that
    ''' the strategy uses, i.e. that has left its start area or has a target; kept between 0.1 and 1,
    ''' and 1 when there is no such corps.
    ''' </summary>
    Public Function GetStrategyScoreForUnusedCorps(ByVal makelog As Boolean) As Single
        Dim g As Integer
        Dim total, used As Long
        Dim r As Single
        For g = 0 To GroupCounter
            If GroupType(g) <= 5 And corpsstartStrength(g) > 0 AndAlso AreaGroup(CorpsStartLoc(g)) = CurrentAreaGroup Then
                total += corpsstartStrength(g)
                If CorpsLoc(g) <> CorpsStartLoc(g) Or (CorpsTarget(g) > 0 And CorpsTarget(g) <> CorpsStartLoc(g)) Then
                    used += corpsstartStrength(g)
                ElseIf makelog Then
                    AddLog(GroupName(g) & " is not used")
                End If
            End If
        Next
        If total = 0 Then Return 1
        r = CSng(used / total)
        If r < 0.1 Then r = 0.1
        Return r
    End Function

    ''' <summary>
    ''' Victory points the simulated front gives this round: the VP (AreaFuzzyVP plus AreaExtraVP)
    ''' of the areas in the current area group that the side to move or an ally holds now, less
    ''' those it held at the start, so gains count positive and losses negative.
    ''' </summary>
    Public Function GetStrategyScoreForVP(ByVal makelog As Boolean, ByVal round As Integer) As Integer
        Dim a, vp, score As Integer
        Dim nowheld, startheld As Boolean
        For a = 1 To AreaCount
            If AreaGroup(a) = CurrentAreaGroup Then
                vp = AreaFuzzyVP(a)
                If AreaExtraVP.GetUpperBound(0) >= a Then vp += AreaExtraVP(a)
                nowheld = game.HandyFunctionsObj.IsAlliedOrSelf(GetRegime(AreaOwner(a)), GetGameDataTurn(), False)
                startheld = game.HandyFunctionsObj.IsAlliedOrSelf(GetRegime(StrOrigAreaOwner(a)), GetGameDataTurn(), False)
                If nowheld And Not startheld Then
                    score += vp
                    If makelog Then AddLog(Str(round) & ") GAINED " & GetAreaName(a, True) & " +" & Str(vp))
                ElseIf startheld And Not nowheld Then
                    score -= vp
                    If makelog Then AddLog(Str(round) & ") LOST " & GetAreaName(a, True) & " -" & Str(vp))
                End If
            End If
        Next
        Return score
    End Function
End Class
