Option Strict Off
Option Explicit On

Imports VB = Microsoft.VisualBasic
Imports System.Math

Partial Public Class NewAIClass

#Region "GeneralVars"
#End Region

#Region "Functions"
    ''' <summary>
    ''' Scores a land attack on hex (ix, iy). Attack power is taken as a ratio against defence,
    ''' compressed, then passed through a chain of multipliers. It returns 0 when there is no power
    ''' or the score is below the minimum, and a fixed 100 for an empty hex. As side effects it
    ''' flags TempUnitList units as TempAttacked and may stamp TempOwner. Prognosis chooses planned
    ''' placements over current positions, and MakeLog writes the reasoning to the log.
    ''' </summary>
    Public Function GetScoreForAttack(ByVal ix As Integer, ByVal iy As Integer, ByVal Prognosis As Boolean, ByVal MakeLog As Boolean) As Integer
        Dim AttackPtsPower As Single
        Dim AttackPtsSoft As Single
        Dim AttAPower As Integer
        Dim AttASoft As Integer
        Dim Attaxstack As Coordinate
        Dim DefAPower As Integer
        Dim DefDPower As Integer
        Dim DefAStack As Integer
        Dim DefASoft As Integer
        Dim DefDSoft As Integer
        Dim DefAtkenSoft As Integer
        Dim unr As Integer
        Dim phq As Integer
        Dim Score As Integer
        Dim ScoreSoft As Integer
        Dim MinimumAttackPower As Integer

        AttAPower = 0
        AttASoft = 0

        ' Both branches fill the same three values. Attaxstack is the stacking pair whose x and y
        ' are compared later for the stacking reduction.
        If Prognosis = True Then 'We want to find expected army AttAPower including already planned attack placements
            AttAPower = GetPrognosedLandAttackPowerPointsOn(ix, iy, True, False, False)
            Attaxstack = GetPrognosedLandAttackStackOn(ix, iy, True, False, False)
            AttASoft = GetPrognosedLandAttackPowerPointsOn(ix, iy, True, False, False)
        ElseIf Prognosis = False Then
            AttAPower = GetRealLandAttackPowerPointsOn(ix, iy, True)
            Attaxstack = GetRealLandAttackStackOn(ix, iy, True)
            AttASoft = GetRealLandAttackPowerPointsOn(ix, iy, True)
        End If

        ' Two defence figures are taken, differing only in the fourth argument. DefDPower is used
        ' only when blending the defence for a strong corps.
        DefAPower = GetCurrentDefendingPowerPointsOn(ix, iy, Prognosis, False, False)
        DefDPower = GetCurrentDefendingPowerPointsOn(ix, iy, Prognosis, True, False)
        DefAStack = GetCurrentDefendingStackOn(ix, iy, Prognosis, False)

        ' This early exit runs before the empty-hex check, so an empty hex with no attackers
        ' scores 0, not 100.
        If AttAPower = 0 Then
            Return 0
        End If
        If AttAPower > 0 Then
            AttAPower = AttAPower
        End If

        ' Extra areas raise power by half, so 40 becomes 60. Assigning back to an Integer rounds
        ' the result.
        If AreaMatrixNarrow(ix, iy) > 0 Then
            If AreaIsExtra(AreaMatrixNarrow(ix, iy)) Then
                AttAPower = AttAPower * 1.5
            End If
        End If

        ' Only in real mode for the attacking side, a damage percent above 100 scales attack
        ' power. For example, 150 gives 1.5 times the power.
        If Prognosis = False Then
            If Attacker = True Then
                Dim ultot As Integer
                ultot = GetCurrentDefendingPowerPointstempdampercent(ix, iy, True)
                If ultot > 100 Then
                    AttAPower = AttAPower * (ultot / 100)
                End If
            End If
        End If

        'AttAPower and DefPower should now be comparable...


        If DefAPower = 0 And game.Data.MapObj(0).HexObj(ix, iy).UnitCounter = -1 Then
            ' This block is reached only when defence is zero and the hex holds no units
            ' (UnitCounter -1). It returns 100 without any minimum test or multiplier.
            If MakeLog = True Then
                AddLog("Attack on (" & Str(ix) & "," & Str(iy) & ") Attacker = " & Str(AttAPower) & ", Defender =" & Str(DefAPower))
            End If
            If MakeLog = True Then
                AddLog("No Defenders. Attack gives 100 pts.")
            End If
            Return 100
        End If


        ' Resizing with Preserve keeps existing ratios. Entries added here are zero, which fails
        ' every later "> 1" test, so new groups get no ratio effects.
        ReDim Preserve CorpsTopRatio(GroupCounter)
        If Attacker = True Then
            If CorpsTopRatio(OpGroup) > 1 Then
                ' For a strong corps, defence becomes the larger of the mean of both figures and
                ' DefAPower divided by the root of the ratio. With DefA 100, DefD 60 and ratio 4,
                ' that is max(80, 50) = 80.
                DefAPower = Max(((DefDPower + DefAPower) / 2), (DefAPower / Sqrt(CorpsTopRatio(OpGroup))))
            End If
        End If

        'main attack calculation
        AttackPtsPower = AttAPower / DefAPower
        ' Ratios above 1.5 grow only by a square root. A ratio of 5.5 becomes 1.5 + 2 = 3.5, which
        ' is capped at 8 and then times 20 gives a score of 70.
        If AttackPtsPower > 1.5 Then
            AttackPtsPower = 1.5 + Sqrt(AttackPtsPower - 1.5)
        End If
        If AttackPtsPower > 8 Then AttackPtsPower = 8
        Score = VB.Int(AttackPtsPower * STRATEGY_MOVEDIVIDER)

        AttackPtsSoft = AttASoft / DefAPower
        ' The soft ratio is compressed from a base of 1 above 2.5, so 6.5 gives 1 + 2 = 3, and
        ' ScoreSoft 60. ScoreSoft is only read for the TempOwner stamp near the end.
        If AttackPtsSoft > 2.5 Then
            AttackPtsSoft = 1 + Sqrt(AttackPtsSoft - 2.5)
        End If
        If AttackPtsSoft > 8 Then AttackPtsSoft = 8
        ScoreSoft = VB.Int(AttackPtsSoft * STRATEGY_MOVEDIVIDER)
        '''''''''''''''''''''''''''''''''''''''''''''''''''''
        'Minimum AttackThreshold is defined here.
        '''''''''''''''''''''''''''''''''''''''''''''''''''''

        MinimumAttackPower = ATTACK_MINIMUM_ACTUAL_ATTACK

        ' phq holds the group HQ here, but the variable is reused later as the unit number in the
        ' hex loop.
        phq = GetGroupHQ(OpGroup)
        If game.Data.UnitObj(phq).AIAttackStyle = 1 Then
            MinimumAttackPower = ATTACK_MINIMUM_ACTUAL_ATTACK
        End If
        If game.Data.UnitObj(phq).AIAttackStyle = 3 Then
            MinimumAttackPower = ATTACK_MINIMUM_ACTUAL_ATTACK
        End If

        ' The share of temporary units raises the score: above 60 gives 1.6, above 40 gives 1.4,
        ' and above 20 gives 1.2. The highest band must be tested first for the ElseIf chain to
        ' pick it.
        If Attacker = True Then
            If GetPercentTempUnits() > 60 Then
                Score = Score * 1.6
            ElseIf GetPercentTempUnits() > 40 Then
                Score = Score * 1.4
            ElseIf GetPercentTempUnits() > STRATEGY_MOVEDIVIDER Then
                Score = Score * 1.2
            End If
        End If

        If Attacker = True Then
            If CorpsTopRatio(OpGroup) > 1 Then
                ' The divisor is capped at sqrt(9) = 3. A minimum of 30 with ratio 16 becomes 30 /
                ' 3 = 10, truncated to an Integer.
                MinimumAttackPower = MinimumAttackPower / Sqrt(Min(9, CorpsTopRatio(OpGroup)))
            End If
        End If

        If ix = 42 And iy = 29 Then
            If Score > ROLECARGOSHIP Then
                ix = ix
            End If
        End If

        If ix = 32 And iy = 70 Then
            If Score > 23 Then
                ix = ix
            End If
        End If

        If Score > 60 Then
            Score = Score
        End If

        ' The minimum is checked after the temp-unit boost but before the corps, unit and size
        ' multipliers. Anything below it returns 0.
        If Score >= MinimumAttackPower Then
            If Attacker = True Then
                ' The two tests in each band run in sequence, so a score raised past
                ' ATTACK_MINIMUM_ACTUAL_ATTACK by the first test is multiplied again by the
                ' second. With a minimum of 30 and ratio above 10, 12 becomes 36 and then 180.
                If CorpsTopRatio(OpGroup) > 10 Then
                    If Score < ATTACK_MINIMUM_ACTUAL_ATTACK Then
                        Score = Score * 3
                    End If
                    If Score >= ATTACK_MINIMUM_ACTUAL_ATTACK Then
                        Score = Score * 5
                    End If
                ElseIf CorpsTopRatio(OpGroup) > 7 Then
                    If Score < ATTACK_MINIMUM_ACTUAL_ATTACK Then
                        Score = Score * 2
                    End If
                    If Score >= ATTACK_MINIMUM_ACTUAL_ATTACK Then
                        Score = Score * 4
                    End If
                ElseIf CorpsTopRatio(OpGroup) > 5 Then
                    If Score < ATTACK_MINIMUM_ACTUAL_ATTACK Then
                        Score = Score * 2
                    End If
                    If Score >= ATTACK_MINIMUM_ACTUAL_ATTACK Then
                        Score = Score * 2
                    End If
                ElseIf CorpsTopRatio(OpGroup) > 3 Then
                    If Score < ATTACK_MINIMUM_ACTUAL_ATTACK Then
                        Score = Score * 1.25
                    End If
                    If Score >= ATTACK_MINIMUM_ACTUAL_ATTACK Then
                        Score = Score * 2
                    End If
                End If
            End If

            ' When x exceeds y, 20% of the score is kept and 80% is scaled by y/x. A score of 100
            ' with y/x 0.5 gives 20 + 40 = 60.
            If Attaxstack.x > Attaxstack.y Then
                'Test
                If MakeLog = True Then
                    AddLog("Stacking mod " & Str(Attaxstack.y / Attaxstack.x))
                End If

                'Endtest
                Score = CInt(0.2 * Score) + CInt(0.8 * (Score * (Attaxstack.y / Attaxstack.x)))
            End If

            ' Called only when logging, and its return value is ignored.
            If MakeLog = True Then
                GetPrognosedLandUnitOn(ix, iy)
            End If
            If MakeLog = True Then
                AddLog("Attack on (" & Str(ix) & "," & Str(iy) & ") Attacker = " & Str(AttAPower) & ", Defender =" & Str(DefAPower))
            End If
            If MakeLog = True Then
                AddLog("Attack gives " & Str(Score) & " pts.")
            End If

            ' Each unit on the target hex can multiply the score: artillery categories 2 or 4 by
            ' 1.25, air category 3 by 2, and an HQ by 2. Effects compound per unit, so two HQs
            ' quadruple it, and the result is rounded after each step.
            For unr = 0 To game.Data.MapObj(0).HexObj(ix, iy).UnitCounter
                phq = game.Data.MapObj(0).HexObj(ix, iy).UnitList(unr)
                If game.Data.UnitObj(phq).TempCategory = 2 Or game.Data.UnitObj(phq).TempCategory = 4 Then
                    Score = Score * 1.25
                    If MakeLog = True Then
                        AddLog("Attack pts *1.25 cause artillery here")
                    End If
                End If
                If game.Data.UnitObj(phq).TempCategory = 3 Then
                    Score = Score * 2
                    If MakeLog = True Then
                        AddLog("Attack pts *2 cause air here")
                    End If
                End If
                If game.Data.UnitObj(phq).IsHQ = True Then
                    Score = Score * 2
                    If MakeLog = True Then
                        AddLog("Attack pts *2 cause HQ here")
                    End If
                End If
            Next unr


            ' The same damage percent as earlier is now applied to the score itself. In real
            ' attacker mode a hex that boosted power also boosts the score.
            Dim ultot As Integer
            ultot = GetCurrentDefendingPowerPointstempdampercent(ix, iy, Prognosis)
            If ultot > 100 Then
                Score = Score * (ultot / 100)
                If MakeLog = True Then
                    AddLog("Attack gets bonus for supporting an artillery/air attack " & Str(ultot) & "%")
                End If
            End If

            ' Defence power is compared with a threshold of 80, or RuleVar(384) when that is
            ' positive. With the default, 160 doubles the score, under 10 gives max(minimum + 3,
            ' 20%), and under 20 gives max(minimum + 1, 20%). These floors can raise a low score.
            Dim DefenderPowerOnlyPower As Integer
            DefenderPowerOnlyPower = GetRealDefendingPowerPointsOnOnlyPower(ix, iy)

            Dim ExtraPointsLargeDefPower As Integer
            ExtraPointsLargeDefPower = 80
            If game.Data.RuleVar(384) > 0 Then
                ExtraPointsLargeDefPower = game.Data.RuleVar(384)
            End If

            If DefenderPowerOnlyPower > ExtraPointsLargeDefPower Then
                Score = Score * (DefenderPowerOnlyPower / ExtraPointsLargeDefPower)
                If MakeLog = True Then
                    AddLog("Large Target Bonus. " & Str(100 * (DefenderPowerOnlyPower / ExtraPointsLargeDefPower) - 100) & "% extra pts!")
                End If
            ElseIf DefenderPowerOnlyPower < ExtraPointsLargeDefPower / 8 Then
                Score = Max(MinimumAttackPower + 3, Score * 0.2)
                If MakeLog = True Then
                    AddLog("Super small bigunit/8 unit. -80% of pts. ")
                End If
            ElseIf DefenderPowerOnlyPower < ExtraPointsLargeDefPower / 4 Then
                Score = Max(MinimumAttackPower + 1, Score * 0.2)
                If MakeLog = True Then
                    AddLog("small bigunit/4 unit. -50% of pts. ")
                End If
            End If

            ' This only logs, and a score of 0 is still returned.
            If Score = 0 Then
                If MakeLog = True Then
                    AddLog("ATTACK CANCELLED. 0 PTS.")
                End If
            End If



            ' Every unit in TempUnitList is flagged, even when the score here ended at 0.
            For unr = 0 To game.EditObj.TempUnitList.Counter
                game.Data.UnitObj(game.EditObj.TempUnitList.unr(unr)).TempAttacked = True
            Next unr

            ' In prognosis mode, a soft score of at least 1.5 times the minimum stamps the hex
            ' with the turn from GetGameDataTurn.
            If Prognosis = True And ScoreSoft >= MinimumAttackPower * 1.5 Then
                TempOwner(ix, iy) = GetGameDataTurn()
            End If
        Else
            ' The log is written only when a positive score fell under the minimum. The result is
            ' always forced to 0.
            If Score > 0 Then
                If MakeLog = True Then
                    AddLog("To little forces for attack on (" & Str(ix) & "," & Str(iy) & ") Attacker = " & Str(AttAPower) & ", Defender =" & Str(DefAPower))
                End If
            End If
            Score = 0
        End If

        Return Score

    End Function

    ''' <summary>
    ''' Returns the share, from 0 to 1, of GetUnitPower over the units in UL whose hex lies in the
    ''' HQ's defend or attack area. Area numbers come from the narrow matrix first and the wide one
    ''' as a fallback. It gives 0 when the HQ has no defend area, the target hex is in no area, or
    ''' the total power is 0.
    ''' </summary>
    Public Function IsDefendingAndAttackingAtRightPlace(ByVal ophq As Integer, ByVal ix As Integer, ByVal iy As Integer, ByVal UL As UnitList) As Single
        'Returns 0 when target is not at approved target. Currently only for defence
        Dim AttackCenter As Integer
        Dim DefendCenter As Integer
        Dim TargetArea As Integer
        Dim Area1 As Integer
        Dim un As Integer
        Dim i As Integer
        Dim AtkSum As Integer
        Dim DefSum As Integer
        Dim uatk As Integer
        Dim DefSum1 As Single


        ' AIAttack indexes AreaCenter, and the centre hex's area number becomes AttackCenter. With
        ' AIAttack at -1, AttackCenter stays 0.
        If game.Data.UnitObj(ophq).AIAttack > -1 Then
            AttackCenter = AreaMatrixNarrow(AreaCenter(game.Data.UnitObj(ophq).AIAttack).x, AreaCenter(game.Data.UnitObj(ophq).AIAttack).y)
            If AttackCenter = 0 Then
                AttackCenter = AreaMatrixWide(AreaCenter(game.Data.UnitObj(ophq).AIAttack).x, AreaCenter(game.Data.UnitObj(ophq).AIAttack).y)
            End If
        End If
        If game.Data.UnitObj(ophq).AIDefend > -1 Then
            DefendCenter = AreaMatrixNarrow(AreaCenter(game.Data.UnitObj(ophq).AIDefend).x, AreaCenter(game.Data.UnitObj(ophq).AIDefend).y)
            If DefendCenter = 0 Then
                DefendCenter = AreaMatrixWide(AreaCenter(game.Data.UnitObj(ophq).AIDefend).x, AreaCenter(game.Data.UnitObj(ophq).AIDefend).y)
            End If
        End If
        ' TargetArea only gates the loop. Units are compared with the HQ's areas, not with the
        ' target's area.
        TargetArea = AreaMatrixNarrow(ix, iy)
        If TargetArea = 0 Then
            TargetArea = AreaMatrixWide(ix, iy)
        End If


        If DefendCenter > 0 And TargetArea > 0 Then 'Was previously only for defence
            For i = 0 To UL.Counter

                Area1 = 0
                Area1 = AreaMatrixNarrow(game.Data.UnitObj(UL.unr(i)).X, game.Data.UnitObj(UL.unr(i)).Y)
                If Area1 = 0 Then
                    Area1 = AreaMatrixWide(game.Data.UnitObj(UL.unr(i)).X, game.Data.UnitObj(UL.unr(i)).Y)
                End If

                ' Every unit adds to AtkSum, and only units in a matching area add to DefSum. An
                ' attack area of 0 matches no unit. Powers
                ' of 50 and 30 inside and 20 outside give 80 / 100 = 0.8.
                If Area1 <> DefendCenter And (Area1 <> AttackCenter Or AttackCenter <= 0) Then
                    'Not defended: Only definitions true for now
                    AtkSum = AtkSum + GetUnitPower(UL.unr(i), True, -1, -1, -1, -1, False, 10.0F, False, False, False)
                Else
                    'Defended:
                    AtkSum = AtkSum + GetUnitPower(UL.unr(i), True, -1, -1, -1, -1, False, 10.0F, False, False, False)
                    DefSum = DefSum + GetUnitPower(UL.unr(i), True, -1, -1, -1, -1, False, 10.0F, False, False, False)
                End If
            Next i
        End If
        ' Guards against dividing by zero when no units were counted.
        If AtkSum > 0 Then
            DefSum1 = DefSum / AtkSum
        Else
            DefSum1 = 0
        End If
        Return DefSum1

    End Function
    ''' <summary>
    ''' Returns 0 or 1. It gives 0 only when the HQ has a defend area, the target lies in some area,
    ''' and that area is neither the defend area nor a positive attack area. Hexes outside every
    ''' area, or HQs without a defend area, get 1.
    ''' </summary>
    Public Function IsMovingAtRightPlace(ByVal ophq As Integer, ByVal ix As Integer, ByVal iy As Integer) As Single
        'Returns 0 when target is not at approved target. Currently only for defence, limited to groupAIattack/-defneed
        Dim AttackCenter As Integer
        Dim DefendCenter As Integer
        Dim TargetArea As Integer

        If game.Data.UnitObj(ophq).AIAttack > -1 Then
            AttackCenter = AreaMatrixNarrow(AreaCenter(game.Data.UnitObj(ophq).AIAttack).x, AreaCenter(game.Data.UnitObj(ophq).AIAttack).y)
            If AttackCenter = 0 Then
                AttackCenter = AreaMatrixWide(AreaCenter(game.Data.UnitObj(ophq).AIAttack).x, AreaCenter(game.Data.UnitObj(ophq).AIAttack).y)
            End If
        End If
        If game.Data.UnitObj(ophq).AIDefend > -1 Then
            DefendCenter = AreaMatrixNarrow(AreaCenter(game.Data.UnitObj(ophq).AIDefend).x, AreaCenter(game.Data.UnitObj(ophq).AIDefend).y)
            If DefendCenter = 0 Then
                DefendCenter = AreaMatrixWide(AreaCenter(game.Data.UnitObj(ophq).AIDefend).x, AreaCenter(game.Data.UnitObj(ophq).AIDefend).y)
            End If
        End If
        TargetArea = AreaMatrixNarrow(ix, iy)
        If TargetArea = 0 Then
            TargetArea = AreaMatrixWide(ix, iy)
        End If


        If DefendCenter > 0 And TargetArea > 0 Then 'Was previously only for defence

            If TargetArea <> DefendCenter Then
                If TargetArea <> AttackCenter Or AttackCenter <= 0 Then
                    Return 0
                Else
                    Return 1
                End If
            Else
                Return 1
            End If

        End If
        Return 1

    End Function

    ''' <summary>
    ''' Scores an artillery strike. Raw power, capped at 30000, is spread as TempArtDam over the
    ''' units on the hex by their share of power. It is then scaled by the GetTscore percent and any
    ''' damage percent above 100, and divided by 8 * CONST_ARTMULTI. An undefended hex returns 100
    ''' undivided.
    ''' </summary>
    Public Function GetScoreForArtAttack(ByVal ix As Integer, ByVal iy As Integer, ByVal Prognosis As Boolean, ByVal MakeLog As Boolean) As Integer
        Dim AttAPower As Integer
        Dim DefDPower As Integer
        Dim temp As Integer
        Dim PTS As Integer
        Dim unr As Integer
        Dim i As Integer
        Dim j As Integer
        Dim phq As Integer
        Dim TScoreHalfDead As Integer
        Dim armor As Integer
        Dim Score As Integer = 0

        AttAPower = 0

        If Prognosis = True Then
            AttAPower = AttAPower + GetPrognosedLandArtAttackPowerPointsOn(ix, iy, True, False, False)
        ElseIf Prognosis = False Then
            temp = GetPrognosedLandArtAttackPowerPointsOn(ix, iy, True, False, False)
            AttAPower = AttAPower + GetRealLandArtAttackPowerPointsOn(ix, iy, True)
        End If
        DefDPower = GetCurrentDefendingPowerPointsOn(ix, iy, Prognosis, False, False)

        If AttAPower = 0 And temp > 0 Then
            AttAPower = AttAPower
        End If

        If AttAPower = 0 Then
            Return 0
        End If

        ' Zero defence returns before any damage is recorded on units.
        If DefDPower = 0 Then
            If MakeLog = True Then
                AddLog("ARTILLERY Attack on (" & Str(ix) & "," & Str(iy) & ") Attacker = " & Str(AttAPower) & ", Defender =" & Str(DefDPower))
            End If
            If MakeLog = True Then
                AddLog("No Defenders. Attack gives 100 pts.")
            End If
            Return 100
        End If

        Score = Min(AttAPower, 30000)

        If Score > 0 Then
            If MakeLog = True Then
                AddLog("ARTILLERY Attack on (" & Str(ix) & "," & Str(iy) & ") Attacker = " & Str(AttAPower) & ", Defender =" & Str(DefDPower))
            End If
            If MakeLog = True Then
                AddLog("ARTILLERY Attack gives " & Str(Score) & " pts.")
            End If

            'Move artillery potential damage onto all units on tile
            TScoreHalfDead = 0
            ' The first pass totals the power on the hex, and the second gives each unit Score *
            ' own / total. A score of 300 over powers 100 and 200 adds 100 and 200. TempArtDam
            ' accumulates across calls, so scoring a hex twice adds twice.
            For unr = 0 To game.Data.MapObj(0).HexObj(ix, iy).UnitCounter
                TScoreHalfDead = TScoreHalfDead + GetUnitPower(game.Data.MapObj(0).HexObj(ix, iy).UnitList(unr), False, -1, -1, -1, -1, False, 10.0F, False, False, False)
            Next unr
            For unr = 0 To game.Data.MapObj(0).HexObj(ix, iy).UnitCounter
                armor = GetUnitPower(game.Data.MapObj(0).HexObj(ix, iy).UnitList(unr), False, -1, -1, -1, -1, False, 10.0F, False, False, False)
                game.Data.UnitObj(game.Data.MapObj(0).HexObj(ix, iy).UnitList(unr)).TempArtDam = game.Data.UnitObj(game.Data.MapObj(0).HexObj(ix, iy).UnitList(unr)).TempArtDam + CInt(Score * (armor / TScoreHalfDead))
                If MakeLog = True Then
                    AddLog(Str(CInt(Score * (armor / TScoreHalfDead))) & " dam on " & Str(ix) & "," & Str(iy))
                End If
            Next unr

            ' TScoreHalfDead now holds GetTscore as a percent. A value of 50 halves the score, and
            ' 0 or below zeroes it.
            TScoreHalfDead = GetTscore(ix, iy, -1, False, False)

            If TScoreHalfDead > 0 Then
                Score = Score * (TScoreHalfDead / 100)
            Else
                Score = 0
            End If

            For j = 0 To game.EditObj.TempUnitList.Counter
                game.Data.UnitObj(game.EditObj.TempUnitList.unr(j)).TempAttacked = True
            Next j

            'artillery makes no damage to first wave of attack....
            Dim UTot As Integer
            ' A percent of 130 raises the score by 1.3 times.
            UTot = GetCurrentDefendingPowerPointstempdampercent(ix, iy, Prognosis)
            If UTot > 100 Then
                Score = Score * (UTot / 100)
                If MakeLog = True Then
                    AddLog("Attack gets bonus for supporting an artillery/air attack " & Str(UTot) & "%")
                End If
            End If
        End If
        ' The Single quotient is converted back to Integer on return. A score of 400 with
        ' CONST_ARTMULTI 1 gives 50.
        Return Score / (8 * CONST_ARTMULTI)

    End Function
    ''' <summary>
    ''' Scores an air strike with the same pattern as artillery: a cap of 100000, damage spread into
    ''' TempArtDam, and division by 8 * CONST_AIRMULTI. Fighter cover can veto the strike. An
    ''' undefended hex scores 0, and the GetTscore percent is applied inversely.
    ''' </summary>
    Public Function GetScoreForAirAttack(ByVal ix As Integer, ByVal iy As Integer, ByVal Prognosis As Boolean, ByVal MakeLog As Boolean) As Integer
        Dim AttAPower As Integer
        Dim DefDPower As Integer
        Dim Dam As Integer
        Dim TScoreHalfDead As Integer
        Dim PTS As Integer
        Dim armor As Integer
        Dim i As Integer
        Dim j As Integer
        Dim unr As Integer
        Dim Score As Integer = 0
        Dim UTot As Integer

        AttAPower = 0
        ' Exit Function returns the Integer default, 0.
        If ix = -1 Or iy = -1 Then Exit Function

        If Prognosis = True Then
            AttAPower = AttAPower + GetPrognosedAirAttackPowerPointsOn(ix, iy, True, False, False)
        ElseIf Prognosis = False Then
            AttAPower = AttAPower + GetRealAirAttackPowerPointsOn(ix, iy, True, False, False)
        End If
        DefDPower = GetCurrentDefendingPowerPointsOn(ix, iy, Prognosis, False, False)

        If AttAPower > 0 Then
            MakeLog = MakeLog
        End If

        If AttAPower = 0 Then
            Return 0
        End If


        Dim FighterDefence As Integer
        ' The attacking side drops the strike when half of FighterMatrix exceeds the hex's fighter
        ' defence, and the defending side when the full value does. With a matrix value of 100 and
        ' defence 60, an attacker continues (50) and a defender gets 0.
        FighterDefence = GetPrognosedorRealFighterPowerPointsOn(ix, iy, True, False, False, Prognosis)
        If Attacker = True Then
            If FighterMatrix(ix, iy) * 0.5 > FighterDefence Then Return 0
        Else
            If FighterMatrix(ix, iy) * 1 > FighterDefence Then Return 0
        End If

        ' An undefended hex returns 0 for air attacks, whereas GetScoreForArtAttack returns 100.
        If DefDPower = 0 Then
            If MakeLog = True Then
                AddLog("AIR Attack on (" & Str(ix) & "," & Str(iy) & ") Attacker = " & Str(AttAPower) & ", Defender =" & Str(DefDPower))
            End If
            If MakeLog = True Then
                AddLog("No Defenders. Attack gives 100 pts.")
            End If
            Return 0
        End If

        Score = Min(AttAPower, 100000)

        If Score > 0 Then
            If MakeLog = True Then
                AddLog("AIR Attack on (" & Str(ix) & "," & Str(iy) & ") Attacker = " & Str(AttAPower) & ", Defender =" & Str(DefDPower))
            End If
            If MakeLog = True Then
                AddLog("AIR Attack gives " & Str(Score) & " pts.")
            End If

            ' Air damage goes into the same TempArtDam field as artillery, split by each unit's
            ' share of power.
            TScoreHalfDead = 0
            For unr = 0 To game.Data.MapObj(0).HexObj(ix, iy).UnitCounter
                TScoreHalfDead = TScoreHalfDead + GetUnitPower(game.Data.MapObj(0).HexObj(ix, iy).UnitList(unr), False, -1, -1, -1, -1, False, 10.0F, False, False, False)
            Next unr
            For unr = 0 To game.Data.MapObj(0).HexObj(ix, iy).UnitCounter
                armor = GetUnitPower(game.Data.MapObj(0).HexObj(ix, iy).UnitList(unr), False, -1, -1, -1, -1, False, 10.0F, False, False, False)
                game.Data.UnitObj(game.Data.MapObj(0).HexObj(ix, iy).UnitList(unr)).TempArtDam = game.Data.UnitObj(game.Data.MapObj(0).HexObj(ix, iy).UnitList(unr)).TempArtDam + CInt(Score * (armor / TScoreHalfDead))
                If MakeLog = True Then
                    AddLog(Str(CInt(Score * (armor / TScoreHalfDead))) & " air dam on " & Str(ix) & "," & Str(iy))
                End If
            Next unr

            ' Here the score is multiplied by 100 / Tscore, so 50 doubles it and 200 halves it,
            ' the inverse of the artillery rule.
            TScoreHalfDead = GetTscore(ix, iy, -1, False, False)

            If TScoreHalfDead > 0 Then
                Score = Score * (100 / TScoreHalfDead)
            Else
                Score = 0
            End If

            For j = 0 To game.EditObj.TempUnitList.Counter
                game.Data.UnitObj(game.EditObj.TempUnitList.unr(j)).TempAttacked = True
            Next j
            'air defence makes no damage to first wave of attack....

            UTot = GetCurrentDefendingPowerPointstempdampercent(ix, iy, Prognosis)
            If UTot > 100 Then
                Score = Score * (UTot / 100)
                If MakeLog = True Then
                    AddLog("Attack gets bonus for supporting an artillery/air attack " & Str(UTot) & "%")
                End If
            End If

        End If
        Return Score / (8 * CONST_AIRMULTI)

    End Function

    ''' <summary>
    ''' Averages the AP left to OpGroup's own non-predefined units this turn. Each unit's lowest AP
    ''' is reduced by its planned move cost from MoveMatrix when it has a TempX. When
    ''' ModifiedForStrength is set, each unit is weighted by its power against the group average.
    ''' Returns 0 when no unit qualifies.
    ''' </summary>
    Public Function GetFreeAP(ByVal ModifiedForStrength As Boolean) As Integer
        Dim unr As Integer
        Dim count As Integer
        Dim AP As Integer
        Dim Power As Integer
        Dim MpWill As Integer
        Dim i As Integer

        AP = 0
        count = 0
        Power = 0
        ' The first pass gives the average power MpWill (truncated) and the unit count used as the
        ' final divisor. Both loops share one filter, so the same units are counted.
        For unr = 0 To game.Data.UnitCounter
            If game.Data.UnitObj(unr).PreDef = -1 Then
                If game.Data.UnitObj(unr).AIGroup = OpGroup And game.Data.UnitObj(unr).Regime = game.Data.Turn Then
                    If game.Data.UnitObj(unr).PreDef = -1 Then
                        Power = Power + game.HandyFunctionsObj.GetPower(unr, game.Data.Turn, False, False, True, -1, False, False)
                        count = count + 1
                    End If
                End If
            End If
        Next unr
        If count < 1 Then Return 0
        MpWill = Int(Power / count)

        'Lets find out how stacked on average our movepts will be
        AP = 0
        For unr = 0 To game.Data.UnitCounter
            If game.Data.UnitObj(unr).PreDef = -1 Then
                If game.Data.UnitObj(unr).AIGroup = OpGroup And game.Data.UnitObj(unr).Regime = game.Data.Turn Then
                    If game.Data.UnitObj(unr).PreDef = -1 Then
                        'Get AP per unit for all non predefence units
                        i = game.HandyFunctionsObj.GetLowestAp(unr, False)
                        If game.Data.UnitObj(unr).TempX > -1 Then
                            i = i - MoveMatrix(game.Data.UnitObj(unr).TempSlot, game.Data.UnitObj(unr).TempX, game.Data.UnitObj(unr).TempY)
                        Else
                            i = i
                        End If
                        ' A unit with 10 AP, power 150 and average 100 counts as 15. The weights
                        ' average near 1, so the result stays on the AP scale, rounded into the
                        ' Integer i.
                        If ModifiedForStrength = True Then i = i * CSng(game.HandyFunctionsObj.GetPower(unr, game.Data.Turn, False, False, True, -1, False, False) / MpWill)
                        AP = AP + i
                    End If
                End If
            End If
        Next unr
        Return Int(AP / count)

    End Function
    ''' <summary>
    ''' Returns the power-weighted mean CombatMatrix multiplier of attsftype against the
    ''' subformations at (x, y). The units counted are either those really on the hex or, with
    ''' EnemyVersusTempLocs, those in MoveMatrixUnit planned to that hex. It returns 1 when nothing
    ''' adds weight.
    ''' </summary>
    Public Function GetAverageCombatScore(ByVal attsftype As Integer, ByVal x As Integer, ByVal y As Integer, Optional ByVal isArtilleryattack As Boolean = False, Optional ByVal EnemyVersusTempLocs As Boolean = False) As Single
        Dim un As Integer
        Dim SF As Integer
        Dim sfcount As Integer
        Dim UnitVsui As Single
        Dim SFuisum As Integer
        Dim SFQtysum As Integer
        Dim SFTypeA As Integer
        Dim phq As Integer
        Dim i As Integer
        Dim j As Integer

        UnitVsui = 0
        SFuisum = 0
        SFQtysum = 0

        If EnemyVersusTempLocs = True Then
            For j = 0 To MoveMatrixCounter
                phq = MoveMatrixUnit(j)
                If phq > -1 Then
                    If game.Data.UnitObj(phq).TempX = x And game.Data.UnitObj(phq).TempY = y Then
                        For i = 0 To game.Data.UnitObj(phq).SFCount
                            ' sfcount holds a subformation index, not a count.
                            sfcount = game.Data.UnitObj(phq).SFList(i)
                            SFTypeA = game.Data.SFObj(sfcount).Type
                            ' The weight is Qty * PowerPts. BackBench types count at a quarter in
                            ' both sums. A front type weighing 20 with multiplier 1.5 and a back
                            ' type weighing 40 with multiplier 0.5 give (30 + 5) / (20 + 10),
                            ' about 1.17.
                            SFuisum = game.Data.SFObj(sfcount).Qty * game.Data.SFTypeObj(SFTypeA).PowerPts
                            SFuisum = SFuisum * CombatMatrix(attsftype, SFTypeA)
                            If game.Data.SFTypeObj(SFTypeA).BackBench = True Then
                                UnitVsui = UnitVsui + CInt(SFuisum / 4)
                                SFQtysum = SFQtysum + CInt((game.Data.SFObj(sfcount).Qty * game.Data.SFTypeObj(SFTypeA).PowerPts) / 4)
                            Else
                                UnitVsui = UnitVsui + SFuisum
                                SFQtysum = SFQtysum + (game.Data.SFObj(sfcount).Qty * game.Data.SFTypeObj(SFTypeA).PowerPts)
                            End If
                        Next i
                    End If
                End If
            Next j
        Else
            For un = 0 To game.Data.MapObj(0).HexObj(x, y).UnitCounter
                phq = game.Data.MapObj(0).HexObj(x, y).UnitList(un)
                For SF = 0 To game.Data.UnitObj(phq).SFCount
                    sfcount = game.Data.UnitObj(phq).SFList(SF)
                    SFTypeA = game.Data.SFObj(sfcount).Type
                    SFuisum = game.Data.SFObj(sfcount).Qty * game.Data.SFTypeObj(SFTypeA).PowerPts
                    SFuisum = SFuisum * CombatMatrix(attsftype, SFTypeA)
                    If isArtilleryattack = True Then
                        ' Entrenchment applies only to hexes read from the map: a value of 70
                        ' halves the weight. The planned-location branch ignores
                        ' isArtilleryattack.
                        SFuisum = SFuisum / ((game.Data.SFObj(sfcount).CurrentEntrench + 70) / 70)
                    End If
                    If game.Data.SFTypeObj(SFTypeA).BackBench = True Then
                        UnitVsui = UnitVsui + CInt(SFuisum / 4)
                        SFQtysum = SFQtysum + CInt((game.Data.SFObj(sfcount).Qty * game.Data.SFTypeObj(SFTypeA).PowerPts) / 4)
                    Else
                        UnitVsui = UnitVsui + SFuisum
                        SFQtysum = SFQtysum + (game.Data.SFObj(sfcount).Qty * game.Data.SFTypeObj(SFTypeA).PowerPts)
                    End If
                Next SF
            Next un
        End If
        ' A zero weighted sum also returns 1, so all-zero multipliers read as neutral rather than
        ' 0.
        If SFQtysum = 0 Or UnitVsui = 0 Then Return 1
        Dim PowerVsui1 As Single
        PowerVsui1 = UnitVsui / SFQtysum
        Return PowerVsui1
    End Function

    ''' <summary>
    ''' Sums GetUnitPower over every on-map (X &gt; -1), non-predefined unit of the current regime
    ''' that shares unr's Historical value. A grp of -1 accepts any AIGroup; otherwise only that
    ''' group counts. unr itself is included when it passes these filters.
    ''' </summary>
    Public Function GetDivisionalPower(ByVal unr As Integer, ByVal grp As Integer) As Integer
        Dim Ts As Integer
        Dim i As Integer

        Ts = 0
        For i = 0 To game.Data.UnitCounter
            If game.Data.UnitObj(i).Regime = game.Data.Turn And game.Data.UnitObj(i).PreDef = -1 And game.Data.UnitObj(i).X > -1 Then
                If game.Data.UnitObj(unr).Historical = game.Data.UnitObj(i).Historical Then
                    If game.Data.UnitObj(i).AIGroup = grp Or grp = -1 Then
                        Ts = Ts + GetUnitPower(i, False, -1, -1, -1, -1, False, 10.0F, False, False, False)
                    End If
                End If
            End If
        Next i

        GetDivisionalPower = Ts
    End Function
#End Region

End Class
