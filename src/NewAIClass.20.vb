Partial Public Class NewAIClass

    ''' <summary>
    ''' Runs the whole search for one group of units and leaves the winner in BestMove and
    ''' MoveMatrixUnitMarker. The main loop builds one candidate strategy per iteration and scores
    ''' it with GetMoveScore. The first eighth of the iterations (and re-armed iterations) use
    ''' doctrine or random picks; later ones breed from the sorted history. A greedy pass then moves
    ''' single units marker by marker. A final pass sends every reachable category 1 unit against
    ''' each attack target together. Each strategy is a SimpleList with one entry per unit slot:
    ''' Data1 slot, Data2 marker index, Data3/Data4 hex, Data5 carried over from history.
    ''' </summary>
    Sub FindBestMove()

        ' Index of the marker being tried for one unit during the systematic fine-tuning pass;
        ' after that pass it keeps its last value.
        Dim SelectMarker As Integer
        Dim MarkerObj As SimpleList
        ' With this left False, every "If TraceMe" log line is skipped and only the unconditional
        ' AddLog calls write anything; set it True to log which branch each unit took.
        Dim TraceMe As Boolean = False
        ' Forces a full collection before the search, which allocates a new SimpleList for every
        ' iteration and every fine-tune try.
        System.GC.Collect()

        ' Seeding Rnd from turn, round and map width means the same turn and round on the same map
        ' replays the same sequence of Rnd draws.
        Randomize(game.Data.Turn + game.Data.Round + game.Data.MapObj(0).MapWidth)
        ' Start value below any expected score; the IsNothing(BestMove) test at the acceptance
        ' step makes sure the first stored strategy becomes the best even if it scores lower.
        Dim BestScore As Integer = -9999
        Dim StrategyObj As SimpleList
        Dim CurrentScore As Integer
        ' Each ResetTopAt value arms one doctrine: the branch fires while the value is at least
        ' MoveCounter and then sets it to MoveCounter. It therefore covers every unit of exactly
        ' one iteration and then goes quiet until it is set back to 9999. ResetTopAt is never
        ' re-armed, so its "do not move" doctrine runs in one iteration per call only.
        Dim ResetTopAt As Integer
        Dim ResetTopAt2 As Integer
        Dim ResetTopAt3 As Integer

        ' Four uniform draws made once per iteration, so every unit in that iteration sees the
        ' same values; Research is handed to ReturnShockAndAweMarker.
        Dim HeadRandom As Single
        Dim BreakStraighJackedField As Single
        Dim Research As Single
        Dim Doctrine As Single

        Dim HistoryNr As Integer
        Dim MatrixCounter As Integer
        Dim MarkerNr As Integer
        Dim HomeBonus As Boolean
        Dim HexX As Integer
        Dim HexY As Integer
        Dim z As Integer
        Dim TempInt2 As Integer
        Dim t As Integer
        Dim MaxMove As Integer
        ' Counts iterations of the main search loop; it also seeds the per-iteration Random in the
        ' breeding branch and drives the progress display.
        Dim MoveCounter As Integer = 0

        Dim ttxx As Integer
        Dim x As Integer
        Dim MutateTop As Integer
        Dim UnitIndex As Integer
        Dim PermutationOK As Integer
        Dim DoctrineOK As Integer

        Dim Variance1 As Single
        Dim Variance3 As Single
        Dim Variance4 As Single

        Dim TL As Integer
        Dim DoctrineNr As Integer
        Dim TempInt As Integer
        Dim TempInt3 As Integer
        Dim TempInt4 As Integer
        Dim TempInt5 As Integer
        Dim TempInt6 As Integer
        Dim Percent As Integer
        Dim MB1 As Integer
        Dim MB2 As Integer
        Dim TempUnit As Integer

        ' Meeting starts False on every call and becomes True only for stance 3. Attacker is set
        ' only by stances 1 and 2, so any other stance keeps the value from the previous call.
        Meeting = False

        If GetLargestArmy() = GetGameDataTurn() Then
            HomeBonus = True
        Else
            HomeBonus = False
        End If

        If game.Data.RegimeObj(GetGameDataTurn()).AIStance = 1 Then
            Attacker = True
        End If

        If game.Data.RegimeObj(GetGameDataTurn()).AIStance = 2 Then
            Attacker = False
        End If

        'IF MEETING IS ACTIVATED -> THAT IS OVERDE THE ATTACKER DIRECTIVE
        If game.Data.RegimeObj(GetGameDataTurn()).AIStance = 3 Then
            Meeting = True
        End If

        ' History is rebuilt from scratch on every call: HistoryScoreList pairs a HistoryMove slot
        ' number (Id) with that strategy's score (Weight).
        HistoryScoreList = New SimpleList
        HistoryMoveCounter = 0
        BestMove = Nothing
        ' With no general markers there is nothing to search; the method returns with BestMove
        ' still Nothing and the marker arrays not yet reset.
        If MarkerList.Counter = -1 Then
            Exit Sub
        End If


        MarkerNr = 0
        ' Iteration budget; MaxMove is an Integer, so every scaling step below rounds the result
        ' back to a whole number.
        MaxMove = DIFFICULTY_LEVEL_MOVES_FOR_BEST_MOVE
        'IF MANY UNITS ARE INVOLVED, INCREASE ITERATIONS.
        If MoveMatrixCounter > ROLESTRATEGICBOMBER Then
            ' Grows the budget with the square root of the group size. Example: a base of 1000
            ' with 60 unit slots gives 1000 * Sqrt(60 / 15) = 2000 iterations.
            MaxMove = MaxMove * Math.Sqrt(MoveMatrixCounter / 15)
        End If
        If MoveAndAttackRound > 1 Then
            ' Later move-and-attack rounds get a smaller share. Example: a budget of 2000 in round
            ' 2 drops to 1000.
            MaxMove = MaxMove / MoveAndAttackRound
        End If
        ' Very small groups have few combinations, so the budget is cut harder the fewer units
        ' there are. Example: 3 units with a base of 1000 gives 1000 / 2.5 = 400.
        If MoveMatrixCounter <= 1 Then
            MaxMove = MaxMove / 4
        ElseIf MoveMatrixCounter <= 2 Then
            MaxMove = MaxMove / 3
        ElseIf MoveMatrixCounter <= 3 Then
            MaxMove = MaxMove / 2.5
        ElseIf MoveMatrixCounter <= 4 Then
            MaxMove = MaxMove / 2
        ElseIf MoveMatrixCounter <= 5 Then
            MaxMove = MaxMove / 1.5
        End If

        ' Floor on the budget; the iteration count never drops below ROLEARMOUR whatever the
        ' scaling above produced.
        If MaxMove < ROLEARMOUR Then
            MaxMove = ROLEARMOUR
        End If

        ' ResetTopAt starts far above any reachable MoveCounter, so the "do not move" doctrine is
        ' free to fire on the first iteration that reaches its branch.
        ResetTopAt = 99999
        ResetTopAt2 = 9999
        ResetTopAt3 = 9999

        ' MoveMatrixUnitMarker holds the marker index chosen for each unit slot in the strategy
        ' being built, and -1 for none. TempMoveMatrixUnitMarker holds the same for BestMove. Only
        ' slots 1 to 90 are cleared.
        For MatrixCounter = 1 To 90
            MoveMatrixUnitMarker(MatrixCounter) = -1
            TempMoveMatrixUnitMarker(MatrixCounter) = -1
        Next MatrixCounter

        If TraceMe Then AddLog("MAXMOVE = " & Str(MaxMove))

        ' Caches TempUnitPower and TempCombatImprovePercent on every unit that is on the map (X >
        ' -1) and has PreDef -1, once per call, before any strategy is scored.
        For MatrixCounter = 0 To game.Data.UnitCounter
            If game.Data.UnitObj(MatrixCounter).X > -1 And game.Data.UnitObj(MatrixCounter).PreDef = -1 Then
                game.Data.UnitObj(MatrixCounter).TempUnitPower = GetUnitPower(MatrixCounter, False, -1, -1, -1, -1, False, 10, False, False, False)
                game.Data.UnitObj(MatrixCounter).TempCombatImprovePercent = game.HandyFunctionsObj.GetCombatImprovePercent(MatrixCounter)
                ' Diagnostic dump of the cached values, written only for operational group 1.
                If OpGroup = 1 Then
                    AddLog(game.Data.UnitObj(MatrixCounter).Name & " TEMPUNITPOWER = " & Str(game.Data.UnitObj(MatrixCounter).TempUnitPower) & " , COMBATIMPRPERCENT=" & Str(game.Data.UnitObj(MatrixCounter).TempCombatImprovePercent))
                End If
            End If
        Next MatrixCounter

        ' Builds the bounding box AAM1..AAM2 of all hexes with a positive FullAdvanceMatrix value.
        ' The min corner starts at the map size and the max corner at -1, so the first hit sets
        ' both. If no hex qualifies, the box stays inverted, with max -1 below min.
        AAM1.x = game.Data.MapObj(0).MapWidth
        AAM1.y = game.Data.MapObj(0).MapHeight
        AAM2.x = -1
        AAM2.y = -1
        For HexX = 0 To game.Data.MapObj(0).MapWidth
            For HexY = 0 To game.Data.MapObj(0).MapHeight
                If FullAdvanceMatrix(HexX, HexY) > 0 Then
                    If HexX < AAM1.x Then
                        AAM1.x = HexX
                    End If
                    If HexY < AAM1.y Then
                        AAM1.y = HexY
                    End If
                    If HexX > AAM2.x Then
                        AAM2.x = HexX
                    End If
                    If HexY > AAM2.y Then
                        AAM2.y = HexY
                    End If
                End If
            Next HexY
        Next HexX

        ' Builds the box CMS1..CMS2 around all enemy units, widened by ROLEARMOUR hexes on each
        ' side and clamped to the map. Example: if ROLEARMOUR is larger than 3, an enemy at x = 3
        ' gives a left edge of 0. With no enemies the box stays inverted.
        CMS1.x = game.Data.MapObj(0).MapWidth
        CMS1.y = game.Data.MapObj(0).MapHeight
        CMS2.x = -1
        CMS2.y = -1
        For MatrixCounter = 1 To EnemyMatrixCounter
            z = EnemyMatrixUnit(MatrixCounter)
            HexX = game.Data.UnitObj(z).X
            HexY = game.Data.UnitObj(z).Y
            If Math.Max(0, HexX - ROLEARMOUR) < CMS1.x Then
                CMS1.x = Math.Max(0, HexX - ROLEARMOUR)
            End If
            If Math.Max(0, HexY - ROLEARMOUR) < CMS1.y Then
                CMS1.y = Math.Max(0, HexY - ROLEARMOUR)
            End If
            If Math.Min(game.Data.MapObj(0).MapWidth, HexX + ROLEARMOUR) > CMS2.x Then
                CMS2.x = Math.Min(game.Data.MapObj(0).MapWidth, HexX + ROLEARMOUR)
            End If
            If Math.Min(game.Data.MapObj(0).MapHeight, HexY + ROLEARMOUR) > CMS2.y Then
                CMS2.y = Math.Min(game.Data.MapObj(0).MapHeight, HexY + ROLEARMOUR)
            End If
        Next MatrixCounter
        HexX = HexX

        ' Main search loop: one candidate strategy per iteration. Every candidate whose score
        ' differs from the current best goes into the history, and the best one so far is kept in
        ' BestMove.
        Do Until MoveCounter >= MaxMove

            ' A fresh list each iteration, so a strategy already stored in HistoryMove or BestMove
            ' is never changed by later iterations.
            StrategyObj = New SimpleList

            MoveCounter = MoveCounter + 1

            ' Runs at the start of every iteration, before any marker index is drawn from the
            ' marker lists below.
            AddMarkers()

            ' Progress is published on the first iteration and every STRATEGY_MOVEDIVIDER-th one.
            ' The percentage is MoveCounter / MaxMove; for example, iteration 50 of 200 shows 25%.
            If MoveCounter = 1 Or MoveCounter Mod STRATEGY_MOVEDIVIDER = 0 Then
                game.EditObj.AIProgressMax = MaxMove
                game.EditObj.AIProgressNow = MoveCounter
                game.EditObj.TempAIString = game.Data.UnitObj(TempGroupHQ(OpGroup)).Name & ". Round " & Str(MoveAndAttackRound) & ". " & Trim(Str(CInt(MoveCounter / MaxMove * 100))) & "% completed."
            End If

            'perhaps reset limits
            Dim ResetTop As Boolean = False
            ' Only while at least ROLEARMOUR iterations remain: a 2% chance re-arms the
            ' center-target doctrine, otherwise a further 2% chance re-arms the closest-target
            ' doctrine. Either one sets ResetTop, which forces doctrine mode for this iteration
            ' even after the first eighth.
            If MoveCounter + ROLEARMOUR < MaxMove Then
                If Rnd() < 0.02 Then
                    ResetTopAt2 = 9999
                    ResetTop = True
                ElseIf Rnd() < 0.02 Then
                    ResetTopAt3 = 9999
                    ResetTop = True
                End If
            End If

            ' Clears this iteration's assignments; slots that end up with no entry stay at -1.
            For MatrixCounter = 1 To 90
                MoveMatrixUnitMarker(MatrixCounter) = -1
            Next

            Dim taba1 As New SimpleList
            ' Drawn once per iteration, so the shock-and-awe test below goes the same way for
            ' every non-HQ unit in it: below 0.1 for an attacker, below 0.05 otherwise.
            BreakStraighJackedField = Rnd()
            Research = Rnd()
            HeadRandom = Rnd()
            Doctrine = Rnd()

            ' Walks the unit slots 1 to MoveMatrixCounter; a slot holding -1 instead of a unit
            ' gets no entry.
            For MatrixCounter = 1 To MoveMatrixCounter

                TempUnit = MoveMatrixUnit(MatrixCounter)

                If TempUnit > -1 Then

                    'GET THE RIGHT MARKER OBJECT FOR UNIT
                    If game.Data.UnitObj(TempUnit).TempCategory = 1 Then
                        MarkerObj = MarkerList
                    End If
                    If game.Data.UnitObj(TempUnit).TempCategory = 2 Then
                        MarkerObj = ArtMarkerList
                    End If
                    If game.Data.UnitObj(TempUnit).TempCategory = 5 Then
                        MarkerObj = ArtMarkerList
                    End If
                    If game.Data.UnitObj(TempUnit).TempCategory = 3 Then
                        MarkerObj = AirMarkerList
                    End If
                    If game.Data.UnitObj(TempUnit).TempCategory = 4 Then
                        If EngineerMarkerList.Counter > -1 Then
                            MarkerObj = EngineerMarkerList
                        Else
                            MarkerObj = MarkerList
                        End If
                    End If

                    'ASSIGN GOAL MARKER FOR STRATEGIC MOVES
                    If game.Data.UnitObj(TempUnit).TempStrategic = True Then

                        If TraceMe Then AddLog(game.Data.UnitObj(TempUnit).Name & " => Strategic Move")
                        ' Strategic units skip all doctrines: style 3 heads for the center of its
                        ' AIAttack area, any other style for the center of its AIDefend area.
                        If game.Data.UnitObj(TempUnit).AIAttackStyle = 3 Then
                            TempInt6 = game.Data.UnitObj(TempUnit).AIAttack
                        Else
                            TempInt6 = game.Data.UnitObj(TempUnit).AIDefend
                        End If
                        ' With no area index (-1) the strategic unit gets no entry, and its marker
                        ' slot stays -1.
                        If TempInt6 > -1 Then
                            MB1 = AreaCenter(TempInt6).x
                            MB2 = AreaCenter(TempInt6).y

                            TempInt2 = -1
                            ' If the area center holds units of another regime, the target becomes
                            ' the marker with the highest GetTscore in the whole list instead.
                            ' TempInt2 starts at -1, so any non-negative score wins, and on ties
                            ' the first marker is kept.
                            If game.Data.MapObj(0).HexObj(MB1, MB2).UnitCounter > -1 And GetRegime(game.Data.MapObj(0).HexObj(MB1, MB2).Regime) <> GetGameDataTurn() Then
                                For z = 0 To MarkerObj.Counter
                                    If GetTscore(MarkerObj.Data1(z), MarkerObj.Data2(z), -1, False, False) > TempInt2 Then
                                        MB1 = MarkerObj.Data1(z)
                                        MB2 = MarkerObj.Data2(z)
                                        TempInt2 = GetTscore(MB1, MB2, -1, False, False)
                                    End If
                                Next
                            End If
                            ' Looks for a marker exactly on the target hex; the loop does not stop
                            ' early, so when there are duplicates the last match is used.
                            DoctrineNr = -1
                            For z = 0 To MarkerObj.Counter
                                If MarkerObj.Data1(z) = MB1 And MarkerObj.Data2(z) = MB2 Then
                                    DoctrineNr = z
                                End If
                            Next
                            If DoctrineNr = -1 Then
                                'the new marker is added at position COUNTER + 1
                                MarkerObj.Add(50000 + MarkerNr, 2, MB1, MB2, -1, -1, 0, True)
                                DoctrineNr = MarkerObj.Counter
                            End If
                            ' Every entry has Id MarkerNr, Weight 1, Data1 the unit slot, Data2
                            ' the marker index, Data3/Data4 the hex and Data5 0.
                            StrategyObj.Add(MarkerNr, 1, MatrixCounter, DoctrineNr, MB1, MB2, 0, False)
                            PermutationOK = 0
                            MoveMatrixUnitMarker(MatrixCounter) = DoctrineNr
                        End If

                    ElseIf IsNothing(MarkerObj) = False Then

                        'SET VARIABLES FOR DOCTRINE MODE
                        If ResetTop Or MoveCounter <= MaxMove / 8 Then
                            If TraceMe Then AddLog(game.Data.UnitObj(TempUnit).Name & " => Random / Doctrines")
                            ' Doctrine mode runs during the first eighth of the budget or when
                            ' ResetTop is set. PermutationOK = 1 means "no marker assigned yet",
                            ' and TL counts random retries for this unit.
                            MarkerNr = MarkerNr + 1
                            PermutationOK = 1
                            TL = 0
                            ' And binds tighter than Or, so this reads (Attacker and draw < 0.1)
                            ' or (not Attacker and draw < 0.05), and that whole result must also
                            ' hold for a non-HQ unit.
                            If (Attacker And BreakStraighJackedField < 0.1 Or (Not Attacker) And BreakStraighJackedField < 0.05) And game.Data.UnitObj(TempUnit).IsHQ = False Then
                                If TraceMe Then AddLog(game.Data.UnitObj(TempUnit).Name & " => ShockAwe Doctrine")
                                ' When no shock-and-awe marker is found, PermutationOK stays 1 and
                                ' the GoTo after the branches sends the unit into random
                                ' selection.
                                DoctrineNr = ReturnShockAndAweMarker(MarkerObj, Research, MatrixCounter, TempUnit)

                                If DoctrineNr > -1 Then
                                    MB1 = MarkerObj.Data1(DoctrineNr)
                                    MB2 = MarkerObj.Data2(DoctrineNr)

                                    If MB1 = ROLEFIGHTER Then
                                        MB1 = MB1
                                    End If

                                    StrategyObj.Add(MarkerNr, 1, MatrixCounter, DoctrineNr, MB1, MB2, 0, False)
                                    PermutationOK = 0
                                    MoveMatrixUnitMarker(MatrixCounter) = DoctrineNr
                                End If
                            ElseIf (Attacker And BreakStraighJackedField < 0.1 Or (Not Attacker) And BreakStraighJackedField < 0.05) And game.Data.UnitObj(TempUnit).IsHQ = True Then

                                If TraceMe Then AddLog(game.Data.UnitObj(TempUnit).Name & " => HQ in focus Doctrine")

                                ' HQ units that win the shock-and-awe draw take the marker from
                                ' GetSameCoordinateMarker for their own unit instead.
                                DoctrineNr = GetSameCoordinateMarker(TempUnit, MarkerObj)
                                If DoctrineNr > -1 Then
                                    MB1 = MarkerObj.Data1(DoctrineNr)
                                    MB2 = MarkerObj.Data2(DoctrineNr)
                                    StrategyObj.Add(MarkerNr, 1, MatrixCounter, DoctrineNr, MB1, MB2, 0, False)
                                    PermutationOK = 0
                                    MoveMatrixUnitMarker(MatrixCounter) = DoctrineNr
                                End If

                            ElseIf ResetTopAt >= MoveCounter Then

                                'don't move
                                If TraceMe Then AddLog(game.Data.UnitObj(TempUnit).Name & " => Do not move doctrine")
                                ' Setting ResetTopAt to MoveCounter leaves this branch open for
                                ' the remaining units of this iteration only. Example: when it
                                ' fires at iteration 1, every later unit in iteration 1 also stays
                                ' put, but at iteration 2 the test 1 >= 2 fails.
                                DoctrineNr = GetSameCoordinateMarker(TempUnit, MarkerObj)
                                ResetTopAt = MoveCounter
                                If DoctrineNr > -1 Then
                                    MB1 = MarkerObj.Data1(DoctrineNr)
                                    MB2 = MarkerObj.Data2(DoctrineNr)
                                    StrategyObj.Add(MarkerNr, 1, MatrixCounter, DoctrineNr, MB1, MB2, 0, False)
                                    PermutationOK = 0
                                    MoveMatrixUnitMarker(MatrixCounter) = DoctrineNr
                                End If

                            ElseIf ResetTopAt2 >= MoveCounter And (game.Data.UnitObj(TempUnit).AIAttack > -1 Or game.Data.UnitObj(TempUnit).AIDefend > -1) And game.Data.UnitObj(TempUnit).IsHQ = False Then

                                If TraceMe Then AddLog(game.Data.UnitObj(TempUnit).Name & " => Center Target Doctrine")

                                'lets see which attack target he can get to 
                                If game.Data.UnitObj(TempUnit).AIAttack > -1 Then
                                    ' Target is the center of the AIAttack area when there is one,
                                    ' otherwise the AIDefend area; the returned index is read from
                                    ' MarkerObj.
                                    DoctrineNr = GetMarkerForCoordinate(TempUnit, AreaCenter(game.Data.UnitObj(TempUnit).AIAttack).x, AreaCenter(game.Data.UnitObj(TempUnit).AIAttack).y)
                                Else
                                    DoctrineNr = GetMarkerForCoordinate(TempUnit, AreaCenter(game.Data.UnitObj(TempUnit).AIDefend).x, AreaCenter(game.Data.UnitObj(TempUnit).AIDefend).y)
                                End If
                                ' Example of the hand-over: if "do not move" took iteration 1,
                                ' this branch takes iteration 2 and ResetTopAt2 becomes 2.
                                ' Iteration 3 then falls through to the closest-target branch, and
                                ' later iterations go random until a re-arm.
                                ResetTopAt2 = MoveCounter
                                If DoctrineNr > -1 Then
                                    If DoctrineNr > -1 Then
                                        MB1 = MarkerObj.Data1(DoctrineNr)
                                        MB2 = MarkerObj.Data2(DoctrineNr)
                                        StrategyObj.Add(MarkerNr, 1, MatrixCounter, DoctrineNr, MB1, MB2, 0, False)
                                        PermutationOK = 0
                                        MoveMatrixUnitMarker(MatrixCounter) = DoctrineNr
                                    End If
                                End If

                            ElseIf ResetTopAt2 >= MoveCounter And (game.Data.UnitObj(TempUnit).AIAttack > -1 Or game.Data.UnitObj(TempUnit).AIDefend > -1) And game.Data.UnitObj(TempUnit).IsHQ = True Then
                                'BEHIND CENTER OF ATTACKTARGET
                                If TraceMe Then AddLog(game.Data.UnitObj(TempUnit).Name & " => Central Target Doctrine (HQ behind)")
                                ' HQs in this doctrine get a uniformly random marker, with no
                                ' reachability test. Int(Rnd() * (Counter + 1)) gives 0..Counter;
                                ' for example, 0..9 when Counter is 9.
                                z = Int(Rnd() * (MarkerObj.Counter + 1))
                                MB1 = MarkerObj.Data1(z)
                                MB2 = MarkerObj.Data2(z)
                                StrategyObj.Add(MarkerNr, 1, MatrixCounter, z, MB1, MB2, 0, False)
                                PermutationOK = 0
                                MoveMatrixUnitMarker(MatrixCounter) = z
                            ElseIf ResetTopAt3 >= MoveCounter And (game.Data.UnitObj(TempUnit).AIAttack > -1 Or game.Data.UnitObj(TempUnit).AIDefend > -1) And game.Data.UnitObj(TempUnit).IsHQ = False Then

                                If TraceMe Then AddLog(game.Data.UnitObj(TempUnit).Name & " => Closest Target")

                                'lets see which attack target he can get to 
                                DoctrineNr = GetMarkerForClosestEnemy(TempUnit)
                                ' Same one-iteration arming as ResetTopAt2, for the closest-enemy
                                ' doctrine.
                                ResetTopAt3 = MoveCounter
                                If DoctrineNr > -1 Then
                                    If DoctrineNr > -1 Then
                                        MB1 = MarkerObj.Data1(DoctrineNr)
                                        MB2 = MarkerObj.Data2(DoctrineNr)
                                        StrategyObj.Add(MarkerNr, 1, MatrixCounter, DoctrineNr, MB1, MB2, 0, False)
                                        PermutationOK = 0
                                        MoveMatrixUnitMarker(MatrixCounter) = DoctrineNr
                                    End If
                                End If

                            ElseIf ResetTopAt3 >= MoveCounter And (game.Data.UnitObj(TempUnit).AIAttack > -1 Or game.Data.UnitObj(TempUnit).AIDefend > -1) And game.Data.UnitObj(TempUnit).IsHQ = True Then
                                If TraceMe Then AddLog(game.Data.UnitObj(TempUnit).Name & " => Closest Target (HQ)")
                                ' HQ counterpart: a random marker with no reachability test, and
                                ' no change to the ResetTopAt3 threshold.
                                z = Int(Rnd() * (MarkerObj.Counter + 1))
                                MB1 = MarkerObj.Data1(z)
                                MB2 = MarkerObj.Data2(z)
                                StrategyObj.Add(MarkerNr, 1, MatrixCounter, z, MB1, MB2, 0, False)
                                PermutationOK = 0
                                MoveMatrixUnitMarker(MatrixCounter) = z
                            Else

                                'SELECT MARKER AT RANDOM

PermutationH:

                                ' Target of the GoTo below: each pass draws one random marker and
                                ' counts the try in TL.
                                TL = TL + 1
                                z = Int(Rnd() * (MarkerObj.Counter + 1))

                                ' A marker counts as usable when the unit's move cost to it is
                                ' below 9999 or the unit already stands on it; an unusable draw
                                ' leaves PermutationOK at 1 for a retry.
                                If MoveMatrix(MatrixCounter, MarkerObj.Data1(z), MarkerObj.Data2(z)) < 9999 Or (game.Data.UnitObj(TempUnit).X = MarkerObj.Data1(z) And game.Data.UnitObj(TempUnit).Y = MarkerObj.Data2(z)) Then

                                    ' Each ElseIf makes a fresh Rnd draw, so these chances apply
                                    ' one after another. Mutation shifts each coordinate by
                                    ' Int(Rnd * 4 - 2), which is -2 to 1 because Int floors.
                                    ' Example: Rnd 0.1 gives Int(-1.6) = -2, and Rnd 0.9 gives
                                    ' Int(1.6) = 1.
                                    If Rnd() < 0.25 And game.Data.UnitObj(TempUnit).TempCategory = 1 Then
                                        'mutate marker
                                        If TraceMe Then AddLog(game.Data.UnitObj(TempUnit).Name & " => RANDOM : MUTATED MARKER")
                                        MB1 = MarkerObj.Data1(z) + Int(Rnd() * 4 - 2)
                                        MB2 = MarkerObj.Data2(z) + Int(Rnd() * 4 - 2)
                                        ' The shifted hex is thrown away if it falls off the map
                                        ' or is out of reach. The entry still stores marker index
                                        ' z, so its coordinates can differ from that marker's.
                                        If MB1 < 0 Or MB2 < 0 Or MB1 > game.Data.MapObj(0).MapWidth Or MB2 > game.Data.MapObj(0).MapHeight Then
                                            MB1 = MarkerObj.Data1(z)
                                            MB2 = MarkerObj.Data2(z)
                                        End If
                                        If MoveMatrix(MatrixCounter, MB1, MB2) >= 9999 Then
                                            MB1 = MarkerObj.Data1(z)
                                            MB2 = MarkerObj.Data2(z)
                                        End If
                                    ElseIf Rnd() < 0.25 And game.Data.UnitObj(TempUnit).TempCategory <> 3 And CorpsStance(OpGroup) = 1 Then
                                        If TraceMe Then AddLog(game.Data.UnitObj(TempUnit).Name & " => RANDOM AIR : Own Coordinate")
                                        DoctrineNr = GetSameCoordinateMarker(TempUnit, MarkerObj)
                                        If DoctrineNr > -1 Then z = DoctrineNr
                                        MB1 = MarkerObj.Data1(z)
                                        MB2 = MarkerObj.Data2(z)
                                    ElseIf Rnd() < 0.25 And game.Data.UnitObj(TempUnit).IsHQ = True Then
                                        DoctrineNr = GetSameCoordinateMarker(TempUnit, MarkerObj)
                                        If TraceMe Then AddLog(game.Data.UnitObj(TempUnit).Name & " => RANDOM HQ : Different Coordinate")
                                        If DoctrineNr > -1 Then z = DoctrineNr
                                        MB1 = MarkerObj.Data1(z)
                                        MB2 = MarkerObj.Data2(z)
                                    Else
                                        'keep good marker
                                        If TraceMe Then AddLog(game.Data.UnitObj(TempUnit).Name & " => RANDOM : RANDOM MARKER")
                                        MB1 = MarkerObj.Data1(z)
                                        MB2 = MarkerObj.Data2(z)
                                    End If
                                    ' MarkerNr is incremented before every Add so that entry Ids
                                    ' differ within the call.
                                    MarkerNr = MarkerNr + 1
                                    StrategyObj.Add(MarkerNr, 1, MatrixCounter, z, MB1, MB2, 0, False)
                                    PermutationOK = 0
                                    MoveMatrixUnitMarker(MatrixCounter) = z

                                End If

                            End If

                            ' Jumps back into the random-selection branch, so any doctrine that
                            ' found no marker falls back to random picks. After 100 failed draws
                            ' the unit gets no entry in this iteration.
                            If PermutationOK = 1 And TL < 100 Then GoTo PermutationH

                        Else

                            ' Breeding mode. The Random is recreated with the same seed for every
                            ' unit in an iteration, so all of them get the same Variance4 and the
                            ' same mode, and they all copy from the same history record. Variance4
                            ' is the fourth root of a uniform draw, which pushes it toward 1: for
                            ' example, 0.0625 becomes 0.5 and 0.5 becomes about 0.84.
                            Dim r As New Random(MoveCounter + game.Data.Round * 4002)
                            Variance4 = r.Next(0, 100000) / 100000
                            Variance4 = Math.Sqrt(Math.Sqrt(Variance4))
                            MutateTop = 0
                            ' The final three iterations always use the record rated 1 (Variance4
                            ' = 1). MutateTop blocks the cross-copy and doctrine branches so the
                            ' top record is only varied lightly.
                            If MoveCounter >= MaxMove - 2 Then
                                Variance4 = 1
                                MutateTop = 1
                                If TraceMe Then AddLog("MODE: Mutate top record")
                            ElseIf r.Next(0, 100) < STRATEGY_MOVEDIVIDER Then
                                If Rnd() > 0.5 Then
                                    Variance4 = 1
                                End If
                                If TraceMe Then AddLog("MODE: Mix old record with top record")
                            ElseIf r.Next(0, 100) > STRATEGY_MOVEDIVIDER Then
                                Variance4 = 1
                                MutateTop = 1
                                If TraceMe Then AddLog("MODE: Mutate top record")
                            Else
                                If Rnd() > 0.5 Then
                                    Variance4 = Math.Sqrt(Math.Sqrt(Rnd()))
                                End If
                                If TraceMe Then AddLog("MODE: Mix old record with other old record")

                            End If

                            'VARIANCE 4 > MORE AND MORE TOP PERFORMANCE IS USED (BEST OF THE BEST!)

                            'VARIANCE 3 IS THE PROBABILITY THAT ONLY ONE UNIT IS MUTATED AND 
                            Variance3 = Math.Min(0.5, CSng(2 / (1 + MoveMatrixCounter)))
                            'ELSE MORE LIKELY THAT MULTIPLE UNITS ARE MUTATED.

                            If TraceMe Then AddLog(game.Data.UnitObj(TempUnit).Name & " => VARIATIONS OF SUCCESFULL")
                            ' Scans the history from position Counter down and uses the first
                            ' record whose normalized score is at or below Variance4. Scores are
                            ' scaled between the weights at positions 0 and Counter. Example:
                            ' weights 100, 150 and 300 give 0, 0.25 and 1, so Variance4 0.84 picks
                            ' the 150 record. If all weights are equal, every record scales to 0
                            ' and the last one is used.
                            For z = HistoryScoreList.Counter To 0 Step -1

                                t = HistoryScoreList.Weight(HistoryScoreList.Counter) - HistoryScoreList.Weight(0)
                                If t <> 0 Then Variance1 = (HistoryScoreList.Weight(z) - HistoryScoreList.Weight(0)) / t Else Variance1 = 0

                                If Variance1 <= Variance4 Then

                                    HistoryNr = HistoryScoreList.Id(z)
                                    MarkerNr = MarkerNr + 1

                                    ' In the third-to-last iteration, HQs copied from the record
                                    ' are moved to GetNormalDefensiveCenterMarker, read from
                                    ' MarkerList. Other units, or HQs with no such marker, copy
                                    ' their old entry including Data5.
                                    If MoveCounter = MaxMove - 2 Then
                                        If TraceMe Then AddLog(game.Data.UnitObj(TempUnit).Name & " => COPY MARKER FROM SELF + GIVE DEFENSIVE LOC TO HQ")
                                        TempInt3 = HistoryMove(HistoryNr).FindNr(-1, MatrixCounter, -1, -1, -1, -1)
                                        If TempInt3 > -1 Then
                                            TempUnit = MoveMatrixUnit(HistoryMove(HistoryNr).Data1(TempInt3))
                                            DoctrineNr = -1
                                            If game.Data.UnitObj(TempUnit).IsHQ Then
                                                DoctrineNr = GetNormalDefensiveCenterMarker(TempUnit, HistoryMove(HistoryNr).Data1(TempInt3))
                                                If DoctrineNr > -1 Then
                                                    StrategyObj.Add(MarkerNr, 1, MatrixCounter, DoctrineNr, MarkerList.Data1(DoctrineNr), MarkerList.Data2(DoctrineNr), 0, False)
                                                    MoveMatrixUnitMarker(MatrixCounter) = DoctrineNr
                                                End If
                                            End If
                                            If DoctrineNr = -1 Then
                                                StrategyObj.Add(MarkerNr, 1, MatrixCounter, HistoryMove(HistoryNr).Data2(TempInt3), HistoryMove(HistoryNr).Data3(TempInt3), HistoryMove(HistoryNr).Data4(TempInt3), HistoryMove(HistoryNr).Data5(TempInt3), False)
                                                MoveMatrixUnitMarker(MatrixCounter) = HistoryMove(HistoryNr).Data2(TempInt3)
                                            End If
                                        End If
                                    ElseIf MoveCounter = MaxMove - 1 Then
                                        If TraceMe Then AddLog(game.Data.UnitObj(TempUnit).Name & " => COPY MARKER FROM SELF + GIVE FALLBACK LOC TO HQ")
                                        TempInt3 = HistoryMove(HistoryNr).FindNr(-1, MatrixCounter, -1, -1, -1, -1)
                                        If TempInt3 > -1 Then
                                            TempUnit = MoveMatrixUnit(HistoryMove(HistoryNr).Data1(TempInt3))
                                            DoctrineNr = -1
                                            If game.Data.UnitObj(TempUnit).IsHQ Then
                                                DoctrineNr = GetNormalFallbackCenterMarker(TempUnit, HistoryMove(HistoryNr).Data1(TempInt3))
                                                If DoctrineNr > -1 Then
                                                    StrategyObj.Add(MarkerNr, 1, MatrixCounter, DoctrineNr, MarkerList.Data1(DoctrineNr), MarkerList.Data2(DoctrineNr), 0, False)
                                                    MoveMatrixUnitMarker(MatrixCounter) = DoctrineNr
                                                End If
                                            End If
                                            If DoctrineNr = -1 Then
                                                StrategyObj.Add(MarkerNr, 1, MatrixCounter, HistoryMove(HistoryNr).Data2(TempInt3), HistoryMove(HistoryNr).Data3(TempInt3), HistoryMove(HistoryNr).Data4(TempInt3), HistoryMove(HistoryNr).Data5(TempInt3), False)
                                                MoveMatrixUnitMarker(MatrixCounter) = HistoryMove(HistoryNr).Data2(TempInt3)
                                            End If
                                        End If
                                    ElseIf Rnd() > Variance3 Then
                                        If TraceMe Then AddLog(game.Data.UnitObj(TempUnit).Name & " => COPY MARKER FROM SELF")
                                        TempInt3 = HistoryMove(HistoryNr).FindNr(-1, MatrixCounter, -1, -1, -1, -1)
                                        If TempInt3 > -1 Then
                                            StrategyObj.Add(MarkerNr, 1, MatrixCounter, HistoryMove(HistoryNr).Data2(TempInt3), HistoryMove(HistoryNr).Data3(TempInt3), HistoryMove(HistoryNr).Data4(TempInt3), HistoryMove(HistoryNr).Data5(TempInt3), False)
                                            MoveMatrixUnitMarker(MatrixCounter) = HistoryMove(HistoryNr).Data2(TempInt3)
                                        End If
                                    ElseIf Rnd() < 0.1 And MutateTop = 0 Then
                                        If TraceMe Then AddLog(game.Data.UnitObj(TempUnit).Name & " => COPY MARKER FROM OTHER STRAT.")
                                        TempInt3 = HistoryMove(HistoryNr).FindNr(-1, MatrixCounter, -1, -1, -1, -1)
                                        If TempInt3 > -1 Then
                                            MarkerNr = MarkerNr + 1
                                            z = HistoryMove(HistoryNr).Data2(TempInt3)
                                            MB1 = HistoryMove(HistoryNr).Data3(TempInt3)
                                            MB2 = HistoryMove(HistoryNr).Data4(TempInt3)

                                            StrategyObj.Add(MarkerNr, 1, MatrixCounter, z, MB1, MB2, 0, False)
                                            MoveMatrixUnitMarker(MatrixCounter) = z
                                        Else
                                            z = Int(Rnd() * (MarkerObj.Counter + 1))
                                            MB1 = MarkerObj.Data1(z)
                                            MB2 = MarkerObj.Data2(z)
                                            MarkerNr = MarkerNr + 1
                                            StrategyObj.Add(MarkerNr, 1, MatrixCounter, z, MB1, MB2, 0, False)
                                            PermutationOK = 0
                                            MoveMatrixUnitMarker(MatrixCounter) = z
                                            TempInt3 = -1
                                        End If

                                    ElseIf Rnd() < 0.5 And MutateTop = 0 Then
                                        ' Percent picks the doctrine, and TempInt decides the
                                        ' reach: below STRATEGY_MINIMUMEPATURN only this unit's
                                        ' slot gets it, otherwise every slot from 1 to
                                        ' MoveMatrixCounter is tested.
                                        Percent = Rnd() * 100
                                        TempInt = Rnd() * 100
                                        'these variarious methods define what percentage of the hitoric movewhere mutated how partly
                                        If TempInt < STRATEGY_MINIMUMEPATURN Then
                                            TempInt4 = MatrixCounter
                                            TempInt5 = MatrixCounter
                                            TempInt6 = 0
                                            If TraceMe Then AddLog(game.Data.UnitObj(TempUnit).Name & " => DOCTRINE. JUST THIS UNIT.")
                                        Else
                                            TempInt4 = 1
                                            TempInt5 = MoveMatrixCounter
                                            TempInt6 = 1
                                            If TraceMe Then AddLog(game.Data.UnitObj(TempUnit).Name & " => DOCTRINE. FULL HISTORICAL.")
                                        End If
                                        For TempInt2 = TempInt4 To TempInt5
                                            DoctrineOK = 0
                                            If game.Data.RuleVar(356) = 0 Then
                                                ' With RuleVar 356 at 0, And binds tighter than Or.
                                                ' So another slot qualifies when it shares a
                                                ' Historical value above -1 with this unit, or when
                                                ' only this unit is targeted; in both cases the
                                                ' category must match too.
                                                If MoveMatrixUnit(TempInt2) > -1 AndAlso (game.Data.UnitObj(MoveMatrixUnit(MatrixCounter)).Historical = game.Data.UnitObj(MoveMatrixUnit(TempInt2)).Historical And game.Data.UnitObj(MoveMatrixUnit(TempInt2)).Historical > -1 Or TempInt6 = 0) Then
                                                    If game.Data.UnitObj(MoveMatrixUnit(MatrixCounter)).TempCategory = game.Data.UnitObj(MoveMatrixUnit(TempInt2)).TempCategory Then
                                                        DoctrineOK = 1
                                                    End If
                                                End If
                                            Else
                                                ' With RuleVar 356 set, each other slot joins with
                                                ' chance 1 - 2 / MoveMatrixCounter; for example, 80%
                                                ' with 10 units. Only same-category units can join.
                                                If MoveMatrixUnit(TempInt2) > -1 AndAlso (MatrixCounter = TempInt2 Or Rnd() > 2 / MoveMatrixCounter) Then
                                                    If game.Data.UnitObj(MoveMatrixUnit(MatrixCounter)).TempCategory = game.Data.UnitObj(MoveMatrixUnit(TempInt2)).TempCategory Then
                                                        'OneInX chance to transferyour doctrine or just one case
                                                        'have the same role.
                                                        DoctrineOK = 1
                                                    End If
                                                End If
                                            End If

                                            If DoctrineOK = 1 Then
                                                DoctrineNr = -1
                                                ' Percent bands: below 25 shock and awe, below
                                                ' STRATEGY_MINIMUMEPATURN stay put, below 75 the
                                                ' AIAttack center (or a random marker when there is
                                                ' none), and otherwise the closest enemy.
                                                If Percent < 25 Then
                                                    'go for shock and awe
                                                    DoctrineNr = ReturnShockAndAweMarker(MarkerObj, Research, MatrixCounter, TempUnit)
                                                    If TraceMe Then AddLog(game.Data.UnitObj(MoveMatrixUnit(TempInt2)).Name & " => SHOCK&AWE")
                                                ElseIf Percent < STRATEGY_MINIMUMEPATURN Then
                                                    'so he stays)
                                                    DoctrineNr = GetSameCoordinateMarker(MoveMatrixUnit(TempInt2), MarkerObj)
                                                    If TraceMe Then AddLog(game.Data.UnitObj(MoveMatrixUnit(TempInt2)).Name & " => STAY PUT")
                                                ElseIf Percent < 75 Then
                                                    'go for the center of the area
                                                    If game.Data.UnitObj(TempUnit).AIAttack > -1 Then
                                                        If TraceMe Then AddLog(game.Data.UnitObj(MoveMatrixUnit(TempInt2)).Name & " => ATTACK CENTER")
                                                        DoctrineNr = GetMarkerForCoordinate(MoveMatrixUnit(TempInt2), AreaCenter(game.Data.UnitObj(TempUnit).AIAttack).x, AreaCenter(game.Data.UnitObj(TempUnit).AIAttack).y)
                                                    Else
                                                        If TraceMe Then AddLog(game.Data.UnitObj(MoveMatrixUnit(TempInt2)).Name & " => Random MArker")
                                                        DoctrineNr = Int(Rnd() * (MarkerObj.Counter + 1))
                                                    End If
                                                Else
                                                    'go for the closest enemy
                                                    If TraceMe Then AddLog(game.Data.UnitObj(MoveMatrixUnit(TempInt2)).Name & " => CLOSEST ENEMY")
                                                    ' Half the time the closest enemy is measured from
                                                    ' the slot being assigned, and half the time from
                                                    ' the unit that triggered the doctrine.
                                                    If Rnd() > 0.5 Then
                                                        DoctrineNr = GetMarkerForClosestEnemy(MoveMatrixUnit(TempInt2))
                                                    Else
                                                        DoctrineNr = GetMarkerForClosestEnemy(TempUnit)
                                                    End If
                                                End If
                                                If DoctrineNr > -1 Then
                                                    ' The doctrine marker is used only if the assigned
                                                    ' slot can reach it or already stands on it;
                                                    ' otherwise that slot gets nothing from this
                                                    ' doctrine.
                                                    If MoveMatrix(TempInt2, MarkerObj.Data1(DoctrineNr), MarkerObj.Data2(DoctrineNr)) < 9999 Or (game.Data.UnitObj(MoveMatrixUnit(TempInt2)).X = MarkerObj.Data1(DoctrineNr) And game.Data.UnitObj(MoveMatrixUnit(TempInt2)).Y = MarkerObj.Data2(DoctrineNr)) Then
                                                        MB1 = MarkerObj.Data1(DoctrineNr)
                                                        MB2 = MarkerObj.Data2(DoctrineNr)
                                                        MarkerNr = MarkerNr + 1
                                                        StrategyObj.Add(MarkerNr, 1, TempInt2, DoctrineNr, MB1, MB2, 0, False)
                                                        MoveMatrixUnitMarker(TempInt2) = DoctrineNr
                                                    End If
                                                End If
                                            End If
                                        Next

                                    Else

                                        If TraceMe Then AddLog(game.Data.UnitObj(TempUnit).Name & " => NOT COPY : TAKE RANDOM MARKER")
                                        z = Int(Rnd() * (MarkerObj.Counter + 1))
                                        MB1 = MarkerObj.Data1(z)
                                        MB2 = MarkerObj.Data2(z)
                                        ' The fallback takes a random marker with no reachability
                                        ' test. A category 1 unit then has a 50% chance of a
                                        ' coordinate shift, reverted when off map or out of reach.
                                        If Rnd() < 0.5 And game.Data.UnitObj(TempUnit).TempCategory = 1 Then
                                            'mutate marker
                                            If TraceMe Then AddLog(game.Data.UnitObj(TempUnit).Name & "!!! MUTATED MARKER")
                                            MB1 = MarkerObj.Data1(z) + Int(Rnd() * 4 - 2)
                                            MB2 = MarkerObj.Data2(z) + Int(Rnd() * 4 - 2)
                                            If MB1 < 0 Or MB2 < 0 Or MB1 > game.Data.MapObj(0).MapWidth Or MB2 > game.Data.MapObj(0).MapHeight Then
                                                MB1 = MarkerObj.Data1(z)
                                                MB2 = MarkerObj.Data2(z)
                                            End If
                                            If MoveMatrix(MatrixCounter, MB1, MB2) >= 9999 Then
                                                MB1 = MarkerObj.Data1(z)
                                                MB2 = MarkerObj.Data2(z)
                                            End If
                                        End If
                                        MarkerNr = MarkerNr + 1
                                        StrategyObj.Add(MarkerNr, 1, MatrixCounter, z, MB1, MB2, 0, False)
                                        PermutationOK = 0
                                        MoveMatrixUnitMarker(MatrixCounter) = z
                                        TempInt3 = -1
                                    End If
                                    ' Only the first record that passes the Variance4 test is used
                                    ' for this unit.
                                    Exit For

                                End If
                            Next z
                            z = z

                        End If

                    End If

                End If
            Next MatrixCounter

            ' The whole candidate is scored at once; the same value decides both its place in the
            ' history and whether it becomes BestMove.
            CurrentScore = GetMoveScore(StrategyObj, False)
            AddLog(Str(MoveCounter) & ") CurrentScore = " & Str(CurrentScore) & ", BestScore=" & Str(BestScore))

            ' A candidate scoring exactly the current best is not stored, which keeps repeated
            ' copies of the best out of the history.
            If CurrentScore <> BestScore Then


                ' HistoryMoveCounter only grows, so every stored strategy keeps its own
                ' HistoryMove slot, and the score list is re-sorted after each add so
                ' position-based selection above stays valid.
                HistoryMove(HistoryMoveCounter) = StrategyObj
                HistoryScoreList.Add(HistoryMoveCounter, CurrentScore, 0, 0, 0, 0, 0, False)
                HistoryScoreList.Sort()
                HistoryMoveCounter = HistoryMoveCounter + 1
                MoveCounter = MoveCounter
                'ONLY REMOVE RECORDS IF HISTORY LIST IS AT MAX
                If HistoryScoreList.Counter > 450 Then
                    ' Over 450 entries, one record is dropped from the first half of the
                    ' positions. Rnd() * Counter * 0.5 is rounded to a position; for example, with
                    ' Counter 451 that is 0 to about 226. The Id at that position is what gets
                    ' passed to Remove.
                    HistoryScoreList.Remove(HistoryScoreList.Id(Rnd() * HistoryScoreList.Counter * 0.5))
                End If

                ' A new best records its marker assignment in TempMoveMatrixUnitMarker. BestMove
                ' keeps this list object, because StrategyObj gets a fresh list on the next
                ' iteration.
                If CurrentScore > BestScore Or IsNothing(BestMove) Then

                    For MatrixCounter = 1 To MoveMatrixCounter
                        TempMoveMatrixUnitMarker(MatrixCounter) = MoveMatrixUnitMarker(MatrixCounter)
                    Next
                    BestMove = StrategyObj
                    BestScore = CurrentScore
                    If TraceMe Then AddLog("NEW BEST SCORE = " & Str(CurrentScore))
                Else
                    If TraceMe Then AddLog("OLD BEST SCORE = " & Str(BestScore))
                End If
            End If


        Loop

        'FINE TUNE THE ONCE ASSIGNED SCORES OR CHECK WETHER SOMETHING IS WRONG
        '==============================================================

        Dim EnemyInCommandRange(1) As Boolean

        ' PreDoctrineChance at or above 1 turns off the fine-tuning pass. A ProdBonus of 100 or
        ' more enables it, and markers with Id 9999 or above then get a 10% chance. At 250 or more
        ' every marker is considered, because Rnd() > 0 holds for any non-zero draw.
        Dim PreDoctrineChance As Single = 1.1
        If game.Data.RegimeObj(game.Data.Turn).ProdBonus >= 100 Then
            PreDoctrineChance = 0.9
        End If
        If game.Data.RegimeObj(game.Data.Turn).ProdBonus >= 250 Then
            PreDoctrineChance = 0
        End If

        AddLog("START SYSTEMATICAL CORTEX")
        ' Runs after the random search and before both systematic passes, so markers added here
        ' are only tried by fine-tuning and attack permutations.
        AddExtraMarkers()
        For UnitIndex = 1 To MoveMatrixCounter
            DoctrineNr = BestMove.FindNr(-1, UnitIndex, -1, -1, -1, -1)
            TempUnit = MoveMatrixUnit(UnitIndex)

            ' And and AndAlso share precedence here, so the first two tests are combined and
            ' AndAlso then skips the unit lookup when the slot holds -1. Strategic units are never
            ' fine-tuned.
            If TempUnit > -1 And PreDoctrineChance < 1 AndAlso game.Data.UnitObj(TempUnit).TempStrategic = False Then

                'INCREMENTAL FINE TUNE - TRY TO MOVE UNIT TO BEST TILE
                '-----------------------------------------------------------------------------

                'GET THE RIGHT MARKER OBJECT FOR UNIT
                If game.Data.UnitObj(TempUnit).TempCategory = 1 Then
                    MarkerObj = MarkerList
                End If
                If game.Data.UnitObj(TempUnit).TempCategory = 2 Then
                    MarkerObj = ArtMarkerList
                End If
                If game.Data.UnitObj(TempUnit).TempCategory = 5 Then
                    MarkerObj = ArtMarkerList
                End If
                If game.Data.UnitObj(TempUnit).TempCategory = 3 Then
                    MarkerObj = AirMarkerList
                End If
                If game.Data.UnitObj(TempUnit).TempCategory = 4 Then
                    If EngineerMarkerList.Counter > -1 Then
                        MarkerObj = EngineerMarkerList
                    Else
                        MarkerObj = MarkerList
                    End If
                End If

                'LOOP THROUGH SELECTABLE MARKERS TO FIND OUT WHICH MARKERS THE UNIT CAN
                'AFFORD TO GO TO.
                'IF WE ALLOW DOCTRINE, THEN THERE IS A RANDOM CHANCE A
                'MARKER IS NOT CONSIDERED AS A SELECTABLE MARKER FOR FINETUNING
                ReDim EnemyInCommandRange(MarkerObj.Counter)
                ' EnemyInCommandRange is reused as a per-marker "selectable" flag. A marker with a
                ' target in Data3 > -1 is selectable when the move cost plus MoveApCostPreview to
                ' that target fits the unit's lowest AP. Example: 12 + 8 = 20 against 18 AP is
                ' rejected. A marker without a target only needs its move cost to fit.
                For MatrixCounter = MarkerObj.Counter To 0 Step -1
                    EnemyInCommandRange(MatrixCounter) = True
                    If Rnd() > PreDoctrineChance Or MarkerObj.Id(MatrixCounter) < 9999 Then
                        If MarkerObj.Data3(MatrixCounter) > -1 Then
                            'AP COST FOR MOVING TO LOCATION
                            TempInt5 = game.HandyFunctionsObj.MoveApCostPreview(TempUnit, MarkerObj.Data1(MatrixCounter), MarkerObj.Data2(MatrixCounter), 0, MarkerObj.Data3(MatrixCounter), MarkerObj.Data4(MatrixCounter), 0, True, False, False, False, False, False, False, False, -1, 0)
                            'TOTAL AP COST = CURRENT AP USAGE + AP FO MOVING TO LOCATION
                            'IF THE AP COST IS GREATER THEN THE LOWEST AP, THE MARKER IS NOT SELECTABLE
                            If TempInt5 + MoveMatrix(UnitIndex, MarkerObj.Data1(MatrixCounter), MarkerObj.Data2(MatrixCounter)) > game.HandyFunctionsObj.GetLowestAp(TempUnit, False) Then
                                EnemyInCommandRange(MatrixCounter) = False
                            End If
                        Else
                            If MoveMatrix(UnitIndex, MarkerObj.Data1(MatrixCounter), MarkerObj.Data2(MatrixCounter)) > game.HandyFunctionsObj.GetLowestAp(TempUnit, False) Then
                                EnemyInCommandRange(MatrixCounter) = False
                            End If
                        End If
                    Else

                        'THEN THE MARKER IS NOT CONSIDERAED AS ASELECFTABGLE MARKER FOR TEMPUNIT
                        EnemyInCommandRange(MatrixCounter) = False

                    End If
                Next

                'FOR EACH SELECTABLE MARKER, TRY MOVING THE UNIT TO THAT MARKER
                For SelectMarker = 0 To MarkerObj.Counter
                    ' Each try starts from the current BestMove and its saved assignment, then
                    ' moves only this slot. An accepted improvement becomes the base for every
                    ' later try, so the pass is a greedy climb.
                    If EnemyInCommandRange(SelectMarker) Then

                        StrategyObj = New SimpleList ' Holds the modified temp copy of bestmoves.
                        For MatrixCounter = 0 To BestMove.Counter
                            StrategyObj.Add(BestMove.Id(MatrixCounter), BestMove.Weight(MatrixCounter), BestMove.Data1(MatrixCounter), BestMove.Data2(MatrixCounter), BestMove.Data3(MatrixCounter), BestMove.Data4(MatrixCounter), BestMove.Data5(MatrixCounter), False)
                        Next
                        'RESET THE MOVEMATRIX
                        For MatrixCounter = 1 To MoveMatrixCounter
                            MoveMatrixUnitMarker(MatrixCounter) = TempMoveMatrixUnitMarker(MatrixCounter)
                        Next
                        MoveMatrixUnitMarker(UnitIndex) = SelectMarker
                        DoctrineNr = StrategyObj.FindNr(-1, UnitIndex, -1, -1, -1, -1)
                        ' Overwrites the slot's existing entry in place; Data5 keeps the value
                        ' copied from BestMove.
                        If DoctrineNr > -1 Then
                            'IF THE UNIT ALREADY HAD A MARKER, THEN CHANGE THAT MARKER
                            StrategyObj.Weight(DoctrineNr) = 1
                            StrategyObj.Data1(DoctrineNr) = UnitIndex
                            StrategyObj.Data2(DoctrineNr) = SelectMarker
                            StrategyObj.Data3(DoctrineNr) = MarkerObj.Data1(SelectMarker)
                            StrategyObj.Data4(DoctrineNr) = MarkerObj.Data2(SelectMarker)
                        Else
                            MarkerNr = MarkerNr + 1
                            StrategyObj.Add(MarkerNr, 1, UnitIndex, SelectMarker, MarkerObj.Data1(SelectMarker), MarkerObj.Data2(SelectMarker), 0, False)
                        End If

                        CurrentScore = GetMoveScore(StrategyObj, False)
                        ' Only a strict improvement is accepted, so a tie never replaces the
                        ' current best.
                        If CurrentScore > BestScore Then
                            For MatrixCounter = 1 To MoveMatrixCounter
                                TempMoveMatrixUnitMarker(MatrixCounter) = MoveMatrixUnitMarker(MatrixCounter)
                            Next
                            AddLog(Str(SelectMarker) & ") New sys Bestscore=" & Str(BestScore) & ", CurrentScore = " & Str(CurrentScore))
                            BestMove = StrategyObj
                            BestScore = CurrentScore
                        End If

                        ' Progress updates every STRATEGY_MOVEDIVIDER-th marker and shows which
                        ' unit slot is being tuned.
                        If SelectMarker Mod STRATEGY_MOVEDIVIDER = 0 Then
                            game.EditObj.AIProgressMax = MoveMatrixCounter
                            game.EditObj.AIProgressNow = UnitIndex
                            game.EditObj.TempAIString = "Systematical finetuning. Round " & Str(UnitIndex) & "/" & Str(MoveMatrixCounter)
                        End If
                    End If
                Next
            End If
        Next
        ' The attack-permutation pass groups markers by target hex (Data3, Data4). For each group
        ' not yet handled, every reachable category 1 unit is sent to its cheapest marker in that
        ' group, and the combination is scored as one strategy.
        AddLog("START SYSTEMATICAL ATTACK PERMUTATIONS")
        'SYSTEMATICALLY SEARCH FOR BETTER ATTACK PERMUATIONS FOR ONE-MOVE ATTACKS...GO
        'SYSTEMATICALL THROUGH MARKER LIST...

        ReDim EnemyInCommandRange(MarkerList.Counter)
        ' ReDim without Preserve resets every flag to False, so EnemyInCommandRange now means
        ' "target group already tried".
        Dim UnitDone(MoveMatrixCounter) As Boolean
        For ttxx = 0 To MarkerList.Counter
            TempInt4 = 0
            If EnemyInCommandRange(ttxx) = False Then
                StrategyObj = New SimpleList ' Holds the modified temp copy of bestmoves.
                For MatrixCounter = 0 To BestMove.Counter
                    StrategyObj.Add(BestMove.Id(MatrixCounter), BestMove.Weight(MatrixCounter), BestMove.Data1(MatrixCounter), BestMove.Data2(MatrixCounter), BestMove.Data3(MatrixCounter), BestMove.Data4(MatrixCounter), BestMove.Data5(MatrixCounter), False)
                Next
                'RESET THE MOVEMATRIX
                For MatrixCounter = 1 To MoveMatrixCounter
                    MoveMatrixUnitMarker(MatrixCounter) = TempMoveMatrixUnitMarker(MatrixCounter)
                Next

                'To be able to test multiple multi combat
                'reset the used units per marker.
                ReDim UnitDone(MoveMatrixCounter)

                ' Only markers with Weight 1 start a group, so markers appended with Weight 2 are
                ' never used as a starting point here.
                If MarkerList.Weight(ttxx) = 1 And EnemyInCommandRange(ttxx) = False Then

                    For MatrixCounter = 1 To MoveMatrixCounter
                        If UnitDone(MatrixCounter) = False Then


                            'LOOP THROUGH ALL ENTRIES OF MARKERS AND ALL ENTRIES OF UNITS.

                            TempUnit = MoveMatrixUnit(MatrixCounter)
                            ' Only category 1 units take part. DoctrineNr now holds the lowest
                            ' total AP cost found, starting at 9999, and TempInt holds the
                            ' matching marker index.
                            If TempUnit > -1 AndAlso game.Data.UnitObj(TempUnit).TempCategory = 1 Then
                                DoctrineNr = 9999
                                TempInt = -1

                                For x = 0 To MarkerList.Counter
                                    'CHECK IF THE MARKER IS THE SAME, IF SO THEN LOOP THROUGH ALL MARKERS, ALSO CAPTURING ALL THE DUPLICATE MARKERS
                                    If MarkerList.Data3(ttxx) = MarkerList.Data3(x) AndAlso MarkerList.Data4(ttxx) = MarkerList.Data4(x) Then
                                        EnemyInCommandRange(x) = True
                                        ' The move cost alone is checked first, so the costlier
                                        ' MoveApCostPreview runs only for markers the unit can
                                        ' reach. Example: totals of 10 + 4 and 9 + 7 pick the
                                        ' first marker at 14.
                                        If MoveMatrix(MatrixCounter, MarkerList.Data1(x), MarkerList.Data2(x)) <= game.HandyFunctionsObj.GetLowestAp(TempUnit, False) Then
                                            TempInt5 = game.HandyFunctionsObj.MoveApCostPreview(TempUnit, MarkerList.Data1(x), MarkerList.Data2(x), 0, MarkerList.Data3(x), MarkerList.Data4(x), 0, True, False, False, False, False, False, False, False, -1, 0)
                                            'ONLY CALCULATE IF THE MARKER CAN BE REACHED BY THE UNIT, THEN
                                            If MoveMatrix(MatrixCounter, MarkerList.Data1(x), MarkerList.Data2(x)) + TempInt5 <= game.HandyFunctionsObj.GetLowestAp(TempUnit, False) Then
                                                'COMPARE DESIRABLITLY
                                                If TempInt5 + MoveMatrix(MatrixCounter, MarkerList.Data1(x), MarkerList.Data2(x)) < DoctrineNr Then
                                                    'FIND CLOSEST MARKER
                                                    DoctrineNr = MoveMatrix(MatrixCounter, MarkerList.Data1(x), MarkerList.Data2(x)) + TempInt5
                                                    TempInt = x
                                                End If
                                            End If
                                        End If
                                    End If
                                Next


                                If TempInt > -1 Then

                                    'ATTACK SELECTED ENEMY
                                    '============================================================

                                    x = TempInt

                                    ' The index comes from BestMove but is applied to StrategyObj.
                                    ' This works because the clone was built entry by entry in the
                                    ' same order, so the positions match.
                                    DoctrineNr = BestMove.FindNr(-1, MatrixCounter, -1, -1, -1, -1)
                                    UnitDone(MatrixCounter) = True
                                    TempUnit = MoveMatrixUnit(MatrixCounter)

                                    ' TempInt4 counts the units sent at this target; when it stays
                                    ' 0 the clone is discarded unscored.
                                    TempInt4 = TempInt4 + 1
                                    If DoctrineNr > -1 Then
                                        StrategyObj.Weight(DoctrineNr) = 1
                                        StrategyObj.Data1(DoctrineNr) = MatrixCounter
                                        StrategyObj.Data2(DoctrineNr) = x
                                        StrategyObj.Data3(DoctrineNr) = MarkerList.Data1(x)
                                        StrategyObj.Data4(DoctrineNr) = MarkerList.Data2(x)
                                    Else
                                        MarkerNr = MarkerNr + 1
                                        StrategyObj.Add(MarkerNr, 1, MatrixCounter, x, MarkerList.Data1(x), MarkerList.Data2(x), 0, False)
                                    End If
                                    MoveMatrixUnitMarker(MatrixCounter) = x
                                End If

                            End If
                        End If

                    Next MatrixCounter
                End If
                If TempInt4 > 0 Then
                    ' The combination replaces BestMove only on a strict improvement, and later
                    ' groups are cloned from the new best.
                    CurrentScore = GetMoveScore(StrategyObj, False)
                    If CurrentScore > BestScore Then
                        For MatrixCounter = 1 To MoveMatrixCounter
                            TempMoveMatrixUnitMarker(MatrixCounter) = MoveMatrixUnitMarker(MatrixCounter)
                        Next
                        AddLog(Str(SelectMarker) & ") Attack permutations Bestscore=" & Str(BestScore) & ", CurrentScore = " & Str(CurrentScore))
                        BestMove = StrategyObj
                        BestScore = CurrentScore
                    End If


                    ' Progress display for this pass; the maximum shown is the Counter of the
                    ' general marker list walked by this pass.
                    game.EditObj.AIProgressMax = MarkerList.Counter
                    game.EditObj.AIProgressNow = ttxx
                    game.EditObj.TempAIString = "Systematical attack permutations."

                End If
            End If
        Next ttxx

        ' Scoring left MoveMatrixUnitMarker at the last combination tried. This restores the
        ' winning assignment so that it matches BestMove when the method returns.
        If IsNothing(BestMove) = False Then
            For MatrixCounter = 1 To MoveMatrixCounter
                MoveMatrixUnitMarker(MatrixCounter) = TempMoveMatrixUnitMarker(MatrixCounter)
            Next
        End If

    End Sub

End Class
