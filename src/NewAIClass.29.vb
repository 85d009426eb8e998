Option Strict Off
Option Explicit On
Partial Public Class NewAIClass

    ''' <summary>
    ''' Scores hex (ix, iy) for formation OpGroup through its HQ in TempGroupHQ. A base value is
    ''' chosen by the HQ's AIAttackStyle from tArea, the advance axis and distance to the target
    ''' area. It is then scaled by roads, cities, bridges, VP, area centres, the axis and the supply
    ''' prognosis. tArea, DistToTArea and DistFromTArea must already hold values for the current
    ''' group. A style other than 1, 2 or 3 leaves the base at 0, and the result is 0.
    ''' </summary>
    Public Function GetTScore2(ByVal ix As Integer, ByVal iy As Integer, Optional ByVal IsCounterAttack As Boolean = False, Optional ByVal MakeLog As Boolean = False) As Integer
        Dim a As Integer
        Dim b As Integer
        Dim Roads As Integer
        Dim OtherSideRoads As Integer
        Dim Hex As Coordinate
        Dim TS As Integer
        Dim INDEX As Integer
        Dim Vp As Integer
        Dim h As Integer

        h = TempGroupHQ(OpGroup)
        TS = 0
        ' Styles 2 and 3 share this base scoring. Each check overwrites TS, so for a given hex the
        ' last matching rule wins.
        If game.Data.UnitObj(h).AIAttackStyle = 3 Or game.Data.UnitObj(h).AIAttackStyle = 2 Then
            'breakthrough : prefer places in less supplydistance (goal: first take the axis of advance to the objective)
            If tArea(ix, iy) = 1 Then TS = 100
            ' Counterattacks value tArea 5, 2 and 6 hexes more; for example, a kind-6 hex rises
            ' from 35 to 225.
            If tArea(ix, iy) = 5 Then
                If IsCounterAttack Then
                    TS = 100
                Else
                    TS = 50
                End If
            End If
            ' Area kind 2 counts only when the HQ has a defend area (AIDefend > -1).
            If tArea(ix, iy) = 2 And game.Data.UnitObj(h).AIDefend > -1 Then
                If IsCounterAttack Then
                    TS = 150
                Else
                    TS = 25
                End If
            End If

            If tArea(ix, iy) = 6 Then
                TS = 0
                If IsCounterAttack Then
                    TS = 225
                Else
                    TS = 35
                End If
            End If


            If tArea(ix, iy) = 3 Then
                ' Example: a tArea 3 hex at supply distance 4 scores CInt(50 / 5) = 10; at
                ' distance 0 it scores 50.
                TS = CInt(50 / (SupplyMatrixDistance(ix, iy) + 1))
            End If
            ' Any hex on the advance axis gets at least 100, lifting tArea 3, 5 or 6 hexes that
            ' scored less.
            If AdvanceAxisMatrix(ix, iy) > 0 And TS < 100 Then
                TS = 100
            End If
            ' Hexes outside the target area with a distance of 1 to 9 (below ROLEARMOUR, 10) are
            ' scored by distance. DistFromTArea picks which kind of area they are near, and the
            ' score falls with distance: 100 / 4 = 25 four hexes from a kind-1 area.
            ' Counterattacks skip this rule. When it matches, it replaces the axis floor set
            ' above.
            If tArea(ix, iy) = 0 And DistToTArea(ix, iy) < ROLEARMOUR And DistToTArea(ix, iy) > 0 Then
                If IsCounterAttack = False Then
                    If DistFromTArea(ix, iy) = 1 Then
                        TS = CInt(100 / DistToTArea(ix, iy))
                    End If
                    If DistFromTArea(ix, iy) = 5 Then
                        TS = CInt(50 / DistToTArea(ix, iy))
                    End If
                    If DistFromTArea(ix, iy) = 2 Then
                        TS = CInt(50 / DistToTArea(ix, iy))
                    End If
                End If
            End If
        ElseIf game.Data.UnitObj(h).AIAttackStyle = 1 Then
            ' Style 1 uses lower base values, and the centre of the HQ's defend area scores 100.
            If tArea(ix, iy) = 2 Then TS = 50
            If tArea(ix, iy) = 6 Then TS = 20
            ' The range check keeps AreaCenter indexing within 0..AreaCount.
            If game.Data.UnitObj(h).AIDefend > -1 And game.Data.UnitObj(h).AIDefend <= AreaCount Then
                If AreaCenter(game.Data.UnitObj(h).AIDefend).X = ix And AreaCenter(game.Data.UnitObj(h).AIDefend).Y = iy Then
                    TS = 100
                End If
            End If
            If tArea(ix, iy) = 3 Then
                ' Example: supply distance 2 gives CInt(24 / 3) = 8.
                TS = CInt(24 / (SupplyMatrixDistance(ix, iy) + 1))
            End If
            ' Same distance scoring as styles 2 and 3, but only near areas of kind 6 and 2; for
            ' example, 20 / 2 = 10 two hexes from a kind-6 area.
            If tArea(ix, iy) = 0 And DistToTArea(ix, iy) < ROLEARMOUR And DistToTArea(ix, iy) > 0 Then
                If IsCounterAttack = False Then
                    If DistFromTArea(ix, iy) = 6 Then
                        TS = CInt(20 / DistToTArea(ix, iy))
                    End If
                    If DistFromTArea(ix, iy) = 2 Then
                        TS = CInt(50 / DistToTArea(ix, iy))
                    End If

                End If
            End If

        End If


        ' Everything below multiplies or adds to TS. Skipping zero-scored hexes keeps them at 0,
        ' including the +200/+1000 area-centre bonus, which would otherwise lift an unimportant
        ' hex.
        If TS > 0 Then 'the rest of the function should only be processed when important things happen in the hex
            'get something to stimulate troops to go along roads even if these do not evidently lead to an important goal
            If game.Data.UnitObj(h).AIAttackStyle = 1 And tArea(ix, iy) = 2 Then
                Roads = 0
                OtherSideRoads = 0
                a = 0
                Do
                    If game.Data.MapObj(0).HexObj(ix, iy).RoadType(a) > -1 Then
                        Roads = 1
                    End If
                    ' HexNeighbour directions run 1 to 6, while the RoadType indexes run 0 to 5.
                    Hex = game.HandyFunctionsObj.HexNeighbour(ix, iy, 0, a + 1)
                    If Hex.onmap Then
                        b = 0
                        Do
                            If game.Data.MapObj(0).HexObj(Hex.X, Hex.Y).RoadType(b) > -1 Then
                                OtherSideRoads = 1
                            End If
                            b = b + 1
                        Loop While b <= 5
                    End If
                    a = a + 1
                Loop While a <= 5
                ' A road in the hex itself takes precedence over one next door. Example: TS 30
                ' with its own road is raised to 50, then becomes 75. TS 20 with only a
                ' neighbour's road becomes 25, then CInt(31.25) = 31.
                If Roads = 1 Then
                    If TS < 50 Then TS = 50
                    ' TS stays Integer, and with Option Strict Off each product is converted back
                    ' with rounding, so every factor rounds on its own step.
                    TS = TS * 1.5
                ElseIf OtherSideRoads = 1 Then
                    If TS < 25 Then TS = 25
                    TS = TS * 1.25
                End If

            End If

            'cities and bridges are worth more, and so are the hexes around a city
            If game.Data.MapObj(0).HexObj(ix, iy).Location > -1 Or game.HandyFunctionsObj.HasHexBridge(ix, iy, 0) Then
                ' Cities and bridges get 1.5, and counterattacks another 2.5. A city also gets the
                ' doubling below, so TS 100 in a city ends at 300 normally, or 750 in a
                ' counterattack.
                TS = TS * 1.5
                If IsCounterAttack Then
                    TS = TS * 2.5
                End If

            Else
                ' For hexes without a city or bridge, each neighbouring city compounds a 1.25
                ' factor. Two such neighbours turn 100 into 125, then 156.
                a = 0
                Do

                    Hex = game.HandyFunctionsObj.HexNeighbour(ix, iy, 0, a + 1)
                    If Hex.onmap Then
                        If game.Data.MapObj(0).HexObj(Hex.X, Hex.Y).Location > -1 Then
                            'the bonus is to protecte the city
                            TS = TS * 1.25

                            If IsCounterAttack Then
                                TS = TS * 1
                            End If


                        End If
                    End If
                    a = a + 1
                Loop While a <= 5
            End If
            ' Applies to cities only, not bridges, and stacks with the 1.5 above.
            If game.Data.MapObj(0).HexObj(ix, iy).Location > -1 Then TS = TS * 2


            'get something for the importance of the vp there (vp relates to their worth as occupied unit)
            If game.Data.MapObj(0).HexObj(ix, iy).VP > 0 Or game.Data.RegimeObj(GetGameDataTurn).AIVP(0).Value(ix, iy) > 0 Then
                ' Map VP and the regime's AI VP for this hex are added together. Example: with
                ' AverageVP 10, a Vp of 30 gives a factor of 2 + 3 = 5. A Vp at or below the
                ' average only doubles the score.
                Vp = game.Data.MapObj(0).HexObj(ix, iy).VP + game.Data.RegimeObj(GetGameDataTurn).AIVP(0).Value(ix, iy)
                If Vp > AverageVP And TS > 0 Then
                    TS = TS * (2 + Vp / AverageVP)
                Else
                    TS = TS * 2
                End If
            End If


            'everything done: now finalize by looking if the hex is the centre of one of the areas of the hq
            INDEX = game.Data.UnitObj(h).AIAttack
            ' Each of the four HQ area assignments is checked on its own. A centre used for both
            ' attack and defence is therefore boosted twice: under style 2 or 3, TS 100 becomes
            ' 1200, then 3400. Style 1 adds 200 instead of 1000.
            If INDEX > -1 And INDEX <= AreaCount Then
                If AreaCenter(INDEX).X = ix And AreaCenter(INDEX).Y = iy Then
                    If game.Data.UnitObj(h).AIAttackStyle = 1 Then
                        TS = TS * 2 + 200
                    Else
                        TS = TS * 2 + 1000
                    End If
                End If
            End If
            INDEX = game.Data.UnitObj(h).AIDefend
            If INDEX > -1 And INDEX <= AreaCount Then
                If AreaCenter(INDEX).X = ix And AreaCenter(INDEX).Y = iy Then
                    If game.Data.UnitObj(h).AIAttackStyle = 1 Then
                        TS = TS * 2 + 200
                    Else
                        TS = TS * 2 + 1000
                    End If
                End If
            End If
            INDEX = game.Data.UnitObj(h).AIFollowup
            If INDEX > -1 And INDEX <= AreaCount Then
                If AreaCenter(INDEX).X = ix And AreaCenter(INDEX).Y = iy Then
                    If game.Data.UnitObj(h).AIAttackStyle = 1 Then
                        TS = TS * 2 + 200
                    Else
                        TS = TS * 2 + 1000
                    End If
                End If
            End If

            INDEX = game.Data.UnitObj(h).AIFallback
            If INDEX > -1 And INDEX <= AreaCount Then
                If AreaCenter(INDEX).X = ix And AreaCenter(INDEX).Y = iy Then
                    If game.Data.UnitObj(h).AIAttackStyle = 1 Then
                        TS = TS * 2 + 200
                    Else
                        TS = TS * 2 + 1000
                    End If
                End If
            End If
            'correct the score by the axis of advance, depending on the attack style of the unit
            If game.Data.UnitObj(h).AIAttackStyle = 3 Then
                ' Style 3 halves hexes off the axis and favours axis value 1 most. Style 2 rewards
                ' axis values 1 and 2 much more strongly and even raises off-axis hexes by a
                ' quarter. Style 1 gets no axis correction.
                If AdvanceAxisMatrix(ix, iy) = 0 Then TS = TS * 0.5
                If AdvanceAxisMatrix(ix, iy) = 1 Then TS = TS * 2
                If AdvanceAxisMatrix(ix, iy) = 2 Then TS = TS * 1.8
                If AdvanceAxisMatrix(ix, iy) >= 3 Then TS = TS * 1.6
            ElseIf game.Data.UnitObj(h).AIAttackStyle = 2 Then
                If AdvanceAxisMatrix(ix, iy) = 0 Then TS = TS * 1.25
                If AdvanceAxisMatrix(ix, iy) = 1 Then TS = TS * 4
                If AdvanceAxisMatrix(ix, iy) = 2 Then TS = TS * 3
                If AdvanceAxisMatrix(ix, iy) >= 3 Then TS = TS * 1.5
            ElseIf game.Data.UnitObj(h).AIAttackStyle = 1 Then
            End If
            If IsCounterAttack Then
                ' Counterattacks double off-axis hexes after the style factor, so an off-axis
                ' style 3 hex ends near its value before the halving.
                If AdvanceAxisMatrix(ix, iy) = 0 Then TS = TS * 2
            End If
            ' Thresholds are tested from RuleVar(53) down, so only one branch applies. Beyond
            ' RuleVar(53) the score is 0, beyond RuleVar(52) it keeps half, and beyond
            ' RuleVar(51) three quarters. At or below RuleVar(51) it is unchanged.
            If game.Data.RuleVar(53) < SupplyMatrixPrognosisEasyRoads(ix, iy) Then
                'impossible to draw supplies there so no score
                TS = 0
            ElseIf game.Data.RuleVar(52) < SupplyMatrixPrognosisEasyRoads(ix, iy) Then
                TS = TS * 0.5
            ElseIf game.Data.RuleVar(51) < SupplyMatrixPrognosisEasyRoads(ix, iy) Then
                TS = TS * 0.75
            End If
        End If
        If MakeLog Then
            AddLog("Final score = " & Str(TS))
        End If
        GetTScore2 = TS

    End Function


    ''' <summary>
    ''' Rebuilds all four marker lists for OpGroup. It first maps where the group's units stand by
    ''' category, then ranks own airfields for aircraft, adds engineer river-crossing markers, and
    ''' finally runs two passes over the map for ground and artillery markers. The kind passed to
    ''' Add records why a marker exists: 1 next to a visible enemy, 5 where group units stand, 3 at
    ''' open non-hostile hexes, 2 at hostile hexes, 6 for engineers. counter is a running ID shared
    ''' by all lists in this call.
    ''' </summary>
    Sub AddMarkers()

        Dim uCount As Integer
        Dim i As Integer
        Dim ix As Integer
        Dim iy As Integer
        Dim j As Integer
        Dim TS As Integer
        Dim counter As Integer
        Dim d As Integer
        Dim HqUnit As Integer
        Dim DefendSpot As Coordinate
        Dim Hex As Coordinate
        Dim Hex2 As Coordinate
        ' VB array bounds are inclusive, so these grids cover 0..MapWidth by 0..MapHeight.
        ' MarkerHex and MarkerHexArt count markers per hex, so later steps can avoid placing
        ' duplicates.
        Dim MarkerHex(game.Data.MapObj(0).MapWidth, game.Data.MapObj(0).MapHeight) As Integer
        Dim MarkerHexArt(,) As Integer
        Dim ArtillerySetup(game.Data.MapObj(0).MapWidth, game.Data.MapObj(0).MapHeight) As Integer
        ReDim MarkerHexArt(game.Data.MapObj(0).MapWidth, game.Data.MapObj(0).MapHeight)
        Dim IsAirfield As Integer
        Dim OpenField As Integer
        Dim BorderArea() As Boolean
        Dim UnitFoundPath(,) As Integer
        Dim AircraftMarker(,) As Integer 'the hexes where air units of the group stand
        ReDim UnitFoundPath(game.Data.MapObj(0).MapWidth, game.Data.MapObj(0).MapHeight)
        ReDim AircraftMarker(game.Data.MapObj(0).MapWidth, game.Data.MapObj(0).MapHeight)
        Dim tAirMarkers As New SimpleList
        Dim UnitFoundAirfield(,) As Integer  'marks arifield  destination that do not need to be redrawn for
        Dim Un As Integer
        ReDim UnitFoundAirfield(game.Data.MapObj(0).MapWidth, game.Data.MapObj(0).MapHeight)


        MarkerList = New SimpleList
        ArtMarkerList = New SimpleList
        AirMarkerList = New SimpleList
        EngineerMarkerList = New SimpleList
        ' tArea must be current before the map passes below read it.
        Call SetTArea() 'which areas are important
        HqUnit = GetGroupHQ(OpGroup)

        'mark the hexes where the units of the group stand, by category
        For uCount = 1 To MoveMatrixCounter
            ' Category 1 is recorded in UnitFoundPath, categories 2 and 5 in ArtillerySetup, and
            ' category 3 in AircraftMarker. Other categories are not mapped.
            If game.Data.UnitObj(MoveMatrixUnit(uCount)).TempCategory = 1 Then
                UnitFoundPath(game.Data.UnitObj(MoveMatrixUnit(uCount)).X, game.Data.UnitObj(MoveMatrixUnit(uCount)).Y) = 1 '1 stands for tanks
            ElseIf game.Data.UnitObj(MoveMatrixUnit(uCount)).TempCategory = 2 Then
                ArtillerySetup(game.Data.UnitObj(MoveMatrixUnit(uCount)).X, game.Data.UnitObj(MoveMatrixUnit(uCount)).Y) = 1
            ElseIf game.Data.UnitObj(MoveMatrixUnit(uCount)).TempCategory = 5 Then
                ArtillerySetup(game.Data.UnitObj(MoveMatrixUnit(uCount)).X, game.Data.UnitObj(MoveMatrixUnit(uCount)).Y) = 1
            ElseIf game.Data.UnitObj(MoveMatrixUnit(uCount)).TempCategory = 3 Then
                AircraftMarker(game.Data.UnitObj(MoveMatrixUnit(uCount)).X, game.Data.UnitObj(MoveMatrixUnit(uCount)).Y) = 1
            End If

        Next uCount
        'determine most important area
        uCount = 0 'uCount acts as counter for my tAirmarkerlist points
        ' Airfield ranking runs only when the group has an HQ. Otherwise tAirMarkers stays empty
        ' and no airfield markers are added.
        If HqUnit > -1 Then
            ReDim BorderArea(999)
            Dim PositiveCounter As Integer = -1
            Dim m As Integer
            ' Later assignments override earlier ones: the fallback area takes precedence over the
            ' defend area, and defend over attack.
            If game.Data.UnitObj(HqUnit).AIAttack > -1 Then m = game.Data.UnitObj(HqUnit).AIAttack
            If game.Data.UnitObj(HqUnit).AIDefend > -1 Then m = game.Data.UnitObj(HqUnit).AIDefend
            If game.Data.UnitObj(HqUnit).AIFallback > -1 Then m = game.Data.UnitObj(HqUnit).AIFallback
            If m > -1 Then
                ' Flags every area that AreaBorder reports as bordering area m. BorderArea has
                ' room for area indexes 0 to 999.
                For uCount = 0 To AreaCount
                    If AreaBorder(m, uCount) > 0 Then
                        PositiveCounter += 1
                        BorderArea(uCount) = True
                    End If
                Next uCount
            End If
            uCount = 0


            For ix = 0 To game.Data.MapObj(0).MapWidth
                For iy = 0 To game.Data.MapObj(0).MapHeight
                    'if hex is a  airports then:
                    IsAirfield = 0
                    ' Only airfields whose hex owner resolves to the regime whose turn it is are
                    ' considered.
                    If game.HandyFunctionsObj.IsHexAirfield(ix, iy, 0) = True And
                    GetRegime(game.Data.MapObj(0).HexObj(ix, iy).Regime) = GetGameDataTurn() And
                    GetRegime(game.Data.MapObj(0).HexObj(ix, iy).Regime) = GetGameDataTurn() Then
                        ' An airfield qualifies if it lies in the HQ's defend, attack or fallback
                        ' area, in an area bordering the chosen area, within 2 area steps of the
                        ' defend area, or where group aircraft already stand. A hex outside any
                        ' area is dropped unless aircraft stand there.
                        If AreaMatrixNarrow(ix, iy) = game.Data.UnitObj(HqUnit).AIDefend Then IsAirfield = 1
                        If AreaMatrixNarrow(ix, iy) = game.Data.UnitObj(HqUnit).AIAttack Then IsAirfield = 1
                        If AreaMatrixNarrow(ix, iy) = game.Data.UnitObj(HqUnit).AIFallback Then IsAirfield = 1
                        If AircraftMarker(ix, iy) > 0 Then IsAirfield = 1
                        If AreaMatrixNarrow(ix, iy) > -1 AndAlso BorderArea(AreaMatrixNarrow(ix, iy)) Then IsAirfield = 1
                        If AreaMatrixNarrow(ix, iy) < 0 Then IsAirfield = 0
                        If AreaMatrixNarrow(ix, iy) > 0 And game.Data.UnitObj(HqUnit).AIDefend > -1 Then
                            If AreaSteps(AreaMatrixNarrow(ix, iy), game.Data.UnitObj(HqUnit).AIDefend) <= 2 Then
                                IsAirfield = 1
                            End If
                        End If

                        If IsAirfield = 1 Or AircraftMarker(ix, iy) > 0 Then

                            ' Sort weight m is the distance from the group's average unit position
                            ' (floored at 20), plus a large penalty per step of enemy closeness,
                            ' plus the distance from the average position of the group's
                            ' category-3 units. Example: 12 hexes gives 20, a closest-enemy value
                            ' of 3 adds 7000, and air units 5 hexes away give 7025.
                            Hex = Me.GetAverageCorpsUnitCoord(OpGroup, -1, False)
                            m = game.HandyFunctionsObj.Distance(ix, iy, 0, Hex.X, Hex.Y, 0, 9999)

                            If m <= 20 Then m = 20


                            If AreaMatrixNarrow(ix, iy) > -1 Then

                                If AreaClosestEnemy(AreaMatrixNarrow(ix, iy)) < 9 Then
                                    'how  close is the enemy to this airport.
                                    m = m + (10 - AreaClosestEnemy(AreaMatrixNarrow(ix, iy))) * 1000
                                End If
                            End If
                            'distance to the group's units of category 3
                            Hex = Me.GetAverageCorpsUnitCoord(OpGroup, 3, False)
                            If Hex.onmap Then
                                m = m + game.HandyFunctionsObj.Distance(ix, iy, 0, Hex.X, Hex.Y, 0, 9999)
                            End If

                            ' uCount now serves as the running ID of tAirMarkers entries.
                            uCount += 1

                            tAirMarkers.Add(uCount, m, ix, iy, 0, 0, 0, True)
                        End If
                    End If 'end is he an airfield
                Next iy
            Next ix


            'end aircraft section

        End If

        ' After sorting, the leading entries are taken as the group's airfields. The loop runs
        ' from index 0 to Math.Min(5, Counter), so it adds at most six, and none when the list is
        ' empty (Counter -1).
        tAirMarkers.Sort()
        For i = 0 To Math.Min(5, tAirMarkers.Counter) 'max number of positions to mark
            counter = counter + 1
            ' Plain airfield markers have no second hex (-1, -1) and carry the airfield's own
            ' score.
            TS = GetTscore(tAirMarkers.Data1(i), tAirMarkers.Data2(i), -1, False, False)
            AirMarkerList.Add(counter, 1, tAirMarkers.Data1(i), tAirMarkers.Data2(i), -1, -1, TS, True)
        Next i
        ' A hex qualifies if it is in the group's supply area at distance 0, or carries an
        ' advance-axis value of 0 or more. Each of its hexsides where a road meets a river without
        ' a bridge then yields a kind-6 marker, with the neighbour as second hex and a fixed score
        ' of 100.
        If CorpsEngineer(OpGroup) Then
            For ix = 0 To game.Data.MapObj(0).MapWidth
                For iy = 0 To game.Data.MapObj(0).MapHeight
                    OpenField = 0
                    If SupplyMatrix(ix, iy) = OpGroup And SupplyMatrixDistance(ix, iy) = 0 Then OpenField = 1
                    If AdvanceAxisMatrix(ix, iy) >= 0 Then OpenField = 1
                    If OpenField = 1 Then
                        For i = 0 To 5
                            Hex = game.HandyFunctionsObj.HexNeighbour(ix, iy, 0, i + 1)
                            If Hex.onmap Then
                                'test to see if a road crosses a river without a bridge
                                If game.Data.MapObj(0).HexObj(ix, iy).RoadType(i) > -1 And game.Data.MapObj(0).HexObj(ix, iy).RiverType(i) > -1 Then
                                    If game.Data.MapObj(0).HexObj(ix, iy).Bridge(i) = False Then

                                        OpenField = 0
                                        If SupplyMatrix(ix, iy) = OpGroup And SupplyMatrixDistance(ix, iy) = 0 Then OpenField = 1
                                        If AdvanceAxisMatrix(ix, iy) >= 0 Then OpenField = 1
                                        If OpenField = 1 Then


                                            counter += 1
                                            EngineerMarkerList.Add(counter, 6, ix, iy, Hex.X, Hex.Y, 100, True)
                                        End If
                                    End If
                                End If
                            End If
                        Next i
                    End If
                Next iy
            Next ix
        End If


        ' Pass 0 handles only occupied hexes. Pass 1 handles every candidate hex again and relies
        ' on the MarkerHex and MarkerHexArt counts left by pass 0, so the order of the passes
        ' matters.
        For j = 0 To 1
            For ix = 0 To game.Data.MapObj(0).MapWidth
                For iy = 0 To game.Data.MapObj(0).MapHeight
                    'only hexes of importance or where units of the group stand
                    If tArea(ix, iy) > 0 Or UnitFoundPath(ix, iy) > 0 Or ArtillerySetup(ix, iy) > 0 Or AircraftMarker(ix, iy) > 0 Then
                        If game.Data.MapObj(0).HexObj(ix, iy).UnitCounter > -1 And j = 0 Then 'first check all units is there any enemy visible
                            ' For a hostile occupied hex that is seen (MaxRecon > 0), up to three
                            ' of the best-ranked airfields get an air marker aimed at it.
                            If game.HandyFunctionsObj.IsHostileNotSelf2(game.Data.Turn, game.Data.MapObj(0).HexObj(ix, iy).Regime) Then
                                If tAirMarkers.Counter > -1 Then
                                    If game.Data.MapObj(0).HexObj(ix, iy).MaxRecon > 0 Then

                                        counter += 1
                                        TS = GetTscore(ix, iy, -1, False, False)
                                        AirMarkerList.Add(counter, 1, tAirMarkers.Data1(0), tAirMarkers.Data2(0), ix, iy, TS, True)
                                        If tAirMarkers.Counter > 0 Then
                                            counter += 1
                                            AirMarkerList.Add(counter, 1, tAirMarkers.Data1(1), tAirMarkers.Data2(1), ix, iy, TS, True)
                                        End If
                                        If tAirMarkers.Counter > 1 Then
                                            counter += 1
                                            AirMarkerList.Add(counter, 1, tAirMarkers.Data1(2), tAirMarkers.Data2(2), ix, iy, TS, True)
                                        End If
                                        For d = 0 To Math.Min(2, tAirMarkers.Counter)
                                            UnitFoundAirfield(tAirMarkers.Data1(d), tAirMarkers.Data2(d)) = UnitFoundAirfield(tAirMarkers.Data1(d), tAirMarkers.Data2(d)) + 1
                                        Next d
                                    Else
                                        'try to spread the airspace defence a little
                                        If tAirMarkers.Counter > 1 AndAlso UnitFoundAirfield(tAirMarkers.Data1(2), tAirMarkers.Data2(2)) = 0 Then
                                            ' Unseen enemies add only one marker, at the
                                            ' third-ranked airfield, and only while that airfield
                                            ' has none yet.
                                            AirMarkerList.Add(counter, 1, tAirMarkers.Data1(2), tAirMarkers.Data2(2), -1, -1, TS, True)
                                            UnitFoundAirfield(tAirMarkers.Data1(2), tAirMarkers.Data2(2)) = UnitFoundAirfield(tAirMarkers.Data1(2), tAirMarkers.Data2(2)) + 1
                                        End If
                                    End If
                                End If
                                ' Each neighbour that is empty or own, and not sea, becomes an
                                ' attack position. Its score averages the enemy hex scored for
                                ' that direction (i - 1, 0..5) with the neighbour's own score.
                                ' Example: 200 and 100 give 150, and the artillery copy gets
                                ' CInt(150 * 0.66) = 99.
                                For i = 1 To 6
                                    Hex = game.HandyFunctionsObj.HexNeighbour(ix, iy, 0, i)
                                    If Hex.onmap Then
                                        If game.Data.MapObj(0).HexObj(Hex.X, Hex.Y).UnitCounter = -1 Or GetRegime(game.Data.MapObj(0).HexObj(Hex.X, Hex.Y).Regime) = GetGameDataTurn() Then
                                            If Not game.Data.LandscapeTypeObj(game.Data.MapObj(0).HexObj(Hex.X, Hex.Y).LandscapeType).IsSea Then

                                                TS = CInt((GetTscore(ix, iy, i - 1, False, False) + GetTscore(Hex.X, Hex.Y, -1, False, False)) / 2)
                                                If TS > 0 Then
                                                    counter += 1
                                                    MarkerList.Add(counter, 1, Hex.X, Hex.Y, ix, iy, TS, True)
                                                    MarkerHex(ix, iy) = MarkerHex(ix, iy) + 1
                                                    ArtMarkerList.Add(counter, 1, Hex.X, Hex.Y, ix, iy, CInt(TS * 0.66), True)
                                                    MarkerHexArt(ix, iy) = MarkerHexArt(ix, iy) + 1
                                                    ' Artillery positions two hexes out reuse the enemy
                                                    ' hex's directional score, not the averaged one.
                                                    TS = GetTscore(ix, iy, i - 1, False, False)
                                                    'artillery markers two hexes away from the enemy
                                                    For d = 1 To 6
                                                        Hex2 = game.HandyFunctionsObj.HexNeighbour(Hex.X, Hex.Y, 0, d)
                                                        If Hex2.onmap Then
                                                            ' Only neighbours of the attack position lying
                                                            ' exactly 2 from the enemy hex, own or empty and not
                                                            ' sea, become artillery positions.
                                                            If game.HandyFunctionsObj.Distance(ix, iy, 0, Hex2.X, Hex2.Y, 0, 9999) = 2 Then
                                                                If (GetRegime(game.Data.MapObj(0).HexObj(Hex2.X, Hex2.Y).Regime) = GetGameDataTurn() Or game.Data.MapObj(0).HexObj(Hex2.X, Hex2.Y).UnitCounter = -1) Then
                                                                    If Not game.Data.LandscapeTypeObj(game.Data.MapObj(0).HexObj(Hex2.X, Hex2.Y).LandscapeType).IsSea Then
                                                                        counter += 1

                                                                        ArtMarkerList.Add(counter, 1, Hex2.X, Hex2.Y, ix, iy, TS, True)
                                                                        MarkerHexArt(Hex2.X, Hex2.Y) = MarkerHexArt(Hex2.X, Hex2.Y) + 1
                                                                    End If
                                                                End If
                                                            End If
                                                        End If
                                                    Next d
                                                End If
                                            End If
                                        End If
                                    End If
                                Next i


                            Else
                                ' Only the first unit listed in the hex is examined.
                                Un = game.Data.MapObj(0).HexObj(ix, iy).UnitList(0)
                                'own unit in the hex
                                If game.Data.UnitObj(Un).AIGroup = OpGroup Or game.Data.UnitObj(Un).HQ = HqUnit Or Un = HqUnit Or (AircraftMarker(ix, iy) > 0 And UnitFoundPath(ix, iy) > 0 Or ArtillerySetup(ix, iy) > 0) Then
                                    TS = GetTscore(ix, iy, -1, False, False)
                                    ' A kind-5 marker holds a hex where group ground units already
                                    ' stand, added only if no marker was placed there yet.
                                    ' Artillery hexes get a half-score kind-5 artillery marker
                                    ' under the same rule.
                                    If UnitFoundPath(ix, iy) > 0 And MarkerHex(ix, iy) = 0 Then
                                        counter += 1
                                        MarkerList.Add(counter, 5, ix, iy, -1, -1, TS, True)
                                        MarkerHex(ix, iy) = MarkerHex(ix, iy) + 1
                                    End If
                                    If ArtillerySetup(ix, iy) > 0 And MarkerHexArt(ix, iy) = 0 Then
                                        TS = CInt(TS / 2)
                                        counter += 1
                                        ArtMarkerList.Add(counter, 5, ix, iy, -1, -1, TS, True)
                                        MarkerHexArt(ix, iy) = MarkerHexArt(ix, iy) + 1
                                    End If
                                End If
                            End If
                        ElseIf j = 1 Then
                            ' In pass 1, IsAirfield acts as an exclusion flag and OpenField as a
                            ' forced-placement flag. Hexes with a city, bridge or road are never
                            ' excluded.
                            IsAirfield = 0
                            OpenField = 0
                            If game.Data.MapObj(0).HexObj(ix, iy).Location > -1 Or game.HandyFunctionsObj.HasHexBridge(ix, iy, 0) Then
                                IsAirfield = 0
                            ElseIf game.HandyFunctionsObj.HasHexRoad(ix, iy, 0) Then
                                IsAirfield = 0
                            Else
                                IsAirfield = 0
                                ' Other hexes are excluded if they are landscape type 6 or sea, or
                                ' if a neighbour already holds a marker. A VP neighbour under
                                ' style 1 clears the exclusion and ends the scan, overriding what
                                ' earlier neighbours set.
                                If game.Data.MapObj(0).HexObj(ix, iy).LandscapeType = 6 Then IsAirfield = 1
                                If game.Data.LandscapeTypeObj(game.Data.MapObj(0).HexObj(ix, iy).LandscapeType).IsSea Then IsAirfield = 1

                                For i = 1 To 6
                                    Hex = game.HandyFunctionsObj.HexNeighbour(ix, iy, 0, i)
                                    If Hex.onmap Then
                                        If game.Data.MapObj(0).HexObj(Hex.X, Hex.Y).VP > 0 AndAlso HqUnit > -1 AndAlso game.Data.UnitObj(HqUnit).AIAttackStyle = 1 Then
                                            IsAirfield = 0
                                            Exit For
                                        End If
                                        If MarkerHex(Hex.X, Hex.Y) > 0 Then
                                            IsAirfield = 1
                                            For d = 1 To 6
                                                Hex2 = game.HandyFunctionsObj.HexNeighbour(Hex.X, Hex.Y, 0, d)
                                                If Hex2.onmap Then
                                                    If game.Data.LandscapeTypeObj(game.Data.MapObj(0).HexObj(Hex2.X, Hex2.Y).LandscapeType).IsSea = False Then
                                                        'here: adujst the marker such that it wont be a needle eye
                                                        If MarkerHex(Hex2.X, Hex2.Y) > 0 Then IsAirfield = 1
                                                    End If
                                                End If
                                            Next d
                                        End If
                                    End If
                                Next i

                            End If
                            'the overall preference is to set marker close to a defended spot
                            If HqUnit > -1 AndAlso game.Data.UnitObj(HqUnit).AIDefend > -1 Then
                                ' The HQ's defend and fallback centres are always allowed a marker
                                ' while they have none. OpenField lets them be placed even outside
                                ' style 1.
                                DefendSpot = AreaCenter(game.Data.UnitObj(HqUnit).AIDefend)
                                If ix = DefendSpot.X AndAlso iy = DefendSpot.Y AndAlso MarkerHex(ix, iy) = 0 Then
                                    IsAirfield = 0
                                    OpenField = 1
                                End If
                            End If
                            If HqUnit > -1 AndAlso game.Data.UnitObj(HqUnit).AIFallback > -1 Then
                                DefendSpot = AreaCenter(game.Data.UnitObj(HqUnit).AIFallback)
                                If ix = DefendSpot.X AndAlso iy = DefendSpot.Y AndAlso MarkerHex(ix, iy) = 0 Then
                                    IsAirfield = 0
                                    OpenField = 1
                                End If
                            End If
                            If IsAirfield = 0 Then
                                ' Pass-1 markers score half of GetTscore.
                                TS = CInt(GetTscore(ix, iy, -1, False, False) / 2)
                                If TS > 0 Then
                                    counter += 1

                                    ' Non-hostile hexes get a kind-3 marker for both ground and
                                    ' artillery, but only where nothing is marked yet, and only at
                                    ' forced spots or under style 1. Hostile hexes get a kind-2
                                    ' ground marker when no artillery marker is there, plus an
                                    ' artillery copy under style 3.
                                    If Not (game.HandyFunctionsObj.IsHostileNotSelf2(game.Data.Turn, game.Data.MapObj(0).HexObj(ix, iy).Regime)) Then
                                        If MarkerHex(ix, iy) = 0 Then
                                            If OpenField = 1 OrElse (HqUnit > -1 AndAlso game.Data.UnitObj(HqUnit).AIAttackStyle = 1) Then
                                                MarkerList.Add(counter, 3, ix, iy, -1, -1, TS, True)
                                                MarkerHex(ix, iy) = MarkerHex(ix, iy) + 1
                                                ArtMarkerList.Add(counter, 3, ix, iy, -1, -1, TS, True)
                                                MarkerHexArt(ix, iy) = MarkerHexArt(ix, iy) + 1
                                            End If
                                        End If
                                    Else
                                        If MarkerHexArt(ix, iy) = 0 Then
                                            MarkerList.Add(counter, 2, ix, iy, -1, -1, TS, True)
                                            MarkerHex(ix, iy) = MarkerHex(ix, iy) + 1
                                            If HqUnit > -1 AndAlso game.Data.UnitObj(HqUnit).AIAttackStyle = 3 Then
                                                ArtMarkerList.Add(counter, 2, ix, iy, -1, -1, TS, True)
                                                MarkerHexArt(ix, iy) = MarkerHexArt(ix, iy) + 1
                                            End If
                                        End If
                                    End If

                                End If
                            End If
                        End If
                    End If
                Next iy
            Next ix
        Next j

    End Sub
    ''' <summary>
    ''' Adds markers for hexes the group's units can reach. For each category-1 unit, every unmarked
    ''' hex whose MoveMatrix value is at most the unit's lowest AP becomes a kind-2 ground marker;
    ''' category-2 units do the same for artillery. MarkerHex and MarkerHexArt are seeded from the
    ''' current lists, so each hex counts once and the first unit to reach it claims it.
    ''' </summary>
    Sub AddExtraMarkers()
        Dim shift As Integer
        Dim i As Integer
        Dim ix As Integer
        Dim iy As Integer
        Dim tpoints As Integer
        Dim counter As Integer
        Dim MarkerHex(game.Data.MapObj(0).MapWidth, game.Data.MapObj(0).MapHeight) As Integer
        Dim MarkerHexArt(,) As Integer
        ReDim MarkerHexArt(game.Data.MapObj(0).MapWidth, game.Data.MapObj(0).MapHeight)
        Dim Un As Integer

        ' Seeding from the existing lists keeps hexes that already have a marker from getting a
        ' second one.
        For i = 0 To MarkerList.Counter
            MarkerHex(MarkerList.Data1(i), MarkerList.Data2(i)) = 1
        Next i
        For i = 0 To ArtMarkerList.Counter
            MarkerHexArt(ArtMarkerList.Data1(i), ArtMarkerList.Data2(i)) = 1
        Next i

        Call SetTArea() 'get the taread importannce
        counter = 9999 'need to assign a high number compared to the generic number assigned to current hexes
        'in the markerList base. If not, What happends is that MarkerList.Add checks the higher
        'marker base counter and if its higher, then assigned a NEW marker to an existing
        For i = 1 To MoveMatrixCounter
            Un = MoveMatrixUnit(i)
            ' Slots holding -1 are skipped.
            If Un > -1 Then
                If game.Data.UnitObj(Un).TempCategory = 1 Then
                    shift = game.HandyFunctionsObj.GetLowestAp(Un, False)
                    For ix = 0 To game.Data.MapObj(0).MapWidth
                        For iy = 0 To game.Data.MapObj(0).MapHeight
                            ' The hex is claimed even when its score is 0 and no marker is added,
                            ' so later units skip it too.
                            If MarkerHex(ix, iy) = 0 AndAlso MoveMatrix(i, ix, iy) <= shift Then
                                MarkerHex(ix, iy) = 1

                                counter = counter + 1
                                tpoints = GetTscore(ix, iy, -1, False, False)
                                If tpoints > 0 Then
                                    MarkerList.Add(counter, 2, ix, iy, -1, -1, tpoints, True)
                                End If


                            End If
                        Next iy
                    Next ix
                End If


            End If

        Next i
        For i = 1 To MoveMatrixCounter
            Un = MoveMatrixUnit(i)
            If Un > -1 Then
                If game.Data.UnitObj(Un).TempCategory = 2 Then
                    shift = game.HandyFunctionsObj.GetLowestAp(Un, False)
                    For ix = 0 To game.Data.MapObj(0).MapWidth
                        For iy = 0 To game.Data.MapObj(0).MapHeight
                            ' Same claiming rule as for ground units, against the artillery grid,
                            ' so a hex can hold both a ground and an artillery marker.
                            If MarkerHexArt(ix, iy) = 0 AndAlso MoveMatrix(i, ix, iy) <= shift Then
                                MarkerHexArt(ix, iy) = 1

                                counter = counter + 1
                                tpoints = GetTscore(ix, iy, -1, False, False)
                                If tpoints > 0 Then
                                    ArtMarkerList.Add(counter, 2, ix, iy, -1, -1, tpoints, True)
                                End If


                            End If
                        Next iy
                    Next ix
                End If
            End If
        Next i


    End Sub
End Class
