Option Strict Off
Option Explicit On

Partial Public Class NewAIClass
    ''' <summary>
    ''' Walks the six hexes adjacent to the target and logs every non-HQ land unit of OpGroup
    ''' forecast there that could still step into the target, with its remaining AP. Only the log
    ''' line leaves the method.
    ''' </summary>
    Sub GetPrognosedLandUnitOn(ByVal x As Integer, ByVal y As Integer)
        Dim hx As Coordinate
        Dim unr As Integer
        Dim i As Integer
        Dim mba As Single
        Dim apleft As Integer
        Dim apcost As Integer
        Dim landatk As Integer
        Dim j2 As Integer
        Dim AddList As New UnitList
        Dim temps As String
        Dim gap As Integer
        Dim unitpower As Integer
        temps = "PARTICIPANTS: "
        ' gap runs from 1 to 6 and picks one neighbour per pass, so each adjacent hex is scanned
        ' once and neighbours off the map are skipped.
        gap = 1
        Do
            hx = game.HandyFunctionsObj.HexNeighbour(x, y, 0, gap)
            If hx.onmap Then
                For i = 0 To game.Data.UnitCounter
                    ' Only units whose PreDef is -1 are considered.
                    If game.Data.UnitObj(i).PreDef = -1 Then
                        ' Uses the forecast position (TempX, TempY), so a unit counts if its
                        ' planned move ends next to the target. It must also be marked for this
                        ' target by IsUnitPartOfMarker, hold a TempSlot and be of TempCategory 1.
                        If game.Data.UnitObj(i).TempX = hx.x And game.Data.UnitObj(i).TempY = hx.y And IsUnitPartOfMarker(i, x, y) And game.Data.UnitObj(i).TempSlot > -1 And game.Data.UnitObj(i).TempCategory = 1 Then
                            If game.Data.UnitObj(i).AIGroup = OpGroup And game.Data.UnitObj(i).IsHQ = False Then
                                ' mba sets the readiness bar. It is the regime's AIConservative
                                ' value, but becomes 1 whenever rule variable 813 is 0 or 2.
                                mba = game.Data.RegimeObj(GetGameDataTurn()).AIConservative
                                If game.Data.RuleVar(813) = 0 Or game.Data.RuleVar(813) = 2 Then mba = 1
                                ' The readiness bar is 70 × (1 + min(1, mba)) / 2, so mba 1 gives
                                ' 70, mba 0 gives 35 and mba 0.5 gives 52.5. A unit with SupplyIn
                                ' 0 passes whatever its readiness.
                                If game.HandyFunctionsObj.GetAverageRdn(i) >= 70 * ((1 + Math.Min(1, mba)) / 2) Or game.Data.UnitObj(i).SupplyIn = 0 Then
                                    ' AP left after the forecast move. For example, a lowest AP of
                                    ' 60 and a MoveMatrix entry of 25 leave 35.
                                    apleft = game.HandyFunctionsObj.GetLowestAp(i, False) - MoveMatrix(game.Data.UnitObj(i).TempSlot, hx.x, hx.y)
                                    ' Cost of the final step from the forecast hex into the
                                    ' target, priced with the MoveApCostPreview3 variant.
                                    apcost = game.HandyFunctionsObj.MoveApCostPreview3(i, hx.x, hx.y, 0, x, y, 0, True, False, False, False, False, False, False, False, -1, 0, Nothing, 9999)
                                    ' The test is strictly greater, so a step costing exactly the
                                    ' AP left is not logged.
                                    If apleft > apcost Then
                                        unitpower = GetUnitPower(i, True, x, y, gap - 1, -1, False, 10, False, False, False)
                                        landatk += game.HandyFunctionsObj.GetUnitStackPts(i)
                                        ' Str puts a leading space before positive numbers, so
                                        ' entries appear as "Name ( 35ap), ".
                                        temps += game.Data.UnitObj(i).Name & " (" & Str(apleft) & "ap), "
                                        j2 += unitpower
                                        AddList.add(i, -1)
                                    End If
                                End If
                            End If
                        End If
                    End If
                Next
            End If
            gap += 1
        Loop Until gap > 6
        ' Written once after all six hexes, keeping the trailing comma after the last name. With
        ' no participant, the log holds just the prefix.
        AddLog(temps)
    End Sub
    ''' <summary>
    ''' Returns a Coordinate used as a pair. x is the stack points of the forecast land attackers
    ''' plus the stack already recorded in the target hex this turn. y is the stack limit
    ''' maxAttackStackPrognosis gives for these attackers.
    ''' </summary>
    Function GetPrognosedLandAttackStackOn(ByVal x As Integer, ByVal y As Integer, Optional ByVal AdjustedForAp As Boolean = False, Optional ByVal FullAp As Boolean = False, Optional ByVal ForContainment As Boolean = False) As Coordinate
        Dim hx As Coordinate
        Dim unr As Integer
        Dim i As Integer
        Dim mba As Single
        Dim apleft As Integer
        Dim apcost As Integer
        Dim landatk As Integer
        Dim j2 As Integer
        Dim AddList As New UnitList
        Dim gap As Integer
        Dim unitpower As Integer
        Dim MaxAp As Integer

        gap = 1
        Do
            hx = game.HandyFunctionsObj.HexNeighbour(x, y, 0, gap)
            If hx.onmap Then
                For i = 0 To game.Data.UnitCounter    'collect attackers
                    If game.Data.UnitObj(i).PreDef = -1 Then
                        If game.Data.UnitObj(i).TempX = hx.x And game.Data.UnitObj(i).TempY = hx.y And IsUnitPartOfMarker(i, x, y) And game.Data.UnitObj(i).TempSlot > -1 And game.Data.UnitObj(i).TempCategory = 1 Then
                            If game.Data.UnitObj(i).AIGroup = OpGroup And game.Data.UnitObj(i).IsHQ = False Then
                                mba = game.Data.RegimeObj(GetGameDataTurn()).AIConservative
                                If game.Data.RuleVar(813) = 0 Or game.Data.RuleVar(813) = 2 Then mba = 1
                                If game.HandyFunctionsObj.GetAverageRdn(i) >= 70 * ((1 + Math.Min(1, mba)) / 2) Or game.Data.UnitObj(i).SupplyIn = 0 Then
                                    ' FullAp takes the unit's SupplyConsume value as its AP
                                    ' budget, instead of its lowest AP minus the forecast move
                                    ' cost.
                                    If FullAp = False Then
                                        apleft = game.HandyFunctionsObj.GetLowestAp(i, False) - MoveMatrix(game.Data.UnitObj(i).TempSlot, hx.x, hx.y)
                                    Else
                                        apleft = game.Data.UnitObj(i).SupplyConsume
                                    End If
                                    ' The step is priced from the forecast hex into the target
                                    ' with MoveApCostPreview. Unlike the log routine, a unit
                                    ' qualifies when the AP left equals the cost.
                                    apcost = game.HandyFunctionsObj.MoveApCostPreview(i, hx.x, hx.y, 0, x, y, 0, True, False, False, False, False, False, False, False, -1, 0)
                                    If apleft >= apcost Then
                                        ' gap - 1 is passed, running from 0 to 5 for the six
                                        ' neighbours the unit may attack from.
                                        unitpower = GetUnitPower(i, True, x, y, gap - 1, -1, False, 10, False, False, False)
                                        ' Stack points are counted for every qualifying unit,
                                        ' before any AP or containment scaling of its power.
                                        landatk += game.HandyFunctionsObj.GetUnitStackPts(i)
                                        If AdjustedForAp = True Then
                                            MaxAp = game.HandyFunctionsObj.GetLowestAp(i, False)
                                            ' Power keeps only the share of AP above 25. A lowest
                                            ' AP of 100 keeps 75 percent, so power 40 becomes 30.
                                            ' An AP of 50 keeps half, and 25 or less gives 0.
                                            If MaxAp <= 25 Then
                                                unitpower = 0
                                            Else
                                                unitpower = unitpower * ((MaxAp - 25) / MaxAp)
                                            End If
                                        End If
                                        If ForContainment = True Then
                                            ' Applies only to units that consume supply and
                                            ' received under a quarter of their need. With
                                            ' SupplyInReq 40, a SupplyIn of 9 (below 10)
                                            ' multiplies power by 10, while a SupplyIn of 10 does
                                            ' not.
                                            If game.Data.UnitObj(i).SupplyConsume > 0 Then
                                                If game.Data.UnitObj(i).SupplyIn < game.Data.UnitObj(i).SupplyInReq * 0.25 Then
                                                    unitpower *= ROLEARMOUR
                                                End If
                                            End If
                                        End If
                                        j2 += unitpower
                                        AddList.add(i, -1)
                                    End If
                                End If
                            End If
                        End If
                    End If
                Next
            End If
            gap += 1
        Loop Until gap > 6
        ' maxAttackStackPrognosis takes no arguments, so the target and the participant list are
        ' handed over through EditObj first. Both stay set after the call.
        game.EditObj.TargetX = x
        game.EditObj.TargetY = y
        game.EditObj.TempUnitList = AddList
        unitpower = game.HandyFunctionsObj.maxAttackStackPrognosis()
        ' Stack already committed against this hex in the current turn is added to the attackers'
        ' own stack points.
        landatk += game.Data.MapObj(0).HexObj(x, y).BattleStack(game.Data.Turn)
        ' Reuses hx as the result holder, overwriting the last neighbour coordinate.
        hx.x = landatk
        hx.y = unitpower
        Return hx
    End Function
    ''' <summary>
    ''' Sums the air power OpGroup could bring to the target from forecast positions. It then limits
    ''' that power by stacking and, where FighterMatrix marks the target, by fighter cover. The
    ''' participants are left in EditObj.TempUnitList.
    ''' </summary>
    Function GetPrognosedAirAttackPowerPointsOn(ByVal x As Integer, ByVal y As Integer, Optional ByVal AdjustedForAp As Boolean = False, Optional ByVal FullAp As Boolean = False, Optional ByVal ForContainment As Boolean = False) As Integer
        Dim mba As Single
        Dim DefChance As Integer
        Dim i As Integer
        Dim unr As Integer
        Dim apleft As Integer
        Dim apcost As Integer
        Dim airatk As Integer
        Dim airdef As Integer
        Dim j2 As Integer
        Dim AddList As New UnitList
        Dim maxap As Integer
        Dim unitpower As Integer
        Dim MinSpeed As Integer
        Dim airspeed As Integer
        Dim fighters As Integer
        Dim bombers As Integer
        ' Only units listed in MoveMatrixUnit are considered, starting from index 1.
        For i = 1 To MoveMatrixCounter
            unr = MoveMatrixUnit(i)
            ' Category 3 units, whose AP and readiness are read with the air functions below.
            If game.Data.UnitObj(unr).TempCategory = 3 Then
                If IsUnitPartOfMarker(unr, x, y) And game.Data.UnitObj(unr).TempSlot > -1 And game.Data.UnitObj(unr).TempCategory = 3 Then
                    If game.Data.UnitObj(unr).AIGroup = OpGroup Then
                        mba = game.Data.RegimeObj(GetGameDataTurn()).AIConservative
                        If game.Data.RuleVar(813) = 0 Or game.Data.RuleVar(813) = 2 Then mba = 1
                        ' The air readiness bar is 80 × (2 + min(1, mba)) / 3, so mba 1 gives 80
                        ' and mba 0 gives about 53.3.
                        If game.HandyFunctionsObj.GetAverageAirRdn(unr, False) >= 80 * ((2 + Math.Min(1, mba)) / 3) Then
                            If FullAp = False Then
                                ' The flight from the current position (X, Y) to the forecast one
                                ' costs distance × the slowest per-hex cost from
                                ' GetSlowestAirSpeed. For example, 2 hexes at cost 15 take 30, so
                                ' 100 air AP leaves 70.
                                MinSpeed = game.HandyFunctionsObj.Distance(game.Data.UnitObj(unr).TempX, game.Data.UnitObj(unr).TempY, 0, game.Data.UnitObj(unr).X, game.Data.UnitObj(unr).Y, 0, 9999) * GetSlowestAirSpeed(unr)
                                apleft = game.HandyFunctionsObj.GetLowestAirAp(unr) - MinSpeed
                            Else
                                apleft = game.Data.UnitObj(unr).SupplyConsume
                            End If
                            ' The flight from the forecast position to the target must fit in what
                            ' is left. With 70 left, 4 hexes at 15 need 60 and the unit joins; 5
                            ' hexes need 75 and it does not.
                            MinSpeed = game.HandyFunctionsObj.Distance(game.Data.UnitObj(unr).TempX, game.Data.UnitObj(unr).TempY, 0, x, y, 0, 9999) * GetSlowestAirSpeed(unr)
                            If apleft >= MinSpeed Then
                                unitpower = GetUnitPower(unr, True, x, y, -1, -1, True, 2, False, False, False)
                                ' Fighter and bomber shares come from the role percentages applied
                                ' to the unscaled power, each product rounded to an integer as it
                                ' is added. For example, power 50 with a 40 percent fighter role
                                ' adds 20 to fighters.
                                fighters += unitpower * (GetAIRolePercent(unr, ROLEFIGHTER) / 100)
                                bombers += unitpower * (GetAIRolePercent(unr, ROLETACTICALBOMBER) / 100)
                                bombers += unitpower * (GetAIRolePercent(unr, ROLESTRATEGICBOMBER) / 100)
                                ' For air units the AP threshold is 10. An air AP of 100 keeps 90
                                ' percent of power, and 10 or less gives 0.
                                If AdjustedForAp = True Then
                                    maxap = game.HandyFunctionsObj.GetLowestAirAp(unr)
                                    If maxap <= ROLEARMOUR Then
                                        unitpower = 0
                                    Else
                                        unitpower = unitpower * ((maxap - ROLEARMOUR) / maxap)
                                    End If
                                End If
                                ' Air stack points count every qualifying unit, whatever its
                                ' scaled power.
                                airdef += game.HandyFunctionsObj.GetUnitairStackPts(unr)
                                airatk += unitpower
                                AddList.add(unr, -1)
                            End If
                        End If
                    End If
                End If
            End If
        Next i
        ' Participants are published to EditObj.TempUnitList before the defender estimate is
        ' taken.
        game.EditObj.TempUnitList = AddList
        DefChance = GetCurrentDefendingPowerPointsOn(x, y, False, False, False)
        defchance = defchance
        ' The stacking penalty needs positive power and stack, and a positive rule variable 833.
        ' It then applies when the total stack exceeds the limit in rule variable 833, counting
        ' air stack already committed against the hex this turn.
        If airatk > 0 And airdef > 0 Then
            If game.Data.RuleVar(833) > 0 Then
                unitpower = CSng(game.Data.RuleVar(833))
                airdef += game.Data.MapObj(0).HexObj(x, y).BattleStackAir(game.Data.Turn)
                If airdef > unitpower Then
                    ' Keeps 30 percent outright and scales the other 70 percent by limit / stack.
                    ' For example, power 100, limit 50 and stack 100 give 30 + 35 = 65.
                    airatk = 0.3 * airatk + 0.7 * airatk * (unitpower / airdef)
                End If
            End If
        End If
        If bombers > 0 Then
            ' Where FighterMatrix marks the target, bomber-heavy forces are cut to the
            ' fighter/bomber ratio. With 20 fighter points and 40 bomber points the attack is
            ' halved; equal or greater fighter power leaves it whole.
            If FighterMatrix(x, y) > 0 Then
                airatk = airatk * Math.Min(1, fighters / bombers)
            End If
        End If
        GetPrognosedAirAttackPowerPointsOn = airatk
    End Function

    ''' <summary>
    ''' Counts the fighter share of the OpGroup air units that can reach the target. Positions are
    ''' forecast ones when Prognosis is True and current ones otherwise.
    ''' </summary>
    Function GetPrognosedorRealFighterPowerPointsOn(ByVal x As Integer, ByVal y As Integer, Optional ByVal AdjustedForAp As Boolean = False, Optional ByVal FullAp As Boolean = False, Optional ByVal ForContainment As Boolean = False, Optional ByVal Prognosis As Boolean = True) As Integer
        Dim mba As Single
        Dim DefChance As Integer
        Dim i As Integer
        Dim unr As Integer
        Dim apleft As Integer
        Dim apcost As Integer
        Dim airatk As Integer
        Dim j2 As Integer
        Dim AddList As New UnitList
        Dim maxap As Integer
        Dim unitpower As Integer
        Dim MinSpeed As Integer
        Dim airspeed As Integer
        Dim fighters As Integer
        Dim bombers As Integer
        For i = 1 To MoveMatrixCounter
            unr = MoveMatrixUnit(i)
            If game.Data.UnitObj(unr).TempCategory = 3 Then
                If IsUnitPartOfMarker(unr, x, y) And game.Data.UnitObj(unr).TempSlot > -1 And game.Data.UnitObj(unr).TempCategory = 3 Then
                    If game.Data.UnitObj(unr).AIGroup = OpGroup Then
                        ' A fixed readiness bar of 66 is used, independent of AIConservative and
                        ' rule variable 813.
                        If game.HandyFunctionsObj.GetAverageAirRdn(unr, False) >= 66 Then
                            If FullAp = False Then
                                ' With Prognosis, the flight to the forecast hex is paid first, as
                                ' in GetPrognosedAirAttackPowerPointsOn. Without it, the full
                                ' lowest air AP is available.
                                If Prognosis = True Then
                                    MinSpeed = game.HandyFunctionsObj.Distance(game.Data.UnitObj(unr).TempX, game.Data.UnitObj(unr).TempY, 0, game.Data.UnitObj(unr).X, game.Data.UnitObj(unr).Y, 0, 9999) * GetSlowestAirSpeed(unr)
                                    apleft = game.HandyFunctionsObj.GetLowestAirAp(unr) - MinSpeed
                                Else
                                    apleft = game.HandyFunctionsObj.GetLowestAirAp(unr)
                                End If
                            Else
                                apleft = game.Data.UnitObj(unr).SupplyConsume
                            End If
                            ' Distance to the target is measured from the forecast or the current
                            ' position, matching the AP budget chosen above.
                            If Prognosis = True Then
                                MinSpeed = game.HandyFunctionsObj.Distance(game.Data.UnitObj(unr).TempX, game.Data.UnitObj(unr).TempY, 0, x, y, 0, 9999) * GetSlowestAirSpeed(unr)
                            Else
                                MinSpeed = game.HandyFunctionsObj.Distance(game.Data.UnitObj(unr).X, game.Data.UnitObj(unr).Y, 0, x, y, 0, 9999) * GetSlowestAirSpeed(unr)
                            End If
                            If apleft >= MinSpeed Then
                                ' Passes 10 as the eighth argument of GetUnitPower, where the
                                ' prognosed air attack passes 2.
                                unitpower = GetUnitPower(unr, True, x, y, -1, -1, True, 10, False, False, False)
                                If AdjustedForAp = True Then
                                    maxap = game.HandyFunctionsObj.GetLowestAirAp(unr)
                                    If maxap <= ROLEARMOUR Then
                                        unitpower = 0
                                    Else
                                        unitpower = unitpower * ((maxap - ROLEARMOUR) / maxap)
                                    End If
                                End If
                                ' The fighter share is taken after AP scaling. With AdjustedForAp,
                                ' a unit with 55 air AP contributes (55 - 10) / 55 of its fighter
                                ' power.
                                j2 += unitpower * (GetAIRolePercent(unr, ROLEFIGHTER) / 100)
                                bombers += unitpower * (GetAIRolePercent(unr, ROLETACTICALBOMBER) / 100)
                                bombers += unitpower * (GetAIRolePercent(unr, ROLESTRATEGICBOMBER) / 100)
                                airatk += unitpower
                                AddList.add(unr, -1)
                            End If
                        End If
                    End If
                End If
            End If
        Next i
        defchance = GetCurrentDefendingPowerPointsOn(x, y, False, False, False)
        defchance = defchance
        If defchance > airatk And airatk > 0 Then
            airatk = 0.25 * airatk + 0.75 * airatk * (airatk / defchance)
        End If
        If bombers > 0 Then
            airatk = airatk * Math.Min(1, j2 / bombers)
        End If
        ' The result is the summed fighter share j2, not airatk.
        GetPrognosedorRealFighterPowerPointsOn = j2
    End Function
    ''' <summary>
    ''' Sums the air power of the OpGroup units that can fly from their current positions to the
    ''' target, with no stacking or fighter-cover adjustment.
    ''' </summary>
    Function GetRealAirAttackPowerPointsOn(ByVal x As Integer, ByVal y As Integer, Optional ByVal AdjustedForAp As Boolean = False, Optional ByVal FullAp As Boolean = False, Optional ByVal ForContainment As Boolean = False) As Integer
        Dim mba As Single
        Dim DefChance As Integer
        Dim i As Integer
        Dim unr As Integer
        Dim apleft As Integer
        Dim apcost As Integer
        Dim airatk As Integer
        Dim j2 As Integer
        Dim AddList As New UnitList
        Dim maxap As Integer
        Dim unitpower As Integer
        Dim MinSpeed As Integer
        Dim airspeed As Integer
        ' Scans all units rather than MoveMatrixUnit, keeping only those whose PreDef is -1.
        For i = 0 To game.Data.UnitCounter
            unr = i
            If game.Data.UnitObj(unr).PreDef = -1 Then
                If IsUnitPartOfMarker(unr, x, y) And game.Data.UnitObj(unr).TempSlot > -1 And game.Data.UnitObj(unr).TempCategory = 3 Then
                    If game.Data.UnitObj(unr).AIGroup = OpGroup Then
                        mba = game.Data.RegimeObj(GetGameDataTurn()).AIConservative
                        If game.Data.RuleVar(813) = 0 Or game.Data.RuleVar(813) = 2 Then mba = 1
                        If game.HandyFunctionsObj.GetAverageAirRdn(unr, False) >= 80 * ((2 + Math.Min(1, mba)) / 3) Then
                            If FullAp = False Then
                                ' Without FullAp, the whole lowest air AP is the budget, since no
                                ' forecast move is deducted.
                                apleft = game.HandyFunctionsObj.GetLowestAirAp(unr)
                            Else
                                apleft = game.Data.UnitObj(unr).SupplyConsume
                            End If
                            ' For example, 3 hexes at a per-hex cost of 20 need 60 AP.
                            MinSpeed = game.HandyFunctionsObj.Distance(game.Data.UnitObj(unr).X, game.Data.UnitObj(unr).Y, 0, x, y, 0, 9999) * GetSlowestAirSpeed(unr)
                            If apleft >= MinSpeed Then
                                ' Passes False as the seventh argument of GetUnitPower, where the
                                ' prognosed air estimate passes True.
                                unitpower = GetUnitPower(unr, True, x, y, -1, -1, False, 2, False, False, False)
                                If AdjustedForAp = True Then
                                    maxap = game.HandyFunctionsObj.GetLowestAirAp(unr)
                                    If maxap <= ROLEARMOUR Then
                                        unitpower = 0
                                    Else
                                        unitpower = unitpower * ((maxap - ROLEARMOUR) / maxap)
                                    End If
                                End If
                                j2 += unitpower
                                AddList.add(unr, -1)
                            End If
                        End If
                    End If
                End If
            End If
        Next i
        ' A negative target coordinate returns 0, whatever was summed.
        If x > -1 And y > -1 Then
            DefChance = GetCurrentDefendingPowerPointsOn(x, y, False, False, False)
        Else
            Return 0
        End If
        defchance = defchance
        GetRealAirAttackPowerPointsOn = j2
    End Function
    ''' <summary>
    ''' Returns the highest per-hex AP cost among the unit's theater-2 subformations, so a group
    ''' flies at the pace of its slowest member. Returns 999 when the unit has none.
    ''' </summary>
    Function GetSlowestAirSpeed(ByVal unr As Integer) As Integer
        Dim fi As Integer
        Dim mi As Integer
        Dim tempint As Integer
        ' The start value of -1 ensures the first theater-2 subformation always replaces it.
        GetSlowestAirSpeed = -1
        ' Loops over SFList from 0 to SFCount inclusive.
        For i As Integer = 0 To game.Data.UnitObj(unr).SFCount
            fi = game.Data.UnitObj(unr).SFList(i)
            If game.Data.SFTypeObj(game.Data.SFObj(fi).Type).Theater = 2 Then
                mi = game.Data.SFTypeObj(game.Data.SFObj(fi).Type).MoveType
                ' The cost is the move type's cost on landscape type 0 times its penalty percent,
                ' rounded to an integer. For example, cost 10 with penalty 150 gives 15.
                tempint = game.Data.LandscapeTypeObj(0).MoveCost(mi) * (game.Data.MoveTypePenalty(mi) / 100)
                If tempint > GetSlowestAirSpeed Then
                    GetSlowestAirSpeed = tempint
                End If
            End If
        Next
        ' At 999 per hex, any flight of one hex or more costs 999 AP. Units without such
        ' subformations therefore fail the reach checks unless the distance is 0.
        If GetSlowestAirSpeed = -1 Then
            GetSlowestAirSpeed = 999
        End If
    End Function
    ''' <summary>
    ''' Estimates the land attack power that OpGroup units in MoveMatrixUnit can deliver from their
    ''' current positions on the six adjacent hexes. It then applies concentric and division bonuses
    ''' and a stacking penalty.
    ''' </summary>
    Function GetRealLandAttackPowerPointsOn(ByVal x As Integer, ByVal y As Integer, Optional ByVal adjustedforap As Boolean = False) As Integer
        Dim mba As Single
        Dim DefChance As Integer
        Dim gap As Integer
        Dim i As Integer
        Dim i2 As Integer
        Dim apleft As Integer
        Dim apcost As Integer
        Dim landatk As Integer
        Dim j2 As Integer
        Dim hx As Coordinate
        Dim unr As Integer
        Dim AddList As New UnitList
        Dim maxap As Integer
        Dim unitpower As Integer
        landatk = 0
        AddList = New UnitList
        gap = 1
        Do
            hx = game.HandyFunctionsObj.HexNeighbour(x, y, 0, gap)
            If hx.onmap = True Then
                For i = 1 To MoveMatrixCounter
                    unr = MoveMatrixUnit(i)
                    If unr > -1 Then
                        ' Uses the actual position X, Y here, not the forecast one.
                        If game.Data.UnitObj(unr).X = hx.x And game.Data.UnitObj(unr).Y = hx.y Then
                            If IsUnitPartOfMarker(unr, x, y) And game.Data.UnitObj(unr).IsHQ = False Then
                                If game.Data.UnitObj(unr).AIGroup = OpGroup And game.Data.UnitObj(unr).TempCategory = 1 Then
                                    mba = game.Data.RegimeObj(GetGameDataTurn()).AIConservative
                                    If game.Data.RuleVar(813) = 0 Or game.Data.RuleVar(813) = 2 Then mba = 1
                                    If game.HandyFunctionsObj.GetAverageRdn(unr) >= 70 * ((1 + Math.Min(1, mba)) / 2) Or game.Data.UnitObj(unr).SupplyIn = 0 Then
                                        ' The lowest AP must cover the step from the current hex
                                        ' into the target; no forecast move is deducted.
                                        If game.HandyFunctionsObj.GetLowestAp(unr, False) >= game.HandyFunctionsObj.MoveApCostPreview(unr, hx.x, hx.y, 0, x, y, 0, True, False, False, False, False, False, False, False, -1, 0) Then
                                            ' Units are listed before their power is computed, so
                                            ' every qualifying unit joins EditObj.TempUnitList
                                            ' even when AP scaling drops its power to 0.
                                            AddList.add(unr, -1)
                                            unitpower = GetUnitPower(unr, True, x, y, gap - 1, -1, False, 10, False, False, False)
                                            If adjustedforap = True Then
                                                maxap = game.HandyFunctionsObj.GetLowestAp(unr, False)
                                                If maxap <= 25 Then
                                                    unitpower = 0
                                                Else
                                                    unitpower = unitpower * ((maxap - 25) / maxap)
                                                End If
                                            End If
                                            landatk += unitpower
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    End If

                Next
            End If
            gap += 1
        Loop Until gap > 6
        ' Bonuses and stacking apply only when some power was found. Otherwise 0 is returned and
        ' EditObj is left untouched.
        If landatk > 0 Then
            ' The argument-less calls GetConcentricBonus2 and maxAttackStack are preceded by
            ' setting the order, target and participant list on EditObj. TargetX/Y are reset to -1
            ' afterwards, while OrderX/Y and the list stay set.
            game.EditObj.OrderX = x
            game.EditObj.OrderY = y
            game.EditObj.TargetX = x
            game.EditObj.TargetY = y
            game.EditObj.TempUnitList = AddList
            ' Each multiplication rounds back to an Integer. For example, with a division bonus of
            ' 20, power 100 becomes 120.
            landatk = landatk * game.HandyFunctionsObj.GetConcentricBonus2()
            landatk = landatk * ((100 + game.HandyFunctionsObj.GetDivBonusForAttack(x, y, 0)) / 100)
            unitpower = game.HandyFunctionsObj.maxAttackStack()
            game.EditObj.TargetX = -1
            game.EditObj.TargetY = -1
            ' i2 starts at zero, so the comparison uses only the stack already recorded in the
            ' target hex this turn. For example, power 100, limit 8 and a recorded stack of 16
            ' give 30 + 35 = 65.
            i2 += game.Data.MapObj(0).HexObj(x, y).BattleStack(game.Data.Turn)
            If i2 > unitpower Then
                landatk = 0.3 * landatk + 0.7 * landatk * (unitpower / i2)
            End If
        End If
        GetRealLandAttackPowerPointsOn = landatk
    End Function

    ''' <summary>
    ''' Returns a pair for land units that can attack from their current adjacent hexes. x is their
    ''' stack points plus the hex's recorded stack this turn, and y is the stack limit from
    ''' maxAttackStackPrognosis.
    ''' </summary>
    Function GetRealLandAttackStackOn(ByVal x As Integer, ByVal y As Integer, Optional ByVal adjustedforap As Boolean = False) As Coordinate
        Dim mba As Single
        Dim DefChance As Integer
        Dim gap As Integer
        Dim i As Integer
        Dim i2 As Integer
        Dim apleft As Integer
        Dim apcost As Integer
        Dim landatk As Integer
        Dim j2 As Integer
        Dim hx As Coordinate
        Dim unr As Integer
        Dim AddList As New UnitList
        Dim maxap As Integer
        Dim unitpower As Integer
        landatk = 0
        AddList = New UnitList
        gap = 1
        Do
            hx = game.HandyFunctionsObj.HexNeighbour(x, y, 0, gap)
            If hx.onmap = True Then
                ' Scans all units instead of MoveMatrixUnit, and also requires a TempSlot.
                For i = 0 To game.Data.UnitCounter
                    If game.Data.UnitObj(i).PreDef = -1 Then
                        If game.Data.UnitObj(i).X = hx.x And game.Data.UnitObj(i).Y = hx.y Then
                            If game.Data.UnitObj(i).TempSlot > -1 Then
                                If IsUnitPartOfMarker(i, x, y) And game.Data.UnitObj(i).IsHQ = False Then
                                    If game.Data.UnitObj(i).AIGroup = OpGroup And game.Data.UnitObj(i).TempCategory = 1 Then
                                        mba = game.Data.RegimeObj(GetGameDataTurn()).AIConservative
                                        If game.Data.RuleVar(813) = 0 Or game.Data.RuleVar(813) = 2 Then mba = 1
                                        If game.HandyFunctionsObj.GetAverageRdn(i) >= 70 * ((1 + Math.Min(1, mba)) / 2) Or game.Data.UnitObj(i).SupplyIn = 0 Then
                                            If game.HandyFunctionsObj.GetLowestAp(i, False) >= game.HandyFunctionsObj.MoveApCostPreview(i, hx.x, hx.y, 0, x, y, 0, True, False, False, False, False, False, False, False, -1, 0) Then
                                                AddList.add(i, -1)
                                                unitpower = GetUnitPower(i, True, x, y, gap - 1, -1, False, 10, False, False, False)
                                                ' Stack points count every qualifying unit,
                                                ' regardless of AP scaling.
                                                i2 += game.HandyFunctionsObj.GetUnitStackPts(i)
                                                If adjustedforap = True Then
                                                    maxap = game.HandyFunctionsObj.GetLowestAp(i, False)
                                                    ' The AP threshold here is 10, not the 25 used by
                                                    ' the other land estimates. For example, 40 AP keeps
                                                    ' 30/40 of the power.
                                                    If maxap <= ROLEARMOUR Then
                                                        unitpower = 0
                                                    Else
                                                        unitpower = unitpower * ((maxap - ROLEARMOUR) / maxap)
                                                    End If
                                                End If
                                                landatk += unitpower
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    End If
                Next
            End If
            gap += 1
        Loop Until gap > 6
        ' The list and target stay on EditObj after the call.
        game.EditObj.TargetX = x
        game.EditObj.TargetY = y
        game.EditObj.TempUnitList = AddList
        unitpower = game.HandyFunctionsObj.maxAttackStackPrognosis()
        i2 += game.Data.MapObj(0).HexObj(x, y).BattleStack(game.Data.Turn)
        hx.x = i2
        hx.y = unitpower
        Return hx
    End Function

    ''' <summary>
    ''' Sums the artillery power OpGroup units could fire into the target from forecast positions up
    ''' to two hexes away, then applies a stacking penalty. Each unit is marked in ptempb so it is
    ''' counted once, and participants go to EditObj.TempUnitList.
    ''' </summary>
    Function GetPrognosedLandArtAttackPowerPointsOn(ByVal x As Integer, ByVal y As Integer, Optional ByVal AdjustedForAp As Boolean = False, Optional ByVal FullAp As Boolean = False, Optional ByVal ForContainment As Boolean = False) As Integer
        Dim DefChance As Integer
        Dim gap2 As Integer
        Dim gap As Integer
        Dim i As Integer
        Dim i2 As Integer
        Dim apleft As Integer
        Dim apcost As Integer
        Dim landatk As Integer
        Dim j2 As Integer
        Dim hx As Coordinate
        Dim hx2 As Coordinate
        Dim unr As Integer
        Dim AddList As New UnitList
        Dim maxap As Integer
        Dim unitpower As Integer
        Dim requiredap As Integer
        Dim fireto As Coordinate
        Dim landatk_stack As Integer
        fireto.onmap = True
        fireto.x = x
        fireto.y = y
        landatk = 0
        ' Clears the marks, so ptempb must have at least UnitCounter + 1 entries.
        For i = 0 To game.Data.UnitCounter
            ptempb(i) = False
        Next i
        ' The target's neighbours and their neighbours cover every hex within two steps, including
        ' the target itself. Many hexes are reached more than once, and ptempb keeps a unit from
        ' being added twice.
        For gap = 1 To 6
            hx = game.HandyFunctionsObj.HexNeighbour(x, y, 0, gap)  'this gives all the hexes around the target
            If hx.onmap = True Then
                For gap2 = 1 To 6
                    hx2 = game.HandyFunctionsObj.HexNeighbour(hx.x, hx.y, 0, gap2) 'this gives all the hexes around those hexes
                    If hx2.onmap = True Then
                        For i2 = 1 To MoveMatrixCounter
                            unr = MoveMatrixUnit(i2)
                            If unr > -1 Then
                                ' And binds tighter than Or, so a unit matches when its forecast
                                ' hex is either hx2 or hx.
                                If game.Data.UnitObj(unr).TempX = hx2.x And game.Data.UnitObj(unr).TempY = hx2.y Or game.Data.UnitObj(unr).TempX = hx.x And game.Data.UnitObj(unr).TempY = hx.y Then
                                    If ptempb(unr) = False Then
                                        If IsUnitPartOfMarker(unr, x, y) And game.Data.UnitObj(unr).TempSlot > -1 Then
                                            If game.Data.UnitObj(unr).TempCategory = 2 Then
                                                ' CanDoArtAttack judges the shot against fireto. HQ
                                                ' units are not excluded here.
                                                If game.Data.UnitObj(unr).AIGroup = OpGroup And game.HandyFunctionsObj.CanDoArtAttack(unr, fireto, True) Then  'HQ is allowed here
                                                    If FullAp = False Then
                                                        ' The budget is the lowest artillery AP for the
                                                        ' unit's maximum range, minus the MoveMatrix entry
                                                        ' at hx2.
                                                        apleft = game.HandyFunctionsObj.GetLowestlandartAp(unr, game.HandyFunctionsObj.GetMaxArtRange(unr, 0)) - MoveMatrix(game.Data.UnitObj(unr).TempSlot, hx2.x, hx2.y)
                                                    Else
                                                        apleft = game.Data.UnitObj(unr).SupplyConsume
                                                    End If
                                                    ' At least 10 AP must remain to fire.
                                                    requiredap = ROLEARMOUR
                                                    If apleft >= requiredap Then
                                                        unitpower = GetUnitPower(unr, True, x, y, -1, -1, True, 10, False, False, False)
                                                        ' A unit is marked only once it qualifies, so one
                                                        ' rejected for low AP at one hex can be tried again
                                                        ' when reached through another.
                                                        ptempb(unr) = True
                                                        If AdjustedForAp = True Then
                                                            ' AdjustedForAp scales power by the AP left as a
                                                            ' percentage, so 60 AP keeps 60 percent.
                                                            unitpower = unitpower * (apleft / 100)
                                                        End If
                                                        landatk += unitpower
                                                        AddList.add(unr, -1)
                                                        landatk_stack += game.HandyFunctionsObj.GetUnitartStackPts(unr)
                                                    End If
                                                End If
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                        Next i2
                    End If
                Next gap2
            End If
        Next gap
        DefChance = GetCurrentDefendingPowerPointsOn(x, y, False, False, False)
        DefChance = CInt(DefChance / 2)
        ' Needs power, artillery stack points and a positive limit in rule variable 834. The hex's
        ' artillery stack already committed this turn is added before comparing.
        If landatk > 0 And landatk_stack > 0 Then
            If game.Data.RuleVar(834) > 0 Then
                unitpower = CSng(game.Data.RuleVar(834))
                landatk_stack += game.Data.MapObj(0).HexObj(x, y).BattleStackArt(game.Data.Turn)
                If landatk_stack > unitpower Then
                    ' Uses the same 30/70 split as elsewhere. For example, power 80, limit 10 and
                    ' stack 20 give 24 + 28 = 52.
                    landatk = 0.3 * landatk + 0.7 * landatk * (unitpower / landatk_stack)
                End If
            End If
        End If
        game.EditObj.TempUnitList = AddList
        GetPrognosedLandArtAttackPowerPointsOn = landatk
    End Function
    ''' <summary>
    ''' Performs the same artillery estimate from current positions. Units must stand within
    ''' distance 2 of the target with at least 10 lowest AP, and a local mark array, sized here,
    ''' keeps each unit counted once.
    ''' </summary>
    Function GetRealLandArtAttackPowerPointsOn(ByVal x As Integer, ByVal y As Integer, Optional ByVal adjustedforap As Boolean = False) As Integer
        Dim DefChance As Integer
        Dim gap2 As Integer
        Dim gap As Integer
        Dim i As Integer
        Dim i2 As Integer
        Dim apleft As Integer
        Dim apcost As Integer
        Dim landatk As Integer
        Dim j2 As Integer
        Dim hx As Coordinate
        Dim hx2 As Coordinate
        Dim unr As Integer
        Dim AddList As New UnitList
        Dim ptempb() As Boolean
        Dim maxap As Integer
        Dim unitpower As Integer
        Dim requiredap As Integer
        Dim fireto As Coordinate
        Dim landatk_stack As Integer
        ReDim ptempb(game.Data.UnitCounter)
        landatk = 0
        For gap = 1 To 6
            hx = game.HandyFunctionsObj.HexNeighbour(x, y, 0, gap)  'this gives all the hexes around the target
            If hx.onmap = True Then
                For gap2 = 1 To 6
                    hx2 = game.HandyFunctionsObj.HexNeighbour(hx.x, hx.y, 0, gap2) 'this gives all the hexes around those hexes
                    If hx2.onmap = True Then
                        For i = 0 To game.Data.UnitCounter
                            unr = i
                            If game.Data.UnitObj(unr).PreDef = -1 Then
                                ' Only hx2 is matched. Units on the target's own neighbours are
                                ' still reached, because each neighbour is also adjacent to two
                                ' others.
                                If game.Data.UnitObj(unr).X = hx2.x And game.Data.UnitObj(unr).Y = hx2.y Then
                                    If game.Data.UnitObj(unr).TempSlot > -1 Then
                                        If game.Data.UnitObj(unr).TempCategory = 2 Then
                                            If IsUnitPartOfMarker(unr, x, y) Then
                                                If ptempb(unr) = False Then
                                                    If game.Data.UnitObj(unr).AIGroup = OpGroup Then
                                                        If game.HandyFunctionsObj.GetLowestAp(unr, False) >= ROLEARMOUR And game.HandyFunctionsObj.Distance(x, y, 0, hx2.x, hx2.y, 0, 9999) <= 2 Then
                                                            apleft = game.HandyFunctionsObj.GetLowestAp(unr, False)
                                                            requiredap = ROLEARMOUR
                                                            If apleft >= requiredap Then
                                                                ptempb(unr) = True
                                                                unitpower = GetUnitPower(unr, True, x, y, -1, -1, True, 10, False, False, False)
                                                                landatk_stack += game.HandyFunctionsObj.GetUnitartStackPts(unr)
                                                                If adjustedforap = True Then
                                                                    ' As in the prognosed version, power scales by AP /
                                                                    ' 100.
                                                                    unitpower = unitpower * (apleft / 100)
                                                                End If
                                                                landatk += unitpower
                                                                AddList.add(unr, -1)
                                                            End If
                                                        End If
                                                    End If
                                                End If
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                        Next i
                    End If
                Next gap2
            End If
        Next gap
        DefChance = GetCurrentDefendingPowerPointsOn(x, y, False, False, False)
        DefChance = CInt(DefChance / 2)
        If landatk > 0 And landatk_stack > 0 Then
            If game.Data.RuleVar(834) > 0 Then
                unitpower = CSng(game.Data.RuleVar(834))
                landatk_stack += game.Data.MapObj(0).HexObj(x, y).BattleStackArt(game.Data.Turn)
                If landatk_stack > unitpower Then
                    landatk = 0.3 * landatk + 0.7 * landatk * (unitpower / landatk_stack)
                End If
            End If
        End If
        game.EditObj.TempUnitList = AddList
        GetRealLandArtAttackPowerPointsOn = landatk
    End Function
    ''' <summary>
    ''' Appends to the caller's list every OpGroup land unit on an adjacent hex that is marked for
    ''' this target and can pay the step into it from its current position. No readiness or HQ
    ''' filter applies, and entries already in the list are not checked. The Integer result is never
    ''' set, so the list is the only output.
    ''' </summary>
    Function JoinUnitsInLandAttack(ByVal x As Integer, ByVal y As Integer, ByRef TempUnitList As UnitList) As Integer
        Dim hx As Coordinate
        Dim gap As Integer
        Dim i As Integer
        For gap = 1 To 6
            hx = game.HandyFunctionsObj.HexNeighbour(x, y, 0, gap)
            If hx.onmap = True Then
                For i = 0 To game.Data.UnitCounter
                    If game.Data.UnitObj(i).PreDef = -1 Then
                        If game.Data.UnitObj(i).X = hx.x And game.Data.UnitObj(i).Y = hx.y Then
                            If IsUnitPartOfMarker(i, x, y) And game.Data.UnitObj(i).TempSlot > -1 Then
                                If game.Data.UnitObj(i).AIGroup = OpGroup And game.Data.UnitObj(i).TempCategory = 1 Then
                                    If game.HandyFunctionsObj.GetLowestAp(i, False) >= game.HandyFunctionsObj.MoveApCostPreview(i, hx.x, hx.y, 0, x, y, 0, True, False, False, False, False, False, False, False, -1, 0) Then
                                        TempUnitList.add(i, -1)
                                    End If
                                End If
                            End If
                        End If
                    End If
                Next
            End If
        Next
    End Function
    ''' <summary>
    ''' Appends the OpGroup artillery units standing within two steps of the target that have at
    ''' least 10 lowest AP. CheckIfPresent keeps a unit reached through several neighbours, or
    ''' already listed, from being added twice. Only the list carries the output.
    ''' </summary>
    Function JoinUnitsArtilleryAttack(ByVal x As Integer, ByVal y As Integer, ByRef TempUnitList As UnitList) As Integer
        Dim hx As Coordinate
        Dim hx2 As Coordinate
        Dim gap As Integer
        Dim gap2 As Integer
        Dim i As Integer
        For gap = 1 To 6
            hx = game.HandyFunctionsObj.HexNeighbour(x, y, 0, gap)  'this gives all the hexes around the target
            If hx.onmap = True Then
                For gap2 = 1 To 6
                    hx2 = game.HandyFunctionsObj.HexNeighbour(hx.x, hx.y, 0, gap2) 'this gives all the hexes around those hexes
                    If hx2.onmap = True Then
                        For i = 0 To game.Data.UnitCounter
                            If game.Data.UnitObj(i).PreDef = -1 Then
                                If game.Data.UnitObj(i).X = hx2.x And game.Data.UnitObj(i).Y = hx2.y Then
                                    If IsUnitPartOfMarker(i, x, y) Then
                                        If game.Data.UnitObj(i).TempSlot > -1 Then
                                            If game.Data.UnitObj(i).AIGroup = OpGroup Then
                                                If game.Data.UnitObj(i).TempCategory = 2 Then   'ARTILLERY
                                                    If game.HandyFunctionsObj.GetLowestAp(i, False) >= ROLEARMOUR And game.HandyFunctionsObj.Distance(hx.x, hx.y, 0, x, y, 0, 9999) <= 2 Then
                                                        If TempUnitList.CheckIfPresent(i) = False Then
                                                            TempUnitList.add(i, -1)
                                                        End If
                                                    End If
                                                End If
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                        Next
                    End If
                Next gap2
            End If
        Next gap
    End Function
    ''' <summary>
    ''' Appends every OpGroup air unit marked for the target whose lowest air AP covers the flight
    ''' from its current position at its slowest per-hex cost. Units already listed are skipped, and
    ''' position is not otherwise limited.
    ''' </summary>
    Function JoinUnitsAirAttack(ByVal x As Integer, ByVal y As Integer, ByRef TempUnitList As UnitList) As Integer
        Dim i As Integer
        For i = 0 To game.Data.UnitCounter
            If game.Data.UnitObj(i).PreDef = -1 Then
                If IsUnitPartOfMarker(i, x, y) And game.Data.UnitObj(i).TempSlot > -1 Then
                    If game.Data.UnitObj(i).AIGroup = OpGroup Then
                        If game.Data.UnitObj(i).TempCategory = 3 Then
                            If game.HandyFunctionsObj.GetLowestAirAp(i) >= game.HandyFunctionsObj.Distance(game.Data.UnitObj(i).X, game.Data.UnitObj(i).Y, 0, x, y, 0, 9999) * GetSlowestAirSpeed(i) Then
                                If TempUnitList.CheckIfPresent(i) = False Then
                                    TempUnitList.add(i, -1)
                                End If
                            End If
                        End If
                    End If
                End If
            End If
        Next
    End Function
End Class
