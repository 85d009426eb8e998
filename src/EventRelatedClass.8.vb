Partial Public Class EventRelatedClass

    ''' <summary>
    ''' Hands every land hex of area code areacode in slot areaslot to toregnr. Units there whose
    ''' regime is neither toregnr nor allied to it are handled by unitstoareacode. A value of -1
    ''' destroys them. A value of 0 or more moves them into hexes of that area code held by the
    ''' hex's previous owner, or destroys them if no such hex exists. Any value below -1 makes them join toregnr. Each taken hex then
    ''' has its location production and HQ cleared. Last, every location on map 0 owned by toregnr
    ''' drops production items it cannot build.
    ''' </summary>
    Public Sub ExecJoinArea(ByVal areaslot As Integer, ByVal areacode As Integer, ByVal toregnr As Integer, ByVal unitstoareacode As Integer, ByVal datastring As String)

        Dim x As Integer
        Dim y As Integer
        Dim z As Integer
        Dim counter2 As Integer
        Dim xmax As Integer
        Dim ymax As Integer
        Dim sf As Integer
        Dim sfloss As Integer
        Dim unitnr As Integer
        Dim unitnr2 As Integer
        Dim locnr As Integer
        Dim simplelist1 As SimpleList
        Dim frontnr As Integer
        Dim bestfrontnr As Integer
        Dim j As Integer
        Dim k As Integer
        Dim x2 As Integer
        Dim y2 As Integer

        For x = 0 To game.Data.MapObj(game.EditObj.EventMap).MapWidth
            For y = 0 To game.Data.MapObj(game.EditObj.EventMap).MapHeight
                ' Hexes already owned by toregnr are skipped, so their units and locations stay as
                ' they are.
                If game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).Regime <> toregnr Then
                    If game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).AreaCode(areaslot) = areacode Then
                        ' Sea hexes never change owner here, even inside the area.
                        If game.Data.LandscapeTypeObj(game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).LandscapeType).IsSea = False Then
                            If unitstoareacode = -1 Then
                                ' Walks the hex unit list from the end. This is the usual order
                                ' when entries are removed during the walk.
                                For counter = game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).UnitCounter To 0 Step -1
                                    If game.HandyFunctionsObj.IsAlliedOrSelf(game.Data.UnitObj(game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).UnitList(counter)).Regime, toregnr, False) = False Then
                                        ' Each subformation's quantity is added to its owner's
                                        ' SLoss for that subformation type and the current round.
                                        ' This is done before RemoveUnit, while SFList can still
                                        ' be read.
                                        For sf = 0 To game.Data.UnitObj(game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).UnitList(counter)).SFCount
                                            sfloss = game.Data.UnitObj(game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).UnitList(counter)).SFList(sf)
                                            With game.Data
                                                .RegimeObj(game.Data.UnitObj(game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).UnitList(counter)).Regime).SLoss(.SFObj(sfloss).Type, .Round) += .SFObj(sfloss).Qty
                                            End With
                                        Next sf
                                        game.Data.RemoveUnit(game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).UnitList(counter), game)
                                        game.HandyFunctionsObj.HistoryAddHex(x, y, game.EditObj.EventMap, -1, -1, -1, -1, Nothing, -1, "Unit removed", -1)
                                    End If
                                Next counter
                            ElseIf unitstoareacode > -1 Then

                                ' Builds the list of candidate destination hexes anew for every
                                ' captured hex, because each weight depends on the distance from
                                ' this (x, y).
                                simplelist1 = New SimpleList
                                counter2 = 0
                                For x2 = 0 To game.Data.MapObj(game.EditObj.EventMap).MapWidth
                                    For y2 = 0 To game.Data.MapObj(game.EditObj.EventMap).MapHeight
                                        If game.Data.MapObj(game.EditObj.EventMap).HexObj(x2, y2).AreaCode(areaslot) = unitstoareacode Then
                                            If game.Data.MapObj(game.EditObj.EventMap).HexObj(x2, y2).Regime = game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).Regime Then
                                                ' A candidate's weight is its distance plus 10 for
                                                ' each unit already standing there. For example, a
                                                ' hex 3 away holding 2 units (UnitCounter 1) weighs
                                                ' 3 + 10 * 2 = 23.
                                                frontnr = game.HandyFunctionsObj.Distance(x, y, game.EditObj.EventMap, x2, y2, game.EditObj.EventMap, 9999)
                                                If game.Data.MapObj(0).HexObj(x2, y2).UnitCounter > -1 Then
                                                    frontnr = frontnr + 10 * (game.Data.MapObj(0).HexObj(x2, y2).UnitCounter + 1)
                                                End If
                                                counter2 = counter2 + 1
                                                simplelist1.Add(counter2, frontnr, x2, y2, 0, 0, 0, True)
                                            End If
                                        End If
                                    Next y2
                                Next x2

                                ' After the sort, entry 0 is the default destination for every
                                ' unit leaving this hex.
                                simplelist1.Sort()
                                If simplelist1.Counter > -1 Then
                                    bestfrontnr = 0
                                    For counter = game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).UnitCounter To 0 Step -1
                                        ' The destination is reset on every pass, so a match found
                                        ' for one unit does not carry over to the next unit.
                                        x2 = simplelist1.Data1(0)
                                        y2 = simplelist1.Data2(0)
                                        bestfrontnr = 0
                                        unitnr = game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).UnitList(counter)
                                        If game.HandyFunctionsObj.IsAlliedOrSelf(game.Data.UnitObj(unitnr).Regime, toregnr, False) = False Then
                                            If game.Data.UnitObj(unitnr).Historical > -1 Then
                                                'mag ie tergug in een bestaand front komen
                                                For k = 0 To simplelist1.Counter
                                                    For j = 0 To game.Data.MapObj(game.EditObj.EventMap).HexObj(simplelist1.Data1(k), simplelist1.Data2(k)).UnitCounter
                                                        unitnr2 = game.Data.MapObj(game.EditObj.EventMap).HexObj(simplelist1.Data1(k), simplelist1.Data2(k)).UnitList(j)
                                                        If game.Data.UnitObj(unitnr2).Historical = game.Data.UnitObj(unitnr).Historical Then
                                                            x2 = simplelist1.Data1(k)
                                                            y2 = simplelist1.Data2(k)
                                                            bestfrontnr = k
                                                            ' Setting k past Counter ends the outer loop as
                                                            ' well. Exit For only leaves the inner j loop.
                                                            k = simplelist1.Counter + 1
                                                            Exit For
                                                        End If
                                                    Next j
                                                Next k
                                            End If
                                            ' This is called with the unit's old position and the
                                            ' chosen destination, before the hex lists and the
                                            ' unit's X and Y are changed.
                                            game.HandyFunctionsObj.SetHexReconAndZOCUnitMoves(game.Data.UnitObj(unitnr).X, game.Data.UnitObj(unitnr).Y, game.Data.UnitObj(unitnr).Map, x2, y2, game.EditObj.EventMap, game.Data.UnitObj(unitnr).Regime, unitnr, False, False, True)
                                            game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).RemoveUnitFromList(unitnr)
                                            game.HandyFunctionsObj.HistoryAddHex(x, y, game.EditObj.EventMap, -1, -1, -1, -1, Nothing, -1, "Unit removed", -1)
                                            game.Data.MapObj(game.EditObj.EventMap).HexObj(x2, y2).AddUnitToList(unitnr)
                                            game.HandyFunctionsObj.HistoryAddHex(x2, y2, game.EditObj.EventMap, -1, -1, -1, -1, Nothing, -1, "Unit added", -1)
                                            game.Data.UnitObj(unitnr).X = x2
                                            game.Data.UnitObj(unitnr).Y = y2
                                            ' The AI plan and goal are cleared, so the unit holds
                                            ' neither once it reaches its new hex.
                                            game.Data.UnitObj(unitnr).AIPlanRef = Nothing
                                            game.Data.UnitObj(unitnr).AIUnitGoal = 0
                                            ' Adding 10 to the used candidate and sorting again
                                            ' spreads later units over other hexes. This is the
                                            ' same penalty a standing unit adds in the initial
                                            ' weight.
                                            simplelist1.Weight(bestfrontnr) = simplelist1.Weight(bestfrontnr) + 10
                                            simplelist1.Sort()
                                        End If
                                    Next counter
                                Else
                                    ' With no candidate hex at all, non-allied units are
                                    ' destroyed, just as in the -1 case.
                                    For counter = game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).UnitCounter To 0 Step -1
                                        If game.HandyFunctionsObj.IsAlliedOrSelf(game.Data.UnitObj(game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).UnitList(counter)).Regime, toregnr, False) = False Then
                                            'unit destoyed
                                            For sf = 0 To game.Data.UnitObj(game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).UnitList(counter)).SFCount
                                                sfloss = game.Data.UnitObj(game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).UnitList(counter)).SFList(sf)
                                                With game.Data
                                                    .RegimeObj(game.Data.UnitObj(game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).UnitList(counter)).Regime).SLoss(.SFObj(sfloss).Type, .Round) += .SFObj(sfloss).Qty
                                                End With
                                            Next sf
                                            game.Data.RemoveUnit(game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).UnitList(counter), game)
                                            game.HandyFunctionsObj.HistoryAddHex(x, y, game.EditObj.EventMap, -1, -1, -1, -1, Nothing, -1, "Unit removed", -1)
                                        End If
                                    Next counter
                                End If

                            Else
                                ' When the code is below -1, non-allied units are not removed.
                                ' They change regime to toregnr and stay in the hex.
                                For counter = game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).UnitCounter To 0 Step -1
                                    unitnr = game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).UnitList(counter)
                                    If game.HandyFunctionsObj.IsAlliedOrSelf(game.Data.UnitObj(unitnr).Regime, toregnr, False) = False Then
                                        game.Data.UnitObj(unitnr).Regime = toregnr
                                    End If
                                Next counter

                            End If
                            game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).Regime = toregnr
                            ' The new owner gets full recon points on the hex. MaxRecon is raised
                            ' only when toregnr is the regime whose turn it is.
                            game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).ReconPts(toregnr) = 999
                            If game.Data.Turn = toregnr And toregnr <> -1 Then game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).MaxRecon = 999
                            locnr = game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).Location
                            If locnr > -1 Then
                                ' All four production slots are emptied: percent and remainder go
                                ' to 0 and the item to -1. The location's HQ link is also cleared.
                                For i = 0 To 3
                                    game.Data.LocObj(locnr).ProdPercent(i) = 0
                                    game.Data.LocObj(locnr).ProdPointRemainder(i) = 0
                                    game.Data.LocObj(locnr).ProdPercent(i) = 0
                                    game.Data.LocObj(locnr).Production(i) = -1
                                Next i
                                game.Data.LocObj(locnr).HQ = -1
                            End If

                        End If
                    End If
                End If
            Next y
        Next x

        ' This second pass covers every location toregnr owns on map 0, not only the ones just
        ' taken. Any slot whose item CanProduceItem rejects for toregnr is emptied.
        For locnr = 0 To game.Data.LocCounter
            If game.Data.MapObj(0).HexObj(game.Data.LocObj(locnr).X, game.Data.LocObj(locnr).Y).Regime = toregnr Then
                For i = 0 To 3
                    If game.Data.LocObj(locnr).Production(i) > -1 Then
                        If game.HandyFunctionsObj.CanProduceItem(locnr, toregnr, game.Data.LocObj(locnr).Production(i), -1, False, True).result = False Then
                            game.Data.LocObj(locnr).ProdPercent(i) = 0
                            game.Data.LocObj(locnr).ProdPointRemainder(i) = 0
                            game.Data.LocObj(locnr).ProdPercent(i) = 0
                            game.Data.LocObj(locnr).Production(i) = -1
                        End If
                    End If
                Next i
            End If
        Next locnr

    End Sub

    ''' <summary>
    ''' Removes from every unit of regnr the subformations of people pplnr, or all of them when
    ''' pplnr is -1. Each removed quantity is recorded in the regime's SLoss for the current round.
    ''' The unit itself is removed only when this call empties it.
    ''' </summary>
    Public Sub ExecDisbandUnits(ByVal regnr As Integer, ByVal pplnr As Integer, ByVal val3 As Integer, ByVal data4 As Integer, ByVal datastring As String)

        Dim unitnr As Integer
        Dim xx As Integer
        Dim yy As Integer
        Dim sf As Integer
        Dim sfnr As Integer
        Dim q As Integer

        ' Units are walked from the highest index down because RemoveUnit can be called inside the
        ' loop.
        For unitnr = game.Data.UnitCounter To 0 Step -1
            If game.Data.UnitObj(unitnr).Regime = regnr Then
                ' q keeps the subformation count from before any removal. A unit that already had
                ' no subformations (q = -1) is never removed here.
                q = game.Data.UnitObj(unitnr).SFCount
                If q > -1 Then
                    For sf = game.Data.UnitObj(unitnr).SFCount To 0 Step -1
                        sfnr = game.Data.UnitObj(unitnr).SFList(sf)
                        If game.Data.SFObj(sfnr).People = pplnr Or pplnr = -1 Then
                            With game.Data
                                .RegimeObj(regnr).SLoss(.SFObj(sfnr).Type, .Round) += game.Data.SFObj(sfnr).Qty
                                game.Data.RemoveSF(sfnr)
                            End With
                        End If
                    Next sf
                End If
                If q > -1 And game.Data.UnitObj(unitnr).SFCount = -1 Then
                    game.Data.RemoveUnit(unitnr, game)
                End If
            End If
        Next unitnr

    End Sub

    ''' <summary>
    ''' Toggles DipBlock, so two calls for the same regime restore the first state.
    ''' </summary>
    Public Sub ExecChangeDipBlock(ByVal regnr As Integer, ByVal val2 As Integer, ByVal val3 As Integer, ByVal data4 As Integer, ByVal datastring As String)

        game.Data.RegimeObj(regnr).DipBlock = Not game.Data.RegimeObj(regnr).DipBlock

    End Sub

    ''' <summary>
    ''' Does nothing on a hex without a location. Otherwise it applies the damage through
    ''' DoStrucPtsDammage.
    ''' </summary>
    Public Sub ExecDoStructuralDammage(ByVal x As Integer, ByVal y As Integer, ByVal dammpts As Integer, ByVal data4 As Integer, ByVal datastring As String)
        Dim locnr As Integer

        locnr = game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).Location
        If locnr > -1 Then
            game.HandyFunctionsObj.DoStrucPtsDammage(x, y, game.EditObj.EventMap, dammpts, True, False)
            ' Caps the location's StructuralPts at the maximum of its location type after the
            ' damage call.
            If game.Data.LocTypeObj(game.Data.LocObj(locnr).Type).StructuralPts < game.Data.LocObj(locnr).StructuralPts Then
                game.Data.LocObj(locnr).StructuralPts = game.Data.LocTypeObj(game.Data.LocObj(locnr).Type).StructuralPts
            End If
        End If

    End Sub

    ''' <summary>
    ''' Sets the hex terrain only when v is a valid landscape type index from 0 to
    ''' LandscapeTypeCounter. A sea type also wipes roads, rivers and bridges on all six sides and
    ''' on the facing side of each neighbour on the map.
    ''' </summary>
    Public Sub ExecSetLT(ByVal x As Integer, ByVal y As Integer, ByVal v As Integer, ByVal data4 As Integer, ByVal datastring As String)
        Dim i As Integer
        Dim directn As Integer
        Dim coord As Coordinate

        If v > -1 And v <= game.Data.LandscapeTypeCounter Then
            game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).LandscapeType = v
            If game.Data.LandscapeTypeObj(game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).LandscapeType).IsSea = True Then
                For i = 0 To 5
                    game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).RoadType(i) = -1
                    game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).RiverType(i) = -1
                    game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).Bridge(i) = False
                    ' HexNeighbour takes directions 1 to 6, while the side arrays use 0 to 5,
                    ' hence i + 1.
                    coord = game.HandyFunctionsObj.HexNeighbour(x, y, game.EditObj.EventMap, i + 1)
                    If coord.onmap = True Then
                        ' The neighbour's matching side is the opposite one, i + 3 wrapped into 0
                        ' to 5. For example, i = 4 gives 7, which becomes 1.
                        directn = i + 3
                        If directn > 5 Then directn -= 6
                        game.Data.MapObj(coord.map).HexObj(coord.x, coord.y).RoadType(directn) = -1
                        game.Data.MapObj(coord.map).HexObj(coord.x, coord.y).RiverType(directn) = -1
                        game.Data.MapObj(coord.map).HexObj(coord.x, coord.y).Bridge(directn) = False
                    End If
                Next i
            End If
        End If

    End Sub

    ''' <summary>
    ''' v is checked against the sprite count of the hex's current landscape type. To change both
    ''' terrain and sprite, set the terrain first.
    ''' </summary>
    Public Sub ExecSetSprite(ByVal x As Integer, ByVal y As Integer, ByVal v As Integer, ByVal data4 As Integer, ByVal datastring As String)

        If v > -1 And v <= game.Data.LandscapeTypeObj(game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).LandscapeType).BasicSpriteCounter Then
            game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).SpriteNr = v
        End If

    End Sub

    ''' <summary>
    ''' Writes v into area code slot code with no range check on either value.
    ''' </summary>
    Public Sub ExecSetSlot(ByVal x As Integer, ByVal y As Integer, ByVal code As Integer, ByVal v As Integer, ByVal datastring As String)

        game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).AreaCode(code) = v

    End Sub

    ''' <summary>
    ''' newpercent is stored as a factor: 150 becomes 1.5 and 100 becomes 1.0.
    ''' </summary>
    Public Sub ExecChangecombatMod(ByVal pplnr As Integer, ByVal pplgroup As Integer, ByVal newpercent As Integer, ByVal data4 As Integer, ByVal datastring As String)

        game.Data.PeopleObj(pplnr).BattleForMod(pplgroup) = newpercent / 100

    End Sub

    Public Sub ExecMoveModifier(ByVal movetype As Integer, ByVal percent As Integer, ByVal val3 As Integer, ByVal data4 As Integer, ByVal datastring As String)

        game.Data.MoveTypePenalty(movetype) = percent

    End Sub

    Public Sub ExecCombatModifier(ByVal unittype As Integer, ByVal percent As Integer, ByVal val3 As Integer, ByVal data4 As Integer, ByVal datastring As String)

        game.Data.UnitTypePenalty(unittype) = percent

    End Sub

    Public Sub ExecWheater(ByVal r As Integer, ByVal g As Integer, ByVal b As Integer, ByVal data4 As Integer, ByVal datastring As String)

        game.Data.WheaterColor(0) = r
        game.Data.WheaterColor(1) = g
        game.Data.WheaterColor(2) = b

    End Sub

    ''' <summary>
    ''' Changes only the sides whose river type equals oldriver, and mirrors each change on the
    ''' neighbour's facing side. Sides with other rivers stay as they are.
    ''' </summary>
    Public Sub ExecChangeRiver(ByVal x As Integer, ByVal y As Integer, ByVal oldriver As Integer, ByVal newriver As Integer, ByVal datastring As String)

        Dim directn As Integer
        Dim i As Integer
        Dim coord As Coordinate

        For i = 0 To 5
            If game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).RiverType(i) = oldriver Then
                game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).RiverType(i) = newriver
                coord = game.HandyFunctionsObj.HexNeighbour(x, y, game.EditObj.EventMap, i + 1)
                If coord.onmap = True Then
                    ' HexFacing returns a 1-based direction from the neighbour back to (x, y), so
                    ' 1 is subtracted to index RiverType.
                    directn = game.HandyFunctionsObj.HexFacing(coord.x, coord.y, game.EditObj.EventMap, x, y, game.EditObj.EventMap)
                    game.Data.MapObj(game.EditObj.EventMap).HexObj(coord.x, coord.y).RiverType(directn - 1) = newriver
                End If
            End If
        Next i

    End Sub

    ''' <summary>
    ''' Uses the same side matching and mirroring as ExecChangeRiver, but for road types.
    ''' </summary>
    Public Sub ExecChangeRoad(ByVal x As Integer, ByVal y As Integer, ByVal oldroad As Integer, ByVal newroad As Integer, ByVal datastring As String)

        Dim directn As Integer
        Dim i As Integer
        Dim coord As Coordinate

        For i = 0 To 5
            If game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).RoadType(i) = oldroad Then
                game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).RoadType(i) = newroad
                coord = game.HandyFunctionsObj.HexNeighbour(x, y, game.EditObj.EventMap, i + 1)
                If coord.onmap = True Then
                    directn = game.HandyFunctionsObj.HexFacing(coord.x, coord.y, game.EditObj.EventMap, x, y, game.EditObj.EventMap)
                    game.Data.MapObj(game.EditObj.EventMap).HexObj(coord.x, coord.y).RoadType(directn - 1) = newroad
                End If
            End If
        Next i

    End Sub

    ''' <summary>
    ''' direction is a 0-based side index. The bridge is set or cleared on that side and on the
    ''' neighbour's facing side. A bridge value of -1 clears it and any other value sets it.
    ''' </summary>
    Public Sub ExecChangeBridge(ByVal x As Integer, ByVal y As Integer, ByVal direction As Integer, ByVal bridge As Integer, ByVal datastring As String)

        Dim sdirection As Integer
        Dim coord As Coordinate

        ' The neighbour side is set only when it lies on the map. The hex's own side is always
        ' set.
        coord = game.HandyFunctionsObj.HexNeighbour(x, y, game.EditObj.EventMap, direction + 1)
        If coord.onmap = True Then
            sdirection = game.HandyFunctionsObj.HexFacing(coord.x, coord.y, game.EditObj.EventMap, x, y, game.EditObj.EventMap)
            sdirection -= 1
            If bridge = -1 Then
                game.Data.MapObj(game.EditObj.EventMap).HexObj(coord.x, coord.y).Bridge(sdirection) = False
            Else
                game.Data.MapObj(game.EditObj.EventMap).HexObj(coord.x, coord.y).Bridge(sdirection) = True
            End If
        End If

        If bridge = -1 Then
            game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).Bridge(direction) = False
        Else
            game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).Bridge(direction) = True
        End If

    End Sub

    ''' <summary>
    ''' A regnr of -1 writes aivp at (x, y) for every regime. Only AIVP layer 0 is touched.
    ''' </summary>
    Public Sub ExecChangeAIVP(ByVal x As Integer, ByVal y As Integer, ByVal regnr As Integer, ByVal aivp As Integer, ByVal datastring As String)

        Dim i As Integer
        If regnr = -1 Then
            For i = 0 To game.Data.RegimeCounter
                game.Data.RegimeObj(i).AIVP(0).Value(x, y) = aivp
            Next i
        Else
            game.Data.RegimeObj(regnr).AIVP(0).Value(x, y) = aivp
        End If

    End Sub

    ''' <summary>
    ''' A loctype of -1 removes the hex's location if it has one. Otherwise the code either creates
    ''' a new location of that type or retypes the existing one. In both cases datastring longer
    ''' than one character replaces the name, and a datastring containing "random" picks a name from
    ''' a string list for a new location.
    ''' </summary>
    Public Sub ExecChangeLocType(ByVal x As Integer, ByVal y As Integer, ByVal loctype As Integer, ByVal ppl As Integer, ByVal datastring As String)
        Dim locnr As Integer
        Dim oldstructpts As Single
        Dim hexregime As Integer
        Dim prozent As Single
        Dim i As Integer
        Dim k As Integer
        Dim sizecounter As Integer
        Dim exitsearch As Boolean
        Dim newname As String
        Dim slnr As Integer

        hexregime = game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).Regime

        If loctype = -1 Then
            If game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).Location > -1 Then
                game.Data.RemoveLoc(game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).Location)
            End If
        Else
            If game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).Location = -1 Then
                ' AddLoc appends the location, so LocCounter is the index of the new one. That
                ' index is then written into the hex.
                game.Data.AddLoc(x, y, 0)
                game.Data.LocObj(game.Data.LocCounter).Type = loctype
                game.Data.LocObj(game.Data.LocCounter).People = ppl
                game.Data.LocObj(game.Data.LocCounter).StructuralPts = game.Data.LocTypeObj(loctype).StructuralPts
                game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).Location = game.Data.LocCounter
                ' The terrain and sprite are overdrawn only when the location type names an
                ' overdraw landscape.
                If game.Data.LocTypeObj(loctype).OverdrawLTNr > -1 Then
                    game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).LandscapeType = game.Data.LocTypeObj(loctype).OverdrawLTNr
                    game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).SpriteNr = game.Data.LocTypeObj(loctype).OverdrawSpriteNr
                End If
                game.Data.LocObj(game.Data.LocCounter).Name = game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).Name
                If Len(datastring) > 1 Then game.Data.LocObj(game.Data.LocCounter).Name = datastring
                ' A type with AutoProd starts producing that item at 100 percent in slot 0.
                If game.Data.LocTypeObj(loctype).AutoProd > -1 Then
                    game.Data.LocObj(game.Data.LocCounter).ProdPercent(0) = 100
                    game.Data.LocObj(game.Data.LocCounter).Production(0) = game.Data.LocTypeObj(loctype).AutoProd
                End If
                game.ProcessingObj.LocationProductionPrognosis()
                If InStr(LCase(datastring), "random") > 0 Then
                    i = 0
                    Do While i < 1000
                        i += 1
                        ' The string list id is read from the text after the sixth character. For
                        ' example, "random12" gives 12.
                        slnr = CInt(Val(Mid(datastring, 7, datastring.Length - 6)))
                        Dim rndvar As Integer = game.ProcessingObj.GetRandomFromStringList(game.HandyFunctionsObj.GetStringListByID(slnr))
                        If rndvar > -1 Then
                            newname = game.Data.StringListObj(game.HandyFunctionsObj.GetStringListByID(slnr)).Data(rndvar, 1)
                            sizecounter = 0
                            ' Up to 1000 picks are tried until one matches no existing location
                            ' name, including the name just given to the new location. After 1000
                            ' failures the last pick is used anyway.
                            For k = 0 To game.Data.LocCounter
                                If game.Data.LocObj(k).Name = newname Then
                                    sizecounter = 1
                                End If
                            Next k
                            If sizecounter = 0 Then
                                Exit Do
                            End If
                        End If
                    Loop
                    If newname IsNot Nothing Then game.Data.LocObj(game.Data.LocCounter).Name = newname
                End If
            Else
                locnr = game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).Location
                ' The damage ratio is kept across the type change. For example, 50 of 100 points
                ' under the old type and 200 under the new type give 0.5 * 200 = 100.
                prozent = game.Data.LocObj(locnr).StructuralPts / game.Data.LocTypeObj(game.Data.LocObj(locnr).Type).StructuralPts
                game.Data.LocObj(locnr).Type = loctype
                game.Data.LocObj(locnr).People = ppl
                game.Data.LocObj(locnr).StructuralPts = CInt(prozent * game.Data.LocTypeObj(loctype).StructuralPts)
                If game.Data.LocTypeObj(loctype).OverdrawLTNr > -1 Then
                    game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).LandscapeType = game.Data.LocTypeObj(loctype).OverdrawLTNr
                    game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).SpriteNr = game.Data.LocTypeObj(loctype).OverdrawSpriteNr
                End If
                If Len(datastring) > 1 Then
                    game.Data.LocObj(locnr).Name = datastring
                End If
            End If
        End If

    End Sub

    ''' <summary>
    ''' Shares pts supply among the HQ chains that can be reached from (x, y). The regime is the hex
    ''' owner, or overrule - 1 when overrule is above 0, so an overrule of 1 means regime 0. Each
    ''' reached HQ climbs its chain to a top HQ. Supply is then split by the power points of each
    ''' distinct top HQ's chain.
    ''' </summary>
    Public Sub ExecGiveSupply(ByVal x As Integer, ByVal y As Integer, ByVal pts As Integer, ByVal overrule As Integer, ByVal datastring As String)

        Dim i As Integer
        Dim hqnr As Integer
        Dim regnr As Integer
        Dim usehq As Integer

        Dim hqlist As SimpleList
        Dim hqlist2 As SimpleList
        Dim powerpts As Integer
        Dim totalweight As Integer

        hqlist = New SimpleList
        regnr = game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).Regime
        If overrule > 0 Then regnr = overrule - 1

        If regnr = -1 Then
            Exit Sub
        End If
        ' This fills TempValue with a per-hex value from (x, y). HQs whose hex value is 9999 or
        ' more are left out below.
        game.HandyFunctionsObj.MakeMovePrediction2(regnr, CInt(game.Data.RuleVar(99)), 99, CInt(game.Data.RuleVar(3)), x, y, game.EditObj.EventMap, True, True, True, True, False, False, False, False, False, False, False, 0, False, False, False, False, -1, -1, -1, -1, 0, 9999, -1, 0)
        For hqnr = 0 To game.Data.UnitCounter
            If (game.Data.UnitObj(hqnr).X > -1 And game.Data.UnitObj(hqnr).PreDef = -1 And game.Data.UnitObj(hqnr).Regime > -1) Then
                ' HQs of vassal regimes count as well: any HQ whose regime has regnr as UberRegime
                ' qualifies.
                If (game.Data.UnitObj(hqnr).Regime = regnr Or game.Data.RegimeObj(game.Data.UnitObj(hqnr).Regime).UberRegime = regnr) AndAlso game.Data.UnitObj(hqnr).IsHQ = True AndAlso game.EditObj.TempValue(game.Data.UnitObj(hqnr).Map).Value(game.Data.UnitObj(hqnr).X, game.Data.UnitObj(hqnr).Y) < 9999 Then

                    hqlist.Add(hqnr, game.EditObj.TempValue(game.Data.UnitObj(hqnr).Map).Value(game.Data.UnitObj(hqnr).X, game.Data.UnitObj(hqnr).Y), 0, 0, 0, 0, 0, True)

                End If
            End If
        Next hqnr

        hqlist2 = New SimpleList
        totalweight = 0

        If hqlist.Counter > -1 Then
            hqlist.Sort()

            For k = 0 To hqlist.Counter

                hqnr = hqlist.Id(k)
                usehq = 1
                'zoek naar nearest high command
                Do While usehq = 1
                    usehq = 0
                    If game.Data.UnitObj(hqnr).HQ > -1 Then
                        i = game.Data.UnitObj(hqnr).HQ
                        ' The climb continues only while the superior HQ is placed on the map and
                        ' its hex value is within RuleVar(51).
                        If game.Data.UnitObj(i).X > -1 AndAlso game.EditObj.TempValue(game.Data.UnitObj(i).Map).Value(game.Data.UnitObj(i).X, game.Data.UnitObj(i).Y) <= game.Data.RuleVar(51) Then
                            hqnr = i
                            usehq = 1
                        End If
                    End If
                Loop

                powerpts = 0
                For counter = 0 To game.Data.UnitCounter
                    ' The chain's weight is the sum of GetPowerPtsAbsolute over every unit that
                    ' IsUnitInHQChain places under the top HQ.
                    If game.HandyFunctionsObj.IsUnitInHQChain(counter, hqnr) = True Then
                        powerpts = powerpts + game.HandyFunctionsObj.GetPowerPtsAbsolute(counter, False, True)
                    End If
                Next counter

                ' FindNr removes duplicates. Two reached HQs that climb to the same top HQ add its
                ' weight to totalweight only once.
                If hqlist2.FindNr(hqnr, -1, -1, -1, -1, -1) = -1 Then
                    totalweight += powerpts
                    hqlist2.Add(hqnr, powerpts, 0, 0, 0, 0, 0, True)
                End If
            Next k

            If hqlist2.Counter > -1 Then
                hqlist2.Sort()
                'give suply
                For k = 0 To hqlist2.Counter
                    hqnr = hqlist2.Id(k)
                    ' Supply goes out in proportion to weight and is rounded by CInt. For example,
                    ' with pts 100 and weights 300 and 100, the shares are 75 and 25. Three equal
                    ' weights give 33 each, so 99 are handed out.
                    powerpts = CInt(pts * (hqlist2.Weight(k) / totalweight))
                    game.Data.UnitObj(hqnr).Supply += powerpts
                    game.Data.UnitObj(hqnr).SupplyIn += powerpts
                Next k
            End If
        End If

    End Sub

    ''' <summary>
    ''' With dec above 0 the value is divided by 100, so a newval of 125 becomes 1.25.
    ''' </summary>
    Public Sub ExecSetRulevar(ByVal rulevar As Integer, ByVal newval As Integer, ByVal dec As Integer, ByVal val4 As Integer, ByVal datastring As String)

        game.Data.RuleVar(rulevar) = newval
        If dec > 0 Then game.Data.RuleVar(rulevar) = game.Data.RuleVar(rulevar) / 100

    End Sub

    ''' <summary>
    ''' Changes the people of the location at (x, y). A hex without a location is left as it is.
    ''' </summary>
    Public Sub ExecChangePeople(ByVal x As Integer, ByVal y As Integer, ByVal pplnr As Integer, ByVal val4 As Integer, ByVal datastring As String)

        Dim locnr As Integer

        locnr = game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).Location
        If locnr > -1 Then
            game.Data.LocObj(locnr).People = pplnr
        End If

    End Sub

    ''' <summary>
    ''' Copies every subformation of the first unit whose PreDef equals predefnr into one HQ of the
    ''' hex owner. Each quantity is multiplied by multiplier, with a minimum of 1. Nothing happens
    ''' when no such unit exists or when the hex has no owner.
    ''' </summary>
    Public Sub ExecGiveReinforcements(ByVal x As Integer, ByVal y As Integer, ByVal predefnr As Integer, ByVal multiplier As Integer, ByVal datastring As String)

        Dim i As Integer
        Dim hqnr As Integer
        Dim unitnr As Integer
        Dim usehq As Integer
        Dim sf As Integer
        Dim sfnr As Integer
        Dim hqlist As SimpleList
        Dim k As Integer
        Dim predefnrunit As Integer
        Dim issupplied As Integer

        hqlist = New SimpleList
        predefnrunit = -1
        For sf = 0 To game.Data.UnitCounter
            If game.Data.UnitObj(sf).PreDef = predefnr Then
                predefnrunit = sf
                Exit For
            End If
        Next sf
        If predefnrunit = -1 Then Exit Sub
        If multiplier < 1 Then multiplier = 1
        If game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).Regime = -1 Then Exit Sub

        game.HandyFunctionsObj.MakeMovePrediction2(game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).Regime, CInt(game.Data.RuleVar(99)), 99, CInt(game.Data.RuleVar(3)), x, y, game.EditObj.EventMap, False, True, False, False, True, True, True, False, False, False, False, 0, False, False, False, False, -1, -1, -1, -1, 0, 9999, -1, 0)

        For hqnr = 0 To game.Data.UnitCounter
            ' Unlike ExecGiveSupply, only HQs of exactly the hex owner qualify, not vassal
            ' regimes.
            If game.Data.UnitObj(hqnr).X > -1 AndAlso game.Data.UnitObj(hqnr).Regime = game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).Regime AndAlso game.Data.UnitObj(hqnr).IsHQ = True AndAlso game.EditObj.TempValue(game.Data.UnitObj(hqnr).Map).Value(game.Data.UnitObj(hqnr).X, game.Data.UnitObj(hqnr).Y) < 9999 Then
                issupplied = 1
                If issupplied = 1 Then
                    hqlist.Add(hqnr, game.EditObj.TempValue(game.Data.UnitObj(hqnr).Map).Value(game.Data.UnitObj(hqnr).X, game.Data.UnitObj(hqnr).Y), 0, 0, 0, 0, 0, True)
                End If
            End If
        Next hqnr
        If hqlist.Counter > -1 Then
            hqlist.Sort()
            ' The first HQ after sorting is used. It then climbs its chain as long as the superior
            ' is placed on the map and its hex value is below 9999.
            hqnr = hqlist.Id(0)
            usehq = 1
            'zoek naar nearest high command
            Do While usehq = 1
                usehq = 0
                If game.Data.UnitObj(hqnr).HQ > -1 Then
                    i = game.Data.UnitObj(hqnr).HQ
                    If game.Data.UnitObj(i).X > -1 AndAlso game.EditObj.TempValue(game.Data.UnitObj(i).Map).Value(game.Data.UnitObj(i).X, game.Data.UnitObj(i).Y) < 9999 Then
                        hqnr = i
                        usehq = 1
                    End If
                End If
            Loop
            If predefnrunit > -1 Then
                For sf = 0 To game.Data.UnitObj(predefnrunit).SFCount
                    sfnr = game.Data.UnitObj(predefnrunit).SFList(sf)
                    ' Type, people, experience, readiness, morale and move type come from the
                    ' template subformation. Only the quantity is scaled.
                    game.HandyFunctionsObj.AddTroops3(hqnr, game.Data.SFObj(sfnr).Type, game.Data.SFObj(sfnr).People, game.Data.SFObj(sfnr).Qty * multiplier, game.Data.SFObj(sfnr).Xp, game.Data.SFObj(sfnr).Rdn, 0, game.Data.SFObj(sfnr).Mor, -1, 0, 0, 0, game.Data.SFObj(sfnr).MoveType, 0)
                Next sf
            End If
        End If

    End Sub

    ''' <summary>
    ''' Adds card cardnr to the regime's action cards through AddActionCard.
    ''' </summary>
    Public Sub ExecGiveActionCard(ByVal cardnr As Integer, ByVal regimenr As Integer, ByVal val3 As Integer, ByVal val4 As Integer, ByVal datastring As String)

        game.Data.RegimeObj(regimenr).AddActionCard(cardnr)

    End Sub

    ''' <summary>
    ''' For each non-PreDef unit of regnr (all regimes when regnr is -1), one roll against chance
    ''' decides whether the unit is hit. A hit unit loses rdnloss percent of readiness on every
    ''' subformation of people pplnr (all people when pplnr is -1). The number of hit units with at
    ''' least one matching subformation goes to TempVar(999).
    ''' </summary>
    Public Sub ExecReadinessLoss(ByVal regnr As Integer, ByVal pplnr As Integer, ByVal rdnloss As Integer, ByVal chance As Integer, ByVal datastring As String)

        Dim unitnr As Integer
        Dim sf As Integer
        Dim sfnr As Integer
        Dim counter2 As Integer
        Dim count As Integer

        count = 0
        For unitnr = 0 To game.Data.UnitCounter
            If game.Data.UnitObj(unitnr).PreDef = -1 AndAlso (game.Data.UnitObj(unitnr).Regime = regnr Or regnr = -1) Then
                ' Rnd() * 100 <= chance means a chance of 100 always hits.
                If Rnd() * 100 <= chance Then
                    counter2 = 0
                    For sf = 0 To game.Data.UnitObj(unitnr).SFCount
                        sfnr = game.Data.UnitObj(unitnr).SFList(sf)
                        If game.Data.SFObj(sfnr).People = pplnr Or pplnr = -1 Then
                            With game.Data
                                ' The loss is rounded with CInt. For example, Rdn 80 with rdnloss
                                ' 25 gives 80 - 20 = 60. Rdn 50 gives 12.5, which CInt rounds to
                                ' 12, leaving 38.
                                .SFObj(sfnr).Rdn = .SFObj(sfnr).Rdn - CInt(game.Data.SFObj(sfnr).Rdn * (rdnloss / 100))
                            End With
                            counter2 = counter2 + 1
                        End If
                    Next sf
                    If counter2 > 0 Then count = count + 1
                End If
            End If
        Next unitnr

        game.Data.TempVar(999) = count

    End Sub

    ''' <summary>
    ''' Records card cardnr in the action card history with the current round. A regimenr of -1
    ''' records it for every regime.
    ''' </summary>
    Public Sub ExecAddHisActionCard(ByVal cardnr As Integer, ByVal regimenr As Integer, ByVal val3 As Integer, ByVal val4 As Integer, ByVal datastring As String)

        Dim i As Integer

        If regimenr = -1 Then
            For i = 0 To game.Data.RegimeCounter
                game.Data.RegimeObj(i).AddActionCardHistory(cardnr, game.Data.Round)
            Next i
        Else
            game.Data.RegimeObj(regimenr).AddActionCardHistory(cardnr, game.Data.Round)
        End If

    End Sub

End Class
