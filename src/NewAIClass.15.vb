Partial Public Class NewAIClass


#Region "Start Game"


#End Region

#Region "Own Turn"

#End Region

    ''' <summary>
    ''' Picks uniformly at random among areas whose centre hex belongs to the turn regime, fewer
    ''' than 4 steps from nr, optionally inside one area group and outside the five not-values. The
    ''' first pass counts matches and the second returns the r-th match, so both passes must apply
    ''' exactly the same tests or the pick can fall through to 0. Returns 0 when nothing qualifies.
    ''' </summary>
    Function GetRandomFriendlyArea(ByVal nr As Integer, Optional ByVal not1 As Integer = -1, Optional ByVal not2 As Integer = -1, Optional ByVal not3 As Integer = -1, Optional ByVal not4 As Integer = -1, Optional ByVal not5 As Integer = -1, Optional ByVal grp As Integer = -1, Optional ByVal allowsame As Boolean = False, Optional ByVal tAreaGroup As Integer = -1) As Integer
        Dim count As Integer = 0
        Dim i As Integer
        Dim add As Integer
        For i = 1 To AreaCenter.GetUpperBound(0)
            If GetRegime(game.Data.MapObj(0).HexObj(AreaCenter(i).x, AreaCenter(i).y).Regime) = GetGameDataTurn() Then
                If tAreaGroup = -1 Or tAreaGroup = AreaGroup(i) Then
                    ' nr itself passes the distance test only when allowsame is True; the next
                    ' test then rejects it whenever allowsame is False.
                    If AreaSteps(nr, i) < 4 Or (nr = i And allowsame = True) Then
                        If (allowsame = False And nr = i) Then
                        Else
                            add = 1
                            If not1 = i Or not2 = i Or not3 = i Or not4 = i Or not5 = i Then
                                add = 0
                            End If
                            ' With a group given, areas that group cannot reach (distance 999 or
                            ' more) are dropped, but nr is re-accepted here even if it was also in
                            ' the not-list.
                            If grp > -1 Then
                                If HisAreaDistance(grp, i) >= 999 Then
                                    add = 0
                                End If
                                If nr = i Then
                                    add = 1
                                End If
                            End If
                            If add = 1 Then
                                count = count + 1
                            End If

                        End If
                    End If
                End If
            End If
        Next i


        Dim r As Integer
        If count > 0 Then
            ' Rnd is in [0, 1), so r runs from 1 to count: with count 5 and Rnd 0.43, Int(2.15) +
            ' 1 gives 3 and the third match in the second pass is returned.
            r = Int(count * Rnd()) + 1
            count = 0
            For i = 1 To AreaCenter.GetUpperBound(0)
                If GetRegime(game.Data.MapObj(0).HexObj(AreaCenter(i).x, AreaCenter(i).y).Regime) = GetGameDataTurn() Then
                    If tAreaGroup = -1 Or tAreaGroup = AreaGroup(i) Then
                        If AreaSteps(nr, i) < 4 Or (nr = i And allowsame = True) Then
                            If (allowsame = False And nr = i) Then
                            Else
                                add = 1
                                If not1 = i Or not2 = i Or not3 = i Or not4 = i Or not5 = i Then
                                    add = 0
                                End If
                                If grp > -1 Then
                                    If HisAreaDistance(grp, i) >= 999 Then
                                        add = 0
                                    End If
                                    If nr = i Then
                                        add = 1
                                    End If
                                End If
                                If add = 1 Then
                                    count = count + 1
                                    If count = r Then
                                        Return i
                                    End If
                                End If

                            End If
                        End If
                    End If
                End If
            Next i
            Return 0
        Else
            Return 0
        End If
    End Function
    ''' <summary>
    ''' Builds, per area, the list of supply-border neighbours the preset picker may use: neighbours
    ''' outside tareagroup, those whose centre regime is asleep and not hostile to the turn regime,
    ''' and those neutral toward area i's regime are left out.
    ''' </summary>
    Sub SetRandomAreaNeighbour_new(ByVal tareagroup As Integer)
        'sets RandomAreaAreaBorder() so each auto group ordeed has his own areaadjacenty() but carefull counts every area double
        ReDim RandomAreaNeighbourCount(AreaCount)
        ReDim RandomAreaNeighbour(AreaCount, AreaCount)
        Dim i, j, ii As Integer
        For i = 1 To AreaCount
            ' -1 marks an empty list; a row that ends up with three neighbours has its count at 2.
            RandomAreaNeighbourCount(i) = -1
            For ii = 0 To AreaSupplyBorderCount(i)
                If ii = -1 Then j = i Else j = AreaSupplyBorder(i, ii) 'make sure origin area ends up txt the own areaaddjacency
                ' Entries of 0 or less are skipped as empty slots.
                If j > 0 Then
                    If tareagroup = -1 Or tareagroup = AreaGroup(j) Then
                        If Not (game.Data.RegimeObj(game.Data.MapObj(0).HexObj(AreaCenter(j).x, AreaCenter(j).y).Regime).Sleep And Not game.HandyFunctionsObj.IsHostileNotSelf2(GetGameDataTurn, game.Data.MapObj(0).HexObj(AreaCenter(j).x, AreaCenter(j).y).Regime)) Then
                            If game.HandyFunctionsObj.IsNeutral(GetRegime(game.Data.MapObj(0).HexObj(AreaCenter(i).x, AreaCenter(i).y).Regime), GetRegime(game.Data.MapObj(0).HexObj(AreaCenter(j).x, AreaCenter(j).y).Regime)) = False Then
                                RandomAreaNeighbourCount(i) += 1 'alway +1 cause index starts at 0
                                RandomAreaNeighbour(i, RandomAreaNeighbourCount(i)) = j
                            End If
                        End If
                    End If
                End If
            Next ii
        Next i
    End Sub
    ''' <summary>
    ''' Draws from the preset list of nr instead of scanning all areas, so
    ''' SetRandomAreaNeighbour_new must have run for the current state. Returns 0 when the list is
    ''' empty or no accepted entry matches the draw.
    ''' </summary>
    Function GetRandomAreaNeighbourFromPreSet_new(ByVal nr As Integer, Optional ByVal not1 As Integer = -1, Optional ByVal not2 As Integer = -1, Optional ByVal not3 As Integer = -1, Optional ByVal not4 As Integer = -1, Optional ByVal not5 As Integer = -1, Optional ByVal grp As Integer = -1, Optional ByVal allowsame As Boolean = False, Optional ByVal tAreaGroup As Integer = -1) As Integer
        'array RandomeAreaNeighbour muts be set before using SetRandomAreaNeighbour()


        If RandomAreaNeighbourCount(nr) > -1 Then
            Dim count As Integer = 0
            Dim i, ii, add, r As Integer
            ' r lies from 1 to the list's length: a list ending at index 2 gives r in 1 to 3.
            r = Int((RandomAreaNeighbourCount(nr) + 1) * Rnd()) + 1
            count = 0
            ' Walks the list in stored order; the running count of accepted entries is compared to
            ' r right after each increment.
            For i = 0 To RandomAreaNeighbourCount(nr)
                ii = RandomAreaNeighbour(nr, i)
                If ii > 0 Then
                    add = 1
                    If not1 = ii Or not2 = ii Or not3 = ii Or not4 = ii Or not5 = ii Then
                        add = 0
                    End If
                    If grp > -1 Then
                        If HisAreaDistance(grp, ii) >= 999 Then
                            add = 0
                        End If
                        ' Without an engineer the group may not take a neighbour that has no
                        ' bridge-free link from nr.
                        If CorpsEngineer(grp) = False And AreaBorderNoBridge(nr, ii) = 0 Then
                            add = 0
                        End If
                        If nr = ii Then
                            add = 1
                        End If
                    End If
                    If add = 1 Then
                        count = count + 1
                        If count = r Then
                            Return ii
                        End If
                    End If
                End If
            Next i
            Return 0
        Else
            Return 0
        End If


    End Function

    ''' <summary>
    ''' Random pick among areas sharing a broad border with nr, filtered by area group, the not-list
    ''' and neutrality between nr's and the candidate's centre regimes. Like the other pickers it
    ''' counts candidates, draws r from 1 to count and returns the r-th candidate of a second scan,
    ''' or 0 when there is none.
    ''' </summary>
    Function GetRandomAreaNeighbour_broad(ByVal nr As Integer, Optional ByVal not1 As Integer = -1, Optional ByVal not2 As Integer = -1, Optional ByVal not3 As Integer = -1, Optional ByVal not4 As Integer = -1, Optional ByVal not5 As Integer = -1, Optional ByVal grp As Integer = -1, Optional ByVal allowsame As Boolean = False, Optional ByVal tAreaGroup As Integer = -1) As Integer
        Dim count As Integer = 0
        Dim i, ii, add As Integer
        Dim r As Integer
        For i = 1 To AreaCenter.GetUpperBound(0)
            If tAreaGroup = -1 Or tAreaGroup = AreaGroup(i) Then
                If (AreaBroadBorder(nr, i) > 0 And AreaBroadBorder(nr, i) < 99) Or (nr = i And allowsame = True) Then
                    If Not (allowsame = False And nr = i) Then
                        If Not (game.HandyFunctionsObj.IsASleep(game.Data.MapObj(0).HexObj(AreaCenter(i).x, AreaCenter(i).y).Regime) And Not game.HandyFunctionsObj.IsHostileNotSelf2(GetGameDataTurn, game.Data.MapObj(0).HexObj(AreaCenter(i).x, AreaCenter(i).y).Regime)) Then 'not enter regimes in sleep (case of barbarian), but only for activ turn player
                            ' IsNeutral compares the regime of nr's centre with that of candidate
                            ' i; neutral pairs are never candidates.
                            If game.HandyFunctionsObj.IsNeutral(GetRegime(game.Data.MapObj(0).HexObj(AreaCenter(nr).x, AreaCenter(nr).y).Regime), GetRegime(game.Data.MapObj(0).HexObj(AreaCenter(i).x, AreaCenter(i).y).Regime)) = False Then
                                add = 1
                                If not1 = i Or not2 = i Or not3 = i Or not4 = i Or not5 = i Then
                                    add = 0
                                End If

                                If add = 1 Then
                                    count = count + 1
                                End If

                            End If
                        End If
                    End If
                End If
            End If
        Next i
        If count > 0 Then
            ' With 4 candidates and Rnd 0.9, Int(3.6) + 1 = 4 selects the last candidate of the
            ' second scan.
            r = Int(count * Rnd()) + 1
            count = 0
            For i = 1 To AreaCenter.GetUpperBound(0)
                If tAreaGroup = -1 Or tAreaGroup = AreaGroup(i) Then
                    If (AreaBroadBorder(nr, i) > 0 And AreaBroadBorder(nr, i) < 99) Or (nr = i And allowsame = True) Then
                        If Not (allowsame = False And nr = i) Then
                            If Not (game.HandyFunctionsObj.IsASleep(game.Data.MapObj(0).HexObj(AreaCenter(i).x, AreaCenter(i).y).Regime) And Not game.HandyFunctionsObj.IsHostileNotSelf2(GetGameDataTurn, game.Data.MapObj(0).HexObj(AreaCenter(i).x, AreaCenter(i).y).Regime)) Then 'not enter regimes in sleep (case of barbarian), but only for activ turn player
                                If game.HandyFunctionsObj.IsNeutral(GetRegime(game.Data.MapObj(0).HexObj(AreaCenter(nr).x, AreaCenter(nr).y).Regime), GetRegime(game.Data.MapObj(0).HexObj(AreaCenter(i).x, AreaCenter(i).y).Regime)) = False Then
                                    add = 1
                                    If not1 = i Or not2 = i Or not3 = i Or not4 = i Or not5 = i Then
                                        add = 0
                                    End If

                                    If add = 1 Then
                                        count = count + 1
                                        If count = r Then
                                            Return i
                                        End If
                                    End If

                                End If
                            End If
                        End If
                    End If
                End If
            Next i
            Return 0
        Else
            Return 0
        End If
    End Function

    ''' <summary>
    ''' Random neighbour of nr over AreaBorder values 1 to 98, with the group, not-list, sleep and
    ''' neutrality filters of the broad version, plus the reach and engineer tests when grp is
    ''' given.
    ''' </summary>
    Function GetRandomAreaNeighbour(ByVal nr As Integer, Optional ByVal not1 As Integer = -1, Optional ByVal not2 As Integer = -1, Optional ByVal not3 As Integer = -1, Optional ByVal not4 As Integer = -1, Optional ByVal not5 As Integer = -1, Optional ByVal grp As Integer = -1, Optional ByVal allowsame As Boolean = False, Optional ByVal tAreaGroup As Integer = -1) As Integer
        Dim count As Integer = 0
        Dim i, ii, add As Integer
        ' A group standing in an allied or own area without friendly supply is handed to the
        ' broad-border picker with allowsame True, so nr itself may come back.
        If grp > -1 AndAlso game.HandyFunctionsObj.IsAlliedOrSelf(game.Data.Turn, AreaOwner(nr), False) AndAlso FriendlySupply(nr) = 0 Then
            Return GetRandomAreaNeighbour_broad(nr, not1, not2, not3, not4, not5, grp, True, tAreaGroup)
        End If
        Dim r As Integer
        For i = 1 To AreaCenter.GetUpperBound(0)
            If tAreaGroup = -1 Or tAreaGroup = AreaGroup(i) Then
                If (AreaBorder(nr, i) > 0 And AreaBorder(nr, i) < 99) Or (nr = i And allowsame = True) Then
                    If Not (allowsame = False And nr = i) Then
                        If Not (game.HandyFunctionsObj.IsASleep(game.Data.MapObj(0).HexObj(AreaCenter(i).x, AreaCenter(i).y).Regime) And Not game.HandyFunctionsObj.IsHostileNotSelf2(GetGameDataTurn, game.Data.MapObj(0).HexObj(AreaCenter(i).x, AreaCenter(i).y).Regime)) Then 'not enter regimes in sleep (case of barbarian), but only for activ turn player
                            If game.HandyFunctionsObj.IsNeutral(GetRegime(game.Data.MapObj(0).HexObj(AreaCenter(nr).x, AreaCenter(nr).y).Regime), GetRegime(game.Data.MapObj(0).HexObj(AreaCenter(i).x, AreaCenter(i).y).Regime)) = False Then
                                add = 1
                                If not1 = i Or not2 = i Or not3 = i Or not4 = i Or not5 = i Then
                                    add = 0
                                End If
                                If grp > -1 Then
                                    ' Guards a grp beyond the first dimension of HisAreaDistance;
                                    ' such a group skips the reach test but still faces the
                                    ' engineer test.
                                    If HisAreaDistance.GetUpperBound(0) >= grp Then
                                        If HisAreaDistance(grp, i) >= 999 Then
                                            add = 0
                                        End If
                                    End If
                                    If CorpsEngineer(grp) = False And AreaBorderNoBridge(nr, i) = 0 Then
                                        add = 0
                                    End If
                                    ' The origin area stays a valid choice for a group even when
                                    ' the reach or bridge test rejected it.
                                    If nr = i Then
                                        add = 1
                                    End If
                                End If
                                If add = 1 Then
                                    count = count + 1
                                End If

                            End If
                        End If
                    End If
                End If
            End If
        Next i
        If count > 0 Then
            ' r runs from 1 to count; the second scan returns the r-th candidate it accepts.
            r = Int(count * Rnd()) + 1
            count = 0
            For i = 1 To AreaCenter.GetUpperBound(0)
                If tAreaGroup = -1 Or tAreaGroup = AreaGroup(i) Then
                    If (AreaBorder(nr, i) > 0 And AreaBorder(nr, i) < 99) Or (nr = i And allowsame = True) Then
                        If Not (allowsame = False And nr = i) Then
                            If Not (game.HandyFunctionsObj.IsASleep(game.Data.MapObj(0).HexObj(AreaCenter(i).x, AreaCenter(i).y).Regime) And Not game.HandyFunctionsObj.IsHostileNotSelf2(GetGameDataTurn, game.Data.MapObj(0).HexObj(AreaCenter(i).x, AreaCenter(i).y).Regime)) Then 'not enter regimes in sleep (case of barbarian), but only for activ turn player
                                If game.HandyFunctionsObj.IsNeutral(GetRegime(game.Data.MapObj(0).HexObj(AreaCenter(nr).x, AreaCenter(nr).y).Regime), GetRegime(game.Data.MapObj(0).HexObj(AreaCenter(i).x, AreaCenter(i).y).Regime)) = False Then
                                    add = 1
                                    If not1 = i Or not2 = i Or not3 = i Or not4 = i Or not5 = i Then
                                        add = 0
                                    End If
                                    If grp > -1 Then
                                        If HisAreaDistance.GetUpperBound(0) >= grp Then
                                            If HisAreaDistance(grp, i) >= 999 Then
                                                add = 0
                                            End If
                                        End If
                                        If CorpsEngineer(grp) = False And AreaBorderNoBridge(nr, i) = 0 Then
                                            add = 0
                                        End If
                                        If nr = i Then
                                            add = 1
                                        End If
                                    End If
                                    If add = 1 Then
                                        count = count + 1
                                        If count = r Then
                                            Return i
                                        End If
                                    End If

                                End If
                            End If
                        End If
                    End If
                End If
            Next i
            Return 0
        Else
            Return 0
        End If
    End Function


    ''' <summary>
    ''' Counts every area with a positive AreaBorder entry from nr, including values of 99 and above
    ''' that the random pickers refuse.
    ''' </summary>
    Function GetAreaNeighbourCount(ByVal nr As Integer) As Integer
        Dim count As Integer = 0
        Dim ii As Integer
        For ii = 1 To AreaCenter.GetUpperBound(0)
            If AreaBorder(nr, ii) > 0 Then
                count = count + 1
            End If
        Next ii
        Return count
    End Function

    ''' <summary>
    ''' Counts hostile, differently owned neighbours of nr, but only when the turn regime owns nr or
    ''' that neighbour; hostility between two other regimes adds nothing.
    ''' </summary>
    Function GetAreaEnemyNeighbourCount(ByVal nr As Integer) As Integer
        Dim count As Integer = 0
        Dim ii As Integer
        For ii = 1 To AreaCenter.GetUpperBound(0)
            If AreaBorder(nr, ii) > 0 And AreaOwner(nr) <> AreaOwner(ii) And game.HandyFunctionsObj.IsHostileNotSelf2(AreaOwner(nr), AreaOwner(ii)) Then
                If GetGameDataTurn() = AreaOwner(nr) Or GetGameDataTurn() = AreaOwner(ii) Then
                    count = count + 1
                Else
                    count = count
                End If
            End If
        Next ii
        Return count
    End Function
    ''' <summary>
    ''' Sums AreaFuzzyVP over hostile, differently owned neighbours whatever the turn regime is:
    ''' hostile neighbours worth 3 and 5 give 8.
    ''' </summary>
    Function GetAreaEnemyNeighbourCountFuzzyVP(ByVal nr As Integer) As Integer
        Dim count As Integer = 0
        Dim ii As Integer
        For ii = 1 To AreaCenter.GetUpperBound(0)
            If AreaBorder(nr, ii) > 0 Then
                If AreaOwner(nr) <> AreaOwner(ii) And game.HandyFunctionsObj.IsHostileNotSelf2(AreaOwner(nr), AreaOwner(ii)) Then
                    count = count + AreaFuzzyVP(ii)
                End If
            End If
        Next ii
        Return count
    End Function

    ''' <summary>
    ''' Scans only nr's supply-border list, keeps entries that are also positive in AreaBorder, and
    ''' counts those whose owner's regime is the turn regime itself.
    ''' </summary>
    Function GetAreaFriendlyNeighbourCount(ByVal nr As Integer) As Integer
        Dim count As Integer = 0
        Dim ii As Integer
        For ii = 0 To AreaSupplyBorderCount(nr)
            If AreaBorder(nr, AreaSupplyBorder(nr, ii)) > 0 Then


                If GetGameDataTurn() = GetRegime(AreaOwner(AreaSupplyBorder(nr, ii))) Then
                    count = count + 1
                End If
            End If
        Next ii
        Return count
    End Function
    ''' <summary>
    ''' Same scan as GetAreaFriendlyNeighbourCount, but neighbours owned by allies of the turn
    ''' regime count as well.
    ''' </summary>
    Function GetAreaFriendlyNeighbourCount2(ByVal nr As Integer) As Integer
        Dim count As Integer = 0
        Dim ii As Integer
        For ii = 0 To AreaSupplyBorderCount(nr)
            If AreaBorder(nr, AreaSupplyBorder(nr, ii)) > 0 Then
                If game.HandyFunctionsObj.IsAlliedOrSelf(GetGameDataTurn, GetRegime(AreaOwner(AreaSupplyBorder(nr, ii))), False) Then
                    count = count + 1
                End If
            End If
        Next ii
        Return count
    End Function
    ''' <summary>
    ''' Same filter as GetAreaFriendlyNeighbourCount, adding each matching neighbour's AreaFuzzyVP
    ''' instead of 1: own neighbours worth 2 and 4 give 6.
    ''' </summary>
    Function GetAreaFriendlyNeighbourFuzzyVPCount(ByVal nr As Integer) As Integer
        Dim count As Integer = 0
        Dim ii As Integer
        For ii = 0 To AreaSupplyBorderCount(nr)
            If AreaBorder(nr, AreaSupplyBorder(nr, ii)) > 0 Then
                If GetGameDataTurn() = GetRegime(AreaOwner(AreaSupplyBorder(nr, ii))) Then
                    count = count + AreaFuzzyVP(AreaSupplyBorder(nr, ii))
                End If
            End If
        Next ii
        Return count
    End Function


    ''' <summary>
    ''' Rebuilds the OpGroup HQ supply maps: the arrays are resized to the current map, the HQ's own
    ''' supply points are deducted for group types up to 5, then two move predictions run from the
    ''' HQ hex and each result is copied out of game.EditObj.TempValue(0) and TempCameFrom(0). Each
    ''' copy must follow its own prediction, since the next call writes the same buffers.
    ''' </summary>
    Sub MakeOpHQSupplyMatrix()
        Dim x, y, sm As Integer
        ReDim SupplyMatrixOpHQPrognosis(game.Data.MapObj(0).MapWidth, game.Data.MapObj(0).MapHeight)
        ReDim SupplyMatrixOpHQReal(game.Data.MapObj(0).MapWidth, game.Data.MapObj(0).MapHeight)
        ReDim SupplyMatrixOpHQPrognosisCameFrom(game.Data.MapObj(0).MapWidth, game.Data.MapObj(0).MapHeight)
        ReDim SupplyMatrixOpHQRealCameFrom(game.Data.MapObj(0).MapWidth, game.Data.MapObj(0).MapHeight)
        ' The supply deduction below runs only when sm is above -1 and that unit is an HQ.
        sm = GetGroupHQ(OpGroup)
        If sm > -1 Then
            If game.Data.UnitObj(sm).IsHQ Then
                If GroupType(OpGroup) <= 5 Then
                    ' Changes the HQ unit's stored Supply in the game data: with Supply 30 and 45
                    ' real HQ points the result of -15 is clamped to 0 on the next line.
                    game.Data.UnitObj(sm).Supply = game.Data.UnitObj(sm).Supply - game.HandyFunctionsObj.GetRealHQSupplyPts(sm)
                    If 0 > game.Data.UnitObj(sm).Supply Then game.Data.UnitObj(sm).Supply = 0
                End If
            End If
        End If

        For x = 0 To game.Data.MapObj(0).MapWidth
            For y = 0 To game.Data.MapObj(0).MapHeight
                SupplyMatrixOpHQReal(x, y) = 9999
                SupplyMatrixOpHQPrognosis(x, y) = 9999

            Next y
        Next x

        If sm < 0 Then Exit Sub
        ' First run; its TempValue and TempCameFrom output becomes the Real matrices.
        game.HandyFunctionsObj.MakeMovePrediction2(game.Data.Turn, game.Data.RuleVar(99), 99, game.Data.RuleVar(3), game.Data.UnitObj(sm).X, game.Data.UnitObj(sm).Y, 0, True, True, False, True, False, False, False, False, False, False, False, 0, False, False, False, False, -1, -1, -1, -1, 0, 9999, -1, 0)
        For x = 0 To game.Data.MapObj(0).MapWidth
            For y = 0 To game.Data.MapObj(0).MapHeight
                SupplyMatrixOpHQReal(x, y) = game.EditObj.TempValue(0).Value(x, y)
                SupplyMatrixOpHQRealCameFrom(x, y) = game.EditObj.TempCameFrom(0).Value(x, y)
            Next y
        Next x

        ' Second run from the same hex with the ninth argument False and the twentieth True; its
        ' output becomes the Prognosis matrices.
        game.HandyFunctionsObj.MakeMovePrediction2(game.Data.Turn, game.Data.RuleVar(99), 99, game.Data.RuleVar(3), game.Data.UnitObj(sm).X, game.Data.UnitObj(sm).Y, 0, True, False, False, True, False, False, False, False, False, False, False, 0, True, False, False, False, -1, -1, -1, -1, 0, 9999, -1, 0)
        For x = 0 To game.Data.MapObj(0).MapWidth
            For y = 0 To game.Data.MapObj(0).MapHeight
                SupplyMatrixOpHQPrognosis(x, y) = game.EditObj.TempValue(0).Value(x, y)
                SupplyMatrixOpHQPrognosisCameFrom(x, y) = game.EditObj.TempCameFrom(0).Value(x, y)
            Next y
        Next x
    End Sub


    ''' <summary>
    ''' Builds the enemy supply maps as a per-hex minimum over every supply source of each regime
    ''' whose GetRegime differs from the turn regime. Sources come from up to four regime slots when
    ''' RuleVar(335) is positive, otherwise from every area IsAreaSupplySource accepts; each source
    ''' gets the same pair of predictions as MakeOpHQSupplyMatrix.
    ''' </summary>
    Sub MakeEnemySupplyMatrix()
        Dim x, y, r, i As Integer
        ReDim SupplyMatrixEnemyPrognosis(game.Data.MapObj(0).MapWidth, game.Data.MapObj(0).MapHeight)
        ReDim SupplyMatrixEnemyReal(game.Data.MapObj(0).MapWidth, game.Data.MapObj(0).MapHeight)
        ReDim SupplyMatrixEnemyPrognosisCameFrom(game.Data.MapObj(0).MapWidth, game.Data.MapObj(0).MapHeight)
        ReDim SupplyMatrixEnemyRealCameFrom(game.Data.MapObj(0).MapWidth, game.Data.MapObj(0).MapHeight)
        For x = 0 To game.Data.MapObj(0).MapWidth
            For y = 0 To game.Data.MapObj(0).MapHeight
                ' 9999 is the starting value, so a hex keeps it only if no source reaches it below
                ' that.
                SupplyMatrixEnemyReal(x, y) = 9999
                SupplyMatrixEnemyPrognosis(x, y) = 9999

            Next y
        Next x
        For r = 0 To game.Data.RegimeCounter
            If GetRegime(r) <> GetGameDataTurn() Then
                If game.Data.RuleVar(335) > 0 Then
                    'note: we do this 4 all, cause enemy supplysource and probably cities now random in supplynetwork
                    For i = 0 To 3
                        ' Each of the four entries takes four slots from the RuleVar(335) base:
                        ' offset 0 is read as x, offset 1 as y, and a positive value at offset 3
                        ' switches the entry on.
                        If game.Data.RegimeObj(GetRegime(r)).RegimeSlot(game.Data.RuleVar(335) + 3 + i * 4) > 0 Then
                            game.HandyFunctionsObj.MakeMovePrediction2(GetRegime(r), game.Data.RuleVar(99), 99, game.Data.RuleVar(3), game.Data.RegimeObj(r).RegimeSlot(game.Data.RuleVar(335) + 0 + i * 4), game.Data.RegimeObj(r).RegimeSlot(game.Data.RuleVar(335) + 1 + i * 4), 0, True, True, False, True, False, False, False, False, False, False, False, 0, False, False, False, False, -1, -1, -1, -1, 0, 9999, -1, 0)
                            For x = 0 To game.Data.MapObj(0).MapWidth
                                For y = 0 To game.Data.MapObj(0).MapHeight
                                    ' Strict comparison keeps the earlier source on ties; a hex at
                                    ' 12 from one source and 7 from another ends at 7 with the
                                    ' second source's came-from.
                                    If SupplyMatrixEnemyReal(x, y) > game.EditObj.TempValue(0).Value(x, y) Then
                                        SupplyMatrixEnemyReal(x, y) = game.EditObj.TempValue(0).Value(x, y)
                                        SupplyMatrixEnemyRealCameFrom(x, y) = game.EditObj.TempCameFrom(0).Value(x, y)
                                    End If
                                Next y
                            Next x
                            game.HandyFunctionsObj.MakeMovePrediction2(GetRegime(r), game.Data.RuleVar(99), 99, game.Data.RuleVar(3), game.Data.RegimeObj(r).RegimeSlot(game.Data.RuleVar(335) + 0 + i * 4), game.Data.RegimeObj(r).RegimeSlot(game.Data.RuleVar(335) + 1 + i * 4), 0, True, False, False, True, False, False, False, False, False, False, False, 0, True, False, False, False, -1, -1, -1, -1, 0, 9999, -1, 0)
                            For x = 0 To game.Data.MapObj(0).MapWidth
                                For y = 0 To game.Data.MapObj(0).MapHeight
                                    If SupplyMatrixEnemyPrognosis(x, y) > game.EditObj.TempValue(0).Value(x, y) Then
                                        SupplyMatrixEnemyPrognosis(x, y) = game.EditObj.TempValue(0).Value(x, y)
                                        SupplyMatrixEnemyPrognosisCameFrom(x, y) = game.EditObj.TempCameFrom(0).Value(x, y)
                                    End If
                                Next y
                            Next x
                        End If
                    Next i
                Else
                    ' Loops from area 0, unlike the pickers, which start at 1.
                    For i = 0 To AreaCount
                        If IsAreaSupplySource(i, r) = True Then
                            game.HandyFunctionsObj.MakeMovePrediction2(GetRegime(r), game.Data.RuleVar(99), 99, game.Data.RuleVar(3), AreaCenter(i).x, AreaCenter(i).y, 0, True, True, False, True, False, False, False, False, False, False, False, 0, False, False, False, False, -1, -1, -1, -1, 0, 9999, -1, 0)
                            For x = 0 To game.Data.MapObj(0).MapWidth
                                For y = 0 To game.Data.MapObj(0).MapHeight
                                    If SupplyMatrixEnemyReal(x, y) > game.EditObj.TempValue(0).Value(x, y) Then
                                        SupplyMatrixEnemyReal(x, y) = game.EditObj.TempValue(0).Value(x, y)
                                        SupplyMatrixEnemyRealCameFrom(x, y) = game.EditObj.TempCameFrom(0).Value(x, y)
                                    End If
                                Next y
                            Next x
                            game.HandyFunctionsObj.MakeMovePrediction2(GetRegime(r), game.Data.RuleVar(99), 99, game.Data.RuleVar(3), AreaCenter(i).x, AreaCenter(i).y, 0, True, False, False, True, False, False, False, False, False, False, False, 0, True, False, False, False, -1, -1, -1, -1, 0, 9999, -1, 0)
                            For x = 0 To game.Data.MapObj(0).MapWidth
                                For y = 0 To game.Data.MapObj(0).MapHeight
                                    If SupplyMatrixEnemyPrognosis(x, y) > game.EditObj.TempValue(0).Value(x, y) Then
                                        SupplyMatrixEnemyPrognosis(x, y) = game.EditObj.TempValue(0).Value(x, y)
                                        SupplyMatrixEnemyPrognosisCameFrom(x, y) = game.EditObj.TempCameFrom(0).Value(x, y)
                                    End If
                                Next y
                            Next x
                        End If
                    Next i
                End If
            End If
        Next r
    End Sub

    ''' <summary>
    ''' True only when the area's centre hex belongs to regnr's regime and holds a location whose
    ''' type has MaxProd above 0.
    ''' </summary>
    Function IsAreaSupplySource(ByVal i As Integer, ByVal regnr As Integer) As Boolean
        Dim loc As Integer
        loc = game.Data.MapObj(0).HexObj(AreaCenter(i).x, AreaCenter(i).y).Location
        If GetRegime(game.Data.MapObj(0).HexObj(AreaCenter(i).x, AreaCenter(i).y).Regime) = GetRegime(regnr) And loc > -1 Then
            If game.Data.LocTypeObj(game.Data.LocObj(loc).Type).MaxProd > 0 Then
                Return True
            Else
                Return False
            End If
        Else
            Return False
        End If
    End Function

#Region "Divisions by turm player"

    ''' <summary>
    ''' Scores the turn regime's up to four slot hexes by comparing each hex's live map regime with
    ''' TempCounterOwner at the same hex: +2000 when the map owner is not allied or self but
    ''' TempCounterOwner is, -2000 for the reverse, nothing when both agree. One hex of each kind
    ''' totals 0; four of the first kind give 8000. Returns 0 when RuleVar(335) is 0 or less.
    ''' </summary>
    Function GetScoreForReconquestOfImportance() As Integer
        'function to lock player to reconquest area of specific country if country is special (see scenario.rules how these are set)
        'only works for player own turn and with live missions
        Dim ii As Integer
        Dim score As Integer = 0
        Dim tareaOriginalOwner, tareaRandomOwner As Integer

        If game.Data.RuleVar(335) > 0 Then
            For ii = 0 To 3
                If game.Data.RegimeObj(GetGameDataTurn()).RegimeSlot(game.Data.RuleVar(335) + 3 + ii * 4) > 0 Then
                    ' Slot offsets 0 and 1 give the hex coordinates, as in MakeEnemySupplyMatrix.
                    tareaOriginalOwner = game.Data.MapObj(0).HexObj(game.Data.RegimeObj(GetGameDataTurn()).RegimeSlot(game.Data.RuleVar(335) + 0 + ii * 4), game.Data.RegimeObj(GetGameDataTurn()).RegimeSlot(game.Data.RuleVar(335) + 1 + ii * 4)).Regime
                    tareaRandomOwner = TempCounterOwner(game.Data.RegimeObj(GetGameDataTurn()).RegimeSlot(game.Data.RuleVar(335) + 0 + ii * 4), game.Data.RegimeObj(GetGameDataTurn()).RegimeSlot(game.Data.RuleVar(335) + 1 + ii * 4))
                    If game.HandyFunctionsObj.IsAlliedOrSelf(GetRegime(tareaOriginalOwner), GetGameDataTurn(), False) = False AndAlso game.HandyFunctionsObj.IsAlliedOrSelf(GetRegime(tareaRandomOwner), GetGameDataTurn(), False) Then
                        score += 2000
                    End If
                    If game.HandyFunctionsObj.IsAlliedOrSelf(GetRegime(tareaOriginalOwner), GetGameDataTurn(), False) AndAlso game.HandyFunctionsObj.IsAlliedOrSelf(GetRegime(tareaRandomOwner), GetGameDataTurn(), False) = False Then
                        score -= 2000
                    End If
                End If
            Next ii
        End If
        Return score
    End Function

#End Region

End Class
