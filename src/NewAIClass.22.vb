Option Strict Off
Option Explicit On

Partial Public Class NewAIClass

    'CPU:


#Region "HQ Related Functions"
    ''' <summary>
    ''' Returns eight times the summed penalties. Mode 0 walks the group HQ against the
    ''' Real/Prognosis grids, and Mode 1 walks every other unit against the OpHQ grids. If the HQ
    ''' slot is not an HQ, Mode becomes 2: all units go through the first (easy) walk, and then Next
    ''' Mode lifts Mode to 3, so Mode 1 never runs. For each unit, the easy walk runs first and then
    ''' the longer walk with a neighbour search.
    ''' </summary>
    Public Function GetOurSelvesEncircledScore(ByRef tempMove As SimpleList, ByVal makelog As Boolean) As Integer


        'Check if AI is inside his own encircled pocket

        '1) Which of my units are inside an encircled pocket?

        If makelog = True Then AddLog("Get Ourselves Encircled Score")
        Dim EncircledScore As Integer = 0

        Dim co As Coordinate
        Dim ToHex As Coordinate
        Dim NextHex As Coordinate


        Dim hq As Integer = GetGroupHQ(OpGroup)
        Dim x As Integer
        Dim y As Integer
        Dim i As Integer
        Dim Direction As Integer


        Dim penalty As Integer
        Dim unitTotalValue As Integer

        'Ptemp3 stores dummy location markers

        For x = 0 To game.Data.MapObj(0).MapWidth
            ' The clearing runs over 0..MapWidth and 0..MapHeight inclusive, so the scratch arrays
            ' must be at least that large.
            For y = 0 To game.Data.MapObj(0).MapHeight

                ptemp(x, y) = 0
                ptemp2(x, y) = 0
                ptemp3(x, y) = 0

            Next
        Next


        'Use average unit power as measure of penalty
        unitTotalValue = GetAverageUnitPowerPointsAbsolute()

        ' TempEncircled ends as 0 for units never found cut off, 1 when only the easy walk failed,
        ' and 2 when the longer walk failed; 2 overwrites 1.
        For i = 0 To game.Data.UnitCounter

            game.Data.UnitObj(i).TempEncircled = 0

        Next


        hq = GetGroupHQ(OpGroup)

        ' Stays True unless the HQ fails a walk in Mode 0. Once it is False, every Mode 1 unit not
        ' caught by the quick check at its own hex is charged, at half the base penalty.
        Dim CanMove As Boolean = True
        Dim Mode As Integer 'Mode = 0: Calc penalty for HQ, then the rest of the untis
        'Mode = 2: Calc for all units if the group has no HQ

        Dim UnitID As Integer
        Dim ReachedNonRoad As Integer
        Dim UnitOnThis As Boolean

        For Mode = 0 To 1

            ' Setting the loop variable to 2 runs the all-units pass. It also ends the For after
            ' this pass, because Next raises Mode past 1.
            If Mode = 0 And Not game.Data.UnitObj(hq).IsHQ Then
                CanMove = True
                Mode = 2

            End If

            If Mode = 0 Or Mode = 2 Then

                For i = 1 To MoveMatrixCounter

                    UnitID = MoveMatrixUnit(i)

                    If UnitID = hq Or Mode = 2 Then
                        UnitOnThis = True

                        ' A unit with no TempX/TempY (-1) is never walked here, so it keeps
                        ' UnitOnThis True and gets no penalty in this pass.
                        ToHex.x = game.Data.UnitObj(UnitID).TempX
                        ToHex.y = game.Data.UnitObj(UnitID).TempY
                        ToHex.onmap = False

                        If ToHex.x > -1 And ToHex.y > -1 Then
                            ToHex.onmap = True
                        End If

                        ' The loop ends when a step is rejected (after the penalty is charged) or
                        ' when an Exit While accepts the unit.
                        While ToHex.onmap = True And UnitOnThis = True


                            UnitOnThis = False

                            ' This quick check uses the unit's current X/Y, not ToHex. A unit
                            ' whose present hex is already within RuleVar(52) is accepted before
                            ' any walking.
                            If SupplyMatrixReal(game.Data.UnitObj(UnitID).X, game.Data.UnitObj(UnitID).Y) <= game.Data.RuleVar(52) Then
                                UnitOnThis = True
                                Exit While
                            End If

                            ' A hex counts as friendly when the map or TempOwner gives it to the
                            ' side whose turn it is. Otherwise no step is tried and the unit is
                            ' charged.
                            If GetRegime(game.Data.MapObj(0).HexObj(ToHex.x, ToHex.y).Regime) = GetGameDataTurn() Or GetGameDataTurn() = GetRegime(TempOwner(ToHex.x, ToHex.y)) Then

                                ' A Real step is accepted only when ToHex itself is ours in
                                ' TempOwner, and then the loop exits. So in this walk one Real
                                ' step is enough to pass.
                                If SupplyMatrixReal(ToHex.x, ToHex.y) <= game.Data.RuleVar(52) Then
                                    co = SupplyMatrixRealCameFrom(ToHex.x, ToHex.y)

                                    If GetGameDataTurn() = GetRegime(TempOwner(ToHex.x, ToHex.y)) Then
                                        ToHex = co
                                        UnitOnThis = True
                                        Exit While
                                    End If

                                End If

                                ' The Prognosis step tests the owner of the destination co rather
                                ' than ToHex. The loop then continues from co.
                                If UnitOnThis = 0 And SupplyMatrixPrognosis(ToHex.x, ToHex.y) <= game.Data.RuleVar(52) Then
                                    co = SupplyMatrixPrognosisCameFrom(ToHex.x, ToHex.y)

                                    If GetGameDataTurn() = GetRegime(TempOwner(co.x, co.y)) Then
                                        ToHex = co
                                        UnitOnThis = True
                                    End If
                                End If
                            End If

                            If UnitOnThis = False Then

                                'Not supplied!

                                If game.Data.UnitObj(UnitID).IsHQ = True And UnitTotalValue > 0 Then
                                    ' The HQ penalty scales with its share of average unit power.
                                    ' For example, 200 power against an average of 100 gives 150;
                                    ' with SupplyIn under 25% of SupplyInReq this becomes 375,
                                    ' with Supply also under 10% it becomes 562.5, stored as 562
                                    ' by Integer rounding, and the HQ ×3 makes 1686.
                                    penalty = 100 * (game.HandyFunctionsObj.GetPowerPtsAbsolute(UnitID, False, True) / UnitTotalValue) * 0.75
                                Else
                                    ' A non-HQ unit starts at 150. If both supply shortfalls
                                    ' apply, this becomes 375 and then 562.
                                    penalty = 150
                                End If

                                If game.Data.UnitObj(UnitID).SupplyIn < game.Data.UnitObj(UnitID).SupplyInReq * 0.25 Then
                                    penalty = penalty * 2.5
                                End If

                                If game.Data.UnitObj(UnitID).Supply < game.Data.UnitObj(UnitID).SupplyInReq * 0.1 Then
                                    penalty = penalty * 1.5
                                End If


                                If game.Data.UnitObj(UnitID).IsHQ = True Then
                                    penalty = penalty * 3
                                End If

                                game.Data.UnitObj(UnitID).TempEncircled = 1

                                If makelog Then AddLog("NO EASY SUPPLY ROUTE TO HIGH HQ for " & game.Data.UnitObj(UnitID).Name & ". Penalty pts =" & Str(penalty))

                                EncircledScore = EncircledScore + penalty

                            End If

                        End While

                        ' Only the HQ's result in Mode 0 can block Mode 1 through CanMove.
                        If UnitOnThis = False And Mode = 0 Then
                            CanMove = False
                        End If

                    End If
                Next i


                ' The longer walk from the HQ's planned hex. Ownership is tested in
                ' TempCounterOwner, so hexes marked as enemy-captured by GetCounterMoveScore break
                ' the chain.
                For i = 1 To MoveMatrixCounter

                    UnitID = MoveMatrixUnit(i)

                    If hq = UnitID Then

                        For x = 0 To game.Data.MapObj(0).MapWidth
                            For y = 0 To game.Data.MapObj(0).MapHeight

                                ' ptemp3 is cleared before each unit's walk, so visited marks
                                ' never carry over between units.
                                ptemp3(x, y) = 0

                            Next
                        Next


                        UnitOnThis = True

                        ToHex.x = game.Data.UnitObj(UnitID).TempX
                        ToHex.y = game.Data.UnitObj(UnitID).TempY
                        ToHex.onmap = False
                        ReachedNonRoad = 0

                        If ToHex.x > -1 And ToHex.y > -1 Then
                            ToHex.onmap = True
                        End If

                        ' Reaching a hex whose SupplyMatrixReal is 0 ends the walk with the unit
                        ' accepted.
                        While ToHex.onmap = True And UnitOnThis = True AndAlso Not (SupplyMatrixReal(ToHex.x, ToHex.y) = 0)

                            UnitOnThis = False

                            ' A Real CameFrom step is accepted only onto a hex not yet entered by
                            ' the neighbour search and owned by us in TempCounterOwner.
                            If SupplyMatrixReal(ToHex.x, ToHex.y) <= game.Data.RuleVar(52) Then
                                co = SupplyMatrixRealCameFrom(ToHex.x, ToHex.y)


                                If ptemp3(co.x, co.y) = 0 Then
                                    If GetGameDataTurn() = GetRegime(TempCounterOwner(co.x, co.y)) Then
                                        ToHex = co

                                        UnitOnThis = True
                                        ReachedNonRoad = ReachedNonRoad + 1
                                        ' After ROLEARMOUR (10) accepted Real steps, the walk
                                        ' stops and treats the unit as supplied.
                                        If ReachedNonRoad >= ROLEARMOUR Then
                                            Exit While
                                        End If
                                    End If

                                End If

                            End If

                            ' If no Real step was taken, the Prognosis chain is tried under the
                            ' same two conditions. These steps do not add to the step count.
                            If UnitOnThis = 0 And SupplyMatrixPrognosis(ToHex.x, ToHex.y) <= game.Data.RuleVar(52) Then
                                co = SupplyMatrixPrognosisCameFrom(ToHex.x, ToHex.y)
                                If ptemp3(co.x, co.y) = 0 Then
                                    If GetGameDataTurn() = GetRegime(TempCounterOwner(co.x, co.y)) Then
                                        ToHex = co

                                        UnitOnThis = True
                                    End If
                                End If

                            End If


                            If UnitOnThis = False Then

                                'Let's find a new location this unit can go to and also is nearer the hq supply

                                co.onmap = False

                                ' Takes the first qualifying neighbour and replaces it whenever a
                                ' later one has a strictly lower value. For example, with
                                ' RuleVar(52) = 8 and neighbours valued 7, 5 and 9, the walk moves
                                ' to the 5 hex, and the 9 hex is never a candidate. The chosen hex
                                ' is marked in ptemp3 so it cannot be entered again.
                                For Direction = 1 To 6
                                    NextHex = game.HandyFunctionsObj.HexNeighbour(ToHex.x, ToHex.y, 0, Direction)
                                    If NextHex.onmap = True Then

                                        If GetGameDataTurn() = GetRegime(TempCounterOwner(NextHex.x, NextHex.y)) Then
                                            If ptemp3(NextHex.x, NextHex.y) = 0 Then
                                                If SupplyMatrixPrognosis(NextHex.x, NextHex.y) < game.Data.RuleVar(52) Then

                                                    If co.onmap = False Then
                                                        co = NextHex
                                                    Else
                                                        If SupplyMatrixPrognosis(NextHex.x, NextHex.y) < SupplyMatrixPrognosis(co.x, co.y) Then
                                                            co = NextHex
                                                        End If
                                                    End If

                                                End If
                                            End If
                                        End If
                                    End If
                                Next Direction
                                If co.onmap = True Then
                                    ToHex = co
                                    UnitOnThis = True
                                    ptemp3(co.x, co.y) = 1
                                End If

                            End If


                            ' Failing the longer walk costs less at base (0.25 of the power share,
                            ' or 50) but triples for a very low Supply. For an HQ with twice the
                            ' average power and both shortfalls: 50 becomes 125, then 375, then
                            ' 1125.
                            If UnitOnThis = False Then

                                'Not supplied!

                                If game.Data.UnitObj(UnitID).IsHQ = True And UnitTotalValue > 0 Then
                                    penalty = 100 * (game.HandyFunctionsObj.GetPowerPtsAbsolute(UnitID, False, True) / UnitTotalValue) * 0.25
                                Else
                                    penalty = 50
                                End If

                                If game.Data.UnitObj(UnitID).SupplyIn < game.Data.UnitObj(UnitID).SupplyInReq * 0.25 Then
                                    penalty = penalty * 2.5
                                End If

                                If game.Data.UnitObj(UnitID).Supply < game.Data.UnitObj(UnitID).SupplyInReq * 0.1 Then
                                    penalty = penalty * 3
                                End If

                                If game.Data.UnitObj(UnitID).IsHQ = True Then
                                    penalty = penalty * 3
                                End If

                                game.Data.UnitObj(UnitID).TempEncircled = 2

                                If makelog Then AddLog("NO HARD SUPPLY ROUTE TO HIGH HQ for " & game.Data.UnitObj(UnitID).Name & ". Penalty pts =" & Str(penalty))

                                EncircledScore = EncircledScore + penalty

                            End If

                        End While

                        ' Failing the longer walk also stops Mode 1 through CanMove, in the same
                        ' way as the easy walk.
                        If UnitOnThis = False And Mode = 0 Then
                            CanMove = False
                        End If

                    End If
                Next i

            End If

            ' Every unit except the HQ is checked against the OpHQ grids. A unit with no TempX
            ' falls back to its current X/Y, so all placed units are tested.
            If Mode = 1 Then
                For i = 1 To MoveMatrixCounter

                    UnitID = MoveMatrixUnit(i)

                    If UnitID <> hq Then
                        UnitOnThis = True


                        ToHex.x = game.Data.UnitObj(UnitID).TempX
                        ToHex.y = game.Data.UnitObj(UnitID).TempY
                        ToHex.onmap = False

                        If ToHex.x = -1 Then
                            ToHex.x = game.Data.UnitObj(UnitID).X
                            ToHex.y = game.Data.UnitObj(UnitID).Y
                        End If

                        If ToHex.x > -1 And ToHex.y > -1 Then
                            ToHex.onmap = True
                        End If

                        ' A hex with SupplyMatrixOpHQReal equal to 0 ends the walk with the unit
                        ' accepted.
                        While ToHex.onmap = True And UnitOnThis = True AndAlso Not (SupplyMatrixOpHQReal(ToHex.x, ToHex.y) = 0)

                            UnitOnThis = False

                            ' Continue For jumps straight to the next unit. A unit whose current
                            ' hex is already within RuleVar(53) on the OpHQ grid is never charged,
                            ' even when CanMove is False.
                            If SupplyMatrixOpHQReal(game.Data.UnitObj(UnitID).X, game.Data.UnitObj(UnitID).Y) <= game.Data.RuleVar(53) Then
                                UnitOnThis = True
                                Continue For
                            End If

                            If GetRegime(game.Data.MapObj(0).HexObj(ToHex.x, ToHex.y).Regime) = GetGameDataTurn() Or GetGameDataTurn() = GetRegime(TempOwner(ToHex.x, ToHex.y)) Then 'If supplied, travel along supply until process is completed

                                ' As in Mode 0, one accepted Real step ends the check for this
                                ' unit, here through Continue For instead of Exit While.
                                If SupplyMatrixOpHQReal(ToHex.x, ToHex.y) <= game.Data.RuleVar(53) Then
                                    co = SupplyMatrixOpHQRealCameFrom(ToHex.x, ToHex.y)

                                    If GetGameDataTurn() = GetRegime(TempOwner(ToHex.x, ToHex.y)) Then
                                        ToHex = co
                                        UnitOnThis = True
                                        Continue For
                                    End If

                                End If

                                If UnitOnThis = False And SupplyMatrixOpHQPrognosis(ToHex.x, ToHex.y) <= game.Data.RuleVar(53) Then
                                    co = SupplyMatrixOpHQPrognosisCameFrom(ToHex.x, ToHex.y)

                                    If GetGameDataTurn() = GetRegime(TempOwner(co.x, co.y)) Then
                                        ToHex = co
                                        UnitOnThis = True
                                    End If
                                End If
                            End If


                            ' With CanMove False this runs before the penalty check, so every unit
                            ' that reaches this line is charged.
                            If CanMove = False Then UnitOnThis = False 'If ophq ranges are not available

                            If UnitOnThis = False Then

                                'Not supplied!

                                If game.Data.UnitObj(UnitID).IsHQ And UnitTotalValue > 0 Then
                                    ' Same scale as the HQ case in Mode 0. A non-HQ unit with
                                    ' CanMove False starts at 150 / 2 = 75; with both shortfalls
                                    ' this becomes 187.5, stored as 188, and then 282.
                                    penalty = 100 * (game.HandyFunctionsObj.GetPowerPtsAbsolute(UnitID, False, True) / UnitTotalValue) * 0.75
                                Else
                                    penalty = 150
                                End If
                                If CanMove = False Then penalty = penalty / 2

                                If game.Data.UnitObj(UnitID).SupplyIn < game.Data.UnitObj(UnitID).SupplyInReq * 0.25 Then
                                    penalty = penalty * 2.5
                                End If

                                If game.Data.UnitObj(UnitID).Supply < game.Data.UnitObj(UnitID).SupplyInReq * 0.1 Then
                                    penalty = penalty * 1.5
                                End If

                                If game.Data.UnitObj(UnitID).IsHQ = True Then
                                    penalty = penalty * 3
                                End If

                                game.Data.UnitObj(UnitID).TempEncircled = 1

                                If makelog Then AddLog("NO EASY SUPPLY ROUTE TO OPHQ for " & game.Data.UnitObj(UnitID).Name & ". Penalty pts =" & Str(penalty))

                                EncircledScore = EncircledScore + penalty

                            End If

                        End While


                    End If
                Next i


                ' The longer OpHQ walk for each non-HQ unit, following the same rules as the HQ's
                ' longer walk but with the OpHQ grids and RuleVar(53).
                For i = 1 To MoveMatrixCounter

                    UnitID = MoveMatrixUnit(i)

                    If UnitID <> hq Then

                        For x = 0 To game.Data.MapObj(0).MapWidth
                            For y = 0 To game.Data.MapObj(0).MapHeight

                                ptemp3(x, y) = 0

                            Next
                        Next


                        UnitOnThis = True


                        ToHex.x = game.Data.UnitObj(UnitID).TempX
                        ToHex.y = game.Data.UnitObj(UnitID).TempY
                        ToHex.onmap = False
                        ReachedNonRoad = 0

                        If ToHex.x = -1 Then
                            ToHex.x = game.Data.UnitObj(UnitID).X
                            ToHex.y = game.Data.UnitObj(UnitID).Y
                        End If

                        If ToHex.x > -1 And ToHex.y > -1 Then
                            ToHex.onmap = True
                        End If

                        While ToHex.onmap = True And UnitOnThis = True AndAlso Not (SupplyMatrixOpHQReal(ToHex.x, ToHex.y) = 0)

                            UnitOnThis = False

                            If SupplyMatrixOpHQReal(ToHex.x, ToHex.y) <= game.Data.RuleVar(53) Then
                                co = SupplyMatrixOpHQRealCameFrom(ToHex.x, ToHex.y)

                                If ptemp3(co.x, co.y) = 0 Then
                                    If GetGameDataTurn() = GetRegime(TempCounterOwner(co.x, co.y)) Then
                                        ToHex = co

                                        UnitOnThis = True
                                        ReachedNonRoad = ReachedNonRoad + 1
                                        ' After ROLEARMOUR accepted Real steps, Continue For moves
                                        ' on to the next unit without a penalty.
                                        If ReachedNonRoad >= ROLEARMOUR Then Continue For
                                    End If
                                End If


                            End If

                            If UnitOnThis = False And SupplyMatrixOpHQPrognosis(ToHex.x, ToHex.y) <= game.Data.RuleVar(53) Then
                                co = SupplyMatrixOpHQPrognosisCameFrom(ToHex.x, ToHex.y)
                                If ptemp3(co.x, co.y) = 0 Then
                                    If GetGameDataTurn() = GetRegime(TempCounterOwner(co.x, co.y)) Then
                                        ToHex = co

                                        UnitOnThis = True
                                    End If
                                End If

                            End If


                            If UnitOnThis = False Then

                                'Let's find a new location this unit can go to and also is nearer the ophq supply

                                co.onmap = False

                                ' Chooses the neighbour with the lowest SupplyMatrixOpHQPrognosis
                                ' value below RuleVar(53), among unvisited hexes that are ours in
                                ' TempCounterOwner.
                                For Direction = 1 To 6
                                    NextHex = game.HandyFunctionsObj.HexNeighbour(ToHex.x, ToHex.y, 0, Direction)
                                    If NextHex.onmap = True Then

                                        If GetRegime(game.Data.Turn) = GetRegime(TempCounterOwner(NextHex.x, NextHex.y)) Then
                                            If ptemp3(NextHex.x, NextHex.y) = 0 Then
                                                If SupplyMatrixOpHQPrognosis(NextHex.x, NextHex.y) < game.Data.RuleVar(53) Then

                                                    If co.onmap = False Then
                                                        co = NextHex
                                                    Else
                                                        If SupplyMatrixOpHQPrognosis(NextHex.x, NextHex.y) < SupplyMatrixOpHQPrognosis(co.x, co.y) Then
                                                            co = NextHex
                                                        End If
                                                    End If

                                                End If
                                            End If
                                        End If
                                    End If
                                Next Direction
                                If co.onmap = True Then
                                    ToHex = co
                                    UnitOnThis = True
                                    ptemp3(co.x, co.y) = 1
                                End If

                            End If


                            ' CanMove False turns any success of this walk into a failure, so the
                            ' unit is charged at half the base penalty.
                            If CanMove = False Then UnitOnThis = False 'If ophq ranges are not available

                            If UnitOnThis = False Then

                                'Not supplied!

                                If game.Data.UnitObj(UnitID).IsHQ = True And UnitTotalValue > 0 Then
                                    penalty = 100 * (game.HandyFunctionsObj.GetPowerPtsAbsolute(UnitID, False, True) / UnitTotalValue) * 0.25
                                Else
                                    ' STRATEGY_MINIMUMEPATURN (50) is the non-HQ base. With
                                    ' CanMove False this is 25, which becomes 62.5 stored as 62,
                                    ' then 186 when both shortfalls apply.
                                    penalty = STRATEGY_MINIMUMEPATURN
                                End If
                                If CanMove = False Then penalty = penalty / 2

                                If game.Data.UnitObj(UnitID).SupplyIn < game.Data.UnitObj(UnitID).SupplyInReq * 0.25 Then
                                    penalty = penalty * 2.5
                                End If

                                If game.Data.UnitObj(UnitID).Supply < game.Data.UnitObj(UnitID).SupplyInReq * 0.1 Then
                                    penalty = penalty * 3
                                End If

                                If game.Data.UnitObj(UnitID).IsHQ = True Then
                                    penalty = penalty * 3
                                End If

                                game.Data.UnitObj(UnitID).TempEncircled = 2

                                If makelog Then AddLog("NO HARD SUPPLY ROUTE TO OPHQ for " & game.Data.UnitObj(UnitID).Name & ". Penalty pts =" & Str(penalty))

                                EncircledScore = EncircledScore + penalty

                            End If


                        End While


                    End If
                Next i

            End If

        Next Mode


        ' The summed penalties are scaled by 8. For example, one non-HQ unit charged 562 in Mode 0
        ' returns 4496.
        EncircledScore = EncircledScore * 8

        GetOurSelvesEncircledScore = EncircledScore


    End Function

    ''' <summary>
    ''' Returns the summed value of friendly hexes the enemy could take next turn. It first marks
    ''' hexes held by strong own units, then lets each enemy claim reachable friendly hexes in the
    ''' CMS box. When the regime's ProdBonus is at least 100, it also runs a detailed move
    ''' prediction. Last, it hands undefended neighbours of claimed hexes to the enemy in
    ''' TempCounterOwner. The result starts at 0 and grows only through the score additions.
    ''' </summary>
    Public Function GetCounterMoveScore(ByRef tempMove As SimpleList, ByVal makelog As Boolean) As Integer

        Dim j As Integer

        Dim hqscore As Integer
        Dim e As Integer
        Dim f As Integer
        Dim g As Integer
        Dim x As Integer
        Dim y As Integer

        Dim h As Integer
        Dim i As Integer
        Dim UnitID As Integer
        Dim OwnUnit As Integer
        Dim far As Integer
        Dim Radius As Integer

        Dim ToHex1 As Coordinate
        Dim ToHex2 As Coordinate
        Dim ToHex3 As Coordinate
        Dim FromHex As sCoordinate

        'Add scores to hexes that the enemy can attack next turn.
        h = GetGroupHQ(OpGroup)

        For i = 0 To game.Data.MapObj(0).MapWidth
            For j = 0 To game.Data.MapObj(0).MapHeight

                ptemp(i, j) = 0
                ptemp2(i, j) = 0
                ' pmatrix must be cleared together with ptemp2. Otherwise blockers from an earlier
                ' call would still restrict the move prediction.
                pmatrix.Value(i, j) = False

            Next
        Next

        If makelog = True Then AddLog("Enemy Counter Moves")

        For OwnUnit = 0 To game.Data.UnitCounter

            ' Only units with PreDef -1 that belong to the side whose turn it is, and that stand
            ' on a hex that side holds in TempCounterOwner, act as blockers.
            If game.Data.UnitObj(OwnUnit).PreDef = -1 Then
                If GetRegime(game.Data.UnitObj(OwnUnit).Regime) = GetGameDataTurn() Then

                    ' Units outside OpGroup are placed at their current hex, while this group's
                    ' units are placed at their planned TempX/TempY.
                    If game.Data.UnitObj(OwnUnit).AIGroup <> OpGroup Then
                        If game.Data.UnitObj(OwnUnit).X > -1 Then
                            If GetRegime(TempCounterOwner(game.Data.UnitObj(OwnUnit).X, game.Data.UnitObj(OwnUnit).Y)) = GetGameDataTurn Then
                                ' Only a unit with absolute power above ROLEARMOUR (10) counts.
                                ' Several such units on one hex raise the ptemp2 count above 1.
                                If game.HandyFunctionsObj.GetPowerPtsAbsolute(OwnUnit, True, False) > ROLEARMOUR Then
                                    ptemp2(game.Data.UnitObj(OwnUnit).X, game.Data.UnitObj(OwnUnit).Y) = ptemp2(game.Data.UnitObj(OwnUnit).X, game.Data.UnitObj(OwnUnit).Y) + 1
                                    pmatrix.Value(game.Data.UnitObj(OwnUnit).X, game.Data.UnitObj(OwnUnit).Y) = True
                                End If
                            End If
                        End If
                    Else
                        If game.Data.UnitObj(OwnUnit).TempX > -1 Then
                            If GetRegime(TempCounterOwner(game.Data.UnitObj(OwnUnit).TempX, game.Data.UnitObj(OwnUnit).TempY)) = GetGameDataTurn Then
                                If game.HandyFunctionsObj.GetPowerPtsAbsolute(OwnUnit, True, False) > ROLEARMOUR Then
                                    ptemp2(game.Data.UnitObj(OwnUnit).TempX, game.Data.UnitObj(OwnUnit).TempY) = ptemp2(game.Data.UnitObj(OwnUnit).TempX, game.Data.UnitObj(OwnUnit).TempY) + 1
                                    pmatrix.Value(game.Data.UnitObj(OwnUnit).TempX, game.Data.UnitObj(OwnUnit).TempY) = True
                                End If
                            End If
                        End If
                    End If

                End If

            End If
        Next

        'AIMod 2021
        'First do a small area with the enemy units without taking into account zoc etc.

        For x = CMS1.x To CMS2.x
            For y = CMS1.y To CMS2.y

                ' Only hexes that are ours on the map and hold no strong own unit can be lost in
                ' this pass.
                If GetRegime(game.Data.MapObj(0).HexObj(x, y).Regime) = GetGameDataTurn And ptemp2(x, y) <= 0 Then

                    For i = 1 To EnemyMatrixCounter

                        ' The first enemy in EnemyMatrix order that passes the tests claims the
                        ' hex, and later enemies skip it.
                        If ptemp(x, y) = 0 Then

                            ' f marks a hex as worth scoring: it lies on a diagonal where x+y is
                            ' divisible by 6, has AdvanceAxisMatrix 0, holds a location or a
                            ' bridge, or is a supply hex with distance 0. Only these hexes add
                            ' points, but any reachable hex is claimed.
                            f = 0
                            g = 0

                            If ((x + y) Mod 6 = 0) Then f = 1
                            If AdvanceAxisMatrix(x, y) = 0 Then f = 1
                            If game.Data.MapObj(0).HexObj(x, y).Location > -1 Or game.HandyFunctionsObj.HasHexBridge(x, y, 0) Then f = 1
                            If SupplyMatrix(x, y) > -1 And SupplyMatrixDistance(x, y) = 0 Then f = 1


                            UnitID = EnemyMatrixUnit(i)
                            g = 1
                            ToHex1.x = x
                            ToHex1.y = y
                            ToHex1.onmap = True
                            ' Sets the enemy's reach. With SupplyConsume over 80, an average
                            ' readiness of 60 gives min(100, 85) = 85. Otherwise it gives max(10,
                            ' 60) = 60, and a readiness of 5 still gives 10.
                            If game.Data.UnitObj(UnitID).SupplyConsume > 80 Then
                                'Force movement despite fuel need even if supply is available

                                far = System.Math.Min(100, game.HandyFunctionsObj.GetAverageRdn(UnitID) + 25)
                            Else
                                far = System.Math.Max(ROLEARMOUR, game.HandyFunctionsObj.GetAverageRdn(UnitID))
                            End If

                            If EnemyMatrix(i, x, y) > far Then g = 0 'Too far away


                            ' Units with air strength are never counted as taking ground.
                            If game.HandyFunctionsObj.HasUnitAirSF(UnitID, False, False, False) = True Then g = 0

                            ' The path is traced only when the enemy stands on a hex not ours in
                            ' TempOwner, or when the target holds a location. In all other cases
                            ' the cost test alone decides.
                            If GetRegime(TempOwner(game.Data.UnitObj(UnitID).X, game.Data.UnitObj(UnitID).Y)) <> GetGameDataTurn() Or game.Data.MapObj(0).HexObj(x, y).Location > -1 Then

                                ' Steps back along EnemyMatrixCameFrom until the enemy's own hex
                                ' is reached. A missing predecessor or a hex counted in ptemp2
                                ' sets g to 0 and ends the trace.
                                While g = 1 And Not (ToHex1.x = game.Data.UnitObj(UnitID).X And ToHex1.y = game.Data.UnitObj(UnitID).Y)

                                    g = 0
                                    If EnemyMatrixCameFrom(i, ToHex1.x, ToHex1.y).onmap = True Then
                                        FromHex = EnemyMatrixCameFrom(i, ToHex1.x, ToHex1.y)
                                        ToHex1.x = FromHex.x
                                        ToHex1.y = FromHex.y
                                        ToHex1.onmap = FromHex.onmap
                                        ToHex1.onmap = True
                                        g = 1
                                    Else
                                        ToHex1.onmap = False
                                        ToHex1.x = -1
                                    End If
                                    'Can this spot be reached?

                                    If ToHex1.onmap = True Then
                                        If ptemp2(ToHex1.x, ToHex1.y) > 0 Then
                                            g = 0 'Eventhough the spot can be reached, it is occupied with a friendly unit
                                        End If
                                    End If

                                End While


                            End If

                            If g = 1 Then

                                If f = 1 Then
                                    ' Only hexes with a positive tArea add points.
                                    If tArea(x, y) > 0 Then

                                        ' Half the T-score, stored as an Integer. A T-score of 41
                                        ' gives 20.5, which rounds to 20. The value is halved
                                        ' again when the enemy stands on a hex not ours, and
                                        ' multiplied by 1.5 when the group HQ's AIAttackStyle is
                                        ' 1.
                                        hqscore = (GetTscore(x, y, -1, True, False)) / 2

                                        If GetRegime(TempOwner(game.Data.UnitObj(UnitID).X, game.Data.UnitObj(UnitID).Y)) <> GetGameDataTurn Then
                                            hqscore = hqscore / 2
                                        End If

                                        If game.Data.UnitObj(h).AIAttackStyle = 1 Then hqscore = hqscore * 1.5

                                        If game.Data.RuleVar(265) > 0 Then
                                            ' When losing this hex's VP would leave the regime's
                                            ' VP below RuleVar(265), the score becomes (score +
                                            ' 200) × 10. For example, 40 becomes 2400.
                                            If (game.HandyFunctionsObj.GetRegimeVP(GetGameDataTurn)) - game.Data.MapObj(0).HexObj(x, y).VP < game.Data.RuleVar(265) Then
                                                'Prevent near victory

                                                hqscore = hqscore + 200
                                                hqscore = hqscore * 10

                                            End If
                                        End If

                                        If makelog = True Then AddLog("Enemy counter move on <" & Str(x) & "," & Str(y) & "> give " & Str(hqscore) & "pts. with unit: " & game.Data.UnitObj(UnitID).Name)
                                        GetCounterMoveScore = GetCounterMoveScore + hqscore
                                    End If
                                End If
                                ' The claim is made even when f is 0 or tArea is not positive. The
                                ' hex is also handed to the enemy in TempCounterOwner, which the
                                ' encirclement walks read.
                                ptemp(x, y) = 1
                                TempCounterOwner(x, y) = game.Data.UnitObj(UnitID).Regime
                            End If

                        End If
                    Next
                End If
            Next y
        Next x


        'AIMod: Precise move
        If game.Data.RegimeObj(game.Data.Turn).ProdBonus >= 100 Then 'AIMod: Will quite likely move the same units even if production is major

            ' Each enemy's prediction starts from its current hex and uses pmatrix as the set of
            ' blocked hexes. The costs are read from game.EditObj.TempValue(0).
            far = 0
            For e = 1 To EnemyMatrixCounter

                UnitID = EnemyMatrixUnit(e)

                ' The radius is the average readiness plus 30 if the unit has any SupplyIn, capped
                ' at 100. For example, a readiness of 80 gives 110, which is capped to 100.
                Radius = game.HandyFunctionsObj.GetAverageRdn(UnitID)

                If game.Data.UnitObj(UnitID).SupplyIn > 0 Then 'AIMod 2021
                    Radius = Radius + 30
                End If

                If Radius > 100 Then Radius = 100

                game.HandyFunctionsObj.MakeMovePrediction3(UnitID, game.Data.UnitObj(UnitID).X, game.Data.UnitObj(UnitID).Y, 0, True, False, False, False, False, 0, False, False, False, False, False, False, False, -1, 0, pmatrix, 9999)

                For x = CMS1.x To CMS2.x
                    For y = CMS1.y To CMS2.y

                        ' Only friendly hexes not claimed in the first pass are added. The tArea,
                        ' f and VP tests do not apply here.
                        If GetRegime(game.Data.MapObj(0).HexObj(x, y).Regime) = GetGameDataTurn Then
                            If ptemp(x, y) = 0 Then
                                If game.EditObj.TempValue(0).Value(x, y) <= Radius Then

                                    ptemp(x, y) = 1
                                    TempCounterOwner(x, y) = game.Data.UnitObj(UnitID).Regime
                                    hqscore = (GetTscore(x, y, -1, True, False)) / 2

                                    If game.Data.UnitObj(h).AIAttackStyle = 1 Then hqscore = hqscore * 1.5

                                    If makelog = True Then AddLog("Enemy counter move on (AI slow calc mode) <" & Str(x) & "," & Str(y) & "> give " & Str(hqscore) & "pts. with unit: " & game.Data.UnitObj(UnitID).Name)
                                    GetCounterMoveScore = GetCounterMoveScore + hqscore

                                End If
                            End If
                        End If
                    Next
                Next

            Next e
        End If
        'AIMod: end

        Dim s As Integer

        'This next step assumes enemy occupies all enemy hex next turn and choose the unit in best position
        For x = CMS1.x To CMS2.x
            ' Spreads enemy ownership one hex further: each land neighbour of a claimed hex that
            ' is ours and holds no location is taken when neither it nor any of its friendly
            ' neighbours holds a unit or a strong own unit.
            For y = CMS1.y To CMS2.y

                'AIMod 2021
                If ptemp(x, y) = 1 Then

                    For s = 1 To 6
                        ToHex2 = game.HandyFunctionsObj.HexNeighbour(x, y, 0, s)
                        If ToHex2.onmap = True Then

                            If Not (game.Data.LandscapeTypeObj((game.Data.MapObj(ToHex2.map).HexObj(ToHex2.x, ToHex2.y).LandscapeType)).IsSea) Then
                                g = 0
                                If game.Data.MapObj(0).HexObj(ToHex2.x, ToHex2.y).Location <= -1 And GetRegime(game.Data.MapObj(0).HexObj(ToHex2.x, ToHex2.y).Regime) = GetGameDataTurn() Then

                                    'Check if ZOC is imposed by next best
                                    If game.Data.MapObj(0).HexObj(ToHex2.x, ToHex2.y).UnitCounter > -1 Or ptemp2(ToHex2.x, ToHex2.y) > 0 Then g = g + 1
                                    For f = 1 To 6
                                        ToHex3 = game.HandyFunctionsObj.HexNeighbour(ToHex2.x, ToHex2.y, 0, f)
                                        If ToHex3.onmap = True Then
                                            If GetRegime(game.Data.MapObj(0).HexObj(ToHex3.x, ToHex3.y).Regime) = GetGameDataTurn Then
                                                If game.Data.MapObj(0).HexObj(ToHex3.x, ToHex3.y).UnitCounter > -1 Or ptemp2(ToHex3.x, ToHex3.y) > 0 Then g = g + 1

                                            End If
                                        End If
                                    Next f

                                    ' The regime is taken from UnitID as the loops above left it.
                                    If g = 0 Then
                                        TempCounterOwner(ToHex2.x, ToHex2.y) = game.Data.UnitObj(UnitID).Regime
                                    End If

                                End If
                            End If
                        End If
                    Next s
                End If

            Next y
        Next x

    End Function
#End Region

End Class
