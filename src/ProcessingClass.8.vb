Imports VB = Microsoft.VisualBasic
Imports System.Math
Imports IrrKlang
Imports ICSharpCode.SharpZipLib
Imports ICSharpCode.SharpZipLib.BZip2
Imports ICSharpCode.SharpZipLib.Zip
Imports System.IO
Partial Public Class ProcessingClass

    ''' <summary>
    ''' Walks the path backwards from the target to the start, then replays it forwards until it
    ''' reaches the target, is blocked by a visible enemy, or hits a hex with a conquest card. It
    ''' then charges AP, fuel and readiness and sets entrenchment based on the hex where the unit
    ''' stopped. For an AI turn, a blocked step can end in a support battle whose result replaces
    ''' the movement result.
    ''' </summary>
    Public Function ExecuteMovement(ByVal unr As Integer, ByVal x1 As Integer, ByVal y1 As Integer, ByVal map1 As Integer, ByVal x2 As Integer, ByVal y2 As Integer, ByVal map2 As Integer) As OrderResult  'executes movement only, assumes everything has been checked
        Dim x As Integer
        Dim y As Integer
        Dim x3 As Integer
        Dim y3 As Integer
        Dim ShortestPath(250) As Coordinate
        Dim NCoord As Coordinate
        Dim i As Integer
        Dim j As Integer
        Dim m As Integer
        Dim m2 As Integer
        Dim MovCost As Integer
        Dim Message As String
        Dim l As Integer
        Dim GetOff As Boolean
        Dim h1 As Integer
        Dim h2 As Integer
        Dim h3 As Integer
        Dim Reg As Integer
        Dim sfn As Integer
        Dim EPloss As Single
        Dim Readinessloss As Integer
        Dim EntChange As Integer
        Dim u As Integer
        ' Per-map distance grid from the hexes the unit entered. 9999 means not reached, and 0
        ' marks an entered hex. The ring spread after the move uses it to decide which hexes go
        ' into CList.
        Dim MapMatrix(game.Data.MapCounter) As MapMatrix2
        ' Fuel cost per subformation, indexed by the subformation's position in SFList rather than
        ' by its SF number.
        Dim MovCostArray(0 To game.Data.UnitObj(unr).SFCount) As Integer

        ExecuteMovement = New OrderResult
        ExecuteMovement.OK = False

        ' Only x and y are compared here. The result is OK = False and no game state is touched.
        If x1 = x2 And y1 = y2 Then Exit Function
        ExecuteMovement.OK = True

        GetOff = False
        ' GetOff marks units that have air subformations but no land or navy ones. For them,
        ' history is written only when leaving the start hex and when arriving at the final
        ' target.
        If game.HandyFunctionsObj.HasUnitAirSF(unr, False, False, False) AndAlso Not game.HandyFunctionsObj.HasUnitlandSF(unr) AndAlso Not game.HandyFunctionsObj.HasUnitNavySF(unr) Then GetOff = True


        'find shortestpath
        For u = 0 To game.Data.MapCounter
            MapMatrix(u) = New MapMatrix2(game.Data.MapObj(u).MapWidth, game.Data.MapObj(u).MapHeight)
            For h1 = 0 To game.Data.MapObj(u).MapWidth
                For h2 = 0 To game.Data.MapObj(u).MapHeight
                    MapMatrix(u).Value(h1, h2) = 9999
                Next
            Next
        Next

        ' The walk begins at the target. ShortestPath(0) always holds the target, and each further
        ' slot holds the predecessor read from TempCameFrom.
        x = x2 : y = y2 : m = map2
        ShortestPath(0).x = x2 : ShortestPath(0).y = y2 : ShortestPath(0).map = map2

        'x, y now at taget
        j = 0
        Reg = game.Data.UnitObj(unr).Regime
        ' Example: for a path A to B to C, with A as the start, the slots become (0)=C, (1)=B,
        ' (2)=A, and j is 2 when the loop exits. The decrement below makes j 1, so the forward
        ' loop visits B and then C, and never re-enters the start hex.
        Do Until x = x1 And y = y1 And m = map1
            j += +1
            ' Paths longer than 249 steps stop here with OK = False, before any unit or hex has
            ' changed. ShortestPath only holds 251 entries.
            If j > 249 Then
                ExecuteMovement.OK = False
                Exit Function 'not found
            End If
            ShortestPath(j) = game.EditObj.TempCameFrom(m).Value(x, y)
            x = ShortestPath(j).x : y = ShortestPath(j).y : m = ShortestPath(j).map
        Loop
        j -= 1
        'shortest path found
        x3 = x1 : y3 = y1 : m2 = map1

        ' With RuleVar(814) = 1, only slot 0 (the target) is visited. The unit jumps straight
        ' there and captures nothing along the way.
        If game.Data.RuleVar(814) = 1 Then
            j = 0
        End If

        For i = j To 0 Step -1

            EntChange = 0
            ' A hex is entered if it holds no visible enemy units, or if the unit has air but no
            ' navy subformations. Otherwise the Else branch ends the move at the previous hex.
            If game.HandyFunctionsObj.VisibleEnemyUnitsInHex(ShortestPath(i).x, ShortestPath(i).y, ShortestPath(i).map, Reg, True, True, False) = False Or (game.HandyFunctionsObj.HasUnitAirSF(unr, False, False, False) And game.HandyFunctionsObj.HasUnitNavySF(unr) = False) Then

                ' h1 keeps the hex owner from before any capture. It is not reassigned before the
                ' conquest-card check further down.
                h1 = game.Data.MapObj(ShortestPath(i).map).HexObj(ShortestPath(i).x, ShortestPath(i).y).Regime
                'determining if a hostile regime is entered
                If game.HandyFunctionsObj.HasUnitAirSF(unr, False, False, False) = False AndAlso game.HandyFunctionsObj.HasUnitNavySF(unr) = False Then
                    If game.Data.MapObj(ShortestPath(i).map).HexObj(ShortestPath(i).x, ShortestPath(i).y).Regime <> game.Data.Turn Then
                        h3 = 0
                        If game.Data.MapObj(ShortestPath(i).map).HexObj(ShortestPath(i).x, ShortestPath(i).y).Regime = -1 Then
                            h3 = 1
                        ElseIf game.Data.RegimeObj(Reg).RegimeRel(game.Data.MapObj(ShortestPath(i).map).HexObj(ShortestPath(i).x, ShortestPath(i).y).Regime) = 0 Then
                            h3 = 1
                        End If
                        ' A capture happens when the hex is unowned (-1) or the mover's regime has
                        ' relation 0 with its owner.
                        If h3 = 1 Then
                            'occupied!
                            If game.Data.RuleVar(840) = 1 And game.Data.MapObj(ShortestPath(i).map).HexObj(ShortestPath(i).x, ShortestPath(i).y).OrigOwner > -1 And game.HandyFunctionsObj.IsAlliedOrSelf(game.Data.UnitObj(unr).Regime, game.Data.MapObj(ShortestPath(i).map).HexObj(ShortestPath(i).x, ShortestPath(i).y).OrigOwner, False) Then
                                game.Data.MapObj(ShortestPath(i).map).HexObj(ShortestPath(i).x, ShortestPath(i).y).LastReg(game.Data.MapObj(ShortestPath(i).map).HexObj(ShortestPath(i).x, ShortestPath(i).y).Regime) = game.Data.MapObj(ShortestPath(i).map).HexObj(ShortestPath(i).x, ShortestPath(i).y).OrigOwner
                                game.Data.MapObj(ShortestPath(i).map).HexObj(ShortestPath(i).x, ShortestPath(i).y).Regime = game.Data.MapObj(ShortestPath(i).map).HexObj(ShortestPath(i).x, ShortestPath(i).y).OrigOwner
                            ElseIf game.Data.RegimeObj(game.Data.Turn).UberRegime > -1 Then
                                game.Data.MapObj(ShortestPath(i).map).HexObj(ShortestPath(i).x, ShortestPath(i).y).Regime = game.Data.RegimeObj(game.Data.Turn).UberRegime
                            Else
                                game.Data.MapObj(ShortestPath(i).map).HexObj(ShortestPath(i).x, ShortestPath(i).y).Regime = game.Data.Turn
                            End If
                            ' A captured location loses its HQ and all four production slots. If
                            ' its type has AutoProd, slot 0 is restored at 100% and upgraded, and
                            ' the production forecast is then recomputed.
                            If game.Data.MapObj(ShortestPath(i).map).HexObj(ShortestPath(i).x, ShortestPath(i).y).Location > -1 Then
                                game.Data.LocObj(game.Data.MapObj(ShortestPath(i).map).HexObj(ShortestPath(i).x, ShortestPath(i).y).Location).HQ = -1
                                For l = 0 To 3
                                    game.Data.LocObj(game.Data.MapObj(ShortestPath(i).map).HexObj(ShortestPath(i).x, ShortestPath(i).y).Location).Production(l) = -1
                                    game.Data.LocObj(game.Data.MapObj(ShortestPath(i).map).HexObj(ShortestPath(i).x, ShortestPath(i).y).Location).ProdPercent(l) = 0
                                    game.Data.LocObj(game.Data.MapObj(ShortestPath(i).map).HexObj(ShortestPath(i).x, ShortestPath(i).y).Location).ProdPointRemainder(l) = 0
                                Next l
                                If game.Data.LocTypeObj(game.Data.LocObj(game.Data.MapObj(ShortestPath(i).map).HexObj(ShortestPath(i).x, ShortestPath(i).y).Location).Type).AutoProd > -1 Then
                                    game.Data.LocObj(game.Data.MapObj(ShortestPath(i).map).HexObj(ShortestPath(i).x, ShortestPath(i).y).Location).Production(0) = game.Data.LocTypeObj(game.Data.LocObj(game.Data.MapObj(ShortestPath(i).map).HexObj(ShortestPath(i).x, ShortestPath(i).y).Location).Type).AutoProd
                                    game.Data.LocObj(game.Data.MapObj(ShortestPath(i).map).HexObj(ShortestPath(i).x, ShortestPath(i).y).Location).ProdPercent(0) = 100
                                    game.HandyFunctionsObj.UpgradeProduction(game.Data.MapObj(ShortestPath(i).map).HexObj(ShortestPath(i).x, ShortestPath(i).y).Location)
                                End If
                                LocationProductionPrognosis()
                            End If
                        End If
                        EntChange = 1
                    End If
                End If
                ' The cost is asked for this single step, from the previous hex to this one. It is
                ' added once per hex entered, and MovCostArray is used only for the fuel charge.
                ' For the second theater type, MovCost /= 2 goes through a Double and back to
                ' Integer, so 7 becomes 3.5 and then 4.
                For l = 0 To game.Data.UnitObj(unr).SFCount
                    h2 = game.Data.SFObj(game.Data.UnitObj(unr).SFList(l)).Type
                    MovCost = game.HandyFunctionsObj.MoveApCostPreview2(game.Data.Turn, game.Data.SFTypeObj(h2).MoveType, game.Data.SFTypeObj(h2).Theater, x3, y3, m2, ShortestPath(i).x, ShortestPath(i).y, ShortestPath(i).map, False, False, False, False, False, False, False, False, False, game.Data.SFTypeObj(h2).MoveRedux, False, False, False, False, -1, 0, -1, 0, 0)
                    If game.Data.SFTypeObj(h2).Theater = 2 Then MovCost /= 2
                    MovCostArray(l) += MovCost
                Next

                ' The unit is taken off its previous hex before it is added to the new one, so it
                ' never sits in two hex lists at the same time. StepNr advances once per step so
                ' each history entry gets its own step number.
                game.Data.MapObj(m2).HexObj(x3, y3).RemoveUnitFromList(unr)
                game.Data.StepNr += 1
                Message = game.Data.UnitObj(unr).Name & " Moves..."

                If GetOff = False Or (x3 = x1 And y3 = y1 And m2 = map1) Then
                    game.HandyFunctionsObj.HistoryAddHex(x3, y3, m2, Reg, 2, 0, unr, Nothing, -1, Message, -1)
                End If

                game.Data.MapObj(ShortestPath(i).map).HexObj(ShortestPath(i).x, ShortestPath(i).y).AddUnitToList(unr)
                game.Data.UnitObj(unr).X = ShortestPath(i).x : game.Data.UnitObj(unr).Y = ShortestPath(i).y : game.Data.UnitObj(unr).Map = ShortestPath(i).map

                ' Moves recon and ZOC from the hex just left to the hex just entered.
                game.HandyFunctionsObj.SetHexReconAndZOCUnitMoves(x3, y3, m2, ShortestPath(i).x, ShortestPath(i).y, ShortestPath(i).map, game.Data.UnitObj(unr).Regime, unr, True, True, True)

                If GetOff = False Or (ShortestPath(i).x = x2 And ShortestPath(i).y = y2 And ShortestPath(i).map = map2) Then
                    game.HandyFunctionsObj.HistoryAddHex(ShortestPath(i).x, ShortestPath(i).y, ShortestPath(i).map, Reg, 2, EntChange, unr, Nothing, -1, Message, -1)
                End If

                x3 = ShortestPath(i).x : y3 = ShortestPath(i).y : m2 = ShortestPath(i).map
                ' Seeds the ring spread below with distance 0 at each hex entered.
                MapMatrix(m2).Value(x3, y3) = 0
                ExecuteMovement.CList.AddCoord(x3, y3, m2)
                ' A conquest card stops the move on this hex. If the turn regime is AI, the
                ' card is played at once; otherwise it is queued in DoCardSlot. x2, y2 and map2
                ' are then moved to this hex so the AP charge and entrenchment below use it.
                If game.Data.MapObj(m2).HexObj(x3, y3).CardUponConquest > -1 Then
                    game.EditObj.AreaX = x3 : game.EditObj.AreaY = y3 : game.EditObj.AreaMap = m2
                    If game.Data.RegimeObj(game.Data.Turn).AI = True Then
                        PlayCard(game.Data.MapObj(m2).HexObj(x3, y3).CardUponConquest)
                    Else
                        game.EditObj.DoCardSlot = game.Data.MapObj(m2).HexObj(x3, y3).CardUponConquest
                    End If

                    x2 = x3 : y2 = y3 : map2 = m2
                    Exit For
                End If
            Else
                ' The move is blocked. The stop hex becomes the last hex actually occupied: the
                ' start hex if the very first step was blocked, otherwise the previous path slot
                ' (i + 1).
                If i = j Then
                    x2 = x1 : y2 = y1 : map2 = map1
                Else
                    x2 = ShortestPath(i + 1).x : y2 = ShortestPath(i + 1).y : map2 = ShortestPath(i + 1).map
                End If

                ' A second check, with the second flag False. If it reports enemies, the move ends
                ' with no battle and no recon change.
                If game.HandyFunctionsObj.VisibleEnemyUnitsInHex(ShortestPath(i).x, ShortestPath(i).y, ShortestPath(i).map, Reg, False, True, False) = True Then Exit For
                ' With RuleVar(326) = 0, running into enemies on a sea hex adds 25 to the shared
                ' TempValue at the stop hex. This raises the AP and readiness charged below. In
                ' all other cases the blocked hex is recorded as a battle position.
                If game.Data.LandscapeTypeObj(game.Data.MapObj(ShortestPath(i).map).HexObj(ShortestPath(i).x, ShortestPath(i).y).LandscapeType).IsSea = True And game.Data.RuleVar(326) = 0 Then
                    With game.EditObj
                        .TempValue(map2).Value(x2, y2) += 25
                    End With
                Else
                    ExecuteMovement.BattleUnit = unr : ExecuteMovement.BattleX = ShortestPath(i).x : ExecuteMovement.BattleY = ShortestPath(i).y : ExecuteMovement.BattleMap = ShortestPath(i).map
                End If

                'giving recon values
                game.Data.MapObj(ShortestPath(i).map).HexObj(ShortestPath(i).x, ShortestPath(i).y).MaxRecon = 999
                ' After MaxRecon is set to 999 on the blocking hex, every other regime allied to
                ' the turn regime has its ReconPts raised to that value. The turn regime's own
                ' ReconPts are not changed here.
                For h3 = 0 To game.Data.RegimeCounter
                    If h3 <> game.Data.Turn AndAlso game.HandyFunctionsObj.IsAlliedOrSelf(h3, game.Data.Turn, True) = True Then
                        If game.Data.MapObj(ShortestPath(i).map).HexObj(ShortestPath(i).x, ShortestPath(i).y).MaxRecon > game.Data.MapObj(ShortestPath(i).map).HexObj(ShortestPath(i).x, ShortestPath(i).y).ReconPts(h3) Then
                            game.Data.MapObj(ShortestPath(i).map).HexObj(ShortestPath(i).x, ShortestPath(i).y).ReconPts(h3) = game.Data.MapObj(ShortestPath(i).map).HexObj(ShortestPath(i).x, ShortestPath(i).y).MaxRecon
                        End If
                    End If
                Next

                Exit For
            End If
        Next

        ' DidMove is set even when the first step was blocked and the unit stayed put.
        game.Data.UnitObj(unr).DidMove = True

        If game.Data.UnitObj(unr).SFCount > -1 Then
            For h1 = 0 To game.Data.UnitObj(unr).SFCount
                sfn = game.Data.UnitObj(unr).SFList(h1)
                h2 = game.Data.SFObj(sfn).Type
                h3 = 1
                ' A subformation of the second theater type in a unit that also has navy
                ' subformations is treated as carried. It pays no AP, fuel or readiness, but its
                ' entrenchment below is still set.
                If game.Data.SFTypeObj(h2).Theater = 2 AndAlso game.HandyFunctionsObj.HasUnitNavySF(unr) = True Then
                    h3 = 0
                End If

                If h3 = 1 Then
                    ' Under RuleVar(321) = 1, subformations of human regimes lose all EP when they
                    ' move.
                    If game.Data.RuleVar(321) = 1 And game.Data.RegimeObj(game.Data.UnitObj(unr).Regime).AI = False Then
                        game.Data.SFObj(sfn).EP = 0
                    End If
                    ' AP is charged from the pathfinder's TempValue for the stop hex, not from
                    ' MovCostArray. Negative results are clamped to 0 further down.
                    game.Data.SFObj(sfn).Ap -= game.EditObj.TempValue(map2).Value(x2, y2)
                    MovCost = MovCostArray(h1)
                    If game.Data.SFTypeObj(h2).FuelForMove > 0 And game.Data.SFTypeObj(h2).FuelRegimeVar > -1 Then
                        ' Fuel equals FuelForMove times MovCost/10, with FuelForMove as the
                        ' minimum, times Qty. Example: FuelForMove 2, MovCost 35, Qty 10 gives 7 ×
                        ' 10 = 70. If the regime slot holds less than that, nothing is deducted
                        ' and the move still stands.
                        m = CInt(game.Data.SFTypeObj(h2).FuelForMove * (MovCost / 10))
                        If game.Data.SFTypeObj(h2).FuelForMove > m Then m = game.Data.SFTypeObj(h2).FuelForMove
                        m *= game.Data.SFObj(sfn).Qty
                        If game.Data.RegimeObj(game.Data.UnitObj(unr).Regime).RegimeSlot(game.Data.SFTypeObj(h2).FuelRegimeVar) >= m Then
                            game.Data.RegimeObj(game.Data.UnitObj(unr).Regime).RegimeSlot(game.Data.SFTypeObj(h2).FuelRegimeVar) -= m
                            game.Data.RegimeObj(game.Data.UnitObj(unr).Regime).TempRegimeSlotPredict(game.Data.SFTypeObj(h2).FuelRegimeVar) -= m
                            game.Data.UnitObj(unr).FuelUsedMove += m
                        End If
                    End If

                    ' some readiness loss by movement fractional deduction should be allowed
                    EPloss = CSng(game.Data.SFTypeObj(game.Data.SFObj(sfn).Type).ReadinessLoss * (game.EditObj.TempValue(map2).Value(x2, y2) / 100))

                    ' The whole part of the loss is always taken, and the fraction becomes a
                    ' chance of one more point. Example: ReadinessLoss 3 and TempValue 50 give
                    ' 1.5, so 1 point is sure and a second point is lost with probability 0.5.
                    Readinessloss = CInt(Int(EPloss))
                    EPloss -= Readinessloss

                    If EPloss > 0 AndAlso Rnd() < EPloss Then Readinessloss += 1
                    game.Data.SFObj(sfn).Rdn -= Readinessloss

                    ' Readiness never drops below RuleVar(60) as a result of movement.
                    If game.Data.SFObj(sfn).Rdn < game.Data.RuleVar(60) Then
                        game.Data.SFObj(sfn).Rdn = game.Data.RuleVar(60)
                    End If
                    If game.Data.SFObj(sfn).Ap < 0 Then
                        game.Data.SFObj(sfn).Ap = 0
                    End If
                End If

                ' Entrenchment is only reset when the stop hex differs from the start hex and its
                ' TempValue is not negative. It becomes the landscape DefBonus for the
                ' subformation's unit group, plus the bonus of the location's picture landscape if
                ' there is one. Example: 10 + 20 = 30.
                If game.EditObj.TempValue(map2).Value(x2, y2) >= 0 And (x2 <> x1 Or y2 <> y1 Or map2 <> map1) Then
                    l = game.Data.MapObj(map2).HexObj(x2, y2).LandscapeType
                    EntChange = game.Data.LandscapeTypeObj(l).DefBonus(game.Data.SFTypeObj(h2).UnitGroup)
                    'Location defense bonus
                    If game.Data.MapObj(map2).HexObj(x2, y2).Location > -1 Then
                        If game.Data.LocTypeObj(game.Data.LocObj(game.Data.MapObj(map2).HexObj(x2, y2).Location).Type).PictureLT > -1 Then
                            EntChange += game.Data.LandscapeTypeObj(game.Data.LocTypeObj(game.Data.LocObj(game.Data.MapObj(map2).HexObj(x2, y2).Location).Type).PictureLT).DefBonus(game.Data.SFTypeObj(h2).UnitGroup)
                        End If
                    End If
                    game.Data.SFObj(sfn).CurrentEntrench = EntChange
                End If

            Next
        End If

        ' FreeCombat is cleared, then the spread runs. Passes l = 0 to 3 give each neighbour of a
        ' distance-l hex the distance l + 1, so CList gains every hex within 4 of an entered hex.
        ' Ascending l makes one full-map scan per ring enough. Pass 4 adds the hexes not reached
        ' that still have a TempValue below 9999 or any TempAttack direction set.
        game.Data.UnitObj(unr).FreeCombatX = -1 : game.Data.UnitObj(unr).FreeCombatY = -1 : game.Data.UnitObj(unr).FreeCombatMap = -1 : For l = 0 To 4
            For u = 0 To game.Data.MapCounter
                For h1 = 0 To game.Data.MapObj(u).MapWidth
                    For h2 = 0 To game.Data.MapObj(u).MapHeight
                        If l < 4 Then
                            If l = MapMatrix(u).Value(h1, h2) Then
                                For m = 1 To 6
                                    NCoord = game.HandyFunctionsObj.HexNeighbour(h1, h2, u, m)
                                    If NCoord.onmap = True Then
                                        If l + 1 < MapMatrix(NCoord.map).Value(NCoord.x, NCoord.y) Then
                                            MapMatrix(NCoord.map).Value(NCoord.x, NCoord.y) = l + 1
                                            ExecuteMovement.CList.AddCoord(NCoord.x, NCoord.y, NCoord.map)
                                        End If
                                    End If
                                Next m
                            End If
                        Else
                            If MapMatrix(u).Value(h1, h2) = 9999 Then
                                h3 = 0
                                If game.EditObj.TempValue(u).Value(h1, h2) < 9999 Then h3 = 1
                                For m = 0 To 5
                                    If game.EditObj.TempAttack(u).Value(h1, h2, m) = True Then h3 = 1
                                Next
                                If h3 = 1 Then ExecuteMovement.CList.AddCoord(h1, h2, u)
                            End If
                        End If
                    Next
                Next
            Next
        Next

        'assess movement even
        If ExecuteMovement.BattleUnit > -1 And game.Data.RegimeObj(game.Data.Turn).AI Then
            'auto tmovementsupport combat
            game.TempCombat = New CombatClass(game)
            ' Only for AI turns with a recorded battle hex. The battle is built with the moving
            ' unit as the only attacker, and what Init returns replaces this function's result, so
            ' the movement's CList and flags are lost.
            Dim TempCoord As New Coordinate
            TempCoord.x = ExecuteMovement.BattleX : TempCoord.y = ExecuteMovement.BattleY : TempCoord.map = ExecuteMovement.BattleMap
            game.EditObj.TempUnitList = New UnitList
            game.EditObj.TempUnitList.add(ExecuteMovement.BattleUnit, -1)
            ExecuteMovement = game.TempCombat.Init(TempCoord, 1, game.EditObj.TempUnitList, 1)
            game.TempCombat.DoBattle()
            game.TempCombat.EndBattle()
            game.TempCombat = Nothing
        End If

        ' Readiness caps are applied only after all movement charges.
        game.ProcessingObj.MaxReadinessRule(unr)

        If game.Data.RuleVar(843) > 0 Then game.EventRelatedObj.DoCheckSpecificEvent(CInt(game.Data.RuleVar(843)), -1, -1, -1, -1, -1, -1, -1, -1)
    End Function

    ''' <summary>
    ''' Runs only when RuleVar(817) is not 1. For each non-predefined historical unit of the turn
    ''' regime, each deck card is drawn by its own percentage roll, skipping cards already in hand.
    ''' </summary>
    Public Function DoDeckCards()
        If game.Data.RuleVar(817) = 1 Then Exit Function 'use Hand Cards = 1
        Dim i As Integer
        Dim j As Integer
        Dim m As Integer
        Dim n As Integer
        Dim dc As Integer
        Dim dcch As Integer
        Dim exists As Integer
        For i = 0 To game.Data.UnitCounter
            If game.Data.UnitObj(i).Historical > -1 Then
                If game.Data.UnitObj(i).Regime = game.Data.Turn And game.Data.UnitObj(i).PreDef = -1 Then
                    m = game.Data.UnitObj(i).Historical
                    If game.Data.HistoricalUnitObj(m).DeckCardCounter > -1 Then
                        For j = 0 To game.Data.HistoricalUnitObj(m).DeckCardCounter
                            ' HandCardCounter is the last hand index, -1 when empty. The check
                            ' runs before each card, so a hand with two cards (counter 1) can
                            ' still draw to three.
                            If game.Data.HistoricalUnitObj(m).HandCardCounter <= 1 Then 'we allow the draw of a card only if there are 2 or less in hand
                                dc = game.Data.HistoricalUnitObj(m).DeckCard(j)
                                dcch = game.Data.HistoricalUnitObj(m).DeckChance(j)
                                ' Int(Rnd() * 100) + 1 gives 1 to 100, so DeckChance 30 succeeds
                                ' on 30 of the 100 outcomes, 0 never succeeds and 100 always does.
                                If Int(Rnd() * 100) + 1 <= dcch Then
                                    exists = 1
                                    For n = 0 To game.Data.HistoricalUnitObj(m).HandCardCounter
                                        If game.Data.HistoricalUnitObj(m).HandCard(n) = dc Then exists = 0
                                    Next n
                                    If game.Data.HistoricalUnitObj(m).HandCardCounter > 4 Then exists = 0
                                    If exists = 1 Then
                                        game.Data.HistoricalUnitObj(m).HandCardCounter += 1
                                        ' The hand array grows by one slot per drawn card, with
                                        ' ReDim Preserve keeping the earlier cards.
                                        ReDim Preserve game.Data.HistoricalUnitObj(m).HandCard(game.Data.HistoricalUnitObj(m).HandCardCounter)
                                        game.Data.HistoricalUnitObj(m).HandCard(game.Data.HistoricalUnitObj(m).HandCardCounter) = dc
                                    End If
                                End If
                            End If
                        Next j
                    End If
                End If
            End If
        Next i
    End Function


    ''' <summary>
    ''' Uses the same RuleVar(817) gate and unit filter as DoDeckCards. Each auto event of a unit
    ''' fires on its own 1 to 100 roll against AutoChance, with the unit's index passed as the
    ''' fourth event argument.
    ''' </summary>
    Public Function DoAutoEvents()
        If game.Data.RuleVar(817) = 1 Then Exit Function 'use Hand Cards = 1
        Dim i As Integer
        Dim j As Integer
        Dim m As Integer
        Dim n As Integer
        Dim npartcontload As Integer
        For i = 0 To game.Data.UnitCounter
            If game.Data.UnitObj(i).Historical > -1 Then
                If game.Data.UnitObj(i).Regime = game.Data.Turn And game.Data.UnitObj(i).PreDef = -1 Then
                    m = game.Data.UnitObj(i).Historical
                    If game.Data.HistoricalUnitObj(m).AutoEventCounter > -1 Then
                        For j = 0 To game.Data.HistoricalUnitObj(m).AutoEventCounter
                            n = game.Data.HistoricalUnitObj(m).AutoEvent(j)
                            npartcontload = game.Data.HistoricalUnitObj(m).AutoChance(j)
                            If Int(Rnd() * 100) + 1 <= npartcontload Then
                                game.EventRelatedObj.DoCheckSpecificEvent(n, -1, -1, i, -1, -1, -1, -1, -1)
                            End If
                        Next j
                    End If
                End If
            End If
        Next i
    End Function


    ''' <summary>
    ''' Moves a unit straight to another hex with no path, cost, capture, history, recon or ZOC
    ''' update. Only x and y are compared for the same-hex exit, and the Integer result is left at
    ''' 0.
    ''' </summary>
    Public Function EditorMovement(ByVal unr As Integer, ByVal x1 As Integer, ByVal y1 As Integer, ByVal map1 As Integer, ByVal x2 As Integer, ByVal y2 As Integer, ByVal map2 As Integer) As Integer  'executes movement only, assumes everything has been checked
        If x1 = x2 And y1 = y2 Then Exit Function

        game.Data.MapObj(map1).HexObj(x1, y1).RemoveUnitFromList(unr)
        game.Data.MapObj(map2).HexObj(x2, y2).AddUnitToList(unr)
        game.Data.UnitObj(unr).X = x2 : game.Data.UnitObj(unr).Y = y2 : game.Data.UnitObj(unr).Map = map2
    End Function

    ''' <summary>
    ''' Puts a unit aboard a carrier with no checks. The unit leaves its hex, its X and Y become -1
    ''' (Map is kept), and every subformation loses its AP, EP and entrenchment.
    ''' </summary>
    Public Function LoadUnit(ByVal Unr As Integer, ByVal OnUnr As Integer) As OrderResult
        Dim i As Integer
        Dim sfn As Integer
        LoadUnit = New OrderResult
        If game.Data.Turn > -1 Then
            ' With a current turn, recon and ZOC are withdrawn from the hex being left; the -1
            ' target means there is no hex to move them to.
            game.HandyFunctionsObj.SetHexReconAndZOCUnitMoves(game.Data.UnitObj(Unr).X, game.Data.UnitObj(Unr).Y, game.Data.UnitObj(Unr).Map, -1, -1, -1, game.Data.Turn, Unr, True, False, True)
        End If

        game.Data.MapObj(game.Data.UnitObj(Unr).Map).HexObj(game.Data.UnitObj(Unr).X, game.Data.UnitObj(Unr).Y).RemoveUnitFromList(Unr)
        game.Data.UnitObj(Unr).X = -1 : game.Data.UnitObj(Unr).Y = -1
        game.Data.UnitObj(OnUnr).AddPassegner(Unr)
        game.Data.UnitObj(Unr).OnBoard = OnUnr
        LoadUnit.OK = True
        If game.Data.UnitObj(Unr).SFCount > -1 Then
            For i = 0 To game.Data.UnitObj(Unr).SFCount
                sfn = game.Data.UnitObj(Unr).SFList(i)
                game.Data.SFObj(sfn).Ap = 0
                game.Data.SFObj(sfn).CurrentEntrench = 0
                game.Data.SFObj(sfn).EP = 0
            Next
        End If
        If game.Data.RuleVar(843) > 0 Then game.EventRelatedObj.DoCheckSpecificEvent(CInt(game.Data.RuleVar(843)), -1, -1, -1, -1, -1, -1, -1, -1)

    End Function

    ''' <summary>
    ''' Puts a carried unit on a hex. An empty hostile hex is captured first. A hostile hex that
    ''' holds units sets ConqueredEnemy to 1, which skips history, entrenchment, conquest cards and
    ''' the ZOC sweep, but the unit is still placed there.
    ''' </summary>
    Public Function unLoadUnit(ByVal Unr As Integer, ByVal OnUnr As Integer, ByVal x As Integer, ByVal y As Integer, ByVal map As Integer) As OrderResult
        Dim j As Integer
        Dim l As Integer
        Dim u As Integer
        Dim v As Integer
        Dim m As Integer
        Dim Message As String
        Dim sfn As Integer
        Dim ConqueredEnemy As Integer
        unLoadUnit = New OrderResult
        game.EditObj.SFSelected = -1

        ConqueredEnemy = 0
        If game.Data.MapObj(map).HexObj(x, y).Regime <> game.Data.UnitObj(Unr).Regime AndAlso game.HandyFunctionsObj.IsAlliedOrSelf(game.Data.UnitObj(Unr).Regime, game.Data.MapObj(map).HexObj(x, y).Regime, False) = False Then
            ' UnitCounter is the last list index, so a value below 0 means nobody is in the hex.
            If game.Data.MapObj(map).HexObj(x, y).UnitCounter < 0 Then
                'occupied!
                If game.Data.RuleVar(840) = 1 And game.Data.MapObj(map).HexObj(x, y).OrigOwner > -1 And game.HandyFunctionsObj.IsAlliedOrSelf(game.Data.UnitObj(Unr).Regime, game.Data.MapObj(map).HexObj(x, y).OrigOwner, False) Then
                    game.Data.MapObj(map).HexObj(x, y).LastReg(game.Data.MapObj(map).HexObj(x, y).Regime) = game.Data.MapObj(map).HexObj(x, y).OrigOwner
                    game.Data.MapObj(map).HexObj(x, y).Regime = game.Data.MapObj(map).HexObj(x, y).OrigOwner
                ElseIf game.Data.RegimeObj(game.Data.UnitObj(Unr).Regime).UberRegime > -1 Then
                    game.Data.MapObj(map).HexObj(x, y).Regime = game.Data.RegimeObj(game.Data.UnitObj(Unr).Regime).UberRegime
                Else
                    game.Data.MapObj(map).HexObj(x, y).Regime = game.Data.UnitObj(Unr).Regime
                End If
                ' Unlike ExecuteMovement, the captured location here gets no AutoProd restore and
                ' no production forecast.
                If game.Data.MapObj(map).HexObj(x, y).Location > -1 Then
                    game.Data.LocObj(game.Data.MapObj(map).HexObj(x, y).Location).HQ = -1
                    For j = 0 To 3
                        game.Data.LocObj(game.Data.MapObj(map).HexObj(x, y).Location).Production(j) = -1
                        game.Data.LocObj(game.Data.MapObj(map).HexObj(x, y).Location).ProdPercent(j) = 0
                        game.Data.LocObj(game.Data.MapObj(map).HexObj(x, y).Location).ProdPointRemainder(j) = 0
                    Next j
                End If
            Else
                ConqueredEnemy = 1
            End If
        End If
        game.Data.MapObj(map).HexObj(x, y).AddUnitToList(Unr)
        game.Data.UnitObj(OnUnr).RemovePassenger(Unr)
        game.Data.UnitObj(Unr).X = x : game.Data.UnitObj(Unr).Y = y : game.Data.UnitObj(Unr).Map = map
        game.Data.UnitObj(Unr).OnBoard = -1

        ' All subformations lose their AP and EP on landing, whatever the hex.
        For j = 0 To game.Data.UnitObj(Unr).SFCount
            game.Data.SFObj(game.Data.UnitObj(Unr).SFList(j)).Ap = 0
            game.Data.SFObj(game.Data.UnitObj(Unr).SFList(j)).EP = 0
        Next

        If ConqueredEnemy = 0 Then
            game.Data.StepNr += 1
            Message = game.Data.UnitObj(Unr).Name & " disembarks..."
            For l = 0 To game.Data.UnitObj(Unr).SFCount

                sfn = game.Data.UnitObj(Unr).SFList(l)
                ' Entrenchment starts at the hex's minimum for the subformation's unit group.
                game.Data.SFObj(sfn).CurrentEntrench = game.HandyFunctionsObj.GetMinimumEntrench(x, y, map, game.Data.SFTypeObj(game.Data.SFObj(sfn).Type).UnitGroup)
            Next
            game.HandyFunctionsObj.HistoryAddHex(x, y, map, game.Data.UnitObj(Unr).Regime, -1, -1, -1, Nothing, -1, Message, -1)
            If game.Data.MapObj(map).HexObj(x, y).CardUponConquest > -1 Then
                game.EditObj.AreaX = x : game.EditObj.AreaY = y : game.EditObj.AreaMap = map
                ' Here the turn regime's AI flag decides whether the card is played now or queued
                ' in DoCardSlot.
                If game.Data.RegimeObj(game.Data.Turn).AI = True Then
                    PlayCard(game.Data.MapObj(map).HexObj(x, y).CardUponConquest)
                Else
                    game.EditObj.DoCardSlot = game.Data.MapObj(map).HexObj(x, y).CardUponConquest
                End If
            End If
        End If

        ' Recon and ZOC around the landing hex are set even when the hex held enemies.
        game.HandyFunctionsObj.SetOnlyReconAround(x, y, map, game.Data.UnitObj(Unr).Regime, Unr)
        game.HandyFunctionsObj.SetOnlyZOCAround(x, y, map, game.Data.UnitObj(Unr).Regime, Unr)

        ' After a normal landing, DoZOCConquest is run for the turn regime on every hex of every
        ' map.
        If game.Data.Turn > -1 AndAlso ConqueredEnemy = 0 Then
            For m = 0 To game.Data.MapCounter
                For v = 0 To game.Data.MapObj(m).MapWidth
                    For u = 0 To game.Data.MapObj(m).MapHeight
                        game.HandyFunctionsObj.DoZOCConquest(v, u, m, game.Data.Turn)
                    Next u
                Next v
            Next m
        End If


        If game.Data.RuleVar(843) > 0 Then game.EventRelatedObj.DoCheckSpecificEvent(CInt(game.Data.RuleVar(843)), -1, -1, -1, -1, -1, -1, -1, -1)

        unLoadUnit.OK = True
    End Function
End Class
