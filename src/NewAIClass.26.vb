Partial Public Class NewAIClass

    ''' <summary>
    ''' Sums a per-subformation power estimate for unit unr. Each subformation's raw points (Qty ×
    ''' PowerPts) are scaled by several factors in turn: people modifier, supply, morale, AI help,
    ''' readiness, terrain or entrenchment, experience and HQ. For a land attack on a hex, the total
    ''' is then scaled by a river modifier and by a capped, points-weighted average combat score.
    ''' The result never drops below a tenth of the raw points, with a minimum of 1, when any raw
    ''' points exist.
    ''' </summary>
    Function GetUnitPower(ByVal unr As Integer, ByVal Attack As Boolean, Optional ByVal AttackX As Integer = -1, Optional ByVal AttackY As Integer = -1, Optional ByVal FromDirection As Integer = -1, Optional ByVal Theater As Integer = -1, Optional ByVal IsArtilleryAttack As Boolean = False, Optional ByVal LimitCombatmod As Single = 10.0!, Optional ByVal WithoutEntrench As Boolean = False, Optional ByVal EnemyAttack As Boolean = False, Optional ByVal UseTempCoords As Boolean = False) As Integer
        Dim power As Integer = 0
        Dim i2 As Integer
        Dim i3 As Integer
        Dim i4 As Integer
        Dim i5 As Integer
        Dim i6 As Integer
        Dim i7 As Integer
        Dim totmod As Single
        Dim modpoints As Integer
        Dim totunitpoints As Integer
        Dim cr As Single
        Dim cp As Integer

        ' SFCount of -1 means the unit has no subformations, and the result is 0.
        If (game.Data.UnitObj(unr).SFCount > -1) Then
            For i2 = 0 To game.Data.UnitObj(unr).SFCount
                i3 = game.Data.UnitObj(unr).SFList(i2)
                i4 = game.Data.SFObj(i3).Type
                ' Only subformations of the requested theater count; Theater -1 means all
                ' theaters. In an artillery attack, only ranged (ArtRange > 0) or theater-2
                ' subformations take part.
                If ((game.Data.SFTypeObj(i4).Theater = Theater Or Theater = -1) _
                AndAlso ((Not IsArtilleryAttack) Or (game.Data.SFTypeObj(game.Data.SFObj(i3).Type).ArtRange > 0 Or game.Data.SFTypeObj(game.Data.SFObj(i3).Type).Theater = 2))) Then
                    i5 = game.Data.SFTypeObj(game.Data.SFObj(i3).Type).PowerPts
                    ' totunitpoints keeps the unmodified total, which is used later for the
                    ' minimum-power floor.
                    i6 = game.Data.SFObj(i3).Qty * i5
                    totunitpoints += i6

                    If (game.Data.SFTypeObj(game.Data.SFObj(i3).Type).ArtRange > 0 And IsArtilleryAttack And Attack) Then
                        i6 = i6 * CONST_ARTMULTI
                    End If
                    If (game.Data.SFTypeObj(game.Data.SFObj(i3).Type).Theater = 2 And IsArtilleryAttack And Attack) Then
                        i6 = i6 * CONST_AIRMULTI
                    End If

                    i7 = game.Data.UnitObj(unr).Regime
                    ' The subformation's people modifier is looked up against the people group of
                    ' the unit's regime.
                    i6 = i6 * game.Data.PeopleObj(game.Data.SFObj(i3).People).BattleForMod(game.Data.PeopleObj(game.Data.RegimeObj(i7).People).PeopleGroup)
                    If (game.Data.Round > 1) Then
                        ' From round 2 on, 20% of the power is fixed and 80% scales with
                        ' SupplyConsume as a percentage. For example, 100 points at SupplyConsume
                        ' 50 gives 20 + 40 = 60.
                        i6 = i6 * 0.2 + i6 * 0.8 * (game.Data.UnitObj(unr).SupplyConsume / 100)
                    End If
                    ' Morale 50 is neutral. Morale 100 doubles the power and morale 25 halves it.
                    i6 = i6 * (game.Data.SFObj(i3).Mor / 50)
                    If (game.Data.RegimeObj(game.Data.UnitObj(unr).Regime).AIHelpCombat > 0) Then
                        ' AIHelpCombat is a percentage bonus for the regime. A value of 25 adds a
                        ' quarter of the current power.
                        i6 = i6 + CInt(i6 * (game.Data.RegimeObj(game.Data.UnitObj(unr).Regime).AIHelpCombat / 100))
                    End If
                    If (Attack) Then
                        ' Readiness is applied twice when attacking, so its effect is squared. Rdn
                        ' 80 leaves 0.8 × 0.8 = 64%.
                        i6 = i6 * (game.Data.SFObj(i3).Rdn / 100)
                        i6 = i6 * (game.Data.SFObj(i3).Rdn / 100)
                    Else
                        ' In defence, 30% of the power ignores readiness. Rdn 50 gives 0.3 + 0.7 ×
                        ' 0.5 = 65%.
                        i6 = i6 * 0.3 + i6 * 0.7 * (game.Data.SFObj(i3).Rdn / 100)
                    End If


                    If (Attack And AttackX > -1) Then
                        ' The attack terrain modifier of the target hex's landscape is applied
                        ' twice, so it is squared like readiness.
                        i6 = i6 * game.Data.SFTypeObj(i4).CombatModAtt(game.Data.MapObj(0).HexObj(AttackX, AttackY).LandscapeType)
                        i6 = i6 * game.Data.SFTypeObj(i4).CombatModAtt(game.Data.MapObj(0).HexObj(AttackX, AttackY).LandscapeType)
                    Else ' defence
                        ' This branch also covers an attack without a target hex. In that case
                        ' Attack is true, so no terrain or entrenchment modifier is applied at
                        ' all.
                        If (Not WithoutEntrench And Not Attack) Then
                            ' A planned move to a different hex uses that hex's landscape DefBonus
                            ' for the subformation's unit group in place of current entrenchment,
                            ' plus the defence modifier of the destination landscape.
                            If (UseTempCoords And game.Data.UnitObj(unr).TempX > -1 And Not (game.Data.UnitObj(unr).TempX = game.Data.UnitObj(unr).X And game.Data.UnitObj(unr).TempY = game.Data.UnitObj(unr).Y)) Then
                                i6 = i6 * (1 + 1.5 * game.Data.LandscapeTypeObj(game.Data.MapObj(0).HexObj(game.Data.UnitObj(unr).TempX, game.Data.UnitObj(unr).TempY).LandscapeType).DefBonus(game.Data.SFTypeObj(game.Data.SFObj(i3).Type).UnitGroup) / 100)
                                i6 = i6 * game.Data.SFTypeObj(i4).CombatModDef(game.Data.MapObj(0).HexObj(game.Data.UnitObj(unr).TempX, game.Data.UnitObj(unr).TempY).LandscapeType)
                            Else
                                ' Entrenchment counts 1.5 times as a percentage. CurrentEntrench
                                ' 40 gives ×1.6.
                                i6 = i6 * (1 + 1.5 * game.Data.SFObj(i3).CurrentEntrench / 100)
                                i6 = i6 * game.Data.SFTypeObj(i4).CombatModDef(game.Data.MapObj(0).HexObj(game.Data.UnitObj(unr).X, game.Data.UnitObj(unr).Y).LandscapeType)
                            End If
                        End If
                    End If
                    ' Experience adds Xp/66 of the power. Xp 33 gives ×1.5.
                    i6 = (1 * i6 + (game.Data.SFObj(i3).Xp / 66) * i6)
                    cp = game.Data.UnitObj(unr).HQ
                    ' The HQ factor applies only when the unit has an HQ and only to theater-0
                    ' subformations. The factor is Gethqpow multiplied by TempCombatImprovePercent
                    ' as a percentage.
                    If (cp > -1 And game.Data.SFTypeObj(i4).Theater = 0) Then ' land units
                        i6 = i6 * (game.HandyFunctionsObj.Gethqpow(unr, True) * game.Data.UnitObj(unr).TempCombatImprovePercent / 100)
                    End If

                    If ((Attack And AttackX > -1) And Not IsArtilleryAttack) Then
                        ' For direct land attacks, each subformation's average combat score
                        ' against the target is weighted by its raw points. These sums produce the
                        ' weighted mean used after the loop.
                        totmod += CInt(GetAverageCombatScore(i4, AttackX, AttackY, IsArtilleryAttack, EnemyAttack) * (game.Data.SFObj(i3).Qty * i5))
                        modpoints += game.Data.SFObj(i3).Qty * i5
                    End If

                    ' Int truncates each subformation's share before it is added to the total.
                    power += Int(i6)
                End If
            Next i2
            If (Attack And AttackX > -1 And Not IsArtilleryAttack And FromDirection > -1) Then
                If (game.Data.MapObj(0).HexObj(AttackX, AttackY).RiverType(FromDirection) > -1) Then
                    ' The river on the attacked hex's side FromDirection scales the whole total by
                    ' GetRiverMod. This happens only for non-artillery attacks with a known
                    ' direction.
                    power = power * GetRiverMod(unr, game.Data.MapObj(0).HexObj(AttackX, AttackY).RiverType(FromDirection))
                End If
            Else
                power = power
            End If
            If (modpoints > 0) Then
                ' Weighted mean combat score, capped at LimitCombatmod. Scores of 2 on 100 points
                ' and 4 on 300 points give (200 + 1200) / 400 = 3.5.
                cr = totmod / modpoints
                If (cr > LimitCombatmod) Then
                    cr = LimitCombatmod
                End If
                power = power * cr
            End If

            If (power < 1 And totunitpoints > 0) Then
                ' Floor: a unit with raw points but a computed power below 1 still reports a tenth
                ' of its raw points, at least 1.
                power = Math.Max(1, totunitpoints / 10)
            End If
            GetUnitPower = power
        Else
            GetUnitPower = 0
        End If
    End Function
    ''' <summary>
    ''' Totals the defence power of all units now on hex (x, y). It uses the cached TempUnitPower,
    ''' or a fresh calculation when WithoutEntrench is set. With Prognosis, power is reduced for
    ''' pending artillery damage. The total is scaled down proportionally when the hex's stack
    ''' points exceed RuleVar(30).
    ''' </summary>
    Function GetCurrentDefendingPowerPointsOn(ByVal x As Integer, ByVal y As Integer, Optional ByVal Prognosis As Boolean = False, Optional ByVal WithoutEntrench As Boolean = False, Optional ByVal DontCountAir As Boolean = False) As Integer
        Dim i, i2, i3, i7, i9, i10 As Integer
        Dim p As Integer
        With game
            For i = 0 To .Data.MapObj(0).HexObj(x, y).UnitCounter
                i2 = .Data.MapObj(0).HexObj(x, y).UnitList(i)
                i10 = 0
                ' When DontCountAir is set, units with an air subformation add 0 power, but their
                ' stack points are still counted below.
                If ((Not DontCountAir) Or (Not .HandyFunctionsObj.HasUnitAirSF(i2, False, False, False))) Then
                    If WithoutEntrench Then
                        i10 = GetUnitPower(i2, False, -1, -1, -1, -1, False, , WithoutEntrench)
                    Else
                        i10 = .Data.UnitObj(i2).TempUnitPower
                        i9 = i10
                        ' i9 estimates the power with entrenchment removed. A TempUnitPower of 300
                        ' at average entrench 50 gives 300 / 1.5 = 200.
                        i9 = i9 / (1 + .HandyFunctionsObj.GetAverageEntrench(i2) / 100)
                        If (i9 <= 0) Then
                            i9 = 1
                        End If
                        If Prognosis AndAlso .Data.UnitObj(i2).TempArtDam > 0 Then
                            i7 = .Data.UnitObj(i2).TempArtDam
                            ' Entrenchment shields against the expected artillery damage at half
                            ' strength. Damage 60 at entrench 50 becomes 60 / 1.25 = 48.
                            i7 = i7 / (1 + .HandyFunctionsObj.GetAverageEntrench(i2) / 2 / 100)
                            ' Blends the entrenchment-free and entrenched power after subtracting
                            ' the damage, weighted by how large the damage is against i9. With i10
                            ' = 300, i9 = 200 and i7 = 48, the ratio is 0.24, giving (152 × 0.48 +
                            ' 252) / 1.48, which stores as 220.
                            i10 = (Math.Max(0, i9 - i7) * (i7 / i9) * 2 + Math.Max(0, i10 - i7) * 1) / (1 + 2 * (i7 / i9))
                            ' The forecast never falls below half the entrenchment-free power.
                            If (i9 * 0.5 > i10) Then
                                i10 = i9 / 2
                            End If
                        End If
                    End If
                End If
                p = p + i10
                i3 = i3 + .HandyFunctionsObj.GetUnitStackPts(i2)
            Next i
            If i3 > .Data.RuleVar(30) Then
                ' Proportional stacking penalty. A power of 900 on 15 stack points with a limit of
                ' 10 becomes Int(900 × 10 / 15) = 600.
                p = Int(p * (.Data.RuleVar(30) / i3))
            End If
            GetCurrentDefendingPowerPointsOn = p
        End With
    End Function
    ''' <summary>
    ''' Returns the power-weighted average SupplyConsume of the units on the hex. Units at 80 and 40
    ''' with powers 100 and 300 give (8000 + 12000) / 400 = 50. An empty hex returns 100.
    ''' </summary>
    Function GetAverageSupplyConsume(ByVal x As Integer, ByVal y As Integer) As Integer
        Dim i, i2, i3, i4, i5 As Integer
        With game
            For i = 0 To .Data.MapObj(0).HexObj(x, y).UnitCounter
                i2 = .Data.MapObj(0).HexObj(x, y).UnitList(i)
                i3 = GetUnitPower(i2, False, -1, -1, -1, -1, False)
                i4 = i4 + i3
                i5 = i5 + (i3 * .Data.UnitObj(i2).SupplyConsume)
            Next i
            If i4 = 0 Then
                i4 = 1
            End If
            If i5 = 0 Then
                i5 = 100
            End If
            GetAverageSupplyConsume = i5 / i4
        End With
    End Function
    ''' <summary>
    ''' Runs the same prognosis steps as GetCurrentDefendingPowerPointsOn. The value returned is the
    ''' summed stack points of every unit on the hex.
    ''' </summary>
    Function GetCurrentDefendingStackOn(ByVal x As Integer, ByVal y As Integer, Optional ByVal Prognosis As Boolean = False, Optional ByVal WithoutEntrench As Boolean = False) As Integer
        Dim i, i2, i3, i4, i7, i9, i10 As Integer
        Dim p As Integer
        With game

            For i = 0 To .Data.MapObj(0).HexObj(x, y).UnitCounter
                i2 = .Data.MapObj(0).HexObj(x, y).UnitList(i)
                i10 = GetUnitPower(i2, False, -1, -1, -1, -1, False, 10.0!, WithoutEntrench)
                i9 = i10
                i9 = i9 / (1 + .HandyFunctionsObj.GetAverageEntrench(i2) / 100)
                If (i9 <= 1) Then
                    i9 = 1
                End If
                If (Prognosis AndAlso .Data.UnitObj(i2).TempArtDam > 0) Then
                    i7 = .Data.UnitObj(i2).TempArtDam
                    If (i7 > 80) Then
                        i7 = i7
                    End If
                    i7 = i7 / (1 + .HandyFunctionsObj.GetAverageEntrench(i2) / 2 / 100)
                    i10 = (Math.Max(0, i9 - i7) * (i7 / i9) * 2 + Math.Max(0, i10 - i7) * 1) / (1 + 2 * (i7 / i9))
                    If (i9 * 0.5 > i10) Then
                        i10 = i9 / 2
                    End If
                End If
                p = p + i10
                i3 = i3 + .HandyFunctionsObj.GetUnitStackPts(i2)
            Next i
            GetCurrentDefendingStackOn = i3
        End With
    End Function
    ''' <summary>
    ''' Expresses the doubled pending artillery damage of the hex's units as a percentage of their
    ''' freshly calculated defence power, capped at 160. Damage 30 against power 300 gives 100 × 60
    ''' / 300 = 20. Without Prognosis, no damage is counted and the result is 0.
    ''' </summary>
    Function GetCurrentDefendingPowerPointstempdampercent(ByVal x As Integer, ByVal y As Integer, Optional ByVal Prognosis As Boolean = False) As Integer
        Dim i, i2, i3, i4, i5 As Integer
        Dim p As Integer
        With game
            For i = 0 To .Data.MapObj(0).HexObj(x, y).UnitCounter
                i2 = .Data.MapObj(0).HexObj(x, y).UnitList(i)
                i3 = GetUnitPower(i2, False, -1, -1, -1, -1, False)
                i4 = 0
                If Prognosis AndAlso .Data.UnitObj(i2).TempArtDam > 0 Then
                    i4 = .Data.UnitObj(i2).TempArtDam * 2
                End If
                p = p + i3
                i5 = i5 + i4
            Next i
            If (p = 0) Then
                GetCurrentDefendingPowerPointstempdampercent = 0
                Exit Function
            End If
            GetCurrentDefendingPowerPointstempdampercent = 100 * (i5 / p)
            If (GetCurrentDefendingPowerPointstempdampercent > 160) Then
                GetCurrentDefendingPowerPointstempdampercent = 160
            End If
        End With
    End Function
    ''' <summary>
    ''' Sums GetPowerPtsAbsolute for existing units (PreDef -1) that belong to OpGroup, are owned by
    ''' the regime whose turn it is, and are planned to end on (x, y). The function's return
    ''' variable starts at 0 and holds the running sum.
    ''' </summary>
    Function GetPrognosedDefendingPowerPointsOnOnlyPower(ByVal x As Integer, ByVal y As Integer) As Integer
        Dim i As Integer
        Dim p, ups As Integer

        With game
            For i = 0 To .Data.UnitCounter
                If (.Data.UnitObj(i).PreDef = -1 AndAlso (.Data.UnitObj(i).TempX = x And .Data.UnitObj(i).TempY = y) _
                    AndAlso (.Data.UnitObj(i).AIGroup = OpGroup And GetRegime(.Data.UnitObj(i).Regime) = GetGameDataTurn())) Then
                    p = i
                    ups = .HandyFunctionsObj.GetPowerPtsAbsolute(p, False, True)
                    GetPrognosedDefendingPowerPointsOnOnlyPower = GetPrognosedDefendingPowerPointsOnOnlyPower + ups
                End If
            Next i
        End With
    End Function
    ''' <summary>
    ''' Same sum as the prognosed variant, but by actual position, with no group or regime filter.
    ''' </summary>
    Function GetRealDefendingPowerPointsOnOnlyPower(ByVal x As Integer, ByVal y As Integer) As Integer
        Dim i As Integer
        Dim p, ups As Integer

        With game
            For i = 0 To .Data.UnitCounter
                If (.Data.UnitObj(i).PreDef = -1 AndAlso (.Data.UnitObj(i).X = x And .Data.UnitObj(i).Y = y)) Then
                    p = i
                    ups = .HandyFunctionsObj.GetPowerPtsAbsolute(p, False, True)
                    GetRealDefendingPowerPointsOnOnlyPower = GetRealDefendingPowerPointsOnOnlyPower + ups
                End If
            Next i
        End With
    End Function
    ''' <summary>
    ''' Sums planned defence power for units whose TempX/TempY is (x, y), optionally restricted to
    ''' OpGroup or to a single unit. Each unit's power gets its division bonus percentage. When
    ''' stacking applies, only 66% of the total is scaled by the stack limit, so overstacking costs
    ''' less than in the current-hex version. For example, 900 power on 15 stack points with a limit
    ''' of 10 gives roughly 297 + 396 = 693.
    ''' </summary>
    Function GetPrognosedDefendingPowerPointsOn(ByVal x As Integer, ByVal y As Integer, Optional ByVal WithStack As Boolean = True, Optional ByVal OnlyOpGroup As Boolean = False, Optional ByVal OnlyUnit As Integer = -1, Optional ByVal CounterAttack As Boolean = False) As Integer
        Dim i As Integer
        Dim p, c As Integer

        With game
            For i = 0 To .Data.UnitCounter
                If (.Data.UnitObj(i).PreDef = -1 AndAlso (.Data.UnitObj(i).TempX = x And .Data.UnitObj(i).TempY = y) AndAlso ((Not OnlyOpGroup) Or .Data.UnitObj(i).AIGroup = OpGroup) AndAlso ((OnlyUnit = -1) Or (OnlyUnit = i))) Then
                    If CounterAttack And .Data.UnitObj(i).TempX > -1 Then
                        ' In a counterattack forecast, power is recalculated with UseTempCoords so
                        ' that the destination terrain replaces current entrenchment.
                        p = GetUnitPower(i, False, , , , , , , , , True)
                    Else
                        p = .Data.UnitObj(i).TempUnitPower
                    End If
                    p = p * ((100 + .HandyFunctionsObj.GetDivBonusPrognosis(i)) / 100)
                    GetPrognosedDefendingPowerPointsOn = GetPrognosedDefendingPowerPointsOn + p
                    c = c + .HandyFunctionsObj.GetUnitStackPts(i)
                End If
            Next i
            If (c > .Data.RuleVar(30) And WithStack) Then
                GetPrognosedDefendingPowerPointsOn = Int(GetPrognosedDefendingPowerPointsOn * 0.33) + Int(GetPrognosedDefendingPowerPointsOn * 0.66 * (.Data.RuleVar(30) / c))
            End If
        End With
    End Function
    ''' <summary>
    ''' Combines two groups of current-turn units for hex (x, y): those planned to move there, and
    ''' those with no plan (TempX -1) that already stand there. Candidates come first from the move
    ''' matrix list and then from the hex's own unit list. The same division bonus and 33/66
    ''' stacking rule as GetPrognosedDefendingPowerPointsOn apply.
    ''' </summary>
    Function GetPrognosedAndRealDefendingPowerPointsOn(ByVal x As Integer, ByVal y As Integer, Optional ByVal WithStack As Boolean = True, Optional ByVal CounterAttack As Boolean = False) As Integer
        Dim i, i2, i3 As Integer
        Dim p, c As Integer
        Dim p2 As Integer

        With game
            For i = 0 To MoveMatrixCounter
                i2 = MoveMatrixUnit(i)
                If (.Data.UnitObj(i2).PreDef = -1 AndAlso GetRegime(.Data.UnitObj(i2).Regime) = GetGameDataTurn()) Then
                    If (.Data.UnitObj(i2).TempX = x And .Data.UnitObj(i2).TempY = y) Then
                        Dim tmp As Integer
                        tmp = i2
                        If CounterAttack And .Data.UnitObj(i2).TempX > -1 Then
                            p2 = GetUnitPower(i2, False, , , , , , , , , True)
                        Else
                            p2 = .Data.UnitObj(i2).TempUnitPower
                        End If
                        p2 = p2 * ((100 + .HandyFunctionsObj.GetDivBonusPrognosis(i2)) / 100)
                        p = p + p2
                        c = c + .HandyFunctionsObj.GetUnitStackPts(i2)
                    ElseIf (.Data.UnitObj(i2).TempX = -1 AndAlso (.Data.UnitObj(i2).X = x And .Data.UnitObj(i2).Y = y)) Then
                        Dim tmp As Integer
                        tmp = i2
                        If CounterAttack And .Data.UnitObj(i2).TempX > -1 Then
                            p2 = GetUnitPower(i2, False, , , , , , , , , True)
                        Else
                            p2 = .Data.UnitObj(i2).TempUnitPower
                        End If
                        p2 = p2 * ((100 + .HandyFunctionsObj.GetDivBonusPrognosis(i2)) / 100)
                        p = p + p2
                        c = c + .HandyFunctionsObj.GetUnitStackPts(i2)
                    End If
                End If
            Next i
            ' Units taken from the hex list always use cached TempUnitPower; CounterAttack does
            ' not affect them.
            For i = 0 To .Data.MapObj(0).HexObj(x, y).UnitCounter
                i2 = .Data.MapObj(0).HexObj(x, y).UnitList(i)
                If (.Data.UnitObj(i2).PreDef = -1 AndAlso GetRegime(.Data.UnitObj(i2).Regime) = GetGameDataTurn()) Then
                    If (.Data.UnitObj(i2).TempX = x And .Data.UnitObj(i2).TempY = y) Then
                        Dim tmp As Integer
                        tmp = i2
                        p2 = .Data.UnitObj(tmp).TempUnitPower
                        p2 = p2 * ((100 + .HandyFunctionsObj.GetDivBonusPrognosis(tmp)) / 100)
                        p = p + p2
                        c = c + .HandyFunctionsObj.GetUnitStackPts(tmp)
                    ElseIf (.Data.UnitObj(i2).TempX = -1 AndAlso (.Data.UnitObj(i2).X = x And .Data.UnitObj(i2).Y = y)) Then
                        Dim tmp As Integer
                        tmp = i2
                        p2 = .Data.UnitObj(tmp).TempUnitPower
                        p2 = p2 * ((100 + .HandyFunctionsObj.GetDivBonusPrognosis(tmp)) / 100)
                        p = p + p2
                        c = c + .HandyFunctionsObj.GetUnitStackPts(tmp)
                    End If
                End If
            Next i
            If (c > .Data.RuleVar(30) And WithStack) Then
                p = Int(p * 0.33) + Int(p * 0.66 * (.Data.RuleVar(30) / c))
            End If
            GetPrognosedAndRealDefendingPowerPointsOn = p
        End With
    End Function
    ''' <summary>
    ''' Returns the points-weighted average of (1 − AttackPenalty) over the unit's subformations for
    ''' river type riv. For example, 100 points with penalty 0.5 and 100 points with penalty 0.2
    ''' give (50 + 80) / 200 = 0.65.
    ''' </summary>
    Function GetRiverMod(ByVal unr As Integer, ByVal riv As Integer) As Single
        Dim i2, i3, i4, i5 As Integer
        Dim modi As Single
        Dim g As Single
        Dim ug As Integer
        For i2 = 0 To game.Data.UnitObj(unr).SFCount
            i3 = game.Data.UnitObj(unr).SFList(i2)
            ug = game.Data.SFTypeObj(game.Data.SFObj(i3).Type).UnitGroup
            modi = 1.0! - game.Data.RiverTypeObj(riv).AttackPenalty(ug)
            g = g + (modi * game.Data.SFObj(i3).Qty * game.Data.SFTypeObj(game.Data.SFObj(i3).Type).PowerPts)
            i5 = i5 + (game.Data.SFObj(i3).Qty * game.Data.SFTypeObj(game.Data.SFObj(i3).Type).PowerPts)
        Next i2
        modi = g / i5
        GetRiverMod = modi
    End Function
    ''' <summary>
    ''' Forecasts the total enemy land attack power that could strike hex (x, y). With UseTempCoord,
    ''' enemies standing on their planned TempX/TempY in one of the six neighbours count when
    ''' readiness covers the EnemyMatrix cost; their side index r − 1 gives the river direction.
    ''' Otherwise, every EnemyMatrix entry that can reach the hex counts. The sum then gets the
    ''' concentric bonus and a stacking penalty.
    ''' </summary>
    Function GetPrognosedEnemyLandAttackPowerPointsOn(ByVal x As Integer, ByVal y As Integer, Optional ByVal UseTempCoord As Boolean = False, Optional ByVal OptimisticStack As Boolean = False) As Integer
        Dim r As Integer
        Dim i As Integer
        Dim j As Integer
        Dim c As Integer
        Dim xy As Coordinate
        Dim c2 As Coordinate
        Dim d, m As Integer
        Dim stackpower As Integer
        Dim p As Integer
        Dim h As New UnitList

        If x = -1 Or y = -1 Or x > game.Data.MapObj(0).MapWidth Or y > game.Data.MapObj(0).MapHeight Then
            Exit Function ' prevents border check failure endless loop
        End If
        c = 0
        If UseTempCoord Then
            ' Considers only units of other regimes that have an EnemyMatrix slot.
            For j = 0 To game.Data.UnitCounter
                If (game.Data.UnitObj(j).PreDef = -1 AndAlso (GetRegime(game.Data.UnitObj(j).Regime) <> GetGameDataTurn() And game.Data.UnitObj(j).TempSlot > -1)) Then
                    xy.x = game.Data.UnitObj(j).TempX
                    xy.y = game.Data.UnitObj(j).TempY
                    If (xy.x > -1 And xy.y > -1) Then
                        r = 1
                        Do
                            c2 = game.HandyFunctionsObj.HexNeighbour(x, y, 0, r)
                            If c2.onmap AndAlso (xy.x = c2.x And xy.y = c2.y AndAlso game.HandyFunctionsObj.GetAverageRdn(j) - EnemyMatrix(game.Data.UnitObj(j).TempSlot, x, y) >= 0) Then
                                ' Attack power here caps the combat-score average at 5, not the
                                ' default 10.
                                m = GetUnitPower(j, True, x, y, r - 1, , , 5!, , True)
                                stackpower += game.HandyFunctionsObj.GetUnitStackPts(j)
                                c = c + m
                                h.add(j, -1)
                            End If
                            r += 1
                        Loop Until r > 6
                    End If
                End If
            Next j
        Else
            For i = 1 To EnemyMatrixCounter
                j = EnemyMatrixUnit(i)
                If game.HandyFunctionsObj.GetAverageRdn(j) - EnemyMatrix(i, x, y) >= 0 Then
                    ' In this branch r is still 0, so FromDirection is −1 and no river modifier is
                    ' applied.
                    m = GetUnitPower(j, True, x, y, r - 1, , , 10!, , True)
                    stackpower += game.HandyFunctionsObj.GetUnitStackPts(j)
                    ' Side effect: writes the EnemyMatrix origin hex into the enemy unit's
                    ' TempX/TempY.
                    game.Data.UnitObj(j).TempX = EnemyMatrixCameFrom(i, x, y).x
                    game.Data.UnitObj(j).TempY = EnemyMatrixCameFrom(i, x, y).y
                    c = c + m
                    h.add(j, -1)
                End If
            Next i
        End If
        If c > 0 Then
            ' The concentric bonus and max attack stack helpers read the target hex and
            ' participating units from EditObj. TargetX/TargetY are reset afterwards, but
            ' OrderX/OrderY and TempUnitList keep these values.
            game.EditObj.OrderX = x
            game.EditObj.OrderY = y
            game.EditObj.TargetX = x
            game.EditObj.TargetY = y
            game.EditObj.TempUnitList = h
            c = c * game.HandyFunctionsObj.GetConcentricBonus2Prognosis
            m = game.HandyFunctionsObj.maxAttackStackPrognosis
            game.EditObj.TargetX = -1
            game.EditObj.TargetY = -1
            If stackpower > m Then
                If Not OptimisticStack Then
                    ' Pessimistic stacking: 25% stays full and 75% is scaled by limit/stack. A
                    ' power of 1000 on 20 stack points with a limit of 10 gives 250 + 375 = 625.
                    c = 0.25 * c + 0.75 * CInt(c * (m / stackpower))
                Else
                    'optimistic
                    m *= 2
                    If stackpower > m Then
                        c = 0.33 * c + 0.66 * CInt(c * (m / stackpower))
                    End If
                End If
            End If
        End If
        GetPrognosedEnemyLandAttackPowerPointsOn = c
    End Function
    ''' <summary>
    ''' Uses the same enemy selection as GetPrognosedEnemyLandAttackPowerPointsOn, but returns only
    ''' the summed stack points. It has no side effects on unit coordinates.
    ''' </summary>
    Function GetPrognosedEnemyStackPointsOn(ByVal x As Integer, ByVal y As Integer, Optional ByVal UseTempCoord As Boolean = False, Optional ByVal OptimisticStack As Boolean = False) As Integer
        Dim r As Integer
        Dim i As Integer
        Dim j As Integer
        Dim c As Integer
        Dim xy As Coordinate
        Dim c2 As Coordinate
        Dim d, m As Integer
        Dim stackpower As Integer
        Dim p As Integer
        Dim h As New UnitList

        If x = -1 Or y = -1 Or x > game.Data.MapObj(0).MapWidth Or y > game.Data.MapObj(0).MapHeight Then
            Exit Function ' prevents border check failure endless loop
        End If
        c = 0
        If UseTempCoord Then
            For j = 0 To game.Data.UnitCounter
                If (game.Data.UnitObj(j).PreDef = -1 AndAlso (GetRegime(game.Data.UnitObj(j).Regime) <> GetGameDataTurn() And game.Data.UnitObj(j).TempSlot > -1)) Then
                    xy.x = game.Data.UnitObj(j).TempX
                    xy.y = game.Data.UnitObj(j).TempY
                    If (xy.x > -1 And xy.y > -1) Then
                        r = 1
                        Do
                            c2 = game.HandyFunctionsObj.HexNeighbour(x, y, 0, r)
                            If c2.onmap AndAlso (xy.x = c2.x And xy.y = c2.y AndAlso game.HandyFunctionsObj.GetAverageRdn(j) - EnemyMatrix(game.Data.UnitObj(j).TempSlot, x, y) >= 0) Then
                                stackpower += game.HandyFunctionsObj.GetUnitStackPts(j)
                            End If
                            r += 1
                        Loop Until r > 6
                    End If
                End If
            Next j
        Else
            For i = 1 To EnemyMatrixCounter
                j = EnemyMatrixUnit(i)
                If game.HandyFunctionsObj.GetAverageRdn(j) - EnemyMatrix(i, x, y) >= 0 Then
                    stackpower += game.HandyFunctionsObj.GetUnitStackPts(j)
                End If
            Next i
        End If
        GetPrognosedEnemyStackPointsOn = stackpower
    End Function
    ''' <summary>
    ''' Returns the points-weighted percentage of the unit's subformations that fill the given AI
    ''' role, each counted at its AIRoleScore percentage. For example, 60 points with score 50 plus
    ''' 40 points with score 0 give 30 / 100 = 30%. A unit with no points returns 0.
    ''' </summary>
    Function GetAIRolePercent(ByVal unr As Integer, ByVal rolenr As Integer) As Integer
        Dim i, i2, i3, i4, p, t As Integer
        For i2 = 0 To game.Data.UnitObj(unr).SFCount
            i3 = game.Data.UnitObj(unr).SFList(i2)
            i4 = game.Data.SFObj(i3).Type
            t = t + game.Data.SFObj(i3).Qty * game.Data.SFTypeObj(i4).PowerPts
            If (game.Data.SFTypeObj(i4).AIRoleScore(rolenr) > 0) Then
                p = p + CInt(game.Data.SFObj(i3).Qty * game.Data.SFTypeObj(i4).PowerPts * (game.Data.SFTypeObj(i4).AIRoleScore(rolenr) / 100))
            End If
        Next i2
        If t = 0 Then
            GetAIRolePercent = 0
            Exit Function
        End If
        GetAIRolePercent = Int((100 * p) / t)
    End Function

    ''' <summary>
    ''' Percentage of the unit's raw points (Qty × PowerPts) whose subformation type has
    ''' ReinforcementType rolenr. A unit with no points returns 0.
    ''' </summary>
    Function GetReinforcementTypePercent(ByVal unr As Integer, ByVal rolenr As Integer) As Integer
        Dim i, i2, i3, i4, p, t As Integer
        For i2 = 0 To game.Data.UnitObj(unr).SFCount
            i3 = game.Data.UnitObj(unr).SFList(i2)
            i4 = game.Data.SFObj(i3).Type
            t = t + game.Data.SFObj(i3).Qty * game.Data.SFTypeObj(i4).PowerPts
            If (game.Data.SFTypeObj(i4).ReinforcementType = rolenr) Then
                p = p + game.Data.SFObj(i3).Qty * game.Data.SFTypeObj(i4).PowerPts
            End If
        Next i2
        If t = 0 Then
            GetReinforcementTypePercent = 0
            Exit Function
        End If
        GetReinforcementTypePercent = Int((100 * p) / t)
    End Function
    ''' <summary>
    ''' Forecasts the attack power OpGroup can bring against hex (x, y) from its six neighbours. It
    ''' counts non-HQ move-matrix units planned onto a neighbour with TempCategory 1 and belonging
    ''' to this hex's marker. Each must pass a readiness test and have enough AP left to enter the
    ''' target. Power can be reduced for remaining AP or raised for containment. It then gets the
    ''' concentric and division bonuses and a stacking penalty that is softened by CorpsTopRatio.
    ''' </summary>
    Function GetPrognosedLandAttackPowerPointsOn(ByVal x As Integer, ByVal y As Integer, Optional ByVal AdjustedForAp As Boolean = False, Optional ByVal FullAp As Boolean = False, Optional ByVal ForContainment As Boolean = False) As Integer
        Dim r As Integer
        Dim i As Integer
        Dim j As Integer
        Dim c As Integer
        Dim xy As Coordinate
        Dim d, m As Integer
        Dim stackpower As Integer
        Dim p As Integer
        Dim enemypower As Integer
        Dim h As New UnitList
        Dim md As Single
        Dim cm As Integer

        For r = 1 To 6
            xy = game.HandyFunctionsObj.HexNeighbour(x, y, 0, r)
            If xy.onmap Then
                For i = 1 To MoveMatrixCounter
                    j = MoveMatrixUnit(i)
                    If ((game.Data.UnitObj(j).TempX = xy.x And game.Data.UnitObj(j).TempY = xy.y) AndAlso (IsUnitPartOfMarker(j, x, y) And game.Data.UnitObj(j).TempSlot > -1 And game.Data.UnitObj(j).TempCategory = 1) AndAlso (game.Data.UnitObj(j).AIGroup = OpGroup And Not game.Data.UnitObj(j).IsHQ)) Then
                        ' md is the regime's AIConservative value, forced to 1 under RuleVar(813)
                        ' 0 or 2.
                        md = game.Data.RegimeObj(GetGameDataTurn).AIConservative
                        If game.Data.RuleVar(813) = 0 Or game.Data.RuleVar(813) = 2 Then
                            md = 1
                        End If
                        ' Readiness threshold is 70 × (1 + min(1, md)) / 2: 70 when md is 1, 35
                        ' when md is 0. Units with SupplyIn 0 skip the test.
                        If game.HandyFunctionsObj.GetAverageRdn(j) >= 70 * ((1 + Math.Min(1, md)) / 2) Or game.Data.UnitObj(j).SupplyIn = 0 Then
                            If Not FullAp Then
                                ' AP left after reaching the neighbour: lowest AP minus the
                                ' MoveMatrix cost there. With FullAp, SupplyConsume is used
                                ' instead.
                                d = game.HandyFunctionsObj.GetLowestAp(j, False) - MoveMatrix(game.Data.UnitObj(j).TempSlot, xy.x, xy.y)
                            Else
                                d = game.Data.UnitObj(j).SupplyConsume
                            End If
                            ' AP cost of stepping from the neighbour into the target hex. The unit
                            ' counts only if d covers it.
                            cm = game.HandyFunctionsObj.MoveApCostPreview(j, xy.x, xy.y, 0, x, y, 0, True, False, False, False, False, False, False, False, -1, 0)
                            If d >= cm Then
                                m = GetUnitPower(j, True, x, y, r - 1, , , 10!)
                                stackpower = stackpower + game.HandyFunctionsObj.GetUnitStackPts(j)
                                If AdjustedForAp Then
                                    p = d
                                    ' With AdjustedForAp, 25 AP is treated as spent. 25 or less
                                    ' left gives 0, and 50 left keeps (50 − 25) / 50 = half.
                                    If p <= 25 Then
                                        m = 0
                                    Else
                                        m = m * ((p - 25) / p)
                                    End If
                                End If
                                ' For containment, units with SupplyConsume above 0 but SupplyIn
                                ' below a quarter of SupplyInReq have their power multiplied by
                                ' ROLEARMOUR (10).
                                If ForContainment AndAlso game.Data.UnitObj(j).SupplyConsume > 0 AndAlso game.Data.UnitObj(j).SupplyIn < game.Data.UnitObj(j).SupplyInReq * 0.25 Then
                                    m = m * ROLEARMOUR
                                End If
                                c = c + m
                                h.add(j, -1)
                            End If
                        End If
                    End If
                Next i
            End If
        Next r
        If c > 0 Then
            ' EditObj receives the target and the attacking units for the prognosis helpers. Only
            ' TargetX/TargetY are cleared afterwards.
            game.EditObj.OrderX = x
            game.EditObj.OrderY = y
            game.EditObj.TargetX = x
            game.EditObj.TargetY = y
            game.EditObj.TempUnitList = h
            c = c * game.HandyFunctionsObj.GetConcentricBonus2Prognosis
            c = c * ((100 + game.HandyFunctionsObj.GetDivBonusForAttackPrognosis(x, y)) / 100)
            d = game.HandyFunctionsObj.maxAttackStackPrognosis
            game.EditObj.TargetX = -1
            game.EditObj.TargetY = -1
            ' Stack points already in battle on the target hex this turn are added before the
            ' stacking comparison.
            stackpower = stackpower + game.Data.MapObj(0).HexObj(x, y).BattleStack(game.Data.Turn)
            If stackpower > d Then
                ' A higher CorpsTopRatio keeps more power unscaled, from 70% above 9 down to 20%
                ' at 1.5 or less. For example, a power of 1000 on 20 stack points with a limit of
                ' 10 and a ratio of 2.5 gives 300 + 0.7 × 500 = 650.
                If (CorpsTopRatio(OpGroup) > 9) Then
                    c = 0.7 * c + 0.3 * (c * (d / stackpower))
                ElseIf (CorpsTopRatio(OpGroup) > 6) Then
                    c = 0.6 * c + 0.4 * (c * (d / stackpower))
                ElseIf (CorpsTopRatio(OpGroup) > 4) Then
                    c = 0.5 * c + 0.5 * (c * (d / stackpower))
                ElseIf (CorpsTopRatio(OpGroup) > 3) Then 'old high ratio
                    c = 0.4 * c + 0.6 * (c * (d / stackpower))
                ElseIf (CorpsTopRatio(OpGroup) > 2) Then
                    c = 0.3 * c + 0.7 * (c * (d / stackpower))
                ElseIf (CorpsTopRatio(OpGroup) > 1.5) Then
                    c = 0.25 * c + 0.75 * (c * (d / stackpower))
                Else 'old standard ratio
                    c = 0.2 * c + 0.8 * (c * (d / stackpower))
                End If
            End If
        End If
        GetPrognosedLandAttackPowerPointsOn = c
    End Function
End Class
