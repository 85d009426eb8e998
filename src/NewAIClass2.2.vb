Option Strict Off
Option Explicit On

Partial Public Class NewAIClass


  
    Public Sub GetStrategyScore_MoveEnemy(ByVal round As Integer, ByVal makelog As Boolean)

        'Calculate strategy score

        Dim a, b, c As Integer
        Dim tempfloat As Single
        Dim basevp As Integer
        Dim movevp As Integer
        Dim vpcount2() As Integer
        Dim vpcount3() As Integer
        Dim enemyremain() As Integer
        ' Sized AreaCount, so indices 1 to AreaCount are usable and index 0 is unused.
        ReDim enemyremain(AreaCount)
        ReDim vpcount2(AreaCount)
        ReDim vpcount3(AreaCount)

        For a = 1 To AreaCount
            ' This caps how much the first pass can take from each area. With Option Strict Off,
            ' the product is rounded to Integer, so 500 becomes 165.
            enemyremain(a) = AreaEnemy(a) * 0.33
            vpcount2(a) = GetAreaEnemyNeighbourCountFuzzyVP(a)
            vpcount3(a) = GetAreaFriendlyNeighbourCount2(a)
        Next

        ' The first pass always runs for a defender, but runs for an attacker only after round 2.
        If (Attacker = False) Or (round > 2) Then
            For a = 1 To AreaCount
                If (AreaGroup(a) = CurrentAreaGroup) AndAlso ((GetRegime(AreaOwner(a)) <> GetGameDataTurn) And _
        (EnemySupply(a) = 1) And (AreaEnemy(a) > 0)) Then

                    basevp = vpcount2(a)

                    ' A zero base is skipped, which also keeps the ratio on the next lines from
                    ' dividing by zero.
                    If basevp > 0 Then

                        For b = 1 To AreaCount
                            ' The target must score strictly higher on vpcount2 than the source.
                            ' An attacker outside a meeting may only use a broad border valued 1
                            ' to 98.
                            If (AreaGroup(b) = CurrentAreaGroup) AndAlso ((Attacker = False) Or (Meeting = True) Or ((AreaBroadBorder(a, b) > 0) And (AreaBroadBorder(a, b) < 99))) AndAlso ((GetRegime(AreaOwner(b)) <> GetGameDataTurn) And (AreaOwner(b) = AreaOwner(a)) And (EnemySupply(b) = 1) And (StrLandEnemySupply(b) = StrLandEnemySupply(a))) AndAlso (vpcount2(b) > vpcount2(a)) Then
                                tempfloat = vpcount2(b) / basevp
                                ' A move needs the target, plus a margin, to be weaker than the
                                ' source scaled by the VP ratio. For example, with vpcount2 values
                                ' 10 and 20 the ratio is 2, so a source of 500 gives 1000. A
                                ' target of 400 plus 300 gives 700, which is below 1000, so
                                ' strength moves.
                                If AreaEnemy(b) + 300 * (1 + game.Data.RuleVar(828)) < CInt(AreaEnemy(a) * tempfloat) Then
                                    ' Each move takes 20% of what remains of the cap. A cap of 165
                                    ' gives 33, and the next target then gets 20% of 132.
                                    movevp = enemyremain(a) * 0.2

                                    'If Berezina is active, lower the effectiveness (the insurgent forces will have to remain to maintain supply lines and guerilla...)
                                    If game.Data.RuleVar(828) > 0 Then
                                        ' The quotient is rounded back to Integer.
                                        movevp = movevp / game.Data.RuleVar(828)
                                    End If

                                    ' Blends entrenchment as a strength-weighted average, where
                                    ' each incoming point counts as 1. For example, 400 points at
                                    ' 50 plus 33 points gives 20033/433, which rounds to 46.
                                    ' Math.Max prevents a zero denominator.
                                    StrAreaEntrench(b) = (AreaEnemy(b) * StrAreaEntrench(b) + movevp) / Math.Max(1, (AreaEnemy(b) + movevp))
                                    AreaEnemy(b) = AreaEnemy(b) + movevp
                                    enemyremain(a) = enemyremain(a) - movevp
                                    ' Later targets in this loop compare against the reduced
                                    ' source strength.
                                    AreaEnemy(a) = AreaEnemy(a) - movevp

                                    If makelog = True Then
                                        AddLog("ENEMY AREA " & GetAreaName(a, True) & " TRANSFER TO " & GetAreaName(b, True) & " " & Str(movevp) & " pts")
                                    End If
                                End If
                            End If
                        Next

                    End If
                End If
            Next
        End If

        For a = 1 To AreaCount
            ' The second pass only drains supplied areas owned by neither the current regime nor
            ' its allies.
            If (AreaGroup(a) = CurrentAreaGroup) AndAlso ((GetRegime(AreaOwner(a)) <> GetGameDataTurn) And (EnemySupply(a) = 1)) AndAlso (game.HandyFunctionsObj.IsAlliedOrSelf(AreaOwner(a), GetGameDataTurn, False) = False) Then
                basevp = vpcount3(a)
                ' Only areas with a vpcount3 of zero that still hold strength are drained.
                If (basevp = 0) And (AreaEnemy(a) > 0) Then

                    movevp = 0
                    ' This first loop sums AreaFuzzyVP over the eligible destinations. The sum
                    ' becomes the denominator for each destination's share.
                    For c = 1 To AreaCount
                        ' Reachable means 1 to 98 steps away. For an attacker outside a meeting,
                        ' and when RuleVar(830) is not 1, only areas with higher fuzzy VP count.
                        If ((AreaGroup(c) = CurrentAreaGroup) And (a <> c)) AndAlso ((AreaSteps(a, c) > 0) And (AreaSteps(a, c) < 99) And ((Attacker = False) Or (Meeting = True) Or (game.Data.RuleVar(830)) = 1 Or (AreaFuzzyVP(c) > AreaFuzzyVP(a)))) Then
                            If ((EnemySupply(c) = 1) And (StrLandEnemySupply(c) = StrLandEnemySupply(a))) AndAlso (vpcount3(c) > 0) Then
                                movevp = movevp + AreaFuzzyVP(c)
                            End If
                        End If
                    Next

                    If movevp > 0 Then
                        Dim traily As Integer
                        For c = 1 To AreaCount
                            If ((AreaGroup(c) = CurrentAreaGroup) And (a <> c)) AndAlso ((AreaSteps(a, c) > 0) And (AreaSteps(a, c) < 99) And ((Attacker = False) Or (Meeting = True) Or (game.Data.RuleVar(830)) = 1 Or (AreaFuzzyVP(c) > AreaFuzzyVP(a)))) Then
                                ' Unlike the summing loop, this one also requires the destination
                                ' to be allied with the source owner, so the shares given out may
                                ' add up to less than the whole.
                                If ((EnemySupply(c) = 1) And (game.HandyFunctionsObj.IsAlliedOrSelf(AreaOwner(c), AreaOwner(a), False) = True) And (StrLandEnemySupply(c) = StrLandEnemySupply(a))) AndAlso (vpcount3(c) > 0) Then
                                    If Attacker = True Then
                                        If round > 2 Then
                                            ' The 20% uses the source's current strength, which
                                            ' has already shrunk from earlier destinations. For
                                            ' example, strength 1000 and a share of 10 out of 30
                                            ' gives 200 × 1/3, which rounds to 67.
                                            traily = CInt(Int(AreaEnemy(a) * 0.2) * (AreaFuzzyVP(c) / movevp))

                                            'If Berezina is active, lower the effectiveness (the insurgent forces will have to remain to maintain supply lines and guerilla...)
                                            If game.Data.RuleVar(828) > 0 Then
                                                traily = traily / game.Data.RuleVar(828)
                                            End If

                                            ' Keeps an attacker's transfer from exceeding what the
                                            ' source still holds.
                                            If (traily > 0) And (traily <= AreaEnemy(a)) Then
                                                StrAreaEntrench(c) = (AreaEnemy(c) * StrAreaEntrench(c) + traily) / (AreaEnemy(c) + traily)
                                                AreaEnemy(c) = AreaEnemy(c) + traily
                                                AreaEnemy(a) = AreaEnemy(a) - traily
                                            End If
                                        End If
                                    Else
                                        If round <= 2 Then
                                            ' A defender in rounds 1 and 2 sends 66% of current
                                            ' strength, split by fuzzy-VP share.
                                            traily = CInt(Int(AreaEnemy(a) * 0.66) * (AreaFuzzyVP(c) / movevp))
                                            'If Berezina is active, lower the effectiveness (the insurgent forces will have to remain to maintain supply lines and guerilla...)
                                            If game.Data.RuleVar(828) > 0 Then
                                                traily = traily / game.Data.RuleVar(828)
                                            End If
                                            If traily > 0 Then
                                                StrAreaEntrench(c) = (AreaEnemy(c) * StrAreaEntrench(c) + traily) / (AreaEnemy(c) + traily)
                                                AreaEnemy(c) = AreaEnemy(c) + traily
                                                AreaEnemy(a) = AreaEnemy(a) - traily
                                            End If
                                        Else
                                            ' After round 2, a defender sends all current
                                            ' strength, split the same way.
                                            traily = CInt(Int(AreaEnemy(a) * 1) * (AreaFuzzyVP(c) / movevp))
                                            'If Berezina is active, lower the effectiveness (the insurgent forces will have to remain to maintain supply lines and guerilla...)
                                            If game.Data.RuleVar(828) > 0 Then
                                                traily = traily / game.Data.RuleVar(828)
                                            End If
                                            If traily > 0 Then
                                                StrAreaEntrench(c) = (AreaEnemy(c) * StrAreaEntrench(c) + traily) / (AreaEnemy(c) + traily)
                                                AreaEnemy(c) = AreaEnemy(c) + traily
                                                AreaEnemy(a) = AreaEnemy(a) - traily
                                            End If
                                        End If
                                    End If

                                    If makelog = True Then
                                        ' Records traily as computed for this destination.
                                        AddLog("RELOCATED " & Str(traily) & " FROM " & GetAreaName(a, True) & " TO " & GetAreaName(c, True))
                                    End If

                                End If
                                ' The defender branches do not compare traily with the remaining
                                ' strength, so rounding across several destinations can drive it
                                ' below zero. It is clamped here.
                                If AreaEnemy(a) < 0 Then
                                    AreaEnemy(a) = 0
                                End If
                            End If
                        Next
                    End If
                End If
            End If
        Next

    End Sub

End Class
