Option Strict Off
Option Explicit On

Imports VB = Microsoft.VisualBasic
Partial Public Class NewAIClass
    ''' <summary>
    ''' Builds the computer player's area picture of the map for the regime whose turn it is
    ''' (GetGameDataTurn). It first labels each connected body of sea. It then turns every game
    ''' area, plus lone hexes with weight or an unbuildable location, into a numbered area with a
    ''' centre hex. Over several passes it grows those areas outward under different movement rules
    ''' into the module-level grids AreaMatrixWide and AreaMatrixNarrow, and turns the growth levels
    ''' into the pairwise distance matrices AreaBorder, AreaWideBorder, AreaBroadBorder,
    ''' AreaNarrowBorder and AreaBorderNoBridge. A final pass records road bridges, appends extra
    ''' areas for land only the wide grid covers, and widens every matrix to match. It ends with
    ''' port counts per sea and area and the AreaFuzzyVP and AreaDefensive ratings, so it must run
    ''' before anything reads these arrays.
    ''' </summary>
    Sub MakeAreaMatrix()
        Dim IsAllowedArea As Boolean = True
        Dim LeftAreaMatrixX, ArmyDistance, CurrentAreaNo, HexDistance As Integer
        ' Maps a game area index (0 to game.Data.AreaCounter) to the local area number it gets in
        ' the current pass; 0 means the area has not been met yet in this scan, which is why it is
        ' re-dimensioned, and so zeroed, before every pass.
        Dim AreaValues(game.Data.AreaCounter) As Integer
        Dim h, h1, j, k, m, n As Integer
        Dim x, y, i, k1, k2, y2 As Integer
        Dim t, t1 As Integer
        Dim Anlauf, Anlauf1, Anlauf2, Anlauf3 As Integer
        Dim AreaCounter As Integer
        Dim IsNarrowWithLand As Integer
        Dim NextAreaNo, Dist As Integer
        Dim MilitaryVPInArea, VPInArea As Integer
        Dim TempWeight As Integer
        ' Per hex, the local area number that holds the hex during the current growth pass; 0
        ' means unclaimed.
        Dim AreaMatrix2(game.Data.MapObj(0).MapWidth, game.Data.MapObj(0).MapHeight) As Integer
        ' Per hex, the growth level: 1 for seed hexes, then the claiming hex's level plus the step
        ' cost; 0 means unclaimed. The border passes add the levels of two touching hexes to get a
        ' distance between the two areas.
        Dim AreaMatrix(game.Data.MapObj(0).MapWidth, game.Data.MapObj(0).MapHeight) As Integer
        ' Flags with 1 the land hexes reached by the sweep out from other regimes' narrow-area
        ' hexes; extra areas are only founded where this is still 0.
        Dim AreaMatrix3(,) As Integer
        Dim AreaValuesAreaCenters(AreaCount) As Integer
        ' Centre values from the first rating pass, kept apart from AreaFuzzyVP so the averaging
        ' pass reads every area's unsmoothed value, whatever order the areas are processed in.
        Dim SaveArea() As Integer
        Dim c1, c2 As Coordinate
        ' Per game area index, the highest hex VP plus AIVP value seen so far in the scan; it
        ' starts at 0, so only a hex with a positive value can pull the centre towards it.
        Dim AreaMaxWeight(game.Data.AreaCounter) As Integer
        Dim UnitReactionRange As Integer = ROLEARMOUR 'normal range
        ' Temporary copies used to enlarge the two-dimensional border matrices once extra areas
        ' are appended.
        Dim OldAreaBorder(,), OldAreaWideBorder(,) As Integer
        Dim OldAreaBroadBorder(,), OldAreaNarrowBorder(,) As Integer
        Dim OldAreaBorderNoBridge(,) As Integer

        ' Both counters restart from 0 on every call, so area and sea numbers are rebuilt each
        ' time rather than extended.
        AreaCount = 0
        SeaCount = 0
        '##################################
        'NEED the initialized array here, because loading a game saved at this part leads to a crash else
        ReDim SeaMatrix(game.Data.MapObj(0).MapWidth, game.Data.MapObj(0).MapHeight)
        ' Labels every connected body of sea: an unlabelled sea hex opens a new number, then
        ' whole-map sweeps copy that number to adjacent unlabelled sea hexes until a sweep adds
        ' nothing. Two seas split by a strip of land get separate numbers, since the fill never
        ' steps onto land.
        For x = 0 To game.Data.MapObj(0).MapWidth
            For y = 0 To game.Data.MapObj(0).MapHeight
                If game.Data.LandscapeTypeObj(game.Data.MapObj(0).HexObj(x, y).LandscapeType).IsSea = True And SeaMatrix(x, y) = 0 Then
                    SeaCount = SeaCount + 1
                    SeaMatrix(x, y) = SeaCount
                    t1 = 1
                    ' t1 is a changed flag. Each sweep scans the whole map but only spreads from
                    ' hexes already carrying the current number, so a long winding sea needs many
                    ' sweeps.
                    While t1 = 1
                        t1 = 0
                        For j = 0 To game.Data.MapObj(0).MapWidth
                            For m = 0 To game.Data.MapObj(0).MapHeight
                                If SeaMatrix(j, m) = SeaCount Then
                                    If game.Data.LandscapeTypeObj(game.Data.MapObj(0).HexObj(j, m).LandscapeType).IsSea = True Then
                                        If SeaMatrix(j, m) = SeaCount Then
                                            For h = 1 To 6
                                                ' HexNeighbour on map 0 with direction h (1 to 6)
                                                ' gives the adjacent hex; onmap is False past the
                                                ' map edge, and every loop checks it before indexing
                                                ' a grid with the result.
                                                c1 = game.HandyFunctionsObj.HexNeighbour(j, m, 0, h)
                                                If c1.onmap = True Then
                                                    If SeaMatrix(c1.x, c1.y) = 0 Then
                                                        If game.Data.LandscapeTypeObj(game.Data.MapObj(0).HexObj(c1.x, c1.y).LandscapeType).IsSea = True Then
                                                            SeaMatrix(c1.x, c1.y) = SeaCount
                                                            t1 = 1
                                                        End If
                                                    End If
                                                End If
                                            Next
                                        End If
                                    End If
                                End If
                            Next
                        Next
                    End While
                End If
            Next
        Next
        '####################################

        ReDim AreaValues(game.Data.AreaCounter)
        ' First pass. The numbering built here fixes AreaCount and the size of every border
        ' matrix. The later passes repeat the same numbering rule over the same hexes, so an area
        ' keeps one number across all the matrices.
        ReDim AreaMaxWeight(game.Data.AreaCounter)
        ReDim AreaMatrix2(game.Data.MapObj(0).MapWidth, game.Data.MapObj(0).MapHeight)
        ReDim AreaMatrix(game.Data.MapObj(0).MapWidth, game.Data.MapObj(0).MapHeight)

        For x = 0 To game.Data.MapObj(0).MapWidth
            For y = 0 To game.Data.MapObj(0).MapHeight
                AreaCounter = 0
                ' The module-level narrow and wide grids are cleared hex by hex here, because they
                ' keep their contents between calls.
                AreaMatrixNarrow(x, y) = 0
                AreaMatrixWide(x, y) = 0
                ' Every game area index is tested for this hex. If a hex lies in more than one
                ' game area, the last matching index decides AreaMatrix2, while each matching area
                ' can still take the hex as its centre.
                For Anlauf = 0 To game.Data.AreaCounter
                    If game.HandyFunctionsObj.IsHexArea(x, y, Anlauf) = True Then
                        AreaCounter = 1
                        If AreaValues(Anlauf) = 0 Then
                            'if the area has not yet been encountered for this hex, it is from now on area number AreaCount
                            AreaCount = AreaCount + 1
                            ' AreaCenter and AreaBridges grow by one slot per new area. Numbering
                            ' starts at 1, so slot 0 never belongs to an area.
                            ReDim Preserve AreaCenter(AreaCount), AreaBridges(AreaCount)
                            AreaValues(Anlauf) = AreaCount
                            AreaCenter(AreaValues(Anlauf)).x = x
                            AreaCenter(AreaValues(Anlauf)).y = y
                            AreaCenter(AreaValues(Anlauf)).onmap = True
                        Else
                            ' Once a centre exists, a hex with a location takes it over whenever
                            ' the current centre hex has none, even if that centre was chosen for
                            ' its weight. AreaMaxWeight is not lowered, so only a strictly heavier
                            ' hex moves the centre again. The final centre therefore depends on
                            ' the scan order: x outer, y inner.
                            If game.Data.MapObj(0).HexObj(x, y).Location > -1 Then
                                If game.Data.MapObj(0).HexObj(AreaCenter(AreaValues(Anlauf)).x, AreaCenter(AreaValues(Anlauf)).y).Location = -1 Then 'there is no location there yet
                                    AreaCenter(AreaValues(Anlauf)).x = x
                                    AreaCenter(AreaValues(Anlauf)).y = y
                                End If
                            End If
                        End If
                        AreaMatrix(x, y) = 1
                        AreaMatrix2(x, y) = AreaValues(Anlauf)
                        ' The weight is the hex's own VP plus the turn regime's AIVP map value.
                        ' The strict comparison keeps the first of equal weights: for weights 0,
                        ' 3, 5, 5 in scan order the centre ends on the first 5.
                        If game.Data.MapObj(0).HexObj(x, y).VP + game.Data.RegimeObj(GetGameDataTurn()).AIVP(0).Value(x, y) > AreaMaxWeight(Anlauf) Then
                            AreaCenter(AreaValues(Anlauf)).x = x
                            AreaCenter(AreaValues(Anlauf)).y = y
                            AreaCenter(AreaValues(Anlauf)).onmap = True
                            AreaMaxWeight(Anlauf) = game.Data.MapObj(0).HexObj(x, y).VP + game.Data.RegimeObj(GetGameDataTurn()).AIVP(0).Value(x, y)
                        End If
                    End If
                Next
                ' A hex in no game area becomes a one-hex area when RuleVar(357) is 1 and its
                ' weight is at least 1, or when it holds a location whose type is not buildable.
                ' IsAllowedArea stays True throughout, so any location qualifies for the second
                ' test whatever its weight.
                If AreaCounter = 0 Then
                    IsNarrowWithLand = 0
                    If game.Data.MapObj(0).HexObj(x, y).VP + game.Data.RegimeObj(GetGameDataTurn()).AIVP(0).Value(x, y) >= 1 And game.Data.RuleVar(357) = 1 Then
                        IsNarrowWithLand = 1
                    End If
                    If game.Data.MapObj(0).HexObj(x, y).Location > -1 And ((IsAllowedArea = True) Or (game.Data.MapObj(0).HexObj(x, y).VP + game.Data.RegimeObj(GetGameDataTurn()).AIVP(0).Value(x, y) > 0)) Then
                        If game.Data.LocTypeObj(game.Data.LocObj(game.Data.MapObj(0).HexObj(x, y).Location).Type).Buildable = False Then
                            IsNarrowWithLand = 1
                        End If
                    End If
                    ' The hex becomes its own centre at level 1. It gets no AreaValues entry, so
                    ' two such hexes side by side are still two separate areas.
                    If IsNarrowWithLand = 1 Then
                        AreaCount = AreaCount + 1
                        AreaMatrix2(x, y) = AreaCount
                        AreaMatrix(x, y) = 1
                        ReDim Preserve AreaCenter(AreaCount), AreaBridges(AreaCount)
                        AreaCenter(AreaCount).x = x
                        AreaCenter(AreaCount).y = y
                        AreaCenter(AreaCount).onmap = True
                    End If
                End If
            Next
        Next
        ' The border matrices are indexed 0 to AreaCount in both dimensions by local area number;
        ' row and column 0 never describe an area.
        ReDim AreaBorder(AreaCount, AreaCount)
        ReDim AreaWideBorder(AreaCount, AreaCount)
        ReDim AreaBroadBorder(AreaCount, AreaCount)
        ReDim AreaNarrowBorder(AreaCount, AreaCount)
        ReDim AreaBorderNoBridge(AreaCount, AreaCount)
        ' The second pass fills this with the game area index behind each area; one-hex areas keep
        ' 0.
        ReDim AreaIsHistoricalArea(AreaCount)


        '####################################################
        ' #########   make checked border array
        '####################################################
        t = 0
        ' Wide growth. t is the level expanded in this sweep and t1 a countdown: any growth resets
        ' it to 1, and the loop ends once it falls below -1, that is after two sweeps in a row add
        ' nothing. Two quiet sweeps are tolerated because an off-road step jumps two levels, so
        ' level t+1 can be empty while t+2 still has hexes to expand.
        For t1 = 1 To -1 Step -1
            t = t + 1
            For x = 0 To game.Data.MapObj(0).MapWidth
                For y = 0 To game.Data.MapObj(0).MapHeight
                    ' Only hexes exactly at level t spread, so cheaper paths are expanded first. A
                    ' claimed hex is never revisited, so the first area to reach a hex keeps it
                    ' and its level.
                    If AreaMatrix(x, y) = t Then
                        For h = 1 To 6
                            c1 = game.HandyFunctionsObj.HexNeighbour(x, y, 0, h)
                            If c1.onmap = True Then
                                If AreaMatrix(c1.x, c1.y) = 0 Then
                                    ' Edge arrays are 0-based while directions run 1 to 6. A road
                                    ' across the edge costs 1. Without a road the step costs 2 and
                                    ' is taken only when no river runs along that edge. Ownership
                                    ' is ignored except that a sleeping regime's hex is never
                                    ' entered. Example: centre at level 1, road neighbour at 2,
                                    ' the next hex off-road over a river-free edge at 4.
                                    If game.Data.MapObj(0).HexObj(x, y).RoadType(h - 1) > -1 Then
                                        If game.HandyFunctionsObj.IsSleeping(game.Data.MapObj(0).HexObj(c1.x, c1.y).Regime) = False Then
                                            AreaMatrix2(c1.x, c1.y) = AreaMatrix2(x, y)
                                            AreaMatrix(c1.x, c1.y) = AreaMatrix(x, y) + 1
                                            t1 = 1
                                        End If
                                    ElseIf game.Data.MapObj(0).HexObj(x, y).RiverType(h - 1) <= -1 Then
                                        If game.HandyFunctionsObj.IsSleeping(game.Data.MapObj(0).HexObj(c1.x, c1.y).Regime) = False Then
                                            AreaMatrix2(c1.x, c1.y) = AreaMatrix2(x, y)
                                            AreaMatrix(c1.x, c1.y) = AreaMatrix(x, y) + 2
                                            t1 = 1
                                        End If
                                    End If
                                End If
                            End If
                        Next
                    End If
                Next
            Next
        Next t1
        ' The first-pass result is kept as AreaMatrixWide, which the port count and the extra-area
        ' code use later.
        For x = 0 To game.Data.MapObj(0).MapWidth
            For y = 0 To game.Data.MapObj(0).MapHeight
                AreaMatrixWide(x, y) = AreaMatrix2(x, y)
            Next
        Next
        '##################################
        '1. make minimum size border - now the border array
        '#############################
        For Anlauf = 1 To AreaCount
            For AreaCounter = 1 To AreaCount
                AreaBorder(Anlauf, AreaCounter) = 0
                AreaWideBorder(Anlauf, AreaCounter) = 0
                AreaNarrowBorder(Anlauf, AreaCounter) = 0
            Next
        Next


        ' Turns the grown levels into area distances. For touching hexes of different areas, the
        ' sum of their two levels measures a path from one centre to the other across that edge,
        ' and the smallest such sum is kept in both directions. Example: a level-4 hex of area 2
        ' next to a level-3 hex of area 5 gives AreaBorder(2,5) = AreaBorder(5,2) = 7 unless a
        ' shorter crossing is found.
        For x = 0 To game.Data.MapObj(0).MapWidth
            For y = 0 To game.Data.MapObj(0).MapHeight
                If AreaMatrix2(x, y) > 0 Then
                    For h = 1 To 6
                        c1 = game.HandyFunctionsObj.HexNeighbour(x, y, 0, h)
                        If c1.onmap = True Then
                            If AreaMatrix2(c1.x, c1.y) > 0 And Not (AreaMatrix2(x, y) = AreaMatrix2(c1.x, c1.y)) Then
                                ' AreaBorder needs a road across the edge unless RuleVar(385) is
                                ' 1. With RuleVar(385) at 1 any edge counts, but only sums below
                                ' 40 are stored, so remote contacts stay 0, which means no border.
                                If game.Data.MapObj(0).HexObj(x, y).RoadType(h - 1) > -1 Or game.Data.RuleVar(385) = 1 Then
                                    If AreaBorder(AreaMatrix2(x, y), AreaMatrix2(c1.x, c1.y)) = 0 Or AreaBorder(AreaMatrix2(x, y), AreaMatrix2(c1.x, c1.y)) > AreaMatrix(x, y) + AreaMatrix(c1.x, c1.y) Then
                                        If AreaMatrix(x, y) + AreaMatrix(c1.x, c1.y) < 40 Or game.Data.RuleVar(385) = 0 Then

                                            AreaBorder(AreaMatrix2(x, y), AreaMatrix2(c1.x, c1.y)) = AreaMatrix(x, y) + AreaMatrix(c1.x, c1.y)
                                            AreaBorder(AreaMatrix2(c1.x, c1.y), AreaMatrix2(x, y)) = AreaMatrix(x, y) + AreaMatrix(c1.x, c1.y)

                                        End If
                                    End If
                                End If
                                ' AreaWideBorder ignores roads and only requires both hexes to be
                                ' land, with the same minimum-sum rule and the same limit of 40.
                                If game.Data.LandscapeTypeObj(game.Data.MapObj(0).HexObj(x, y).LandscapeType).IsSea = False And game.Data.LandscapeTypeObj(game.Data.MapObj(0).HexObj(c1.x, c1.y).LandscapeType).IsSea = False Then
                                    If AreaWideBorder(AreaMatrix2(x, y), AreaMatrix2(c1.x, c1.y)) = 0 Or AreaWideBorder(AreaMatrix2(x, y), AreaMatrix2(c1.x, c1.y)) > AreaMatrix(x, y) + AreaMatrix(c1.x, c1.y) Then
                                        If AreaMatrix(x, y) + AreaMatrix(c1.x, c1.y) < 40 Or game.Data.RuleVar(385) = 0 Then

                                            AreaWideBorder(AreaMatrix2(x, y), AreaMatrix2(c1.x, c1.y)) = AreaMatrix(x, y) + AreaMatrix(c1.x, c1.y)
                                            AreaWideBorder(AreaMatrix2(c1.x, c1.y), AreaMatrix2(x, y)) = AreaMatrix(x, y) + AreaMatrix(c1.x, c1.y)

                                        End If
                                    End If
                                End If
                            End If
                        End If
                    Next
                End If
            Next
        Next


        '############ 1B ##############
        For Anlauf1 = 1 To AreaCount
            ' AreaBroadBorder starts as a copy of AreaBorder and then gains indirect links through
            ' a third area.
            For Anlauf2 = 1 To AreaCount
                AreaBroadBorder(Anlauf1, Anlauf2) = AreaBorder(Anlauf1, Anlauf2)
            Next
        Next
        ' A link A1-A2 through A3 is written when both legs exist, their sum is below
        ' ROLESTRATEGICBOMBER, and there is no direct value or it exceeds that sum. The A1-A3 leg
        ' counts in full and the A2-A3 leg at 0.7, rounded into the Integer cell. With legs 6 and
        ' 4 (if 10 is below ROLESTRATEGICBOMBER): 6 + 2.8 stores 9, while the mirror cell, reached
        ' later with the roles swapped, gets 4 + 4.2 and stores 8. Values written earlier in this
        ' single pass can feed later cells.
        For Anlauf1 = 1 To AreaCount
            For Anlauf2 = 1 To AreaCount
                If Anlauf1 <> Anlauf2 Then
                    For Anlauf3 = 1 To AreaCount
                        If AreaBroadBorder(Anlauf1, Anlauf3) > 0 And AreaBroadBorder(Anlauf2, Anlauf3) > 0 And (AreaBroadBorder(Anlauf1, Anlauf2) = 0 Or AreaBroadBorder(Anlauf1, Anlauf2) > AreaBroadBorder(Anlauf1, Anlauf3) + AreaBroadBorder(Anlauf2, Anlauf3)) Then
                            If AreaBroadBorder(Anlauf1, Anlauf3) + AreaBroadBorder(Anlauf2, Anlauf3) < ROLESTRATEGICBOMBER Then
                                AreaBroadBorder(Anlauf1, Anlauf2) = AreaBroadBorder(Anlauf1, Anlauf3) + AreaBroadBorder(Anlauf2, Anlauf3) * 0.7
                            End If
                        End If
                    Next
                End If
            Next
        Next


        '########
        '2. reset the area and area center and the area matrix
        AreaCount = 0
        ' Second, narrow pass: the numbering is rebuilt exactly as in the first pass, and
        ' AreaIsHistoricalArea now also records the game area index.
        ReDim AreaValues(game.Data.AreaCounter)
        ReDim AreaMaxWeight(game.Data.AreaCounter)
        ReDim AreaMatrix2(game.Data.MapObj(0).MapWidth, game.Data.MapObj(0).MapHeight)
        ReDim AreaMatrix(game.Data.MapObj(0).MapWidth, game.Data.MapObj(0).MapHeight)
        For x = 0 To game.Data.MapObj(0).MapWidth
            For y = 0 To game.Data.MapObj(0).MapHeight
                AreaCounter = 0
                For Anlauf = 0 To game.Data.AreaCounter
                    If game.HandyFunctionsObj.IsHexArea(x, y, Anlauf) = True Then
                        AreaCounter = 1
                        If AreaValues(Anlauf) = 0 Then
                            'if the area has not yet been encountered for this hex, it is from now on area number AreaCount
                            AreaCount = AreaCount + 1
                            'Added 1.4
                            AreaIsHistoricalArea(AreaCount) = Anlauf
                            ReDim Preserve AreaCenter(AreaCount), AreaBridges(AreaCount)
                            AreaValues(Anlauf) = AreaCount
                            AreaCenter(AreaValues(Anlauf)).x = x
                            AreaCenter(AreaValues(Anlauf)).y = y
                            AreaCenter(AreaValues(Anlauf)).onmap = True
                        Else
                            If game.Data.MapObj(0).HexObj(x, y).Location > -1 Then
                                If game.Data.MapObj(0).HexObj(AreaCenter(AreaValues(Anlauf)).x, AreaCenter(AreaValues(Anlauf)).y).Location = -1 Then 'there is no location there yet
                                    AreaCenter(AreaValues(Anlauf)).x = x
                                    AreaCenter(AreaValues(Anlauf)).y = y
                                End If
                            End If
                        End If
                        AreaMatrix(x, y) = 1
                        AreaMatrix2(x, y) = AreaValues(Anlauf)
                        If game.Data.MapObj(0).HexObj(x, y).VP + game.Data.RegimeObj(GetGameDataTurn()).AIVP(0).Value(x, y) > AreaMaxWeight(Anlauf) Then
                            AreaCenter(AreaValues(Anlauf)).x = x
                            AreaCenter(AreaValues(Anlauf)).y = y
                            AreaCenter(AreaValues(Anlauf)).onmap = True
                            AreaMaxWeight(Anlauf) = game.Data.MapObj(0).HexObj(x, y).VP + game.Data.RegimeObj(GetGameDataTurn()).AIVP(0).Value(x, y)
                        End If
                    End If
                Next
                If AreaCounter = 0 Then
                    IsNarrowWithLand = 0
                    If game.Data.MapObj(0).HexObj(x, y).VP + game.Data.RegimeObj(GetGameDataTurn()).AIVP(0).Value(x, y) >= 1 And game.Data.RuleVar(357) = 1 Then
                        IsNarrowWithLand = 1
                    End If
                    If game.Data.MapObj(0).HexObj(x, y).Location > -1 And ((IsAllowedArea = True) Or (game.Data.MapObj(0).HexObj(x, y).VP + game.Data.RegimeObj(GetGameDataTurn()).AIVP(0).Value(x, y) > 0)) Then
                        If game.Data.LocTypeObj(game.Data.LocObj(game.Data.MapObj(0).HexObj(x, y).Location).Type).Buildable = False Then
                            IsNarrowWithLand = 1
                        End If
                    End If
                    If IsNarrowWithLand = 1 Then
                        AreaCount = AreaCount + 1
                        AreaMatrix2(x, y) = AreaCount
                        AreaMatrix(x, y) = 1 'next line sets the new area
                        ReDim Preserve AreaCenter(AreaCount), AreaBridges(AreaCount)
                        AreaCenter(AreaCount).x = x
                        AreaCenter(AreaCount).y = y
                        AreaCenter(AreaCount).onmap = True
                    End If
                End If
            Next
        Next
        'remove every hex that is not of the regime of its area center
        For x = 0 To game.Data.MapObj(0).MapWidth
            ' A centre always shares its own owner, so no area loses its seed here. Freed hexes
            ' can be claimed again by the narrow growth below, possibly by a different area.
            For y = 0 To game.Data.MapObj(0).MapHeight
                If AreaMatrix2(x, y) > 0 Then
                    If game.Data.MapObj(0).HexObj(x, y).Regime <> game.Data.MapObj(0).HexObj(AreaCenter(AreaMatrix2(x, y)).x, AreaCenter(AreaMatrix2(x, y)).y).Regime Then
                        'remove self
                        AreaMatrix2(x, y) = 0
                        AreaMatrix(x, y) = 0
                    End If
                End If
            Next
        Next

        ' Narrow growth. t1 counts down from 2 and is reset to 2 on any growth, so the loop stops
        ' after three quiet sweeps. That tolerance matches the largest step of 3 levels, which can
        ' leave two empty levels in between.
        t1 = 2
        t = 0
        While t1 >= 0
            t1 = t1 - 1
            t = t + 1
            For x = 0 To game.Data.MapObj(0).MapWidth
                For y = 0 To game.Data.MapObj(0).MapHeight
                    If AreaMatrix(x, y) = t Then
                        For h = 1 To 6
                            c1 = game.HandyFunctionsObj.HexNeighbour(x, y, 0, h)
                            If c1.onmap = True Then
                                If AreaMatrix(c1.x, c1.y) = 0 Then
                                    ' Narrow areas only enter hexes owned by the same regime as
                                    ' the hex they come from, and never a sleeping regime's hex. A
                                    ' road step costs 1. An off-road step costs 3 and needs a
                                    ' river-free edge, so narrow areas stretch much less across
                                    ' open country than wide ones.
                                    If game.Data.MapObj(0).HexObj(x, y).Regime = game.Data.MapObj(0).HexObj(c1.x, c1.y).Regime And Not (game.HandyFunctionsObj.IsSleeping(game.Data.MapObj(0).HexObj(c1.x, c1.y).Regime)) Then
                                        If game.Data.MapObj(0).HexObj(x, y).RoadType(h - 1) > -1 Then
                                            AreaMatrix2(c1.x, c1.y) = AreaMatrix2(x, y)
                                            AreaMatrix(c1.x, c1.y) = AreaMatrix(x, y) + 1
                                            t1 = 2
                                        Else
                                            If game.Data.MapObj(0).HexObj(x, y).RiverType(h - 1) <= -1 Then
                                                AreaMatrix2(c1.x, c1.y) = AreaMatrix2(x, y)
                                                AreaMatrix(c1.x, c1.y) = AreaMatrix(x, y) + 3
                                                t1 = 2
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                        Next
                    End If
                Next
            Next
        End While

        'here below copy the narrow area matrix to the original
        For x = 0 To game.Data.MapObj(0).MapWidth
            ' AreaMatrixNarrow keeps the second-pass result; the extra-area code further down
            ' writes new area numbers into it.
            For y = 0 To game.Data.MapObj(0).MapHeight
                AreaMatrixNarrow(x, y) = AreaMatrix2(x, y)
            Next
        Next
        ' When RuleVar(812) is 1, the narrow grid is passed to Screenshot under a name that
        ' carries the current turn number.
        If game.Data.RuleVar(812) = 1 Then
            Call Screenshot(1, "NarrowAreaMatrix_" & Trim(Str(game.Data.Turn)), AreaMatrixNarrow)
        End If
        '#################
        For x = 0 To game.Data.MapObj(0).MapWidth
            ' AreaNarrowBorder is built from the narrow levels with the same road, RuleVar(385)
            ' and limit-of-40 rules as AreaBorder.
            For y = 0 To game.Data.MapObj(0).MapHeight
                If AreaMatrix2(x, y) > 0 Then
                    For h = 1 To 6
                        c1 = game.HandyFunctionsObj.HexNeighbour(x, y, 0, h)
                        If c1.onmap = True Then
                            If AreaMatrix2(c1.x, c1.y) > 0 And Not (AreaMatrix2(x, y) = AreaMatrix2(c1.x, c1.y)) Then
                                If game.Data.MapObj(0).HexObj(x, y).RoadType(h - 1) > -1 Or game.Data.RuleVar(385) = 1 Then
                                    If AreaNarrowBorder(AreaMatrix2(x, y), AreaMatrix2(c1.x, c1.y)) = 0 Or AreaNarrowBorder(AreaMatrix2(x, y), AreaMatrix2(c1.x, c1.y)) > AreaMatrix(x, y) + AreaMatrix(c1.x, c1.y) Then
                                        If AreaMatrix(x, y) + AreaMatrix(c1.x, c1.y) < 40 Or game.Data.RuleVar(385) = 0 Then
                                            AreaNarrowBorder(AreaMatrix2(x, y), AreaMatrix2(c1.x, c1.y)) = AreaMatrix(x, y) + AreaMatrix(c1.x, c1.y)
                                            AreaNarrowBorder(AreaMatrix2(c1.x, c1.y), AreaMatrix2(x, y)) = AreaMatrix(x, y) + AreaMatrix(c1.x, c1.y)
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    Next
                End If
            Next
        Next


        ' Third pass: the numbering is rebuilt again, and from here on each area also gets a
        ' fresh, empty AreaBridges list.
        AreaCount = 0
        ReDim AreaValues(game.Data.AreaCounter)
        ReDim AreaMaxWeight(game.Data.AreaCounter)
        ReDim AreaMatrix2(game.Data.MapObj(0).MapWidth, game.Data.MapObj(0).MapHeight)
        ReDim AreaMatrix(game.Data.MapObj(0).MapWidth, game.Data.MapObj(0).MapHeight)

        For x = 0 To game.Data.MapObj(0).MapWidth
            For y = 0 To game.Data.MapObj(0).MapHeight
                AreaCounter = 0
                For Anlauf = 0 To game.Data.AreaCounter
                    If game.HandyFunctionsObj.IsHexArea(x, y, Anlauf) = True Then
                        AreaCounter = 1
                        If AreaValues(Anlauf) = 0 Then
                            'if the area has not yet been encountered for this hex, it is from now on area number AreaCount
                            AreaCount = AreaCount + 1
                            ReDim Preserve AreaCenter(AreaCount), AreaBridges(AreaCount)
                            AreaBridges(AreaCount) = New SimpleList
                            AreaValues(Anlauf) = AreaCount
                            AreaCenter(AreaValues(Anlauf)).x = x
                            AreaCenter(AreaValues(Anlauf)).y = y
                            AreaCenter(AreaValues(Anlauf)).onmap = True
                        Else
                            If game.Data.MapObj(0).HexObj(x, y).Location > -1 Then
                                If game.Data.MapObj(0).HexObj(AreaCenter(AreaValues(Anlauf)).x, AreaCenter(AreaValues(Anlauf)).y).Location = -1 Then 'there is no location there yet
                                    AreaCenter(AreaValues(Anlauf)).x = x
                                    AreaCenter(AreaValues(Anlauf)).y = y
                                End If
                            End If
                        End If
                        AreaMatrix(x, y) = 1
                        AreaMatrix2(x, y) = AreaValues(Anlauf)
                        If game.Data.MapObj(0).HexObj(x, y).VP + game.Data.RegimeObj(GetGameDataTurn()).AIVP(0).Value(x, y) > AreaMaxWeight(Anlauf) Then
                            AreaCenter(AreaValues(Anlauf)).x = x
                            AreaCenter(AreaValues(Anlauf)).y = y
                            AreaCenter(AreaValues(Anlauf)).onmap = True
                            AreaMaxWeight(Anlauf) = game.Data.MapObj(0).HexObj(x, y).VP + game.Data.RegimeObj(GetGameDataTurn()).AIVP(0).Value(x, y)
                        End If
                    End If
                Next
                If AreaCounter = 0 Then
                    IsNarrowWithLand = 0
                    If game.Data.MapObj(0).HexObj(x, y).VP + game.Data.RegimeObj(GetGameDataTurn()).AIVP(0).Value(x, y) >= 1 And game.Data.RuleVar(357) = 1 Then
                        IsNarrowWithLand = 1
                    End If
                    If game.Data.MapObj(0).HexObj(x, y).Location > -1 And ((IsAllowedArea = True) Or (game.Data.MapObj(0).HexObj(x, y).VP + game.Data.RegimeObj(GetGameDataTurn()).AIVP(0).Value(x, y) > 0)) Then
                        If game.Data.LocTypeObj(game.Data.LocObj(game.Data.MapObj(0).HexObj(x, y).Location).Type).Buildable = False Then
                            IsNarrowWithLand = 1
                        End If
                    End If
                    If IsNarrowWithLand = 1 Then
                        AreaCount = AreaCount + 1
                        AreaMatrix2(x, y) = AreaCount
                        AreaMatrix(x, y) = 1 'next line sets the new area
                        ReDim Preserve AreaCenter(AreaCount), AreaBridges(AreaCount)
                        AreaBridges(AreaCount) = New SimpleList
                        AreaCenter(AreaCount).x = x
                        AreaCenter(AreaCount).y = y
                        AreaCenter(AreaCount).onmap = True
                    End If
                End If
            Next
        Next
        'extend the areas along roads that do not cross a river
        t1 = 1
        ' Every step costs 1 here, so levels are contiguous and a single quiet sweep ends the
        ' loop. Ownership and sleeping status are not checked; only a road over a river-free edge
        ' lets an area spread.
        t = 0
        Do While (t1 = 1)
            t1 = 0
            t = t + 1
            For x = 0 To game.Data.MapObj(0).MapWidth
                For y = 0 To game.Data.MapObj(0).MapHeight
                    If AreaMatrix(x, y) = t Then
                        For h = 1 To 6
                            c1 = game.HandyFunctionsObj.HexNeighbour(x, y, 0, h)
                            If c1.onmap = True Then
                                If AreaMatrix(c1.x, c1.y) = 0 Then
                                    If game.Data.MapObj(0).HexObj(x, y).RiverType(h - 1) = -1 Then
                                        If game.Data.MapObj(0).HexObj(x, y).RoadType(h - 1) > -1 Then
                                            AreaMatrix2(c1.x, c1.y) = AreaMatrix2(x, y)
                                            AreaMatrix(c1.x, c1.y) = AreaMatrix(x, y) + 1
                                            t1 = 1
                                        End If
                                    End If
                                End If
                            End If
                        Next
                    End If
                Next
            Next
        Loop

        ' AreaBorderNoBridge keeps, per area pair, the smallest level sum over river-free edges
        ' that carry a road, or over any river-free edge when RuleVar(385) is 1. Pairs that touch
        ' only across rivers stay 0.
        For x = 0 To game.Data.MapObj(0).MapWidth
            For y = 0 To game.Data.MapObj(0).MapHeight
                If AreaMatrix2(x, y) > 0 Then
                    For h = 1 To 6
                        c1 = game.HandyFunctionsObj.HexNeighbour(x, y, 0, h)
                        If c1.onmap = True Then
                            If AreaMatrix2(c1.x, c1.y) > 0 And Not (AreaMatrix2(x, y) = AreaMatrix2(c1.x, c1.y)) Then
                                If (game.Data.MapObj(0).HexObj(x, y).RoadType(h - 1) > -1 Or game.Data.RuleVar(385) = 1) And game.Data.MapObj(0).HexObj(x, y).RiverType(h - 1) = -1 Then
                                    If AreaBorderNoBridge(AreaMatrix2(x, y), AreaMatrix2(c1.x, c1.y)) = 0 Or AreaBorderNoBridge(AreaMatrix2(x, y), AreaMatrix2(c1.x, c1.y)) > AreaMatrix(x, y) + AreaMatrix(c1.x, c1.y) Then
                                        If AreaMatrix(x, y) + AreaMatrix(c1.x, c1.y) < 40 Or game.Data.RuleVar(385) = 0 Then
                                            AreaBorderNoBridge(AreaMatrix2(x, y), AreaMatrix2(c1.x, c1.y)) = AreaMatrix(x, y) + AreaMatrix(c1.x, c1.y)
                                            AreaBorderNoBridge(AreaMatrix2(c1.x, c1.y), AreaMatrix2(x, y)) = AreaMatrix(x, y) + AreaMatrix(c1.x, c1.y)
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    Next
                End If
            Next
        Next

        ' Fourth pass: the numbering is rebuilt once more, and AreaBridges is replaced with empty
        ' lists again.
        AreaCount = 0
        ReDim AreaValues(game.Data.AreaCounter)
        ReDim AreaMaxWeight(game.Data.AreaCounter)
        ReDim AreaMatrix2(game.Data.MapObj(0).MapWidth, game.Data.MapObj(0).MapHeight)
        ReDim AreaMatrix(game.Data.MapObj(0).MapWidth, game.Data.MapObj(0).MapHeight)

        For x = 0 To game.Data.MapObj(0).MapWidth
            For y = 0 To game.Data.MapObj(0).MapHeight
                AreaCounter = 0
                For Anlauf = 0 To game.Data.AreaCounter
                    If game.HandyFunctionsObj.IsHexArea(x, y, Anlauf) = True Then
                        AreaCounter = 1
                        If AreaValues(Anlauf) = 0 Then
                            'if the area has not yet been encountered for this hex, it is from now on area number AreaCount
                            AreaCount = AreaCount + 1
                            ReDim Preserve AreaCenter(AreaCount), AreaBridges(AreaCount)
                            AreaBridges(AreaCount) = New SimpleList
                            AreaValues(Anlauf) = AreaCount
                            AreaCenter(AreaValues(Anlauf)).x = x
                            AreaCenter(AreaValues(Anlauf)).y = y
                            AreaCenter(AreaValues(Anlauf)).onmap = True
                        Else
                            If game.Data.MapObj(0).HexObj(x, y).Location > -1 Then
                                If game.Data.MapObj(0).HexObj(AreaCenter(AreaValues(Anlauf)).x, AreaCenter(AreaValues(Anlauf)).y).Location = -1 Then 'there is no location there yet
                                    AreaCenter(AreaValues(Anlauf)).x = x
                                    AreaCenter(AreaValues(Anlauf)).y = y
                                End If
                            End If
                        End If
                        AreaMatrix(x, y) = 1
                        AreaMatrix2(x, y) = AreaValues(Anlauf)
                        If game.Data.MapObj(0).HexObj(x, y).VP + game.Data.RegimeObj(GetGameDataTurn()).AIVP(0).Value(x, y) > AreaMaxWeight(Anlauf) Then
                            AreaCenter(AreaValues(Anlauf)).x = x
                            AreaCenter(AreaValues(Anlauf)).y = y
                            AreaCenter(AreaValues(Anlauf)).onmap = True
                            AreaMaxWeight(Anlauf) = game.Data.MapObj(0).HexObj(x, y).VP + game.Data.RegimeObj(GetGameDataTurn()).AIVP(0).Value(x, y)
                        End If
                    End If
                Next
                If AreaCounter = 0 Then
                    IsNarrowWithLand = 0
                    If game.Data.MapObj(0).HexObj(x, y).VP + game.Data.RegimeObj(GetGameDataTurn()).AIVP(0).Value(x, y) >= 1 And game.Data.RuleVar(357) = 1 Then
                        IsNarrowWithLand = 1
                    End If
                    If game.Data.MapObj(0).HexObj(x, y).Location > -1 And ((IsAllowedArea = True) Or (game.Data.MapObj(0).HexObj(x, y).VP + game.Data.RegimeObj(GetGameDataTurn()).AIVP(0).Value(x, y) > 0)) Then
                        If game.Data.LocTypeObj(game.Data.LocObj(game.Data.MapObj(0).HexObj(x, y).Location).Type).Buildable = False Then
                            IsNarrowWithLand = 1
                        End If
                    End If
                    If IsNarrowWithLand = 1 Then
                        AreaCount = AreaCount + 1
                        AreaMatrix2(x, y) = AreaCount
                        AreaMatrix(x, y) = 1 'next line sets the new area
                        ReDim Preserve AreaCenter(AreaCount), AreaBridges(AreaCount)
                        AreaBridges(AreaCount) = New SimpleList
                        AreaCenter(AreaCount).x = x
                        AreaCenter(AreaCount).y = y
                        AreaCenter(AreaCount).onmap = True
                    End If
                End If
            Next
        Next

        'keep only the area centers
        For x = 0 To game.Data.MapObj(0).MapWidth
            ' Afterwards only one hex per area stays claimed, at level 1, so the two growths below
            ' start every area from its centre alone.
            For y = 0 To game.Data.MapObj(0).MapHeight
                If AreaMatrix2(x, y) > 0 Then
                    If Not (x = AreaCenter(AreaMatrix2(x, y)).x And y = AreaCenter(AreaMatrix2(x, y)).y) Then
                        AreaMatrix2(x, y) = 0
                        AreaMatrix(x, y) = 0
                    End If
                End If
            Next
        Next

        'extend the areas whose center is not of the regime of the current turn
        t1 = 1
        ' Areas whose centre belongs to another regime (compared through GetRegime) spread first,
        ' only along roads and never into a sleeping regime's hex. They cross a river only into a
        ' hex not held by the turn regime, so another regime's area cannot reach into the turn
        ' regime's land over a bridge.
        t = 0
        Do While (t1 = 1)
            t1 = 0
            t = t + 1
            For x = 0 To game.Data.MapObj(0).MapWidth
                For y = 0 To game.Data.MapObj(0).MapHeight
                    If AreaMatrix(x, y) = t Then
                        For h = 1 To 6
                            c1 = game.HandyFunctionsObj.HexNeighbour(x, y, 0, h)
                            If c1.onmap = True Then
                                If AreaMatrix(c1.x, c1.y) = 0 Then
                                    If GetRegime(game.Data.MapObj(0).HexObj(AreaCenter(AreaMatrix2(x, y)).x, AreaCenter(AreaMatrix2(x, y)).y).Regime) <> GetGameDataTurn() Then
                                        If Not (GetRegime(game.Data.MapObj(0).HexObj(c1.x, c1.y).Regime) = GetGameDataTurn()) Or game.Data.MapObj(0).HexObj(x, y).RiverType(h - 1) = -1 Then
                                            If game.HandyFunctionsObj.IsSleeping(game.Data.MapObj(0).HexObj(c1.x, c1.y).Regime) = False Then
                                                If game.Data.MapObj(0).HexObj(x, y).RoadType(h - 1) > -1 Then
                                                    AreaMatrix2(c1.x, c1.y) = AreaMatrix2(x, y)
                                                    AreaMatrix(c1.x, c1.y) = AreaMatrix(x, y) + 1
                                                    t1 = 1
                                                End If
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                        Next
                    End If
                Next
            Next
        Loop

        ' Every claimed hex is reset to level 1 so the next growth expands from all of them at
        ' once. Areas of other regimes already have their final shape; the turn regime's areas
        ' still consist of their centres only.
        For x = 0 To game.Data.MapObj(0).MapWidth
            For y = 0 To game.Data.MapObj(0).MapHeight
                If AreaMatrix(x, y) > 0 Then
                    AreaMatrix(x, y) = 1
                End If
            Next
        Next

        'extend the areas whose center is of the regime of the current turn
        t1 = 1
        ' Areas centred on the turn regime's land then take every unclaimed neighbour at cost 1,
        ' with no road, river, ownership or terrain limit, so they fill whatever the other areas
        ' left.
        t = 0
        Do While (t1 = 1)
            t1 = 0
            t = t + 1
            For x = 0 To game.Data.MapObj(0).MapWidth
                For y = 0 To game.Data.MapObj(0).MapHeight
                    If AreaMatrix(x, y) = t Then
                        For h = 1 To 6
                            c1 = game.HandyFunctionsObj.HexNeighbour(x, y, 0, h)
                            If c1.onmap = True Then
                                If AreaMatrix(c1.x, c1.y) = 0 Then
                                    If GetRegime(game.Data.MapObj(0).HexObj(AreaCenter(AreaMatrix2(x, y)).x, AreaCenter(AreaMatrix2(x, y)).y).Regime) = GetGameDataTurn() Then
                                        AreaMatrix2(c1.x, c1.y) = AreaMatrix2(x, y)
                                        AreaMatrix(c1.x, c1.y) = AreaMatrix(x, y) + 1
                                        t1 = 1
                                    End If
                                End If
                            End If
                        Next
                    End If
                Next
            Next
        Loop
        '###########################
        '############################
        For x = 0 To game.Data.MapObj(0).MapWidth
            ' Records bridges. For touching hexes of different areas whose shared edge carries
            ' both a road and a river, the area of the scanned hex gets a list entry naming the
            ' other area and both hex coordinates. Each side of the edge is tested on its own edge
            ' data, so the other area records the crossing only if its hex also shows road and
            ' river on that edge.
            For y = 0 To game.Data.MapObj(0).MapHeight
                If AreaMatrix2(x, y) > 0 Then
                    For h = 1 To 6
                        'find any hex with an area bridge
                        c1 = game.HandyFunctionsObj.HexNeighbour(x, y, 0, h)
                        If c1.onmap = True Then
                            If AreaMatrix2(c1.x, c1.y) > 0 And Not (AreaMatrix2(x, y) = AreaMatrix2(c1.x, c1.y)) Then
                                If game.Data.MapObj(0).HexObj(x, y).RoadType(h - 1) > -1 And game.Data.MapObj(0).HexObj(x, y).RiverType(h - 1) = -1 Then
                                    'a road without a river is no bridge
                                ElseIf game.Data.MapObj(0).HexObj(x, y).RoadType(h - 1) > -1 And game.Data.MapObj(0).HexObj(x, y).RiverType(h - 1) > -1 Then
                                    If AreaMatrix2(c1.x, c1.y) > 0 Then
                                        'area bridge is alive
                                        AreaBridges(AreaMatrix2(x, y)).Add(AreaMatrix2(c1.x, c1.y), 0, x, y, c1.x, c1.y, 0, True)
                                    End If
                                End If
                            End If
                        End If
                    Next
                End If
            Next
        Next

        ' RealAreaCount keeps the number of areas built from game areas and one-hex areas; every
        ' area numbered above it is an extra area appended below.
        RealAreaCount = AreaCount
        t1 = 1
        ReDim AreaIsExtra(AreaCount)
        ' t starts at -1 so the first sweep expands level 0, meaning every still unmarked hex;
        ' only hexes that pass the seed test spread in that sweep.
        t = -1
        ReDim AreaMatrix(game.Data.MapObj(0).MapWidth, game.Data.MapObj(0).MapHeight)
        ReDim AreaMatrix3(game.Data.MapObj(0).MapWidth, game.Data.MapObj(0).MapHeight)

        Do While t1 = 1
            t1 = 0
            t = t + 1
            For x = 0 To game.Data.MapObj(0).MapWidth
                For y = 0 To game.Data.MapObj(0).MapHeight
                    y2 = 4
                    ' A hex spreads when it lies in a narrow area and its owner is not the regime
                    ' numbered GetGameDataTurn (compared directly, without GetRegime), or when it
                    ' has been reached and its level is below y2, which is 4. So the first rings
                    ' spread from any reached land hex, while farther out only other regimes'
                    ' narrow-area hexes carry the sweep on.
                    If (AreaMatrixNarrow(x, y) > 0 And Not (game.Data.MapObj(0).HexObj(x, y).Regime = GetGameDataTurn())) Or (AreaMatrix(x, y) > 0 And AreaMatrix(x, y) < y2) Then
                        If game.Data.LandscapeTypeObj(game.Data.MapObj(0).HexObj(x, y).LandscapeType).IsSea = False Then
                            If AreaMatrix(x, y) = t Then
                                For h = 1 To 6
                                    c1 = game.HandyFunctionsObj.HexNeighbour(x, y, 0, h)
                                    If c1.onmap = True Then
                                        If game.Data.LandscapeTypeObj(game.Data.MapObj(0).HexObj(c1.x, c1.y).LandscapeType).IsSea = False Then
                                            If AreaMatrix(c1.x, c1.y) = 0 Then
                                                ' A neighbour outside every narrow area that belongs
                                                ' to the turn regime is skipped. Within the first y2
                                                ' levels any other land neighbour is marked; beyond
                                                ' them only when IsAlliedOrSelf holds between its
                                                ' owner and the spreading hex's owner.
                                                If Not (AreaMatrixNarrow(c1.x, c1.y) = 0 And game.Data.MapObj(0).HexObj(c1.x, c1.y).Regime = GetGameDataTurn()) Then
                                                    If game.HandyFunctionsObj.IsAlliedOrSelf(game.Data.MapObj(0).HexObj(c1.x, c1.y).Regime, game.Data.MapObj(0).HexObj(x, y).Regime, False) Or t < y2 Then
                                                        ' AreaMatrix3 keeps the reach as a plain flag; the
                                                        ' level in AreaMatrix only drives the sweep order.
                                                        AreaMatrix3(c1.x, c1.y) = 1
                                                        AreaMatrix(c1.x, c1.y) = t + 1
                                                        t1 = 1
                                                    End If
                                                End If
                                            End If
                                        End If
                                    End If
                                Next
                            End If
                        End If
                    End If
                Next
            Next
        Loop
        '################################################
        'find new extra areas for land hexes that are only in the wide matrix
        '################################################
        j = 0
        ' Land hexes covered by the wide grid but by no narrow area, and not reached by the sweep
        ' above, seed a new extra area. Its fill writes AreaMatrixNarrow and AreaMatrixWide in
        ' place, so the outer scan skips the hexes it absorbs.
        For x = 0 To game.Data.MapObj(0).MapWidth
            For y = 0 To game.Data.MapObj(0).MapHeight
                If AreaMatrixNarrow(x, y) = 0 And AreaMatrixWide(x, y) > 0 And AreaMatrix3(x, y) = 0 Then
                    If game.Data.LandscapeTypeObj(game.Data.MapObj(0).HexObj(x, y).LandscapeType).IsSea = False Then
                        ' AreaCenter, AreaBridges and AreaIsExtra grow together so their indices
                        ' stay aligned with the new area number; the seed hex is the centre.
                        AreaCount = AreaCount + 1
                        ReDim Preserve AreaCenter(AreaCount), AreaBridges(AreaCount), AreaIsExtra(AreaCount)
                        AreaBridges(AreaCount) = New SimpleList
                        AreaIsExtra(AreaCount) = True
                        AreaCenter(AreaCount).x = x
                        AreaCenter(AreaCount).y = y
                        AreaCenter(AreaCount).onmap = True
                        ' Both scratch grids are cleared for each extra area, so every fill starts
                        ' from its own seed only.
                        ReDim AreaMatrix2(game.Data.MapObj(0).MapWidth, game.Data.MapObj(0).MapHeight)
                        ReDim AreaMatrix(game.Data.MapObj(0).MapWidth, game.Data.MapObj(0).MapHeight)
                        AreaMatrix(x, y) = 1
                        AreaMatrix2(x, y) = 1
                        AreaMatrixNarrow(x, y) = AreaCount
                        AreaMatrixWide(x, y) = AreaCount
                        t1 = 1
                        t = 0
                        ' The fill adds neighbours that are land, in the wide grid, in no narrow
                        ' area, not marked by the sweep, and owned by the same regime as the hex
                        ' they are reached from. It reuses j as its column counter.
                        Do While t1 = 1
                            t1 = 0
                            t = t + 1
                            For j = 0 To game.Data.MapObj(0).MapWidth
                                For m = 0 To game.Data.MapObj(0).MapHeight
                                    If AreaMatrix(j, m) = t And AreaMatrix3(j, m) = 0 Then
                                        For h = 1 To 6
                                            c1 = game.HandyFunctionsObj.HexNeighbour(j, m, 0, h)
                                            If c1.onmap = True Then
                                                If AreaMatrix(c1.x, c1.y) = 0 And AreaMatrix3(c1.x, c1.y) = 0 Then
                                                    If AreaMatrixNarrow(c1.x, c1.y) = 0 And AreaMatrixWide(c1.x, c1.y) > 0 Then
                                                        If game.Data.LandscapeTypeObj(game.Data.MapObj(0).HexObj(c1.x, c1.y).LandscapeType).IsSea = False Then
                                                            If game.Data.MapObj(0).HexObj(c1.x, c1.y).Regime = game.Data.MapObj(0).HexObj(j, m).Regime Then
                                                                AreaMatrix2(c1.x, c1.y) = 1
                                                                AreaMatrix(c1.x, c1.y) = t + 1
                                                                AreaMatrixNarrow(c1.x, c1.y) = AreaCount
                                                                AreaMatrixWide(c1.x, c1.y) = AreaCount
                                                                t1 = 1
                                                            End If
                                                        End If
                                                    End If
                                                End If
                                                ' When the seed hex's owner is not the turn regime,
                                                ' the fill also looks two hexes out through any land
                                                ' neighbour, even one that failed the tests itself,
                                                ' so another regime's extra area can jump a one-hex
                                                ' gap of unsuitable land.
                                                If GetGameDataTurn() <> GetRegime(game.Data.MapObj(0).HexObj(x, y).Regime) Then
                                                    If game.Data.LandscapeTypeObj(game.Data.MapObj(0).HexObj(c1.x, c1.y).LandscapeType).IsSea = False Then
                                                        For h1 = 1 To 6
                                                            c2 = game.HandyFunctionsObj.HexNeighbour(c1.x, c1.y, 0, h1)
                                                            If c2.onmap = True Then
                                                                If AreaMatrix(c2.x, c2.y) = 0 And AreaMatrix3(c2.x, c2.y) = 0 Then
                                                                    If AreaMatrixNarrow(c2.x, c2.y) = 0 And AreaMatrixWide(c2.x, c2.y) > 0 Then
                                                                        If game.Data.LandscapeTypeObj(game.Data.MapObj(0).HexObj(c2.x, c2.y).LandscapeType).IsSea = False Then
                                                                            If game.Data.MapObj(0).HexObj(c2.x, c2.y).Regime = game.Data.MapObj(0).HexObj(j, m).Regime Then
                                                                                AreaMatrix2(c2.x, c2.y) = 1
                                                                                AreaMatrix(c2.x, c2.y) = t + 1
                                                                                AreaMatrixNarrow(c2.x, c2.y) = AreaCount
                                                                                AreaMatrixWide(c2.x, c2.y) = AreaCount
                                                                                t1 = 1
                                                                            End If
                                                                        End If
                                                                    End If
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
                    End If
                ElseIf AreaMatrixNarrow(x, y) = 0 And AreaMatrixWide(x, y) > 0 And AreaMatrix3(x, y) = 1 Then
                    ' A hex in the wide grid, outside every narrow area but reached by the sweep,
                    ' joins the area of the nearest hex whose wide area's centre has the same
                    ' owner (through GetRegime). That hex must lie at a distance above 0 and below
                    ' ROLEARMOUR. On ties the first hex in scan order wins. If nothing qualifies,
                    ' LeftAreaMatrixX stays -1 and the hex is left for the fallback further down.
                    LeftAreaMatrixX = -1
                    ArmyDistance = 9999
                    For k1 = 0 To game.Data.MapObj(0).MapWidth
                        For k2 = 0 To game.Data.MapObj(0).MapHeight
                            ' Every map hex is tried as a candidate, so the whole map is scanned
                            ' once for each such hex.
                            CurrentAreaNo = AreaMatrixWide(k1, k2)
                            If CurrentAreaNo > 0 AndAlso GetRegime(game.Data.MapObj(0).HexObj(AreaCenter(CurrentAreaNo).x, AreaCenter(CurrentAreaNo).y).Regime) = GetRegime(game.Data.MapObj(0).HexObj(x, y).Regime) Then
                                HexDistance = game.HandyFunctionsObj.Distance(x, y, 0, k1, k2, 0, 9)
                                If HexDistance > 0 And HexDistance < ROLEARMOUR Then
                                    If HexDistance < ArmyDistance Then
                                        ArmyDistance = HexDistance
                                        LeftAreaMatrixX = CurrentAreaNo
                                    End If
                                End If
                            End If
                        Next k2
                    Next k1
                    If LeftAreaMatrixX > -1 Then
                        AreaMatrixNarrow(x, y) = LeftAreaMatrixX
                        AreaMatrixWide(x, y) = LeftAreaMatrixX
                    End If
                End If
            Next
        Next
        'resize the border arrays to the new area count
        ReDim OldAreaBorder(AreaCount, AreaCount)
        ' ReDim Preserve can only resize the last dimension of a multi-dimensional array. Each
        ' border matrix is therefore enlarged by copying it into a temporary of the new size,
        ' re-dimensioning it, and copying back. The first copy runs over the old bounds, which
        ' never exceed the new ones, since AreaCount only grew.
        ReDim OldAreaWideBorder(AreaCount, AreaCount)
        For x = 0 To AreaBorder.GetUpperBound(0)
            For y = 0 To AreaBorder.GetUpperBound(0)
                OldAreaBorder(x, y) = AreaBorder(x, y)
                OldAreaWideBorder(x, y) = AreaWideBorder(x, y)
            Next
        Next
        ReDim AreaBorder(AreaCount, AreaCount)
        ReDim AreaWideBorder(AreaCount, AreaCount)
        For x = 0 To AreaCount
            For y = 0 To AreaCount
                AreaBorder(x, y) = OldAreaBorder(x, y)
                AreaWideBorder(x, y) = OldAreaWideBorder(x, y)
            Next
        Next


        ' The same enlargement for AreaBroadBorder and AreaNarrowBorder; the rows and columns of
        ' the new extra areas start at 0.
        ReDim OldAreaBroadBorder(AreaCount, AreaCount)
        ReDim OldAreaNarrowBorder(AreaCount, AreaCount)
        For x = 0 To AreaNarrowBorder.GetUpperBound(0)
            For y = 0 To AreaNarrowBorder.GetUpperBound(0)
                OldAreaBroadBorder(x, y) = AreaBroadBorder(x, y)
                OldAreaNarrowBorder(x, y) = AreaNarrowBorder(x, y)
            Next
        Next
        ReDim AreaBroadBorder(AreaCount, AreaCount)
        ReDim AreaNarrowBorder(AreaCount, AreaCount)

        For x = 0 To AreaCount
            For y = 0 To AreaCount
                AreaBroadBorder(x, y) = OldAreaBroadBorder(x, y)
                AreaNarrowBorder(x, y) = OldAreaNarrowBorder(x, y)
            Next
        Next


        ' The same enlargement for AreaBorderNoBridge.
        ReDim OldAreaBorderNoBridge(AreaCount, AreaCount)
        For x = 0 To AreaBorderNoBridge.GetUpperBound(0)
            For y = 0 To AreaBorderNoBridge.GetUpperBound(0)
                OldAreaBorderNoBridge(x, y) = AreaBorderNoBridge(x, y)
            Next
        Next
        ReDim AreaBorderNoBridge(AreaCount, AreaCount)
        For x = 0 To AreaCount
            For y = 0 To AreaCount
                AreaBorderNoBridge(x, y) = OldAreaBorderNoBridge(x, y)
            Next
        Next

        ' AreaIsExtra was already grown along with each extra area, so its values survive here;
        ' the scratch grids end up cleared if at least one extra area exists.
        ReDim Preserve AreaIsExtra(AreaCount)
        For Anlauf = 1 To AreaCount
            If AreaIsExtra(Anlauf) = True Then
                ReDim AreaMatrix2(game.Data.MapObj(0).MapWidth, game.Data.MapObj(0).MapHeight)
                ReDim AreaMatrix(game.Data.MapObj(0).MapWidth, game.Data.MapObj(0).MapHeight)
            End If
        Next
        'borders between extra areas and neighbouring normal areas
        For x = 0 To game.Data.MapObj(0).MapWidth
            ' Extra areas took no part in the level-based border passes, so their links to normal
            ' areas are set here from the hex distance between the two centres.
            For y = 0 To game.Data.MapObj(0).MapHeight
                If AreaMatrixNarrow(x, y) > 0 Then
                    CurrentAreaNo = AreaMatrixNarrow(x, y)
                    If AreaIsExtra(CurrentAreaNo) = True Then
                        For Anlauf = 1 To 6
                            c1 = game.HandyFunctionsObj.HexNeighbour(x, y, 0, Anlauf)
                            If c1.onmap = True Then
                                NextAreaNo = AreaMatrixNarrow(c1.x, c1.y)
                                ' Only neighbours in normal areas count; two touching extra areas
                                ' get no link here. For an adjacent normal area, the centre
                                ' distance replaces an unset or longer AreaBorder and is copied to
                                ' the other matrices in both directions, except that
                                ' AreaBroadBorder is only ever raised. Example: centres 6 hexes
                                ' apart on an unset pair give 6 in all five matrices.
                                If NextAreaNo > 0 And AreaIsExtra(NextAreaNo) = False Then
                                    Dist = game.HandyFunctionsObj.Distance(AreaCenter(CurrentAreaNo).x, AreaCenter(CurrentAreaNo).y, 0, AreaCenter(NextAreaNo).x, AreaCenter(NextAreaNo).y, 0, 9999)
                                    If AreaBorder(CurrentAreaNo, NextAreaNo) = 0 Or Dist < AreaBorder(CurrentAreaNo, NextAreaNo) Then
                                        AreaBorder(CurrentAreaNo, NextAreaNo) = Dist
                                        AreaWideBorder(CurrentAreaNo, NextAreaNo) = Dist
                                        If Dist > AreaBroadBorder(CurrentAreaNo, NextAreaNo) Then
                                            AreaBroadBorder(CurrentAreaNo, NextAreaNo) = Dist
                                            AreaBroadBorder(NextAreaNo, CurrentAreaNo) = Dist
                                        End If
                                        AreaNarrowBorder(CurrentAreaNo, NextAreaNo) = Dist
                                        AreaBorderNoBridge(CurrentAreaNo, NextAreaNo) = Dist
                                        AreaBorder(NextAreaNo, CurrentAreaNo) = Dist
                                        AreaWideBorder(NextAreaNo, CurrentAreaNo) = Dist
                                        AreaNarrowBorder(NextAreaNo, CurrentAreaNo) = Dist
                                        AreaBorderNoBridge(NextAreaNo, CurrentAreaNo) = Dist
                                    End If
                                End If
                            End If
                        Next
                        ' Any normal area with a hex inside the 17-by-17 box of offsets up to 8
                        ' around this hex also gets an AreaBroadBorder link, again the centre
                        ' distance and again only raised, so broad links reach areas that do not
                        ' touch the extra area.
                        For k = x - 8 To x + 8
                            For n = y - 8 To y + 8
                                If k >= 0 And k <= game.Data.MapObj(0).MapWidth And n >= 0 And n <= game.Data.MapObj(0).MapHeight Then
                                    NextAreaNo = AreaMatrixNarrow(k, n)
                                    If NextAreaNo > 0 And AreaIsExtra(NextAreaNo) = False Then
                                        Dist = game.HandyFunctionsObj.Distance(AreaCenter(CurrentAreaNo).x, AreaCenter(CurrentAreaNo).y, 0, AreaCenter(NextAreaNo).x, AreaCenter(NextAreaNo).y, 0, 9999)
                                        If Dist > AreaBroadBorder(CurrentAreaNo, NextAreaNo) Then
                                            AreaBroadBorder(CurrentAreaNo, NextAreaNo) = Dist
                                            AreaBroadBorder(NextAreaNo, CurrentAreaNo) = Dist
                                        End If
                                    End If
                                End If
                            Next
                        Next
                    End If
                End If
            Next
        Next

        ' Reached hexes that found no nearby area take their wide-grid area as narrow area, so
        ' every hex the wide grid covers now has a narrow number.
        For x = 0 To game.Data.MapObj(0).MapWidth
            For y = 0 To game.Data.MapObj(0).MapHeight
                If AreaMatrixNarrow(x, y) = 0 And AreaMatrixWide(x, y) > 0 And AreaMatrix3(x, y) = 1 Then
                    AreaMatrixNarrow(x, y) = AreaMatrixWide(x, y)
                End If
            Next
        Next

        ' SeaBorder(sea, area) counts contacts between a sea and an area's port hexes: each sea
        ' hex adds 1 for every adjacent non-sea port hex, using the port's wide-grid area. A port
        ' touching three hexes of sea 2 adds 3 to SeaBorder(2, its area); a port on two seas
        ' counts for both.
        ReDim SeaBorder(SeaCount, AreaCount)
        For x = 0 To game.Data.MapObj(0).MapWidth
            For y = 0 To game.Data.MapObj(0).MapHeight
                If SeaMatrix(x, y) > 0 Then
                    For h = 1 To 6
                        'count the ports of each area on each sea
                        c1 = game.HandyFunctionsObj.HexNeighbour(x, y, 0, h)
                        If c1.onmap = True Then
                            If SeaMatrix(c1.x, c1.y) = 0 And AreaMatrixWide(c1.x, c1.y) > 0 Then
                                If game.HandyFunctionsObj.IsHexPort(c1.x, c1.y, 0) = True Then
                                    SeaBorder(SeaMatrix(x, y), AreaMatrixWide(c1.x, c1.y)) = SeaBorder(SeaMatrix(x, y), AreaMatrixWide(c1.x, c1.y)) + 1
                                End If
                            End If
                        End If
                    Next
                End If
            Next
        Next


        ' Rating: the first pass stores each centre's VP plus AIVP value. The second replaces it
        ' with a weighted average of that value and the values of bordering areas that are at
        ' least as high.
        ReDim AreaStrength(AreaCount)
        ReDim AreaFuzzyVP(AreaCount)
        MilitaryVPInArea = 0
        VPInArea = 0
        ReDim SaveArea(AreaCount)
        For Anlauf = 1 To 2
            For Anlauf2 = 1 To AreaCount
                ' Pass 1 completes for every area before pass 2 starts, because pass 2 reads
                ' SaveArea of all areas.
                If Anlauf = 1 Then
                    AreaFuzzyVP(Anlauf2) = game.Data.MapObj(0).HexObj(AreaCenter(Anlauf2).x, AreaCenter(Anlauf2).y).VP + game.Data.RegimeObj(GetGameDataTurn()).AIVP(0).Value(AreaCenter(Anlauf2).x, AreaCenter(Anlauf2).y)
                    SaveArea(Anlauf2) = AreaFuzzyVP(Anlauf2)
                Else
                    MilitaryVPInArea = 0
                    VPInArea = 0
                    For Anlauf3 = 1 To AreaCount
                        'the VPs of the area itself and of bordering areas with at least as many VPs are averaged, weighted by border distance
                        If (AreaBorder(Anlauf2, Anlauf3) > 0 Or Anlauf2 = Anlauf3) And SaveArea(Anlauf3) >= SaveArea(Anlauf2) Then
                            ' The area itself weighs ROLEARMOUR. A neighbour weighs ROLEARMOUR up
                            ' to border distance 5, 6 up to ROLEARMOUR, 3 up to
                            ' ROLESTRATEGICBOMBER, and nothing beyond. Only equal or higher values
                            ' enter, so the average cannot drop below the area's own value.
                            ' Example: own value 2 and one neighbour at distance 4 with 10 give (2
                            ' + 10) / 2 = 6, whatever ROLEARMOUR is.
                            If Anlauf2 = Anlauf3 Then
                                MilitaryVPInArea = MilitaryVPInArea + ROLEARMOUR * SaveArea(Anlauf3)
                                VPInArea = VPInArea + ROLEARMOUR
                            Else
                                If AreaBorder(Anlauf2, Anlauf3) <= 5 Then
                                    MilitaryVPInArea = MilitaryVPInArea + ROLEARMOUR * SaveArea(Anlauf3)
                                    VPInArea = VPInArea + ROLEARMOUR
                                ElseIf AreaBorder(Anlauf2, Anlauf3) <= ROLEARMOUR Then
                                    MilitaryVPInArea = MilitaryVPInArea + 6 * SaveArea(Anlauf3)
                                    VPInArea = VPInArea + 6
                                ElseIf AreaBorder(Anlauf2, Anlauf3) <= ROLESTRATEGICBOMBER Then
                                    MilitaryVPInArea = MilitaryVPInArea + 3 * SaveArea(Anlauf3)
                                    VPInArea = VPInArea + 3
                                End If
                            End If
                        End If
                    Next
                    ' CInt rounds the quotient to the nearest integer, with halves going to the
                    ' even neighbour, and the result is floored at 0.
                    If VPInArea > 0 Then AreaFuzzyVP(Anlauf2) = System.Math.Max(0, CInt(MilitaryVPInArea / VPInArea))
                End If
            Next
        Next
        ' Every rating, slot 0 included, is raised to at least 1.
        For i = 0 To AreaCount
            If AreaFuzzyVP(i) < 1 Then
                AreaFuzzyVP(i) = 1
            End If
        Next
        ' AreaDefensive holds, per narrow area, the highest AIDefense value among its hexes; hexes
        ' in no narrow area feed slot 0. When the turn regime has no AIDefense map, every value
        ' stays 0.
        ReDim AreaDefensive(AreaCount)
        If Not (IsNothing(game.Data.RegimeObj(GetGameDataTurn()).AIDefense(0))) Then
            For x = 0 To game.Data.MapObj(0).MapWidth
                For y = 0 To game.Data.MapObj(0).MapHeight
                    TempWeight = game.Data.RegimeObj(GetGameDataTurn()).AIDefense(0).Value(x, y)
                    ' The narrow area number is used directly as an index, so every hex must hold
                    ' a number from 0 to AreaCount at this point.
                    If TempWeight > AreaDefensive(AreaMatrixNarrow(x, y)) Then
                        AreaDefensive(AreaMatrixNarrow(x, y)) = TempWeight
                    End If
                Next
            Next
        End If

        ' CorpsTopRatio is only re-dimensioned to one slot per area, which zeroes it for this
        ' call.
        ReDim CorpsTopRatio(AreaCount)

    End Sub
    '##############################################################################################

End Class
