Partial Public Class NewAIClass

#Region "MoveAndAttack"
    'MoveAndAttack

    Public Sub MoveAndAttackCorps()
        ' Runs up to five move-and-attack rounds for the group at OpGroup. Each round rebuilds the
        ' score matrices, builds a move matrix, places markers, may add virtual enemy units, picks
        ' and carries out the best move and attacks, then removes the virtual units. The loop
        ' stops when a round neither attacks nor sets MadeMove, when the group has no HQ left, or
        ' after round 5.
        Dim a As Integer
        Dim c As Integer
        MoveAndAttackRound = 0
        ' ReDim Preserve keeps the HQs already cached for other groups while making room for
        ' OpGroup.
        If OpGroup > TempGroupHQ.GetUpperBound(0) Then ReDim Preserve TempGroupHQ(OpGroup)

        TempGroupHQ(OpGroup) = GetGroupHQ(OpGroup)

        ' Both supply matrices are built once before the loop, not once per round.
        MakeOpHQSupplyMatrix()
        MakeEnemySupplyMatrix()
        Dim Attack As Boolean
        Do
            ' Read again each round because the moves and attacks of the round before can change
            ' the group's HQ.
            TempGroupHQ(OpGroup) = GetGroupHQ(OpGroup)
            If TempGroupHQ(OpGroup) = -1 Then Exit Do

            MoveAndAttackRound = MoveAndAttackRound + 1
            ' Percentage shown is AIProgressNow / AIProgressMax * 100, rounded by CInt: stage 0
            ' shows 0%, stage 1 shows 25%, stage 4 shows 100%.
            game.EditObj.AIProgressMax = 4
            game.EditObj.AIProgressNow = 0
            game.EditObj.TempAIString = game.Data.UnitObj(TempGroupHQ(OpGroup)).Name & ". " & "Round " & Str(MoveAndAttackRound) & ". " & Trim(Str(CInt(game.EditObj.AIProgressNow / game.EditObj.AIProgressMax * 100))) & "% completed."

            Attack = False
            MadeMove = False

            AddLog("")
            AddLog("Move And Attack Round #" & Str(MoveAndAttackRound))

            ' The supply matrix is rebuilt only when it is smaller than the map in either
            ' dimension.
            If SupplyMatrix.GetUpperBound(0) < game.Data.MapObj(0).MapWidth Or SupplyMatrix.GetUpperBound(1) < game.Data.MapObj(0).MapHeight Then MakeSupplyMatrix(False)
            ' Order matters: the advance axis, then the target area, then the target score matrix
            ' that the later marker and move steps read.
            MakeAdvanceAxisMatrix()
            SetTArea()
            MakeTScoreMatrix()

            game.EditObj.AIProgressMax = 4
            game.EditObj.AIProgressNow = 1
            game.EditObj.TempAIString = game.Data.UnitObj(TempGroupHQ(OpGroup)).Name & ". " & "Round " & Str(MoveAndAttackRound) & ". " & Trim(Str(CInt(game.EditObj.AIProgressNow / game.EditObj.AIProgressMax * 100))) & "% completed."

            If MoveAndAttackRound = 1 Then
            End If
            MovingIn = False

            ' Needs a defend area from 0 to AreaCount and an attack area no higher than AreaCount.
            ' Otherwise nothing is planned, Attack and MadeMove stay False, and the loop ends
            ' after this round.
            If game.Data.UnitObj(TempGroupHQ(OpGroup)).AIDefend > -1 And game.Data.UnitObj(TempGroupHQ(OpGroup)).AIDefend <= AreaCount And game.Data.UnitObj(TempGroupHQ(OpGroup)).AIAttack <= AreaCount Then
                ' On this path MadeMove is set without any attack, which forces at least a second
                ' round.
                If MoveAndAttackRound = 1 And game.Data.UnitObj(TempGroupHQ(OpGroup)).AIAttackStyle = 1 And GetRegime(game.Data.MapObj(0).HexObj(AreaCenter(game.Data.UnitObj(TempGroupHQ(OpGroup)).AIDefend).x, AreaCenter(game.Data.UnitObj(TempGroupHQ(OpGroup)).AIDefend).y).Regime) = GetGameDataTurn() Then
                    MakeMoveMatrix(True, False)
                    MadeMove = True
                    MovingIn = True
                Else
                    If game.Data.UnitObj(TempGroupHQ(OpGroup)).AIAttackStyle = 1 Then
                        MakeMoveMatrix(False, True)
                    Else
                        MakeMoveMatrix(False, False)
                    End If
                End If

                game.EditObj.AIProgressMax = 4
                game.EditObj.AIProgressNow = 2
                game.EditObj.TempAIString = game.Data.UnitObj(TempGroupHQ(OpGroup)).Name & ". " & "Round " & Str(MoveAndAttackRound) & ". " & Trim(Str(CInt(game.EditObj.AIProgressNow / game.EditObj.AIProgressMax * 100))) & "% completed."
                ' DoEvents lets the form repaint so the progress text is seen during the long
                ' steps.
                System.Windows.Forms.Application.DoEvents()

                MarkerList = New SimpleList
                AirMarkerList = New SimpleList
                ArtMarkerList = New SimpleList
                EngineerMarkerList = New SimpleList

                AddMarkers()

                game.EditObj.AIProgressMax = 4
                game.EditObj.AIProgressNow = 3
                game.EditObj.TempAIString = game.Data.UnitObj(TempGroupHQ(OpGroup)).Name & ". " & "Round " & Str(MoveAndAttackRound) & ". " & Trim(Str(CInt(game.EditObj.AIProgressNow / game.EditObj.AIProgressMax * 100))) & "% completed."
                System.Windows.Forms.Application.DoEvents()

                AddLog("Normal Markers")
                ' Counter is the last index, so an empty list (Counter -1) logs nothing. Each
                ' marker's first hex, and its second hex when Data3 is above -1, is passed to
                ' GetTscore with the last argument True.
                For c = 0 To MarkerList.Counter
                    AddLog("Marker [[" & Str(c) & ") Type=" & Str(MarkerList.Weight(c)) & "," & Str(MarkerList.Data1(c)) & "," & Str(MarkerList.Data2(c)) & "," & Str(MarkerList.Data3(c)) & "," & Str(MarkerList.Data4(c)) & ", score= " & Str(MarkerList.Data5(c)) & " ]] ...  ")
                    GetTscore(MarkerList.Data1(c), MarkerList.Data2(c), -1, False, True)
                    If MarkerList.Data3(c) > -1 Then GetTscore(MarkerList.Data3(c), MarkerList.Data4(c), -1, False, True)
                Next c
                For c = 0 To AirMarkerList.Counter
                Next c
                ' Virtual units are considered only from round 2 on, and only when Meeting is True
                ' or Attacker is False; an attacker without a meeting never gets them.
                If Meeting = False And Attacker = True Then
                ElseIf MoveAndAttackRound = 1 And (Meeting = True Or Attacker = False) Then
                ElseIf GetGroupHQ(OpGroup) > -1 Then
                    Dim TempAreaNr As Integer = game.Data.UnitObj(GetGroupHQ(OpGroup)).AIDefend
                    Dim SetActive As Integer
                    ' Needs a defend area and no attack area (-1).
                    If TempAreaNr > -1 And game.Data.UnitObj(GetGroupHQ(OpGroup)).AIAttack = -1 Then
                        ' Step must reach 3, or only 1 when the area has no neighbouring area in
                        ' slot 1.
                        If AreaCounterStep(TempAreaNr) >= 3 Or (AreaCounterStep(TempAreaNr) >= 1 And AreaCounterDirections(TempAreaNr, 1) = 0) Then

                            ' SetActive stays 1 only if, for every direction that has both an area
                            ' and a regime, that area's centre hex is held by the regime whose
                            ' turn it is. A single neighbour held by another regime blocks
                            ' placement.
                            SetActive = 1
                            AddLog("AreaCounterPower: " & Str(AreaCounterPower(TempAreaNr)) & ", AreaCounterStep: " & Str(AreaCounterStep(TempAreaNr)))
                            For d As Integer = 1 To 9
                                If AreaCounterDirections(TempAreaNr, d) > 0 Then
                                    If AreaCounterRegime(TempAreaNr, d) > -1 Then

                                        AddLog("Direction " & Str(d) & " = " & GetAreaName(AreaCounterDirections(TempAreaNr, d), True) & ", " & game.Data.RegimeObj(AreaCounterRegime(TempAreaNr, d)).Name)
                                        If GetRegime(game.Data.MapObj(0).HexObj(AreaCenter(AreaCounterDirections(TempAreaNr, d)).x, AreaCenter(AreaCounterDirections(TempAreaNr, d)).y).Regime) <> GetGameDataTurn() Then
                                            SetActive = 0
                                        End If
                                    End If
                                End If
                            Next d

                            Dim TempPower As Integer = AreaCounterPower(TempAreaNr)
                            ' Power from AreaCounterPower is the budget that AddVirtualUnits
                            ' spends on copies.
                            If TempPower > 0 And SetActive = 1 Then AddVirtualUnits(TempAreaNr, TempPower)
                        End If
                    End If
                End If

                ' Built after the virtual units are placed, so it sees the map with them on it.
                MakeEnemyMoveMatrix()

                game.EditObj.AIProgressMax = 4
                game.EditObj.AIProgressNow = 4
                game.EditObj.TempAIString = game.Data.UnitObj(TempGroupHQ(OpGroup)).Name & ". " & "Round " & Str(MoveAndAttackRound) & ". " & Trim(Str(CInt(game.EditObj.AIProgressNow / game.EditObj.AIProgressMax * 100))) & "% completed."

                Dim EnemyList As String
                Dim EnemyValue As Integer
                ' Names are joined with a trailing ", " and logged as one line.
                For c = 1 To EnemyMatrixCounter
                    EnemyList = EnemyList & game.Data.UnitObj(EnemyMatrixUnit(c)).Name & ", "
                    EnemyValue = EnemyValue + game.HandyFunctionsObj.GetPowerPtsAbsolute(EnemyMatrixUnit(c), False, True)
                Next c
                AddLog(EnemyList)

                ' Moves and attacks are planned only when TempAIGroup is -1; otherwise the round
                ' ends after removing the virtual units.
                If game.EditObj.TempAIGroup = -1 Then
                    SetTArea()
                    Dim LookUpGrid(,) As Integer
                    ReDim LookUpGrid(game.Data.MapObj(0).MapWidth, game.Data.MapObj(0).MapHeight)
                    For a = 0 To game.Data.MapObj(0).MapWidth
                        For c = 0 To game.Data.MapObj(0).MapHeight
                            LookUpGrid(a, c) = GetTscore(a, c, -1, False, False)
                        Next c
                    Next a


                    FindBestMove()

                    AddLog("BestMove")
                    ' FindBestMove may leave BestMove as Nothing, in which case no move or attack
                    ' runs and Attack stays False.
                    If IsNothing(BestMove) = False Then
                        For a = 0 To BestMove.Counter
                            ' c is the marker index within the list chosen by the unit's
                            ' TempCategory below.
                            c = BestMove.Data2(a)
                            If game.Data.UnitObj(MoveMatrixUnit(BestMove.Data1(a))).TempCategory = 1 Then
                                AddLog(Str(a) & ") Type=" & Str(BestMove.Weight(a)) & "," & game.Data.UnitObj(MoveMatrixUnit(BestMove.Data1(a))).Name & ", Marker [[" & Str(c) & ") Type=" & Str(MarkerList.Weight(c)) & "," & Str(MarkerList.Data1(c)) & "," & Str(MarkerList.Data2(c)) & "," & Str(MarkerList.Data3(c)) & "," & Str(MarkerList.Data4(c)) & ", score= " & Str(MarkerList.Data5(c)) & " ]] , " & Str(BestMove.Data3(a)) & "," & Str(BestMove.Data4(a)))
                            ElseIf game.Data.UnitObj(MoveMatrixUnit(BestMove.Data1(a))).TempCategory = 2 Or game.Data.UnitObj(MoveMatrixUnit(BestMove.Data1(a))).TempCategory = 5 Then
                                AddLog(Str(a) & ") Type=" & Str(BestMove.Weight(a)) & "," & game.Data.UnitObj(MoveMatrixUnit(BestMove.Data1(a))).Name & ", Marker [[ART" & Str(c) & ") Type=" & Str(ArtMarkerList.Weight(c)) & "," & Str(ArtMarkerList.Data1(c)) & "," & Str(ArtMarkerList.Data2(c)) & "," & Str(ArtMarkerList.Data3(c)) & "," & Str(ArtMarkerList.Data4(c)) & ", score= " & Str(ArtMarkerList.Data5(c)) & " ]] , " & Str(BestMove.Data3(a)) & "," & Str(BestMove.Data4(a)))
                            ElseIf game.Data.UnitObj(MoveMatrixUnit(BestMove.Data1(a))).TempCategory = 3 Then
                                AddLog(Str(a) & ") Type=" & Str(BestMove.Weight(a)) & "," & game.Data.UnitObj(MoveMatrixUnit(BestMove.Data1(a))).Name & ", Marker [[AIR" & Str(c) & ") Type=" & Str(AirMarkerList.Weight(c)) & "," & Str(AirMarkerList.Data1(c)) & "," & Str(AirMarkerList.Data2(c)) & "," & Str(AirMarkerList.Data3(c)) & "," & Str(AirMarkerList.Data4(c)) & ", score= " & Str(AirMarkerList.Data5(c)) & " ]] , " & Str(BestMove.Data3(a)) & "," & Str(BestMove.Data4(a)))
                            ElseIf game.Data.UnitObj(MoveMatrixUnit(BestMove.Data1(a))).TempCategory = 4 Then
                                ' An engineer with an empty EngineerMarkerList is logged against
                                ' MarkerList instead.
                                If EngineerMarkerList.Counter > -1 Then
                                    AddLog(Str(a) & ") Type=" & Str(BestMove.Weight(a)) & "," & game.Data.UnitObj(MoveMatrixUnit(BestMove.Data1(a))).Name & ", Marker [[ENG" & Str(c) & ") Type=" & Str(EngineerMarkerList.Weight(c)) & "," & Str(EngineerMarkerList.Data1(c)) & "," & Str(EngineerMarkerList.Data2(c)) & "," & Str(EngineerMarkerList.Data3(c)) & "," & Str(EngineerMarkerList.Data4(c)) & ", score= " & Str(EngineerMarkerList.Data5(c)) & " ]] , " & Str(BestMove.Data3(a)) & "," & Str(BestMove.Data4(a)))
                                Else
                                    AddLog(Str(a) & ") Type=" & Str(BestMove.Weight(a)) & "," & game.Data.UnitObj(MoveMatrixUnit(BestMove.Data1(a))).Name & ", Marker [[" & Str(c) & ") Type=" & Str(MarkerList.Weight(c)) & "," & Str(MarkerList.Data1(c)) & "," & Str(MarkerList.Data2(c)) & "," & Str(MarkerList.Data3(c)) & "," & Str(MarkerList.Data4(c)) & ", score= " & Str(MarkerList.Data5(c)) & " ]] , " & Str(BestMove.Data3(a)) & "," & Str(BestMove.Data4(a)))
                                End If
                            End If
                        Next
                        GetMoveScore(BestMove, True)

                        ' Cleared so the round-1 move-in state does not carry into the execution
                        ' of the chosen move.
                        MovingIn = False
                        ExecuteBestMove(BestMove, False)
                        ' The result decides, together with MadeMove, whether another round runs.
                        Attack = MaybeeExecuteAttackMarkers()
                    End If
                End If
                ' Runs at the end of every planned round, even if nothing was added, so no virtual
                ' unit outlasts the round.
                removevirtualUnits()
            End If
        Loop Until Attack = False And MadeMove = False Or MoveAndAttackRound > 4
    End Sub

    ''' <summary>
    ''' Marks candidate hexes in a grid with the regime a copy there should belong to. It then
    ''' copies random real units of that regime onto randomly chosen marked hexes until the power is
    ''' spent or the attempt cap is hit.
    ''' </summary>
    Public Sub AddVirtualUnits(ByVal area As Integer, ByVal power As Integer)
        Dim i As Integer
        Dim x As Integer
        Dim y As Integer
        Dim distance As Integer
        Dim HasPower As Integer
        Dim extended(,) As Integer
        ' -1 marks a hex that cannot take a copy; any other value is the regime to use there.
        ReDim extended(game.Data.MapObj(0).MapWidth, game.Data.MapObj(0).MapHeight)
        For x = 0 To game.Data.MapObj(0).MapWidth
            For y = 0 To game.Data.MapObj(0).MapHeight
                extended(x, y) = -1
            Next y
        Next x
        Dim direction As Integer
        Dim TestArea As Integer
        Dim z As Integer
        Dim altenative As Coordinate
        Dim regnr As Integer
        ' With no neighbouring area, copies go on sea hexes beside hexes in the area that have a
        ' Location. Their regime is the first non-sleeping regime that is neither the current one
        ' nor allied with it, and only the first sea neighbour of each such hex is marked.
        If AreaCounterDirections(area, 1) = 0 Then
            regnr = -1
            For i = 0 To game.Data.RegimeCounter
                If game.Data.RegimeObj(i).Sleep = False And game.HandyFunctionsObj.IsAlliedOrSelf(GetGameDataTurn(), i, False) = False Then
                    regnr = i
                    Exit For
                End If
            Next i
            ' If no such regime exists, nothing is marked and no units are added.
            If regnr > -1 Then
                For x = 0 To game.Data.MapObj(0).MapWidth
                    For y = 0 To game.Data.MapObj(0).MapHeight
                        If AreaMatrixNarrow(x, y) = area And game.Data.MapObj(0).HexObj(x, y).Location > -1 Then
                            For distance = 1 To 6
                                altenative = game.HandyFunctionsObj.HexNeighbour(x, y, 0, distance)
                                If altenative.onmap Then
                                    If game.Data.LandscapeTypeObj(game.Data.MapObj(0).HexObj(altenative.x, altenative.y).LandscapeType).IsSea = True Then
                                        extended(altenative.x, altenative.y) = regnr
                                        Exit For
                                    End If
                                End If
                            Next distance
                        End If
                    Next y
                Next x
            End If
        Else
            For x = 0 To game.Data.MapObj(0).MapWidth
                For y = 0 To game.Data.MapObj(0).MapHeight
                    If AreaMatrixNarrow(x, y) = area Then
                        ' Each of the six values 1 to 6 given to HexNeighbour is tried. A
                        ' neighbour whose area matches a direction slot gets that slot's regime,
                        ' and a slot regime of -1 leaves the hex unmarked.
                        For distance = 1 To 6
                            altenative = game.HandyFunctionsObj.HexNeighbour(x, y, 0, distance)
                            If altenative.onmap Then
                                HasPower = 0
                                TestArea = AreaMatrixNarrow(altenative.x, altenative.y)
                                For direction = 1 To 9
                                    If AreaCounterDirections(area, direction) = TestArea Then
                                        HasPower = 1
                                        regnr = AreaCounterRegime(area, direction)
                                        Exit For
                                    End If
                                Next direction
                                If HasPower = 1 Then extended(altenative.x, altenative.y) = regnr
                            End If
                        Next distance
                    End If
                Next y
            Next x
        End If
        Dim coords As New CoordList
        For x = 0 To game.Data.MapObj(0).MapWidth
            For y = 0 To game.Data.MapObj(0).MapHeight
                If extended(x, y) > -1 Then coords.AddCoord(x, y, 0)
            Next y
        Next x
        Dim counter As Integer = 0
        If coords.counter > -1 Then
            ' Stops at 50 attempts, when power drops to 0 or below, or when the count passes 3 ×
            ' MoveMatrixCounter. With MoveMatrixCounter 4 that is 13 attempts; with 0 it is one
            ' attempt. A failed attempt still counts.
            Do Until counter >= STRATEGY_MINIMUMEPATURN Or power <= 0 Or counter > MoveMatrixCounter * 3
                counter = counter + 1
                ' CInt of coords.counter * Rnd() gives 0 to counter, with the two ends chosen less
                ' often. The same hex can be drawn again, which stacks copies on it.
                z = CInt(coords.counter * Rnd())
                altenative = coords.coord(z)
                If altenative.onmap Then
                    ' A source unit of the regime marked on that hex; -1 skips this attempt.
                    i = GetRandomUnit(extended(altenative.x, altenative.y))
                    If i > -1 Then
                        ' AddUnit appends, so UnitCounter is the new unit's index, and CopyUnit
                        ' fills it from unit i.
                        game.Data.AddUnit(altenative.x, altenative.y, 0)
                        game.HandyFunctionsObj.CopyUnit(game.Data.UnitCounter, i, True)
                        game.Data.UnitObj(game.Data.UnitCounter).IsVirtual = True
                        game.Data.UnitObj(game.Data.UnitCounter).Regime = extended(altenative.x, altenative.y)
                        game.Data.UnitObj(game.Data.UnitCounter).X = altenative.x
                        game.Data.UnitObj(game.Data.UnitCounter).Y = altenative.y
                        game.Data.UnitObj(game.Data.UnitCounter).TempType = game.Data.UnitObj(game.Data.UnitCounter).TempType
                        game.Data.UnitObj(game.Data.UnitCounter).TempCategory = game.Data.UnitObj(game.Data.UnitCounter).TempCategory
                        game.Data.UnitObj(game.Data.UnitCounter).TempTypeRoad = game.Data.UnitObj(game.Data.UnitCounter).TempTypeRoad
                        game.Data.UnitObj(game.Data.UnitCounter).Map = 0
                        ' The budget drops by the source unit's absolute power points, so the
                        ' total power placed can go past the budget on the last copy.
                        power = power - game.HandyFunctionsObj.GetPowerPtsAbsolute(i, False, True)
                        game.Data.UnitObj(game.Data.UnitCounter).Name = "VIRTUAL " & game.Data.UnitObj(game.Data.UnitCounter).Name
                        MakeTempMovementType(game.Data.UnitCounter)
                        ' Every sub-formation listed on the new unit gets Rdn and Ap set to 100.
                        For z = 0 To game.Data.UnitObj(game.Data.UnitCounter).SFCount
                            x = game.Data.UnitObj(game.Data.UnitCounter).SFList(z)
                            game.Data.SFObj(x).Rdn = 100
                            game.Data.SFObj(x).Ap = 100
                        Next z
                    End If
                End If
            Loop
        End If
    End Sub
    ''' <summary>
    ''' Walks from the highest index down, so if removing a unit shifts the ones above it, no unit
    ''' still to be checked is skipped.
    ''' </summary>
    Public Sub removevirtualUnits()
        For i As Integer = game.Data.UnitCounter To 0 Step -1
            If game.Data.UnitObj(i).IsVirtual = True Then game.Data.RemoveUnit(i, Nothing)
        Next i
    End Sub
    ''' <summary>
    ''' Makes up to 100 random draws for a non-HQ, non-virtual unit of the regime with PreDef -1 and
    ''' no air or navy sub-formations. If all draws fail, it returns the lowest-index non-HQ land
    ''' unit of the regime with PreDef above -1, or -1 if there is none.
    ''' </summary>
    Public Function GetRandomUnit(ByVal regnr As Integer) As Integer
        Dim i As Integer
        Dim maxattempts As Integer = 100
        Dim randnr As Integer
        Dim counter As Integer = 0
        Do Until counter >= maxattempts
            counter = counter + 1
            ' Rnd() is in [0, 1), so CInt yields an index from 0 to UnitCounter.
            randnr = CInt(Rnd() * game.Data.UnitCounter)
            If game.Data.UnitObj(randnr).Regime = regnr And game.Data.UnitObj(randnr).IsHQ = False And game.Data.UnitObj(randnr).PreDef = -1 And game.Data.UnitObj(randnr).IsVirtual = False AndAlso (game.HandyFunctionsObj.HasUnitAirSF(randnr, False, False, False) = False And game.HandyFunctionsObj.HasUnitNavySF(randnr) = False) Then
                Return randnr
            End If
        Loop
        ' The fallback accepts only units with PreDef above -1 and does not test IsVirtual. For
        ' example, a regime whose only land units are predefined fails every random draw and gets
        ' its lowest-index one here.
        For i = 0 To game.Data.UnitCounter
            If game.Data.UnitObj(i).Regime = regnr And game.Data.UnitObj(i).IsHQ = False AndAlso (game.HandyFunctionsObj.HasUnitAirSF(i, False, False, False) = False And game.HandyFunctionsObj.HasUnitNavySF(i) = False) Then
                If game.Data.UnitObj(i).PreDef > -1 And game.Data.UnitObj(i).Regime = regnr Then Return i
            End If
        Next i
        Return -1
    End Function
#End Region

End Class
