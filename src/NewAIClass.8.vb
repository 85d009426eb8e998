Partial Public Class NewAIClass

    ''' <summary>
    ''' Plans transfers without moving anything. For each own HQ and category (0 land, 1 navy, 2
    ''' air), it flags units that fit in the HQ's capacity with TempStrategic, TempCapHQ and
    ''' TempCapType. It also overwrites FinalX/FinalY of every examined unit with its target area
    ''' centre. ExecuteStrategicTransfers later relies on all of these fields.
    ''' </summary>
    Sub InitStrategicTransfers(ByVal makelog As Boolean)
        Dim cat As Integer
        Dim x As Integer
        Dim y As Integer
        Dim i As Integer
        Dim i2 As Integer
        Dim j2 As Integer
        Dim ok As Integer
        Dim sl As SimpleList
        Dim from As Integer
        Dim too As Integer
        Dim value2 As Integer
        Dim value As Integer
        Dim value0 As Integer
        Dim veryfarnavy As Integer
        Dim target As Coordinate
        Dim j As Integer
        Dim maxcount As Integer
        Dim counter As Integer
        Dim unit As Integer
        Dim cap As Integer
        If makelog = True Then
            AddLog("INIT STRATEGIC TRANSFERS")
        End If
        ' Clear all flags first, so a unit can only be claimed once per call. The check on
        ' TempStrategic below skips units already taken by an earlier HQ or an earlier category.
        For i = 0 To game.Data.UnitCounter
            game.Data.UnitObj(i).TempStrategic = False
        Next
        ' Categories run in order land, navy, air. The category number is also the RuleVar index
        ' passed to the move prediction.
        For cat = 0 To 2
            If makelog = True Then
                AddLog("==>CAPTYPE: " & Str(cat))
            End If
            For i = 0 To game.Data.UnitCounter
                ' Only own, non-predefined HQs are considered. An HQ is used in a category only
                ' when its capacity for that category is above zero, and veryfarnavy is 1 only for
                ' navy.
                If game.Data.UnitObj(i).IsHQ = True And game.Data.UnitObj(i).PreDef = -1 And game.Data.UnitObj(i).Regime = game.Data.Turn Then
                    ok = 0
                    If cat = 0 And game.Data.UnitObj(i).LandCap > 0 Then
                        ok = 1
                        veryfarnavy = 0
                    End If
                    If cat = 1 And game.Data.UnitObj(i).NavyCap > 0 Then
                        ok = 1
                        veryfarnavy = 1
                    End If
                    If cat = 2 And game.Data.UnitObj(i).AirCap > 0 Then
                        ok = 1
                        veryfarnavy = 0
                    End If
                    If ok = 1 Then
                        'first calculate supply matrix from this highhq
                        If makelog = True Then
                            AddLog("==>INIT SHQ: " & game.Data.UnitObj(i).Name)
                        End If
                        For x = 0 To game.Data.MapObj(0).MapWidth
                            For y = 0 To game.Data.MapObj(0).MapHeight
                                SupplyMatrixReal(x, y) = 9999
                            Next
                        Next
                        ' The prediction writes its costs into the shared EditObj.TempValue(0)
                        ' buffer, and every later prediction overwrites that buffer. The HQ's
                        ' results must therefore be copied out before any per-unit prediction
                        ' runs.
                        game.HandyFunctionsObj.MakeMovePrediction2(game.Data.Turn, game.Data.RuleVar(cat), veryfarnavy, game.Data.RuleVar(78), game.Data.UnitObj(i).X, game.Data.UnitObj(i).Y, 0, True, True, False, True, False, False, False, False, False, False, False, 0, False, False, False, False, -1, -1, -1, -1, 0, 9999, -1, 0)
                        ' Copy the HQ's cost and came-from grids. GetCloseFriendlyRoadHex reads
                        ' SupplyMatrixReal, so from here on it only accepts road hexes this HQ can
                        ' reach.
                        For x = 0 To game.Data.MapObj(0).MapWidth
                            For y = 0 To game.Data.MapObj(0).MapHeight
                                SupplyMatrixReal(x, y) = game.EditObj.TempValue(0).Value(x, y)
                                SupplyMatrixRealCameFrom(x, y) = game.EditObj.TempCameFrom(0).Value(x, y)
                            Next
                        Next
                        'second find all single units, with AIGroup > 0 whose role has not yet been settled
                        'sort them on prio
                        sl = New SimpleList
                        For j = 0 To game.Data.UnitCounter
                            If game.Data.UnitObj(j).TempStrategic = False Then
                                ' Only own placed units in an AI group, with a regime matched
                                ' through UberRegime, are candidates.
                                If game.Data.UnitObj(j).AIGroup > 0 And game.Data.UnitObj(j).X > -1 And game.Data.UnitObj(j).PreDef = -1 And GetRegime(game.Data.UnitObj(j).Regime) = GetGameDataTurn() Then
                                    ' Attack style 3 aims the unit at its attack area. Any other
                                    ' style aims it at its defend area.
                                    If game.Data.UnitObj(j).AIAttackStyle = 3 Then
                                        too = game.Data.UnitObj(j).AIAttack
                                    Else
                                        too = game.Data.UnitObj(j).AIDefend
                                    End If
                                    ' Area indices outside 0 to AreaCount are ignored. A valid
                                    ' target also overwrites FinalX/FinalY with that area's
                                    ' centre, even if the unit is later rejected.
                                    If too > -1 And too <= AreaCount Then
                                        game.Data.UnitObj(j).FinalX = AreaCenter(too).x
                                        game.Data.UnitObj(j).FinalY = AreaCenter(too).y
                                        ' Air and naval units are excluded, as is the HQ itself. A
                                        ' unit is only taken when its X or its Y differs from
                                        ' the target centre's.
                                        If game.Data.UnitObj(j).PreDef = -1 AndAlso game.Data.UnitObj(j).AIGroup > -1 And GetRegime(game.Data.UnitObj(j).Regime) = GetGameDataTurn() And game.Data.UnitObj(j).PreDef = -1 And game.Data.UnitObj(j).X > -1 AndAlso j <> i And game.HandyFunctionsObj.HasUnitAirSF(j, False, False, False) = False And game.HandyFunctionsObj.HasUnitNavySF(j) = False AndAlso (game.Data.UnitObj(j).X <> game.Data.UnitObj(j).FinalX Or game.Data.UnitObj(j).Y <> game.Data.UnitObj(j).FinalY) AndAlso game.Data.UnitObj(j).FinalX > -1 And game.Data.UnitObj(j).FinalY > -1 Then
                                            'we have now a single unit whose role is not yet settled and which is at a spot with a special assembly role
                                            'first find the nearest friendly road-hex
                                            target = GetCloseFriendlyRoadHex(game.Data.UnitObj(j).X, game.Data.UnitObj(j).Y, 3)
                                            ' A road hex within 3 rings of the unit and one within
                                            ' 4 rings of the target must both exist. Only the
                                            ' second is kept as the destination.
                                            If target.onmap = True Then
                                                target = GetCloseFriendlyRoadHex(game.Data.UnitObj(j).FinalX, game.Data.UnitObj(j).FinalY, 4)
                                                If target.onmap = True Then
                                                    'now we have found the asembly zone, target
                                                    'compare the relative value of moving from cur position to target, and from highHQ to target
                                                    maxcount = game.HandyFunctionsObj.Distance(target.x, target.y, 0, game.Data.UnitObj(j).X, game.Data.UnitObj(j).Y, 0, 9999)
                                                    ' cap is reused here to hold the HQ's cost to the
                                                    ' destination. It only has to be below 9999, meaning
                                                    ' reachable.
                                                    cap = SupplyMatrixReal(target.x, target.y)
                                                    value = game.HandyFunctionsObj.Distance(game.Data.UnitObj(i).X, game.Data.UnitObj(i).Y, 0, game.Data.UnitObj(j).X, game.Data.UnitObj(j).Y, 0, 9999)
                                                    ' The unit's own hex must also be reachable from the
                                                    ' HQ.
                                                    value0 = SupplyMatrixReal(game.Data.UnitObj(j).X, game.Data.UnitObj(j).Y)
                                                    If game.Data.UnitObj(j).AIAttackStyle = 3 Then
                                                        too = game.Data.UnitObj(j).AIAttack
                                                    Else
                                                        too = game.Data.UnitObj(j).AIDefend
                                                    End If
                                                    ' Only units too far to walk qualify. With a hex
                                                    ' speed of 4 the limit is 14, so a destination 20
                                                    ' hexes away passes and one 12 away does not.
                                                    If too > -1 And cap < 9999 And value0 < 9999 And GetHexSpeedofUnit(j, True) * 3.5 < maxcount Then
                                                        'here we have define what the assembly transfer should do
                                                        value2 = AreaFuzzyVP(too) + game.Data.RegimeObj(GetGameDataTurn).AIVP(0).Value(AreaCenter(too).x, AreaCenter(too).y) + game.Data.MapObj(0).HexObj(AreaCenter(too).x, AreaCenter(too).y).VP
                                                        value2 = value2 * 1000
                                                        ' Scaled by 1000 and divided by half the distance,
                                                        ' so nearer targets rank higher. For example, 6 VP
                                                        ' at distance 24 gives 6000 / 12 = 500.
                                                        value2 = CInt(value2 / (maxcount / 2))
                                                        ' Unit number as id and priority as weight. The list
                                                        ' is sorted next and read from its top index down.
                                                        sl.Add(j, value2, 0, 0, 0, 0, 0, True)
                                                    End If
                                                End If
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                        Next
                        'third. starting with highest prio of these units, find true prognosed movement
                        'if affordable under supply: order this unit to move there
                        If sl.Counter > -1 Then
                            sl.Sort()
                            For j2 = sl.Counter To 0 Step -1
                                If makelog = True Then
                                    AddLog(game.Data.UnitObj(sl.Id(j2)).Name & " , PRIORITY = " & Str(sl.Weight(j2)))
                                End If
                            Next
                            ' The capacity budget comes from the HQ field matching the category.
                            ' RuleVar(802) = 1 replaces it with an effectively unlimited budget.
                            If cat = 0 Then
                                cap = game.Data.UnitObj(i).LandCap
                            End If
                            If cat = 1 Then
                                cap = game.Data.UnitObj(i).NavyCap
                            End If
                            If cat = 2 Then
                                cap = game.Data.UnitObj(i).AirCap
                            End If
                            If game.Data.RuleVar(802) = 1 Then
                                cap = 9999999
                            End If
                            ' Walk candidates from highest priority down. The budget is spent in
                            ' that order, so a costly high-priority unit can use up capacity that
                            ' several smaller ones would have shared.
                            For j2 = sl.Counter To 0 Step -1
                                unit = sl.Id(j2)
                                ' The destination road hex is looked up again, because
                                ' SupplyMatrixReal may have been replaced since the candidate was
                                ' listed.
                                target = GetCloseFriendlyRoadHex(game.Data.UnitObj(unit).FinalX, game.Data.UnitObj(unit).FinalY, 4)
                                If target.onmap = True Then
                                    'here we first calculate if we have enough capacity left
                                    DrawMod.TGame.HandyFunctionsObj.MakeMovePrediction2(game.Data.UnitObj(i).Regime, game.Data.RuleVar(cat), veryfarnavy, game.Data.RuleVar(78), game.Data.UnitObj(unit).X, game.Data.UnitObj(unit).Y, 0, True, True, False, True, False, False, False, False, False, False, False, 0, False, False, False, False, 0, -1, -1, -1, 0, 9999, -1, 0)
                                    game.EditObj.TargetX = target.x
                                    game.EditObj.TargetY = target.y
                                    game.EditObj.OrderUnit = unit
                                    game.EditObj.OrderTarget = i
                                    ' The cost of the move is the predicted cost at the
                                    ' destination plus the fixed RuleVar(351) amount, times the
                                    ' unit's weight. For example, (12 + 3) × 4 = 60.
                                    value2 = game.EditObj.TempValue(0).Value(game.EditObj.TargetX, game.EditObj.TargetY)
                                    value2 = value2 + CInt(game.Data.RuleVar(351))
                                    value2 = value2 * game.HandyFunctionsObj.GetUnitWeight(unit, True)
                                    ' A unit that fits gets flagged with the HQ and category, and
                                    ' the cost is taken off the budget. Later candidates see less
                                    ' capacity.
                                    If value2 <= cap Then
                                        If makelog = True Then
                                            AddLog(game.Data.UnitObj(unit).Name & " PROGNOSED MOVED FROM " & Str(game.Data.UnitObj(unit).X) & "," & Str(game.Data.UnitObj(unit).Y) & " TO " & Str(game.EditObj.TargetX) & "," & Str(game.EditObj.TargetY))
                                        End If
                                        If makelog = True Then
                                            AddLog("PROGNOSED RAIL CAP LEFT AT HIGHHQ = " & Str(cap))
                                        End If
                                        game.Data.UnitObj(unit).TempStrategic = True
                                        game.Data.UnitObj(unit).TempCapHQ = i
                                        game.Data.UnitObj(unit).TempCapType = cat
                                        cap = cap - value2
                                    Else
                                        ' Units that do not fit count towards a limit. After the
                                        ' third one the candidate loop ends. counter is never
                                        ' reset within the call, so rejections from earlier HQs
                                        ' and categories also count.
                                        counter = counter + 1
                                        If counter > 2 Then
                                            Exit For
                                        End If
                                    End If
                                End If
                            Next
                            ' The shared EditObj order fields are reset to -1 so no planned order
                            ' is left behind.
                            game.EditObj.TargetX = -1
                            game.EditObj.TargetY = -1
                            game.EditObj.OrderTarget = -1
                            game.EditObj.OrderUnit = -1
                        End If
                    End If
                End If
            Next
        Next
    End Sub


    ''' <summary>
    ''' Returns the chain of area numbers leading from area 'from' towards area 'too'. It uses a
    ''' round-based shortest-cost search over AreaNarrowBorder. Areas run from 1 to AreaCount, and 0
    ''' in camefrom means no predecessor.
    ''' </summary>
    Function GetAreaToAreaPath(ByVal from As Integer, ByVal too As Integer) As SimpleList
        Dim x As Integer
        Dim x2 As Integer
        Dim cost As Integer
        Const blocked As Integer = 99
        Dim ok As Integer
        Dim sl As SimpleList
        Dim value As Integer
        Dim too2 As Integer

        ' dist 0 means not reached yet. Real distances start at 1, with 1 being the goal area
        ' itself.
        Dim dist(AreaCount) As Integer
        Dim camefrom(AreaCount) As Integer

        'only use this when AreaNarrowBorder(,) has been initialised

        'note: dist() is only distance one-way
        value = 0
        ' The search starts from 'too', so camefrom points each area one step closer to 'too'. Any
        ' dist change needs at least 2, so 'too' never gets a predecessor.
        dist(too) = 1
        ok = 1
        ' Each round expands areas whose dist equals value. ok starts at 1 and drops by one per
        ' round, so the loop stops only after two rounds in a row with no change. This still lets
        ' a hostile step, which jumps dist by 2, keep spreading. An area entered across a step
        ' costing 100 gets a dist, but it is expanded only if the rounds are still running when
        ' value reaches it.
        Do While ok >= 0
            value += 1
            ok -= 1
            For x = 1 To AreaCount
                If dist(x) = value Then
                    For x2 = 1 To AreaCount
                        If AreaNarrowBorder(x, x2) > 0 Then
                            ' The step cost is set by the owner of the neighbour's centre hex.
                            ' Allied or own costs 0 and hostile costs 1, so dist grows by 1 or 2.
                            ' Any other owner costs 99, giving a jump of 100.
                            If game.HandyFunctionsObj.IsAlliedOrSelf(game.Data.MapObj(0).HexObj(AreaCenter(x2).x, AreaCenter(x2).y).Regime, game.Data.Turn, False) = True Then
                                cost = 0
                            Else
                                If game.HandyFunctionsObj.IsHostileNotSelf(game.Data.MapObj(0).HexObj(AreaCenter(x2).x, AreaCenter(x2).y).Regime, game.Data.Turn) = True Then
                                    cost = 1
                                Else
                                    cost = blocked
                                End If
                            End If
                            ' A neighbour is updated when it is unreached or when this route is
                            ' cheaper. camefrom then records the area it came from.
                            If dist(x2) = 0 Or dist(x2) > value + 1 + cost Then
                                dist(x2) = value + 1 + cost
                                camefrom(x2) = x
                                ok = 1
                            End If
                        End If
                    Next
                End If
            Next
        Loop


        'now what we want is a list: the 2-to-..to.. row, rather than .. 1..2.. row, so invert 'from' and 'too'
        'also rather than the whole -from to - too- path, the middle part is enough.. so cut the first and the last hex of it

        sl = New SimpleList
        ' An unreached 'from', or 'from' equal to 'too', gives an empty list.
        If dist(from) > 0 Then
            value = 0
            ok = 1
            Do While ok = 1
                value += 1
                ok = 0
                ' The walk follows camefrom and skips the first step. For the chain A→B→C→T with
                ' from = A, the list holds C then T: 'from' and its first neighbour are left out,
                ' and 'too' is included. All entries have weight 1 and stay in walk order.
                If camefrom(from) > 0 Then
                    If value > 1 Then
                        sl.Add(camefrom(from), 1, 0, 0, 0, 0, 0, True)
                    End If
                    ok = 1
                    from = camefrom(from)
                End If
                If from = 0 Then
                    ok = 0
                End If
            Loop
        End If
        Return sl
    End Function


    ''' <summary>
    ''' Carries out the transfers planned by InitStrategicTransfers, for the same HQs and
    ''' categories. It depends on TempStrategic, TempCapHQ, TempCapType and FinalX/FinalY set there.
    ''' Each accepted unit is sent through DoStrategicTransfer from its HQ.
    ''' </summary>
    Sub ExecuteStrategicTransfers(ByVal makelog As Boolean)
        Dim i As Integer
        Dim unit As Integer
        Dim cat As Integer
        Dim x As Integer
        Dim y As Integer
        Dim ok As Integer
        Dim sl As SimpleList
        Dim from As Integer
        Dim too As Integer
        Dim value2 As Integer
        Dim value As Integer
        Dim veryfarnavy As Integer
        Dim j As Integer
        Dim j2 As Integer
        Dim x2 As Integer
        Dim target As Coordinate
        Dim maxcount As Integer
        Dim counter As Integer
        Dim cap As Integer
        If makelog = True Then
            AddLog("EXECUTE STRATEGIC TRANSFERS")
        End If
        For cat = 0 To 2
            If makelog = True Then
                AddLog("==>CAPTYPE: " & Str(cat))
            End If
            For i = 0 To game.Data.UnitCounter
                If game.Data.UnitObj(i).IsHQ = True And game.Data.UnitObj(i).PreDef = -1 And game.Data.UnitObj(i).Regime = game.Data.Turn Then

                    ok = 0
                    If cat = 0 And game.Data.UnitObj(i).LandCap > 0 Then
                        ok = 1
                        veryfarnavy = 0
                    End If
                    If cat = 1 And game.Data.UnitObj(i).NavyCap > 0 Then
                        ok = 1
                        veryfarnavy = 1
                    End If
                    If cat = 2 And game.Data.UnitObj(i).AirCap > 0 Then
                        ok = 1
                        veryfarnavy = 0
                    End If

                    If ok = 1 Then
                        'first calculate supply matrix from this highhq
                        If makelog = True Then
                            AddLog("==>SHQ: " & game.Data.UnitObj(i).Name)
                        End If
                        sl = New SimpleList

                        ' Recompute the HQ's costs and copy them, since the buffer now holds the
                        ' last unit prediction.
                        DrawMod.TGame.HandyFunctionsObj.MakeMovePrediction2(game.Data.UnitObj(i).Regime, game.Data.RuleVar(cat), veryfarnavy, game.Data.RuleVar(78), game.Data.UnitObj(i).X, game.Data.UnitObj(i).Y, 0, True, True, False, True, False, False, False, False, False, False, False, 0, False, False, False, False, -1, -1, -1, -1, 0, 9999, -1, 0)
                        For x = 0 To game.Data.MapObj(0).MapWidth
                            For y = 0 To game.Data.MapObj(0).MapHeight
                                SupplyMatrixReal(x, y) = game.EditObj.TempValue(0).Value(x, y)
                            Next
                        Next
                        For j = 0 To game.Data.UnitCounter
                            ' A unit is taken only if it was planned for this HQ and category. It
                            ' must also not be air or naval, must still differ in X or Y
                            ' from its final hex, and must stand on a road hex while its final hex
                            ' is also a road hex. FinalX/FinalY are the area centre written during
                            ' planning, not the road hex found there.
                            If game.Data.UnitObj(j).TempStrategic = True And game.Data.UnitObj(j).TempCapType = cat AndAlso game.Data.UnitObj(j).PreDef = -1 And game.Data.UnitObj(j).TempCapHQ = i AndAlso game.Data.UnitObj(j).AIGroup > -1 And game.Data.UnitObj(j).Regime = game.Data.Turn And game.Data.UnitObj(j).PreDef = -1 And game.Data.UnitObj(j).X > -1 AndAlso j <> i And game.HandyFunctionsObj.HasUnitAirSF(j, False, False, False) = False And game.HandyFunctionsObj.HasUnitNavySF(j) = False AndAlso (game.Data.UnitObj(j).X <> game.Data.UnitObj(j).FinalX Or game.Data.UnitObj(j).Y <> game.Data.UnitObj(j).FinalY) AndAlso game.HandyFunctionsObj.HasHexRoad(game.Data.UnitObj(j).X, game.Data.UnitObj(j).Y, 0) AndAlso game.Data.UnitObj(j).FinalX > -1 And game.Data.UnitObj(j).FinalY > -1 AndAlso game.HandyFunctionsObj.HasHexRoad(game.Data.UnitObj(j).FinalX, game.Data.UnitObj(j).FinalY, 0) Then
                                target.x = game.Data.UnitObj(j).FinalX
                                target.y = game.Data.UnitObj(j).FinalY
                                ' maxcount is the distance to the final hex, the same measure as
                                ' in planning.
                                maxcount = game.HandyFunctionsObj.Distance(target.x, target.y, 0, game.Data.UnitObj(j).X, game.Data.UnitObj(j).Y, 0, 9999)
                                cap = SupplyMatrixReal(target.x, target.y)
                                value = game.HandyFunctionsObj.Distance(game.Data.UnitObj(j).FinalX, game.Data.UnitObj(j).FinalY, 0, game.Data.UnitObj(j).X, game.Data.UnitObj(j).Y, 0, 9999)
                                value2 = SupplyMatrixReal(game.Data.UnitObj(j).X, game.Data.UnitObj(j).Y)
                                If game.Data.UnitObj(j).AIAttackStyle = 3 Then
                                    too = game.Data.UnitObj(j).AIAttack
                                Else
                                    too = game.Data.UnitObj(j).AIDefend
                                End If
                                ' The range test here uses hex speed times 2, so a speed-4 unit
                                ' now qualifies at distances above 8. The unit must also pass
                                ' CanBeStrategiclyTransferred.
                                If too > -1 And cap < 9999 And value2 < 9999 And GetHexSpeedofUnit(j, True) * 2 < maxcount AndAlso CanBeStrategiclyTransferred(j) = True Then
                                    ' Same priority as in planning. Every listed unit has
                                    ' TempStrategic set, so the score is also multiplied by
                                    ' ROLEARMOUR (10). For example, 6 VP at distance 24 gives 60 ×
                                    ' 1000 / 12 = 5000.
                                    value = AreaFuzzyVP(too) + game.Data.RegimeObj(GetGameDataTurn).AIVP(0).Value(AreaCenter(too).x, AreaCenter(too).y) + game.Data.MapObj(0).HexObj(AreaCenter(too).x, AreaCenter(too).y).VP
                                    If game.Data.UnitObj(j).TempStrategic = True Then
                                        value = value * ROLEARMOUR
                                    End If
                                    value = value * 1000
                                    value = CInt(value / (maxcount / 2))
                                    sl.Add(j, value, 0, 0, 0, 0, 0, True)
                                End If
                            End If
                        Next
                        If sl.Counter > -1 Then
                            sl.Sort()
                            For x2 = sl.Counter To 0 Step -1
                                If makelog = True Then
                                    AddLog(GroupName(game.Data.UnitObj(sl.Id(x2)).AIGroup) & " : " & game.Data.UnitObj(sl.Id(x2)).Name & " , PRIORITY = " & Str(sl.Weight(x2)))
                                End If
                            Next

                            ' Highest priority first. The destination is the final hex itself, and
                            ' onmap is set to true, so the following test always passes.
                            For j2 = sl.Counter To 0 Step -1
                                unit = sl.Id(j2)
                                target.x = game.Data.UnitObj(unit).FinalX
                                target.y = game.Data.UnitObj(unit).FinalY
                                target.map = 0
                                target.onmap = True
                                If target.onmap = True Then
                                    ' No transfer into a hex whose UnitCounter exceeds
                                    ' ROLETACTICALBOMBER (14).
                                    If game.Data.MapObj(0).HexObj(target.x, target.y).UnitCounter <= ROLETACTICALBOMBER Then
                                        DrawMod.TGame.HandyFunctionsObj.MakeMovePrediction2(game.Data.UnitObj(i).Regime, game.Data.RuleVar(cat), veryfarnavy, game.Data.RuleVar(78), game.Data.UnitObj(unit).X, game.Data.UnitObj(unit).Y, 0, True, True, False, True, False, False, False, False, False, False, False, 0, False, False, False, False, -1, -1, -1, -1, 0, 9999, -1, 0)
                                        game.EditObj.TargetX = target.x
                                        game.EditObj.TargetY = target.y
                                        game.EditObj.OrderUnit = unit
                                        game.EditObj.OrderTarget = i
                                        ' Same cost formula as in planning: the predicted cost at
                                        ' the destination plus RuleVar(351), times the unit's
                                        ' weight.
                                        value2 = game.EditObj.TempValue(0).Value(game.EditObj.TargetX, game.EditObj.TargetY)

                                        value2 = value2 + CInt(game.Data.RuleVar(351))
                                        value2 = value2 * game.HandyFunctionsObj.GetUnitWeight(unit, True)

                                        ' cap is reread from the HQ for every unit, so each check
                                        ' sees the capacity the HQ holds after the transfers
                                        ' already made.
                                        If cat = 0 Then
                                            cap = game.Data.UnitObj(i).LandCap
                                        End If
                                        If cat = 1 Then
                                            cap = game.Data.UnitObj(i).NavyCap
                                        End If
                                        If cat = 2 Then
                                            cap = game.Data.UnitObj(i).AirCap
                                        End If
                                        ' With RuleVar(802) = 1 all three capacities of the HQ are
                                        ' set to 9999999 before the check.
                                        If game.Data.RuleVar(802) = 1 Then
                                            cap = 9999999
                                            game.Data.UnitObj(i).LandCap = cap
                                            game.Data.UnitObj(i).NavyCap = cap
                                            game.Data.UnitObj(i).AirCap = cap
                                        End If

                                        If value2 <= cap Then
                                            If makelog = True Then
                                                AddLog(game.Data.UnitObj(unit).Name & " MOVED FROM " & Str(game.Data.UnitObj(unit).X) & "," & Str(game.Data.UnitObj(unit).Y) & " TO " & Str(game.EditObj.TargetX) & "," & Str(game.EditObj.TargetY))
                                            End If
                                            ' Performs the move, using the HQ as OrderTarget and
                                            ' the unit as OrderUnit. The later logs read the HQ's
                                            ' capacities afterwards.
                                            game.ProcessingObj.DoStrategicTransfer(game.EditObj.OrderTarget, game.EditObj.OrderUnit, 2, game.EditObj.TargetX, game.EditObj.TargetY, game.EditObj.TargetMap)
                                            If makelog = True Then
                                                If cat = 0 Then
                                                    AddLog("LAND-CAP LEFT AT HIGHHQ = " & Str(game.Data.UnitObj(i).LandCap))
                                                End If
                                                If cat = 1 Then
                                                    AddLog("NAVY-CAP LEFT AT HIGHHQ = " & Str(game.Data.UnitObj(i).NavyCap))
                                                End If
                                                If cat = 2 Then
                                                    AddLog("RAIL-CAP LEFT AT HIGHHQ = " & Str(game.Data.UnitObj(i).AirCap))
                                                End If
                                            End If
                                        Else
                                            ' As in planning, after the third unit that does not
                                            ' fit, the loop stops. The count runs across all HQs
                                            ' and categories of the call.
                                            counter = counter + 1
                                            If counter > 2 Then
                                                Exit For
                                            End If
                                        End If
                                    End If
                                End If
                            Next
                            ' Reset the shared EditObj order fields after this HQ.
                            game.EditObj.TargetX = -1
                            game.EditObj.TargetY = -1
                            game.EditObj.OrderTarget = -1
                            game.EditObj.OrderUnit = -1
                        End If
                    End If
                End If
            Next
        Next
    End Sub

    ''' <summary>
    ''' Builds a readable label for an area number.
    ''' </summary>
    Function GetAreaName(ByVal nr As Integer, Optional ByVal withnumber As Boolean = True) As String
        ' -1 gives "-1" and numbers above AreaCount give "OLD". Neither case reads AreaCenter.
        If nr = -1 Then Return "-1"
        If nr > AreaCount Then Return "OLD"
        If withnumber = True Then
            ' Str puts a leading space before non-negative numbers. Area 3 centred at (10,4) gives
            ' " 3) " plus the hex name plus "( 10, 4)".
            Return Str(nr) & ") " & game.HandyFunctionsObj.GetHexName(AreaCenter(nr).x, AreaCenter(nr).y, 0) & "(" & Str(AreaCenter(nr).x) & "," & Str(AreaCenter(nr).y) & ")"
        Else
            Return game.HandyFunctionsObj.GetHexName(AreaCenter(nr).x, AreaCenter(nr).y, 0)
        End If
    End Function

    ''' <summary>
    ''' Searches outward ring by ring from (x, y) for the best hex that is reachable in
    ''' SupplyMatrixReal and has a hexside with RoadType 0. Without unitslot, nearer hexes win. With
    ''' unitslot, hexes ranked higher on the unit's route to its marker win. It returns onmap =
    ''' False when nothing is found.
    ''' </summary>
    Function GetCloseFriendlyRoadHex(ByVal x As Integer, ByVal y As Integer, ByVal maxdistance As Integer, Optional ByVal unitslot As Integer = -1) As Coordinate
        Dim i As Integer
        Dim y2 As Integer
        Dim ok As Integer
        Dim i2 As Integer
        Dim i3 As Integer
        Dim sl As SimpleList
        Dim value As Integer
        Dim maxdist As Integer
        Dim sc As sCoordinate
        Dim sss As Integer
        Dim unit As Integer

        Dim result As New Coordinate

        ' Clear both scratch grids. ptemp holds ring numbers, where 1 is the start hex and 0 is
        ' unvisited.
        For i = 0 To game.Data.MapObj(0).MapWidth
            For y2 = 0 To game.Data.MapObj(0).MapHeight
                ptemp(i, y2) = 0
                ptemp2(i, y2) = 0
            Next
        Next
        sl = New SimpleList
        ptemp(x, y) = 1
        value = 0
        ok = 1
        ' Trace back from the marker to the unit's hex through MoveMatrixCameFrom. The marker gets
        ' 999, and each step back gets one less. The unit's own hex and any hex off the route stay
        ' 0.
        If unitslot > -1 Then
            'fill in the ptemp2 matrix with the unit's way of moving to the marker
            result = MarkerHasCoord(unitslot)
            ' A slot whose marker is off the map returns at once with onmap = False.
            If result.onmap = False Then Return result
            unit = MoveMatrixUnit(unitslot)
            sss = 1000
            Do While Not (result.x = game.Data.UnitObj(unit).X And result.y = game.Data.UnitObj(unit).Y)
                sss = sss - 1
                ptemp2(result.x, result.y) = sss
                sc = MoveMatrixCameFrom(unitslot, result.x, result.y)
                result.x = sc.x
                result.y = sc.y
                result.onmap = sc.onmap
                If result.onmap = False Then Exit Do
            Loop
        End If


        ' The start hex is listed once for every qualifying hexside, so it can appear several
        ' times. This is harmless, since ids are unique through maxdist and only the best weight
        ' matters.
        For i2 = 0 To 5
            If SupplyMatrixReal(x, y) < 9999 AndAlso game.Data.MapObj(0).HexObj(x, y).RoadType(i2) = 0 Then
                maxdist += 1
                If unitslot = -1 Then
                    sl.Add(maxdist, STRATEGY_MINIMUMEPATURN, x, y, 0, 0, 0, True)
                Else
                    sl.Add(maxdist, ptemp2(x, y), x, y, 0, 0, 0, True)
                End If
            End If
        Next
        ' Rings continue while value is at most maxdistance, with neighbours tagged value + 1. So
        ' maxdistance 3 reaches hexes 4 steps from the start. The search also stops early when a
        ' ring adds nothing.
        Do While ok = 1 And value <= maxdistance
            value += 1
            ok = 0
            For i = 0 To game.Data.MapObj(0).MapWidth
                For y2 = 0 To game.Data.MapObj(0).MapHeight
                    If ptemp(i, y2) = value Then
                        For i2 = 1 To 6
                            result = game.HandyFunctionsObj.HexNeighbour(i, y2, 0, i2)
                            If result.onmap = True And ptemp(result.x, result.y) = 0 Then
                                sss = 0
                                If unitslot = -1 Then
                                    sss = 1
                                Else
                                    ' In unit mode, expansion only spreads through hexes whose
                                    ' MoveMatrix cost is within the unit's lowest AP.
                                    If MoveMatrix(unitslot, result.x, result.y) <= game.HandyFunctionsObj.GetLowestAp(MoveMatrixUnit(unitslot), False) Then
                                        sss = 1
                                    End If
                                End If
                                If sss = 1 Then
                                    ptemp(result.x, result.y) = value + 1
                                    ok = 1
                                    ' Only hexes the current HQ can reach, meaning below 9999 in
                                    ' SupplyMatrixReal, are listed. The result therefore depends
                                    ' on which HQ last filled that grid.
                                    If SupplyMatrixReal(result.x, result.y) < 9999 Then
                                        For i3 = 0 To 5
                                            If game.Data.MapObj(0).HexObj(result.x, result.y).RoadType(i3) = 0 Then
                                                maxdist += 1
                                                If unitslot = -1 Then
                                                    ' A hex found from ring value scores 50 minus value.
                                                    ' For example, a road hex two steps out scores 48
                                                    ' and beats one three steps out at 47.
                                                    sl.Add(maxdist, STRATEGY_MINIMUMEPATURN - value, result.x, result.y, 0, 0, 0, True)
                                                Else
                                                    sl.Add(maxdist, ptemp2(result.x, result.y), result.x, result.y, 0, 0, 0, True)
                                                End If
                                            End If
                                        Next
                                    End If
                                End If
                            End If
                        Next
                    End If
                Next
            Next
        Loop
        ' No candidate found gives onmap = False. In unit mode result may still hold the last
        ' traced hex coordinates.
        If sl.Counter = -1 Then
            result.onmap = False
            Return result
        End If
        ' After sorting, the entry at the top index is returned. The strategic methods also treat
        ' that index as the highest weight.
        sl.Sort()
        result.x = sl.Data1(sl.Counter)
        result.y = sl.Data2(sl.Counter)
        result.onmap = True
        Return result
    End Function

    ''' <summary>
    ''' Returns the current regime's UberRegime when it has one, otherwise the turn's regime. It
    ''' lets subordinate regimes share their overlord's AIVP and unit checks.
    ''' </summary>
    Function GetGameDataTurn() As Integer
        If game.Data.RegimeObj(game.Data.Turn).UberRegime > -1 Then
            Return game.Data.RegimeObj(game.Data.Turn).UberRegime
        Else
            Return game.Data.Turn
        End If
    End Function

    Function GetRegime(ByVal nr As Integer) As Integer
        ' -1 is returned unchanged before RegimeObj is indexed. Other numbers map to their
        ' UberRegime in the same way as GetGameDataTurn.
        If nr = -1 Then Return -1
        If game.Data.RegimeObj(nr).UberRegime > -1 Then
            Return game.Data.RegimeObj(nr).UberRegime
        Else
            Return nr
        End If
    End Function

    ''' <summary>
    ''' Fills TscoreMatrix and TscoreCounterMatrix from GetTScore2, then spreads each grid outward
    ''' with halving values. ptemp is cleared first, so every hex takes part in wave 0.
    ''' </summary>
    Sub MakeTScoreMatrix()
        Dim x As Integer
        Dim i As Integer
        Dim j As Integer
        Dim ok As Integer
        Dim value As Integer
        Dim value2 As Integer
        Dim value3 As Integer
        Dim dummy As Coordinate

        For x = 0 To game.Data.MapObj(0).MapWidth
            For j = 0 To game.Data.MapObj(0).MapHeight
                TscoreMatrix(x, j) = GetTScore2(x, j, False, False)
                TscoreCounterMatrix(x, j) = GetTScore2(x, j, True, False)
                ptemp(x, j) = 0
            Next
        Next

        'expand the tscorematrix by tscore2: best unit on central tile
        'first expand the tscorecountermatrix
        ok = 1
        value = -1

        ' Each wave lets hexes tagged with the current wave number pass half their value to
        ' neighbours that hold less. Those neighbours are tagged for the next wave. The loop ends
        ' when a wave changes nothing.
        Do While ok = 1
            ok = 0
            value = value + 1
            For x = 0 To game.Data.MapObj(0).MapWidth
                For j = 0 To game.Data.MapObj(0).MapHeight
                    If ptemp(x, j) = value Then
                        value2 = CInt(TscoreCounterMatrix(x, j) * 0.5)
                        ' Spreading stops once half the value is 10 or less. CInt rounds halves to
                        ' even, so a score of 100 gives rings of 50, 25 and 12, while a score of
                        ' 21 gives 10 and does not spread.
                        If value2 > ROLEARMOUR Then
                            For i = 1 To 6
                                dummy = game.HandyFunctionsObj.HexNeighbour(x, j, 0, i)
                                If dummy.onmap = True Then
                                    ' Only raising a neighbour re-tags it. The highest source
                                    ' reaching a hex wins, and values are never summed.
                                    If value2 > TscoreCounterMatrix(dummy.x, dummy.y) Then
                                        TscoreCounterMatrix(dummy.x, dummy.y) = value2
                                        ptemp(dummy.x, dummy.y) = value + 1
                                        ok = 1
                                    End If
                                End If
                            Next
                        End If
                    End If
                Next
            Next
        Loop

        'then expand the tscorematrix
        For x = 0 To game.Data.MapObj(0).MapWidth
            For j = 0 To game.Data.MapObj(0).MapHeight
                ptemp(x, j) = 0
            Next
        Next
        ok = 1
        value = -1

        Do While ok = 1
            ok = 0
            value = value + 1
            For x = 0 To game.Data.MapObj(0).MapWidth
                For j = 0 To game.Data.MapObj(0).MapHeight
                    If ptemp(x, j) = value Then
                        value2 = CInt(TscoreMatrix(x, j) * 0.5)
                        If value2 > ROLEARMOUR Then
                            For i = 1 To 6
                                dummy = game.HandyFunctionsObj.HexNeighbour(x, j, 0, i)
                                If dummy.onmap = True Then
                                    If value2 > TscoreMatrix(dummy.x, dummy.y) Then
                                        TscoreMatrix(dummy.x, dummy.y) = value2
                                        ptemp(dummy.x, dummy.y) = value + 1
                                        ok = 1
                                    End If
                                End If
                            Next
                        End If
                    End If
                Next
            Next
        Loop
    End Sub

    ''' <summary>
    ''' Picks one corps group, meaning one with a type of 5 or below, with equal chance, and returns
    ''' its group index.
    ''' </summary>
    Function GetRandomCorpsGroup() As Integer
        Dim i As Integer
        Dim i2 As Integer
        Dim sumcorps As Integer
        ' The first pass counts corps groups, so the random draw can be an ordinal among them.
        For i = 0 To GroupCounter
            If GroupType(i) <= 5 Then
                sumcorps += 1
            End If
        Next
        ' Rnd is below 1, so Int gives 0 to sumcorps − 1, and adding 1 gives a rank from 1 to
        ' sumcorps.
        If sumcorps = 0 Then Return -1
        i2 = CInt(Int(Rnd() * sumcorps))
        i2 += 1
        If i2 > sumcorps Then i2 = sumcorps
        sumcorps = 0
        ' The second pass counts corps again and returns the index where the count reaches the
        ' drawn rank. For example, with corps at indices 2, 5 and 7 and Rnd = 0.5, the rank is 2
        ' and the result is 5.
        For i = 0 To GroupCounter
            If GroupType(i) <= 5 Then
                sumcorps += 1
            End If
            If sumcorps = i2 Then
                Return i
            End If
        Next
        Return -1
    End Function


End Class
