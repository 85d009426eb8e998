Partial Public Class NewAIClass

    ''' <summary>
    ''' Returns the current marker of a randomly chosen other slot whose unit has the same
    ''' TempCategory, or -1 if there is none. The first pass counts the candidates and the second
    ''' stops at the chosen one. The returned marker can itself be -1 when that slot has no target
    ''' yet.
    ''' </summary>
    Public Function GetSameTargetAsOtherUnit(ByVal unitslot As Integer, ByVal unr As Integer) As Integer

        'RANDOM PICK
        Dim a As Integer
        Dim ChoosenOne As Integer
        Dim Counter As Integer
        For a = 1 To Me.MoveMatrixCounter
            If Me.game.Data.UnitObj(Me.MoveMatrixUnit(a)).TempCategory = Me.game.Data.UnitObj(unr).TempCategory Then
                If Me.MoveMatrixUnit(a) <> unr Then
                    Counter += 1
                End If
            End If
        Next a

        If Counter = 0 Then Return -1

        ' Uniform pick from 1 to Counter. With Counter = 3 and Rnd() = 0.7 this gives Int(2.1) + 1
        ' = 3, the third candidate.
        ChoosenOne = CInt(Int(Rnd() * Counter)) + 1
        ' The second pass must visit slots in the same order and apply the same tests as the
        ' first, so that its count lines up with ChoosenOne.
        Counter = 0

        For a = 1 To Me.MoveMatrixCounter
            If Me.game.Data.UnitObj(Me.MoveMatrixUnit(a)).TempCategory = Me.game.Data.UnitObj(unr).TempCategory Then
                If Me.MoveMatrixUnit(a) <> unr Then
                    Counter += 1
                    If ChoosenOne = Counter Then Return Me.MoveMatrixUnitMarker(a)
                End If
            End If
        Next a

        Return -1

    End Function


    ''' <summary>
    ''' Looks only in MarkerList, whatever the unit category. It returns the first marker sitting
    ''' exactly on the centre of the unit's AIDefend area that the given slot can reach. It returns
    ''' -1 when the unit has no defend area or no such marker exists.
    ''' </summary>
    Public Function GetNormalDefensiveCenterMarker(ByVal unr As Integer, ByVal unitslot As Integer) As Integer

        Dim markers As SimpleList
        Dim a As Integer
        Dim area As Integer

        markers = Me.MarkerList

        area = Me.game.Data.UnitObj(unr).AIDefend

        If area > -1 Then

            ' Several markers may share a hex; the first reachable one in list order wins.
            For a = 0 To markers.Counter
                If markers.Data1(a) = Me.AreaCenter(area).x And markers.Data2(a) = Me.AreaCenter(area).y Then
                    If Me.MoveMatrix(unitslot, markers.Data1(a), markers.Data2(a)) < 9999 Then Return a
                End If
            Next a

        End If

        Return -1

    End Function

    ''' <summary>
    ''' Same search as GetNormalDefensiveCenterMarker, but keyed on the unit's AIFallback area.
    ''' </summary>
    Public Function GetNormalFallbackCenterMarker(ByVal unr As Integer, ByVal unitslot As Integer) As Integer

        Dim markers As SimpleList
        Dim a As Integer
        Dim area As Integer

        markers = Me.MarkerList

        area = Me.game.Data.UnitObj(unr).AIFallback

        If area > -1 Then
            For a = 0 To markers.Counter
                If markers.Data1(a) = Me.AreaCenter(area).x And markers.Data2(a) = Me.AreaCenter(area).y Then
                    If Me.MoveMatrix(unitslot, markers.Data1(a), markers.Data2(a)) < 9999 Then Return a
                End If
            Next a
        End If

        Return -1

    End Function

    ''' <summary>
    ''' Swaps TempMarker for a random sibling marker. A sibling is another marker in the unit's
    ''' category list with the same Data3 and Data4 that the slot can reach or that the unit stands
    ''' on. TempMarker comes back unchanged when the category has no list, when its Weight is not 1,
    ''' or when no sibling qualifies.
    ''' </summary>
    Public Function GetRandomSameTarget(ByVal TempMove As SimpleList, ByVal TempMarker As Integer, ByVal UnitSlot As Integer, ByVal Unr As Integer) As Integer

        Dim markers As SimpleList
        Dim a As Integer
        Dim NumberFound As Integer
        Dim Counter As Integer

        If Me.game.Data.UnitObj(Unr).TempCategory = 1 Then markers = Me.MarkerList
        If Me.game.Data.UnitObj(Unr).TempCategory = 2 Then markers = Me.ArtMarkerList
        If Me.game.Data.UnitObj(Unr).TempCategory = 5 Then markers = Me.ArtMarkerList
        If Me.game.Data.UnitObj(Unr).TempCategory = 3 Then markers = Me.AirMarkerList
        If Me.game.Data.UnitObj(Unr).TempCategory = 4 Then
            If Me.EngineerMarkerList.Counter = -1 Then
                markers = Me.MarkerList
            Else
                markers = Me.EngineerMarkerList
            End If
        End If

        If IsNothing(markers) Then
            Return TempMarker
        End If

        ' Only Weight 1 markers take part, so the Weight 2 markers appended by the strategic path
        ' are never swapped.
        If markers.Weight(TempMarker) <> 1 Then
            Return TempMarker
        End If

        ' NumberFound counts candidates starting from -1, so after the scan it is the zero-based
        ' index of the last candidate.
        NumberFound = -1

        For a = 0 To markers.Counter
            If TempMarker <> a Then
                If (markers.Data3(a) = markers.Data3(TempMarker) And markers.Data4(a) = markers.Data4(TempMarker)) Then
                    If (Me.MoveMatrix(UnitSlot, markers.Data1(a), markers.Data2(a)) < 9999) Or (Me.game.Data.UnitObj(Unr).X = markers.Data1(a) And Me.game.Data.UnitObj(Unr).Y = markers.Data2(a)) Then
                        NumberFound = NumberFound + 1
                    End If
                End If
            End If
        Next a

        If NumberFound > -1 Then
            ' Uniform pick from 0 to NumberFound. With three candidates NumberFound is 2 and
            ' Int(Rnd() * 3) gives 0..2, each matching one candidate in the second pass.
            NumberFound = CInt(Int(Rnd() * (NumberFound + 1)))
            Counter = -1
            ' This pass repeats the first pass's tests exactly, so Counter reaches the pick on the
            ' matching candidate.
            For a = 0 To markers.Counter
                If TempMarker <> a Then
                    If (markers.Data3(a) = markers.Data3(TempMarker) And markers.Data4(a) = markers.Data4(TempMarker)) Then
                        If (Me.MoveMatrix(UnitSlot, markers.Data1(a), markers.Data2(a)) < 9999) Or (Me.game.Data.UnitObj(Unr).X = markers.Data1(a) And Me.game.Data.UnitObj(Unr).Y = markers.Data2(a)) Then
                            Counter = Counter + 1
                            If NumberFound = Counter Then
                                Return a
                            End If
                        End If
                    End If
                End If
            Next a
        End If

        Return TempMarker

    End Function

    ''' <summary>
    ''' Monte Carlo search over group plans. Each pass of the main loop builds one plan as a move
    ''' list, with entries holding Data1 slot, Data2 marker index and Data3/Data4 target hex, while
    ''' also setting MoveMatrixUnitMarker. Early plans are built fresh, by doctrine or at random;
    ''' later ones mostly copy targets from a plan picked out of the ranked history. Every plan is
    ''' scored with GetMoveScore and remembered unless it ties the best, and the best plan's markers
    ''' are restored at the end.
    ''' </summary>
    Public Sub Backup_FindBestMove()

        Dim tempmarker As Integer
        Dim markers As SimpleList
        Dim bestscore As Integer = -9999
        Dim move As SimpleList
        Dim score As Integer
        Dim doctrine1 As Integer
        Dim doctrine2 As Integer
        Dim shocktrooper As Integer
        Dim rnd1, rnd2, rnd3, rnd4 As Single
        Dim y As Integer
        Dim ibackup As Integer
        Dim MoveMatrixCounter1 As Integer
        Dim bonusarea As Boolean
        Dim j, b, ChoosenOne1 As Integer
        Dim ArrayCounter As Integer = 0

        If Me.GetLargestArmy = Me.GetGameDataTurn() Then
            bonusarea = True
        Else
            bonusarea = False
        End If

        ' History starts empty on every call, so plans are copied only from within this search.
        Me.HistoryScoreList = New SimpleList
        Me.HistoryMoveCounter = 0
        Me.BestMove = Nothing

        ' With no general markers no plan is built and BestMove stays Nothing.
        If Me.MarkerList.Counter = -1 Then Exit Sub


        MoveMatrixCounter1 = 0
        ' Plan budget: the base count is scaled by the square root of group size above 12 units
        ' and linearly below 8. With a base of 100, 48 units give 100 * Sqrt(4) = 200 plans and 4
        ' units give 100 * 0.5 = 50.
        ChoosenOne1 = Me.DIFFICULTY_LEVEL_MOVES_FOR_BEST_MOVE

        If Me.MoveMatrixCounter > 12 Then ChoosenOne1 = ChoosenOne1 * Math.Sqrt(Me.MoveMatrixCounter / 12)
        If Me.MoveMatrixCounter < 8 Then ChoosenOne1 = ChoosenOne1 * (Me.MoveMatrixCounter / 8)

        ' Each doctrine runs while its value is at least the plan number, then records that plan
        ' number. It therefore covers every unit of one plan and stops. These starting values make
        ' plan 1 the don't-move doctrine, plan 2 the area doctrine and plan 3 the closest-enemy
        ' doctrine for the units that qualify.
        doctrine1 = 99999
        doctrine2 = 9999
        shocktrooper = 9999

        'Me.MoveMatrixCounter controls length depending on number of squads

        For ibackup = 1 To 90
            ' Clears both marker arrays so that slots receiving no target read -1.
            Me.MoveMatrixUnitMarker(ibackup) = -1
            Me.TempMoveMatrixUnitMarker(ibackup) = -1
        Next

        ' Each pass builds and scores one complete plan.
        Do While ArrayCounter < ChoosenOne1 'is max number of possible moves (which could be 'not moving' at all)
            move = New SimpleList
            ArrayCounter += 1

            If ArrayCounter = 1 Then
                Me.game.EditObj.TempAIString = Me.game.Data.UnitObj(Me.TempGroupHQ(Me.OpGroup)).Name + " is moving. Round = " + Str(Me.MoveAndAttackRound)
            End If

            Dim tries As Integer
            Dim myrandom As Random
            Dim forcemove As Boolean = False
            ' A 5% chance per plan re-arms the area doctrine; otherwise a 5% chance re-arms the
            ' closest-enemy doctrine. In both cases forcemove makes every unit build a fresh
            ' target instead of copying from history.
            If Rnd() < 0.05 Then
                doctrine2 = 9999
                forcemove = True
            Else
                If Rnd() < 0.05 Then
                    shocktrooper = 9999
                    forcemove = True
                End If
            End If

            'RESET
            For ibackup = 1 To 90
                Me.MoveMatrixUnitMarker(ibackup) = -1
            Next ibackup

            Dim temp_y, temp, temp_y1 As Single
            ' Drawn once per plan, so the shock-and-awe choice below applies to all units of a
            ' plan together.
            rnd1 = Rnd()
            rnd2 = Rnd()
            rnd3 = Rnd()
            rnd4 = Rnd()

            Dim attempts, recruitnr, temp_group_x, temp_group_y, histmarker, unr As Integer

            For ibackup = 1 To Me.MoveMatrixCounter 'each unit takes a random move
                unr = Me.MoveMatrixUnit(ibackup)
                If unr > -1 Then

                    ' Picks the marker list that matches the unit's category; category 4 falls
                    ' back to MarkerList when the engineer list is empty.
                    markers = Nothing
                    If Me.game.Data.UnitObj(unr).TempCategory = 1 Then markers = Me.MarkerList
                    If Me.game.Data.UnitObj(unr).TempCategory = 2 Then markers = Me.ArtMarkerList
                    If Me.game.Data.UnitObj(unr).TempCategory = 5 Then markers = Me.ArtMarkerList
                    If Me.game.Data.UnitObj(unr).TempCategory = 3 Then markers = Me.AirMarkerList
                    If Me.game.Data.UnitObj(unr).TempCategory = 4 Then
                        If Me.EngineerMarkerList.Counter > -1 Then
                            markers = Me.EngineerMarkerList
                        Else
                            markers = Me.MarkerList
                        End If
                    End If

                    ' Strategic units skip randomness. Every plan sends them to the centre of
                    ' their attack area when AIAttackStyle is 3, otherwise to the centre of their
                    ' defend area. Units without that area get no entry.
                    If Me.game.Data.UnitObj(unr).TempStrategic = True Then

                        If Me.game.Data.UnitObj(unr).AIAttackStyle = 3 Then
                            recruitnr = Me.game.Data.UnitObj(unr).AIAttack
                        Else
                            recruitnr = Me.game.Data.UnitObj(unr).AIDefend
                        End If

                        If recruitnr > -1 Then
                            temp_group_x = Me.AreaCenter(recruitnr).x
                            temp_group_y = Me.AreaCenter(recruitnr).y
                            b = -1
                            ' When the target hex holds units and its owner's regime differs from
                            ' the side to move, the target switches to the marker with the highest
                            ' GetTscore in the list.
                            If Me.game.Data.MapObj(0).HexObj(temp_group_x, temp_group_y).UnitCounter > -1 And Not Me.GetRegime(Me.game.Data.MapObj(0).HexObj(temp_group_x, temp_group_y).Regime) = Me.GetGameDataTurn() Then
                                For j = 0 To markers.Counter
                                    If Me.GetTscore(markers.Data1(j), markers.Data2(j), -1, False, False) > b Then
                                        temp_group_x = markers.Data1(j)
                                        temp_group_y = markers.Data2(j)
                                        b = Me.GetTscore(temp_group_x, temp_group_y, -1, False, False)
                                    End If
                                Next j
                            End If

                            tempmarker = -1
                            For j = 0 To markers.Counter
                                If markers.Data1(j) = temp_group_x And markers.Data2(j) = temp_group_y Then
                                    tempmarker = j
                                End If
                            Next j
                            ' If no marker sits on the target hex, one is appended to the shared
                            ' list with Id 50000 plus the running counter and Weight 2. The list
                            ' keeps it after this plan, so later plans find it in the scan above.
                            If tempmarker = -1 Then
                                markers.Add(50000 + MoveMatrixCounter1, 2, temp_group_x, temp_group_y, -1, -1, 0, True)
                                tempmarker = markers.Counter
                            End If

                            move.Add(MoveMatrixCounter1, 1, ibackup, tempmarker, temp_group_x, temp_group_y, 0, False)
                            tries = 0
                            Me.MoveMatrixUnitMarker(ibackup) = tempmarker

                        End If

                    Else

                        If IsNothing(markers) = False Then


                            ' The first 10 plans and forced plans build every unit's target fresh.
                            ' After that, each unit builds fresh only with chance 1 / min(10,
                            ' units), e.g. 1 in 10 with 20 units or 1 in 4 with 4 units, and
                            ' otherwise copies from history.
                            If forcemove = True Or (ArrayCounter <= 10 Or Rnd() <= 1 / Math.Min(10, Me.MoveMatrixCounter)) Then

                                MoveMatrixCounter1 += 1
                                ' tries stays 1 until some branch assigns a target; while it does,
                                ' the random fallback below runs.
                                tries = 1
                                attempts = 0

                                ' Shock-and-awe plan: non-HQ units take the marker chosen by
                                ' ReturnShockAndAweMarker, while HQ units in the same plan stay on
                                ' the marker at their own hex.
                                If ((Me.Attacker = True And rnd1 < 0.1) Or (Me.Attacker = False And rnd1 < 0.05)) And Me.game.Data.UnitObj(unr).IsHQ = False Then
                                    Me.AddLog("SHOCKAWE DOCTRINE")
                                    tempmarker = Me.ReturnShockAndAweMarker(markers, rnd2, ibackup, unr)

                                    If tempmarker > -1 Then
                                        temp_group_x = markers.Data1(tempmarker)
                                        temp_group_y = markers.Data2(tempmarker)
                                        move.Add(MoveMatrixCounter1, 1, ibackup, tempmarker, temp_group_x, temp_group_y, 0, False)
                                        tries = 0
                                        Me.MoveMatrixUnitMarker(ibackup) = tempmarker
                                    End If

                                Else

                                    If ((Me.Attacker = True And rnd1 < 0.1) Or (Me.Attacker = False And rnd1 < 0.05)) And Me.game.Data.UnitObj(unr).IsHQ = True Then

                                        tempmarker = Me.GetSameCoordinateMarker(unr, markers)

                                        If tempmarker > -1 Then
                                            temp_group_x = markers.Data1(tempmarker)
                                            temp_group_y = markers.Data2(tempmarker)

                                            move.Add(MoveMatrixCounter1, 1, ibackup, tempmarker, temp_group_x, temp_group_y, 0, False)
                                            tries = 0
                                            Me.MoveMatrixUnitMarker(ibackup) = tempmarker
                                        End If
                                    Else


                                        ' Don't-move doctrine, active for one plan only. A
                                        ' tempmarker of -1 (no marker on the unit's hex) leaves
                                        ' the unit to the random fallback.
                                        If doctrine1 >= ArrayCounter Then

                                            Me.AddLog("DONT MOVE DOCTRINE 1")
                                            tempmarker = Me.GetSameCoordinateMarker(unr, markers)
                                            doctrine1 = ArrayCounter

                                            If tempmarker > -1 Then
                                                temp_group_x = markers.Data1(tempmarker)
                                                temp_group_y = markers.Data2(tempmarker)


                                                move.Add(MoveMatrixCounter1, 1, ibackup, tempmarker, temp_group_x, temp_group_y, 0, False)
                                                tries = 0
                                                Me.MoveMatrixUnitMarker(ibackup) = tempmarker
                                            End If

                                        Else

                                            ' Area doctrine for non-HQ units with an attack or
                                            ' defend area. The unit takes the marker on its attack
                                            ' area centre, or on its defend area centre if it has
                                            ' no attack area. Units with neither area fall through
                                            ' to branches that also need one, and so end up in the
                                            ' random fallback.
                                            If doctrine2 >= ArrayCounter And (Me.game.Data.UnitObj(unr).AIAttack > -1 Or Me.game.Data.UnitObj(unr).AIDefend > -1) And Me.game.Data.UnitObj(unr).IsHQ = False Then
                                                Me.AddLog("DOCTRINE2")

                                                If Me.game.Data.UnitObj(unr).AIAttack > -1 Then
                                                    tempmarker = Me.GetMarkerForCoordinate(unr, Me.AreaCenter(Me.game.Data.UnitObj(unr).AIAttack).x, Me.AreaCenter(Me.game.Data.UnitObj(unr).AIAttack).y)
                                                Else
                                                    tempmarker = Me.GetMarkerForCoordinate(unr, Me.AreaCenter(Me.game.Data.UnitObj(unr).AIDefend).x, Me.AreaCenter(Me.game.Data.UnitObj(unr).AIDefend).y)
                                                End If


                                                doctrine2 = ArrayCounter

                                                If tempmarker > -1 Then
                                                    temp_group_x = markers.Data1(tempmarker)
                                                    temp_group_y = markers.Data2(tempmarker)


                                                    move.Add(MoveMatrixCounter1, 1, ibackup, tempmarker, temp_group_x, temp_group_y, 0, False)
                                                    tries = 0
                                                    Me.MoveMatrixUnitMarker(ibackup) = tempmarker
                                                End If
                                            Else

                                                ' During the area doctrine, HQ units take any marker
                                                ' index at random, with no reachability check.
                                                If doctrine2 >= ArrayCounter And (Me.game.Data.UnitObj(unr).AIAttack > -1 Or Me.game.Data.UnitObj(unr).AIDefend > -1) And Me.game.Data.UnitObj(unr).IsHQ = True Then
                                                    j = CInt(Int(Rnd() * (markers.Counter + 1)))
                                                    temp_group_x = markers.Data1(j)
                                                    temp_group_y = markers.Data2(j)
                                                    move.Add(MoveMatrixCounter1, 1, ibackup, j, temp_group_x, temp_group_y, 0, False)
                                                    tries = 0
                                                    Me.MoveMatrixUnitMarker(ibackup) = j
                                                Else

                                                    ' Closest-enemy doctrine for non-HQ units with an
                                                    ' area; a -1 result leaves the unit to the random
                                                    ' fallback.
                                                    If shocktrooper >= ArrayCounter And (Me.game.Data.UnitObj(unr).AIAttack > -1 Or Me.game.Data.UnitObj(unr).AIDefend > -1) And Me.game.Data.UnitObj(unr).IsHQ = False Then
                                                        Me.AddLog("DOCTRINE3")

                                                        tempmarker = Me.GetMarkerForClosestEnemy(unr)
                                                        shocktrooper = ArrayCounter

                                                        If tempmarker > -1 Then
                                                            temp_group_x = markers.Data1(tempmarker)
                                                            temp_group_y = markers.Data2(tempmarker)


                                                            move.Add(MoveMatrixCounter1, 1, ibackup, tempmarker, temp_group_x, temp_group_y, 0, False)
                                                            tries = 0
                                                            Me.MoveMatrixUnitMarker(ibackup) = tempmarker
                                                        End If
                                                    Else

                                                        ' During the closest-enemy doctrine, HQ units
                                                        ' likewise take a random marker without a
                                                        ' reachability check.
                                                        If shocktrooper >= ArrayCounter And (Me.game.Data.UnitObj(unr).AIAttack > -1 Or Me.game.Data.UnitObj(unr).AIDefend > -1) And Me.game.Data.UnitObj(unr).IsHQ = True Then
                                                            j = CInt(Int(Rnd() * (markers.Counter + 1)))
                                                            temp_group_x = markers.Data1(j)
                                                            temp_group_y = markers.Data2(j)
                                                            move.Add(MoveMatrixCounter1, 1, ibackup, j, temp_group_x, temp_group_y, 0, False)
                                                            tries = 0
                                                            Me.MoveMatrixUnitMarker(ibackup) = j
                                                        End If
                                                    End If
                                                End If
                                            End If

                                        End If

                                    End If

                                End If

                                ' Random fallback: up to 100 draws of a marker the slot can reach
                                ' or whose hex the unit occupies. If all draws fail, the unit gets
                                ' no entry and keeps marker -1.
                                Do While tries = 1 And attempts < 100
                                    attempts += 1
                                    j = CInt(Int(Rnd() * (markers.Counter + 1)))
                                    If Me.MoveMatrix(ibackup, markers.Data1(j), markers.Data2(j)) < 9999 Or (Me.game.Data.UnitObj(unr).X = markers.Data1(j) And Me.game.Data.UnitObj(unr).Y = markers.Data2(j)) Then
                                        ' For category 1 units, a 25% chance shifts the target hex
                                        ' off the marker by Int(Rnd * 4 - 2), an offset of -2 to
                                        ' +1 on each axis; marker (10, 7) with draws 0.9 and 0.1
                                        ' becomes (11, 5). Off-map or unreachable results revert
                                        ' to the marker hex. The entry keeps marker index j either
                                        ' way.
                                        If Rnd() < 0.25 And Me.game.Data.UnitObj(unr).TempCategory = 1 Then
                                            temp_group_x = CInt(markers.Data1(j) + Int((Rnd() * 4) - 2))
                                            temp_group_y = CInt(markers.Data2(j) + Int((Rnd() * 4) - 2))

                                            If temp_group_x < 0 Or temp_group_y < 0 Or temp_group_x > Me.game.Data.MapObj(0).MapWidth Or temp_group_y > Me.game.Data.MapObj(0).MapHeight Then
                                                temp_group_x = markers.Data1(j)
                                                temp_group_y = markers.Data2(j)
                                            End If

                                            If Me.MoveMatrix(ibackup, temp_group_x, temp_group_y) >= 9999 Then
                                                temp_group_x = markers.Data1(j)
                                                temp_group_y = markers.Data2(j)
                                            End If

                                        Else
                                            ' In corps stance 1, units outside category 3 have a
                                            ' 25% chance to stay on the marker at their own hex
                                            ' instead of the drawn one.
                                            If Rnd() < 0.25 And Me.game.Data.UnitObj(unr).TempCategory <> 3 And Me.CorpsStance(Me.OpGroup) = 1 Then

                                                tempmarker = Me.GetSameCoordinateMarker(unr, markers)
                                                If tempmarker > -1 Then
                                                    j = tempmarker
                                                End If
                                                temp_group_x = markers.Data1(j)
                                                temp_group_y = markers.Data2(j)

                                            Else

                                                ' Otherwise HQ units have the same 25% chance to
                                                ' stay put.
                                                If Rnd() < 0.25 And Me.game.Data.UnitObj(unr).IsHQ = True Then

                                                    tempmarker = Me.GetSameCoordinateMarker(unr, markers)
                                                    If tempmarker > -1 Then
                                                        j = tempmarker
                                                    End If
                                                    temp_group_x = markers.Data1(j)
                                                    temp_group_y = markers.Data2(j)

                                                Else

                                                    temp_group_x = markers.Data1(j)
                                                    temp_group_y = markers.Data2(j)

                                                End If
                                            End If
                                        End If

                                        MoveMatrixCounter1 += 1

                                        move.Add(MoveMatrixCounter1, 1, ibackup, j, temp_group_x, temp_group_y, 0, False)
                                        tries = 0
                                        Me.MoveMatrixUnitMarker(ibackup) = j

                                    End If

                                Loop

                            Else

                                ' Seeded from the plan number and the game round, so this draw
                                ' repeats for the same plan number within a round: plan 15 in
                                ' round 3 uses seed 15 + 12006 = 12021.
                                myrandom = New Random(ArrayCounter + Me.game.Data.Round * 4002)

                                temp_y = CSng(myrandom.Next(0, 100000) / 100000)

                                ' The fourth root pulls the threshold toward 1 (0.0625 becomes
                                ' 0.5), and half the time it is forced to 1. Both favour
                                ' high-scoring history plans.
                                temp_y = Math.Sqrt(Math.Sqrt(temp_y))

                                If Rnd() > 0.5 Then temp_y = 1

                                ' temp_y1 is the chance of copying this unit's own entry from the
                                ' chosen plan. It starts at 1 / (1 + units); half the time it is
                                ' averaged with 1, and half of the remaining time it becomes a
                                ' uniform random value. With 9 units it is 0.1 or 0.55 unless
                                ' replaced.
                                temp_y1 = 1 / (1 + Me.MoveMatrixCounter)

                                If Rnd() < 0.5 Then
                                    temp_y1 = (temp_y1 + 1) / 2
                                Else
                                    If Rnd() < 0.5 Then
                                        temp_y1 = Rnd()
                                    End If
                                End If

                                ' Scans the history from its last entry downward and uses the
                                ' first plan whose score, scaled between the first and last
                                ' entries, is at most temp_y. With end scores 100 and 300, a plan
                                ' scoring 250 scales to 0.75 and is taken when temp_y is 0.8. With
                                ' an empty history the loop does not run and the unit gets no
                                ' entry.
                                For j = Me.HistoryScoreList.Counter To 0 Step -1

                                    Dim y3 As Integer = Me.HistoryScoreList.Weight(Me.HistoryScoreList.Counter) - Me.HistoryScoreList.Weight(0)
                                    If y3 <> 0 Then temp = (Me.HistoryScoreList.Weight(j) - Me.HistoryScoreList.Weight(0)) / y3 Else temp = 0

                                    If temp <= temp_y Then
                                        y = Me.HistoryScoreList.Id(j)
                                        MoveMatrixCounter1 += 1


                                        If Rnd() < temp_y1 Then
                                            'INCLUDE SELF
                                            histmarker = Me.HistoryMove(y).FindNr(-1, ibackup, -1, -1, -1, -1)
                                            Me.AddLog("COPY SELF EXISTING")

                                        Else

                                            ' Otherwise there is a 70% chance to borrow a random
                                            ' entry of the chosen plan, and a 30% chance to take a
                                            ' uniformly random marker without a reachability
                                            ' check.
                                            If Rnd() < 0.7 Then

                                                histmarker = Int((Me.HistoryMove(y).Counter + 1) * Rnd())
                                                ' Borrowing happens only when the entry's unit
                                                ' shares this unit's category, so its marker index
                                                ' points into the same list; otherwise this unit's
                                                ' own entry is copied instead.
                                                If Me.game.Data.UnitObj(Me.MoveMatrixUnit(Me.HistoryMove(y).Data1(histmarker))).TempCategory = Me.game.Data.UnitObj(unr).TempCategory Then
                                                    ' Half the time a category 1 unit spreads the
                                                    ' borrowed target to every category 1 slot with the
                                                    ' same Historical value above -1. Each such slot
                                                    ' gets its own random sibling from
                                                    ' GetRandomSameTarget when reachable. histmarker
                                                    ' still points at the borrowed entry afterwards, so
                                                    ' that entry is also copied for this slot below,
                                                    ' overriding its sibling.
                                                    If Rnd() < 0.5 And Me.game.Data.UnitObj(unr).TempCategory = 1 Then
                                                        For b = 1 To Me.MoveMatrixCounter
                                                            If Me.game.Data.UnitObj(Me.MoveMatrixUnit(b)).TempCategory = 1 Then
                                                                If (Me.game.Data.UnitObj(Me.MoveMatrixUnit(ibackup)).Historical = Me.game.Data.UnitObj(Me.MoveMatrixUnit(b)).Historical) And Me.game.Data.UnitObj(Me.MoveMatrixUnit(b)).Historical > -1 Then

                                                                    tempmarker = Me.GetRandomSameTarget(Me.HistoryMove(y), Me.HistoryMove(y).Data2(histmarker), b, Me.MoveMatrixUnit(b))
                                                                    If tempmarker > -1 Then
                                                                        If (Me.MoveMatrix(b, markers.Data1(tempmarker), markers.Data2(tempmarker)) < 9999) Or (Me.game.Data.UnitObj(Me.MoveMatrixUnit(b)).X = markers.Data1(tempmarker) And Me.game.Data.UnitObj(Me.MoveMatrixUnit(b)).Y = markers.Data2(tempmarker)) Then
                                                                            temp_group_x = markers.Data1(tempmarker)
                                                                            temp_group_y = markers.Data2(tempmarker)


                                                                            move.Add(MoveMatrixCounter1, 1, b, tempmarker, temp_group_x, temp_group_y, 0, False)
                                                                            Me.MoveMatrixUnitMarker(b) = tempmarker
                                                                            Me.AddLog("WHOLE HIS UNIT TAKE MARKER FROM OTHER")
                                                                        End If
                                                                    End If
                                                                End If
                                                            End If
                                                        Next
                                                    Else
                                                        ' Single-unit borrow. If the sibling of the borrowed
                                                        ' marker is usable, the unit takes it and the
                                                        ' history scan ends at once; otherwise the unit
                                                        ' falls back to its own entry in the chosen plan.
                                                        b = ibackup

                                                        tempmarker = Me.GetRandomSameTarget(Me.HistoryMove(y), Me.HistoryMove(y).Data2(histmarker), b, Me.MoveMatrixUnit(b))
                                                        If tempmarker > -1 Then

                                                            If (Me.MoveMatrix(b, markers.Data1(tempmarker), markers.Data2(tempmarker)) < 9999) Or (Me.game.Data.UnitObj(Me.MoveMatrixUnit(b)).X = markers.Data1(tempmarker) And Me.game.Data.UnitObj(Me.MoveMatrixUnit(b)).Y = markers.Data2(tempmarker)) Then
                                                                temp_group_x = markers.Data1(tempmarker)
                                                                temp_group_y = markers.Data2(tempmarker)

                                                                move.Add(MoveMatrixCounter1, 1, b, tempmarker, temp_group_x, temp_group_y, 0, False)
                                                                Me.MoveMatrixUnitMarker(b) = tempmarker
                                                                Me.AddLog("SINGLE UNIT COPY MARKER")
                                                                ' Leaves the history scan and skips the copy step
                                                                ' below.
                                                                Exit For
                                                            Else
                                                                histmarker = Me.HistoryMove(y).FindNr(-1, ibackup, -1, -1, -1, -1)
                                                            End If

                                                        End If

                                                    End If
                                                Else
                                                    histmarker = Me.HistoryMove(y).FindNr(-1, ibackup, -1, -1, -1, -1)
                                                End If

                                            Else
                                                j = CInt(Int(Rnd() * (markers.Counter + 1)))
                                                temp_group_x = markers.Data1(j)
                                                temp_group_y = markers.Data2(j)
                                                MoveMatrixCounter1 += 1
                                                move.Add(MoveMatrixCounter1, 1, ibackup, j, temp_group_x, temp_group_y, 0, False)
                                                tries = 0
                                                Me.MoveMatrixUnitMarker(ibackup) = j
                                                histmarker = -1

                                            End If

                                        End If

                                        ' Copies the found entry's marker, hex and Data5 into the
                                        ' new plan for this slot.
                                        If histmarker > -1 Then

                                            move.Add(MoveMatrixCounter1, 1, ibackup, Me.HistoryMove(y).Data2(histmarker), Me.HistoryMove(y).Data3(histmarker), Me.HistoryMove(y).Data4(histmarker), Me.HistoryMove(y).Data5(histmarker), False)
                                            Me.MoveMatrixUnitMarker(ibackup) = Me.HistoryMove(y).Data2(histmarker)

                                        End If

                                        ' Only one history plan is consulted per unit.
                                        Exit For

                                    End If

                                Next j

                            End If

                        End If

                    End If


                End If

            Next ibackup

            ' Post-pass that rewrites only MoveMatrixUnitMarker; the move list scored below keeps
            ' the entries built above.
            For ibackup = 1 To Me.MoveMatrixCounter
                unr = Me.MoveMatrixUnit(ibackup)

                ' A 10% chance to take the current marker of a random slot of the same category; a
                ' result of -1 leaves the slot as it was.
                If unr > -1 And Rnd() > 0.9 Then
                    tempmarker = Me.GetSameTargetAsOtherUnit(ibackup, unr)
                    If tempmarker > -1 Then
                        Me.MoveMatrixUnitMarker(ibackup) = tempmarker
                    End If
                End If

                If unr > -1 Then

                    markers = Nothing

                    If Me.game.Data.UnitObj(unr).TempCategory = 1 Then markers = Me.MarkerList
                    If Me.game.Data.UnitObj(unr).TempCategory = 2 Then markers = Me.ArtMarkerList
                    If Me.game.Data.UnitObj(unr).TempCategory = 5 Then markers = Me.ArtMarkerList
                    If Me.game.Data.UnitObj(unr).TempCategory = 3 Then markers = Me.AirMarkerList
                    If Me.game.Data.UnitObj(unr).TempCategory = 4 Then
                        If Me.EngineerMarkerList.Counter > -1 Then
                            markers = Me.EngineerMarkerList
                        Else
                            markers = Me.MarkerList
                        End If
                    End If


                    If IsNothing(markers) = False Then
                        ' In corps stance 1, units outside category 3 have a 15% chance to hold
                        ' the marker on their own hex.
                        If Rnd() < 0.15 And Me.game.Data.UnitObj(unr).TempCategory <> 3 And Me.CorpsStance(Me.OpGroup) = 1 Then

                            tempmarker = Me.GetSameCoordinateMarker(unr, markers)
                            If tempmarker > -1 Then
                                Me.MoveMatrixUnitMarker(ibackup) = tempmarker
                            End If

                        End If

                    End If
                End If
            Next ibackup

            score = Me.GetMoveScore(move, False)
            Me.AddLog("CurrentScore = " + Str(score) + ", BestScore = " + Str(bestscore))

            ' A plan that scores exactly the best so far is dropped; every other plan enters the
            ' history, which is then re-sorted by score.
            If score <> bestscore Then

                Me.HistoryMove(Me.HistoryMoveCounter) = move
                Me.HistoryScoreList.Add(Me.HistoryMoveCounter, score, 0, 0, 0, 0, 0, False)
                Me.HistoryScoreList.Sort()
                Me.HistoryMoveCounter += 1

                ' Once the list holds 52 entries (Counter 51), one is removed from the lower half
                ' of the sorted list: the position is CInt(Rnd * 25.5), from 0 to 26, and Remove
                ' is given the Id found there.
                If Me.HistoryScoreList.Counter > 50 Then Me.HistoryScoreList.Remove(Me.HistoryScoreList.Id(CInt(Rnd() * Me.HistoryScoreList.Counter * 0.5)))

                ' Only a strictly higher score replaces the best plan. The snapshot is taken after
                ' the post-pass, so it includes the post-pass changes.
                If score > bestscore Then

                    For ibackup = 1 To Me.MoveMatrixCounter
                        Me.TempMoveMatrixUnitMarker(ibackup) = Me.MoveMatrixUnitMarker(ibackup)
                    Next

                    Me.BestMove = move
                    bestscore = score
                End If

            End If

        Loop

        ' Restores the best plan's markers. If no plan scored above -9999, the markers of the last
        ' plan built stay in place.
        If Not IsNothing(Me.BestMove) Then

            For ibackup = 1 To Me.MoveMatrixCounter
                Me.MoveMatrixUnitMarker(ibackup) = Me.TempMoveMatrixUnitMarker(ibackup)
            Next

        End If

    End Sub

    ''' <summary>
    ''' Returns the first marker in the unit's category list that stands on the unit's own hex. It
    ''' returns TempMarker when there is none or the category has no list.
    ''' </summary>
    Public Function GetMarkerForSelfTarget(ByVal TempMove As SimpleList, ByVal TempMarker As Integer, ByVal UnitSlot As Integer, ByVal Unr As Integer) As Integer

        Dim markers As SimpleList
        Dim a As Integer
        Dim NumberFound As Integer

        If Me.game.Data.UnitObj(Unr).TempCategory = 1 Then markers = Me.MarkerList
        If Me.game.Data.UnitObj(Unr).TempCategory = 2 Then markers = Me.ArtMarkerList
        If Me.game.Data.UnitObj(Unr).TempCategory = 5 Then markers = Me.ArtMarkerList
        If Me.game.Data.UnitObj(Unr).TempCategory = 3 Then markers = Me.AirMarkerList
        If Me.game.Data.UnitObj(Unr).TempCategory = 4 Then markers = Me.EngineerMarkerList

        If IsNothing(markers) Then
            Return TempMarker
        End If

        NumberFound = -1
        For a = 0 To markers.Counter
            If markers.Data1(a) = Me.game.Data.UnitObj(Unr).X And markers.Data2(a) = Me.game.Data.UnitObj(Unr).Y Then
                Return a
            End If
        Next a

        Return TempMarker

    End Function

    ''' <summary>
    ''' Returns a random choice among the markers in the unit's category list on hex (X, y), or -1
    ''' if there are none.
    ''' </summary>
    Public Function GetMarkerForCoordinate(ByVal Unr As Integer, ByVal X As Integer, ByVal y As Integer) As Integer

        Dim markers As SimpleList
        Dim a As Integer
        Dim NumberFound As Integer
        Dim myList As SimpleList

        If Me.game.Data.UnitObj(Unr).TempCategory = 1 Then markers = Me.MarkerList
        If Me.game.Data.UnitObj(Unr).TempCategory = 2 Then markers = Me.ArtMarkerList
        If Me.game.Data.UnitObj(Unr).TempCategory = 5 Then markers = Me.ArtMarkerList
        If Me.game.Data.UnitObj(Unr).TempCategory = 3 Then markers = Me.AirMarkerList
        If Me.game.Data.UnitObj(Unr).TempCategory = 4 Then markers = Me.EngineerMarkerList

        If IsNothing(markers) Then
            Return -1
        End If


        NumberFound = -1
        myList = New SimpleList

        For a = 0 To markers.Counter
            If markers.Data1(a) = X And markers.Data2(a) = y Then
                ' Each matching marker gets a random weight from 0 to 1000, and the list is
                ' sorted, so Id(0) is a random pick among markers sharing the hex.
                myList.Add(a, CInt(Rnd() * 1000), 0, 0, 0, 0, 0, True)
            End If
        Next a

        myList.Sort()
        If myList.Counter > -1 Then
            Return myList.Id(0)
        Else
            Return -1
        End If

    End Function


    ''' <summary>
    ''' Returns the Weight 1 marker in the unit's category list nearest to the unit, or -1 when
    ''' there is none or the category has no list.
    ''' </summary>
    Public Function GetMarkerForClosestEnemy(ByVal Unr As Integer) As Integer

        Dim markers As SimpleList
        Dim a As Integer
        Dim NumberFound As Integer
        Dim myList As SimpleList

        If Me.game.Data.UnitObj(Unr).TempCategory = 1 Then markers = Me.MarkerList
        If Me.game.Data.UnitObj(Unr).TempCategory = 2 Then markers = Me.ArtMarkerList
        If Me.game.Data.UnitObj(Unr).TempCategory = 5 Then markers = Me.ArtMarkerList
        If Me.game.Data.UnitObj(Unr).TempCategory = 3 Then markers = Me.AirMarkerList
        If Me.game.Data.UnitObj(Unr).TempCategory = 4 Then markers = Me.EngineerMarkerList

        If IsNothing(markers) Then
            Return -1
        End If
        NumberFound = -1
        myList = New SimpleList
        For a = 0 To markers.Counter
            If markers.Weight(a) = 1 Then
                NumberFound = Me.game.HandyFunctionsObj.Distance(markers.Data1(a), markers.Data2(a), 0, Me.game.Data.UnitObj(Unr).X, Me.game.Data.UnitObj(Unr).Y, 0, 99)
                ' Distance times 5000 dominates the sort key, and the random part of up to 1000
                ' only breaks ties. Distance 3 gives keys from 15000 to 16000, and distance 4
                ' gives keys from 20000 to 21000.
                myList.Add(a, NumberFound * 5000 + CInt(Rnd() * 1000), 0, 0, 0, 0, 0, True)
            End If
        Next a


        myList.Sort()
        If myList.Counter > -1 Then
            Return myList.Id(0)
        Else
            Return -1
        End If

    End Function

End Class
