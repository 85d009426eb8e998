Option Strict Off
Option Explicit On

Imports VB = Microsoft.VisualBasic
Partial Public Class NewAIClass

    ''' <summary>
    ''' Carries out the open attack markers in three passes, air first, then artillery, then land,
    ''' and returns True if at least one battle was fought. Each pass scores the target with its
    ''' matching GetScoreFor function, gathers participants into a fresh game.EditObj.TempUnitList,
    ''' fights through game.TempCombat and then closes every marker with the same target. Because
    ''' air and artillery run first, the land pass scores its targets only after those battles have
    ''' ended.
    ''' </summary>
    Public Function MaybeeExecuteAttackMarkers() As Boolean
        ' ive changed things here so that attacks are only considered if enough points exist

        Dim AnyAttacks As Boolean
        AnyAttacks = False

        Dim i As Integer
        Dim j As Integer
        Dim TempCoor As Coordinate
        Dim tScore As Integer
        Dim tstr As String
        Dim tempgroup As Integer
        Dim tpnt As Integer


        For i = 0 To AirMarkerList.Counter
            ' Only open markers whose Data3 is above -1 are scored; others are skipped.
            If AirMarkerList.Weight(i) = 1 And AirMarkerList.Data3(i) > -1 Then
                tScore = GetScoreForAirAttack(AirMarkerList.Data3(i), AirMarkerList.Data4(i), False, True)
                If tScore > 0 Then
                    ' A new combat object is made for every strike and released once the battle
                    ' ends, so nothing carries over between battles.
                    game.TempCombat = New CombatClass(game)

                    TempCoor.x = AirMarkerList.Data3(i)
                    TempCoor.y = AirMarkerList.Data4(i)

                    game.EditObj.TempUnitList = New UnitList

                    ' JoinUnitsAirAttack fills the shared list that both the participant log and
                    ' the combat read.
                    JoinUnitsAirAttack(TempCoor.x, TempCoor.y, game.EditObj.TempUnitList)
                    AddLog("AIR ATTACK ON " + Str(TempCoor.x) + "," + Str(TempCoor.y) + " with points score = " + Str(tScore))


                    tstr = "PARTICIPANTS: "
                    For j = 0 To game.EditObj.TempUnitList.counter
                        If j > 0 Then
                            tstr = tstr + ", "
                        End If
                        tstr = tstr + game.Data.UnitObj(game.EditObj.TempUnitList.unr(j)).Name
                    Next
                    AddLog(tstr)

                    
                    ' The air strike passes ROLETACTICALBOMBER's value as the combat kind, while
                    ' the land pass below passes 2.
                    game.TempCombat.Init(TempCoor, 1, game.EditObj.TempUnitList, ROLETACTICALBOMBER)
                    game.TempCombat.DoBattle()
                    game.TempCombat.EndBattle()

                    AnyAttacks = True
                    game.TempCombat = Nothing

                    'Mark that others same attack should not be executed
                    MakeTempMovementTypes()
                    ' Starting at i is enough because earlier entries were already handled.
                    ' Setting Weight to 0 keeps a second marker on the same hex from launching
                    ' another strike in this call, and MakeTempMovementTypes is rerun after each
                    ' battle before any later scoring.
                    For j = i To AirMarkerList.Counter
                        If AirMarkerList.Data3(j) = AirMarkerList.Data3(i) And AirMarkerList.Data4(j) = AirMarkerList.Data4(i) Then
                            AirMarkerList.Weight(j) = 0
                        End If
                    Next j

                End If
            End If
        Next

        For i = 0 To ArtMarkerList.Counter
            If ArtMarkerList.Weight(i) = 1 Then
                ' Artillery markers need only Weight 1; there is no Data3 check as in the air
                ' pass.
                tScore = GetScoreForArtAttack(ArtMarkerList.Data3(i), ArtMarkerList.Data4(i), False, True)
                If tScore > 0 Then
                    game.TempCombat = New CombatClass(game)

                    TempCoor.x = ArtMarkerList.Data3(i)
                    TempCoor.y = ArtMarkerList.Data4(i)

                    game.EditObj.TempUnitList = New UnitList

                    ' Unlike the land pass, the artillery battle is fought without checking how
                    ' many units joined.
                    JoinUnitsArtilleryAttack(TempCoor.x, TempCoor.y, game.EditObj.TempUnitList)
                    AddLog("ARTILLERY ATTACK ON " + Str(TempCoor.x) + "," + Str(TempCoor.y) + " with points score = " + Str(tScore))

                    
                    tstr = "PARTICIPANTS: "
                    For j = 0 To game.EditObj.TempUnitList.counter
                        If j > 0 Then
                            tstr = tstr + ", "
                        End If
                        tstr = tstr + game.Data.UnitObj(game.EditObj.TempUnitList.unr(j)).Name
                    Next
                    AddLog(tstr)

                    
                    ' ROLEPARATROOP's value is passed as the combat kind for artillery strikes.
                    game.TempCombat.Init(TempCoor, 1, game.EditObj.TempUnitList, ROLEPARATROOP)
                    game.TempCombat.DoBattle()
                    game.TempCombat.EndBattle()

                    AnyAttacks = True
                    game.TempCombat = Nothing

                    MakeTempMovementTypes()
                    ' Closes every later artillery marker with the same target, as in the air
                    ' pass.
                    For j = i To ArtMarkerList.Counter
                        If ArtMarkerList.Data3(j) = ArtMarkerList.Data3(i) And ArtMarkerList.Data4(j) = ArtMarkerList.Data4(i) Then
                            ArtMarkerList.Weight(j) = 0
                        End If
                    Next j
                End If
            End If
        Next

        ' day 2 addition "tickability"
        For i = 0 To MarkerList.Counter
            ' A positive score only makes a land marker a candidate; the battle is fought only if
            ' the score also reaches the threshold tpnt worked out below.
            If MarkerList.Weight(i) = 1 Then
                AddLog("CHECK")
                tScore = GetScoreForAttack(MarkerList.Data3(i), MarkerList.Data4(i), False, True)
                If tScore > 0 Then

                    AddLog("REAL TRY")
                    tpnt = ATTACK_MINIMUM_ACTUAL_ATTACK
                    ' The threshold begins at ATTACK_MINIMUM_ACTUAL_ATTACK whatever the HQ's
                    ' AIAttackStyle is.
                    tempgroup = GetGroupHQ(OpGroup)
                    If game.Data.UnitObj(tempgroup).AIAttackStyle = 1 Then 'Aggresive
                        tpnt = ATTACK_MINIMUM_ACTUAL_ATTACK
                    End If
                    If game.Data.UnitObj(tempgroup).AIAttackStyle = 3 Then 'Large fronts
                        tpnt = ATTACK_MINIMUM_ACTUAL_ATTACK
                    End If

                    If game.Data.UnitObj(tempgroup).Name = "X Corps" Then
                        tempgroup = tempgroup
                    End If
                    ' When Attacker is True and the group's CorpsTopRatio exceeds 1, tpnt is
                    ' divided by the square root of that ratio capped at 9. With a base of 100, a
                    ' ratio of 4 gives 100 / 2 = 50, and a ratio of 20 is capped to 9, giving 100
                    ' / 3, stored as 33 in the Integer.
                    If Attacker = True Then
                        If CorpsTopRatio(OpGroup) > 1 Then
                            tpnt = tpnt / Math.Sqrt(Math.Min(9, CorpsTopRatio(OpGroup)))
                        End If
                    End If

                    If tScore >= tpnt Then
                        game.TempCombat = New CombatClass(game)

                        TempCoor.x = MarkerList.Data3(i)
                        TempCoor.y = MarkerList.Data4(i)

                        ' OrderType is set to 2 before the land participants are gathered,
                        ' matching the combat kind 2 passed to Init below.
                        game.EditObj.OrderType = 2
                        game.EditObj.TempUnitList = New UnitList

                        JoinUnitsInLandAttack(TempCoor.x, TempCoor.y, game.EditObj.TempUnitList)
                        ' The land battle runs only when at least one unit joined; with an empty
                        ' list the marker keeps Weight 1.
                        If game.EditObj.TempUnitList.counter > -1 Then
                            AddLog("ATTACK ON " + Str(TempCoor.x) + "," + Str(TempCoor.y) + " with points score = " + Str(tScore))

                            tstr = "PARTICIPANTS: "
                            For j = 0 To game.EditObj.TempUnitList.counter
                                If j > 0 Then
                                    tstr = tstr + ", "
                                End If
                                tstr = tstr + game.Data.UnitObj(game.EditObj.TempUnitList.unr(j)).Name
                            Next
                            AddLog(tstr)

                            game.TempCombat.Init(TempCoor, 1, game.EditObj.TempUnitList, 2)
                            game.TempCombat.DoBattle()
                            game.TempCombat.EndBattle()

                            AnyAttacks = True
                            game.TempCombat = Nothing

                            MakeTempMovementTypes()
                            ' Closes every later land marker with the same target so it is not
                            ' attacked twice in this call.
                            For j = i To MarkerList.Counter
                                If MarkerList.Data3(j) = MarkerList.Data3(i) And MarkerList.Data4(j) = MarkerList.Data4(i) Then
                                    MarkerList.Weight(j) = 0
                                End If
                            Next j
                        End If
                    End If
                End If
            End If
        Next

        Return AnyAttacks
    End Function

    ''' <summary>
    ''' Carries out the planned moves in TempMove, then lets units of a defending group blow
    ''' bridges. Each entry names a movement slot in Data1, a destination in Data3/Data4 and, in
    ''' Data2, an index into AirMarkerList or EngineerMarkerList. Ground units walk back along
    ''' MoveMatrixCameFrom from the destination until they meet a hex that a fresh
    ''' MakeMovePrediction links, move there, and engineers that arrive try to build a bridge toward
    ''' their marker hex.
    ''' </summary>
    Public Sub ExecuteBestMove(ByRef TempMove As SimpleList, ByVal IsSimulation As Boolean)

        Dim i As Integer
        Dim AIUnit As Integer
        Dim tstr As String
        Dim tx As Integer
        Dim ty As Integer
        Dim unitslot As Integer
        Dim movetype As Integer
        Dim NumSteps As Integer
        Dim targetslot As Integer
        Dim TempCameFrom As sCoordinate
        Dim TempCoor As Coordinate
        Dim tempx As Integer
        Dim tempy As Integer
        Dim j As Integer
        Dim tx1 As Integer
        Dim ty1 As Integer
        Dim tx2 As Integer
        Dim ty2 As Integer
        Dim cexec As Boolean
        Dim UnitBridgeFacing As Integer


        ' Clears TempX/TempY of every unit to -1 before any move is made.
        For i = 0 To game.Data.UnitCounter
            game.Data.UnitObj(i).TempX = -1
            game.Data.UnitObj(i).TempY = -1
        Next

        ' Only entries with Weight 1 or more are executed, and entries whose slot is -1 are
        ' skipped.
        For i = 0 To TempMove.Counter
            If TempMove.Weight(i) >= 1 Then

                unitslot = TempMove.Data1(i)

                ' day 2 fix addition
                If unitslot > -1 Then


                    AIUnit = MoveMatrixUnit(unitslot)

                    ' Each unit passes exactly one of the three movetype tests: HQs only at 0,
                    ' categories 2, 3 and 5 at 1, and categories 1, 4 and 0 or below at 2. The
                    ' last test stops an HQ at 1 or 2, and any other category never moves. The
                    ' loop runs inside one entry, so it sets no order between different units.
                    For movetype = 0 To 2

                        cexec = False
                        If movetype = 0 And game.Data.UnitObj(AIUnit).IsHQ = True Then
                            cexec = True
                        End If
                        If movetype = 1 And game.Data.UnitObj(AIUnit).TempCategory = 3 Then
                            cexec = True
                        End If
                        If movetype = 1 And game.Data.UnitObj(AIUnit).TempCategory = 2 Then
                            cexec = True
                        End If
                        If movetype = 1 And game.Data.UnitObj(AIUnit).TempCategory = 5 Then
                            cexec = True
                        End If
                        If movetype = 2 And game.Data.UnitObj(AIUnit).TempCategory = 1 Then
                            cexec = True
                        End If
                        If movetype = 2 And game.Data.UnitObj(AIUnit).TempCategory = 4 Then
                            cexec = True
                        End If
                        If movetype = 2 And game.Data.UnitObj(AIUnit).TempCategory <= 0 Then
                            cexec = True
                        End If
                        If movetype > 0 And game.Data.UnitObj(AIUnit).IsHQ = True Then
                            cexec = False
                        End If

                        If cexec = True Then

                            tx1 = game.Data.UnitObj(AIUnit).X
                            ty1 = game.Data.UnitObj(AIUnit).Y

                            ' maybee adjust movement - not if its an engineer and an artillery or engineer in the same move
                            tx2 = TempMove.Data3(i)
                            ty2 = TempMove.Data4(i)

                            ' A TempStrategic unit that is neither air nor HQ and can be
                            ' transferred gets a friendly road hex near its current hex from
                            ' GetCloseFriendlyRoadHex as its destination; if none is on the map,
                            ' the planned destination stays.
                            If game.Data.UnitObj(AIUnit).TempStrategic = True Then
                                If game.Data.UnitObj(AIUnit).TempCategory <> 3 Then
                                    If game.Data.UnitObj(AIUnit).IsHQ = False Then
                                        If CanBeStrategiclyTransferred(AIUnit) = True Then
                                            TempCoor = GetCloseFriendlyRoadHex(game.Data.UnitObj(AIUnit).X, game.Data.UnitObj(AIUnit).Y, 4, unitslot)
                                            If TempCoor.onmap = True Then
                                                tx2 = TempCoor.x
                                                ty2 = TempCoor.y
                                            End If
                                        End If

                                    End If
                                End If
                            End If

                            If game.Data.UnitObj(AIUnit).IsHQ = True Then
                                AIUnit = AIUnit
                            End If
                            ' Air units ignore the stored route and go straight to the
                            ' AirMarkerList hex named by Data2, provided they are not already
                            ' there and the prediction gives that hex a cost below 9999.
                            If game.Data.UnitObj(AIUnit).TempCategory = 3 Then
                                tx = AirMarkerList.Data1(TempMove.Data2(i))
                                ty = AirMarkerList.Data2(TempMove.Data2(i))

                                If tx1 <> tx Or ty1 <> ty Then
                                    game.HandyFunctionsObj.MakeMovePrediction(AIUnit, game.Data.UnitObj(AIUnit).X, game.Data.UnitObj(AIUnit).Y, 0, True, False, False, False, False, 0, False, True, False, False, False, False, False, -1)
                                    If game.EditObj.TempValue(0).Value(tx, ty) < 9999 Then
                                        AddLog("AIR MOVING " + game.Data.UnitObj(AIUnit).Name + " TO <" + Str(tx) + "," + Str(ty) + ">")
                                        game.ProcessingObj.ExecuteMovement(AIUnit, tx1, ty1, 0, tx, ty, 0)
                                    End If
                                End If

                            Else

                                NumSteps = 0

                                ' A destination that MoveMatrix marks unreachable is not tried at
                                ' all and is only logged.
                                If MoveMatrix(unitslot, tx2, ty2) < 9999 Then
                                    ' The prediction fills game.EditObj.TempValue(0) with costs
                                    ' and TempCameFrom(0) with links from the current hex; both
                                    ' are read below.
                                    game.HandyFunctionsObj.MakeMovePrediction(AIUnit, game.Data.UnitObj(AIUnit).X, game.Data.UnitObj(AIUnit).Y, 0, True, False, False, False, False, 0, False, True, False, False, False, False, False, -1)

                                    If tx1 <> tx2 Or ty1 <> ty2 Then

                                        ' Walks back from the destination along the stored route
                                        ' until it meets a hex the new prediction links, or the
                                        ' unit's own hex. For a route A, B, C, D from the unit at
                                        ' A to D, if the prediction links B but not C or D, the
                                        ' walk steps D to C to B and the unit moves to B. The
                                        ' 200-step cap and the (0,0) check end the walk if the
                                        ' route never gets there.
                                        Do Until game.EditObj.TempCameFrom(0).Value(tx2, ty2).onmap = True Or (tx1 = tx2 And ty1 = ty2)
                                            NumSteps = NumSteps + 1
                                            TempCameFrom = MoveMatrixCameFrom(unitslot, tx2, ty2)
                                            TempCoor.x = TempCameFrom.x
                                            TempCoor.y = TempCameFrom.y
                                            TempCoor.onmap = TempCameFrom.onmap
                                            If tx2 = 0 And ty2 = 0 And TempCoor.x = 0 And TempCoor.y = 0 Then
                                                Exit Do
                                            End If
                                            tx2 = TempCoor.x
                                            ty2 = TempCoor.y
                                            If NumSteps > 199 Then Exit Do
                                        Loop

                                        ' Nothing is executed when the walk ends on the unit's own
                                        ' hex, and the move also needs a predicted cost below
                                        ' 9999.
                                        If tx1 <> tx2 Or ty1 <> ty2 Then
                                            If game.EditObj.TempValue(0).Value(tx2, ty2) < 9999 Then
                                                AddLog("MOVING " + game.Data.UnitObj(AIUnit).Name + " TO <" + Str(tx2) + "," + Str(ty2) + ">")
                                                game.ProcessingObj.ExecuteMovement(AIUnit, tx1, ty1, 0, tx2, ty2, 0)

                                                If game.Data.MapObj(0).HexObj(tx2, ty2).UnitCounter > ROLESTRATEGICBOMBER Then
                                                    tempx = tempx
                                                End If

                                                'Look for bridge
                                            End If

                                            ' A bridge is built only after the unit actually
                                            ' stands on the hex it was sent to.
                                            If game.Data.UnitObj(AIUnit).X = tx2 And game.Data.UnitObj(AIUnit).Y = ty2 Then
                                                If game.Data.UnitObj(AIUnit).TempCategory = 4 And EngineerMarkerList.Counter > -1 Then
                                                    ' InfraHexHighlight refills TempValue(0), so from
                                                    ' here on TempValue is read as its result, not as
                                                    ' move costs.
                                                    game.HandyFunctionsObj.InfraHexHighlight(tx2, ty2, 0, AIUnit)
                                                    tx = EngineerMarkerList.Data3(TempMove.Data2(i))
                                                    ty = EngineerMarkerList.Data4(TempMove.Data2(i))
                                                    If tx > -1 Then
                                                        ' HexFacing is 1-based; subtracting 1 makes it a
                                                        ' 0-based direction, and a result below 0 skips
                                                        ' building.
                                                        UnitBridgeFacing = game.HandyFunctionsObj.HexFacing(tx2, ty2, 0, tx, ty, 0) - 1
                                                        ' Builds only when the highlight holds 0 at the
                                                        ' target hex.
                                                        If game.EditObj.TempValue(0).Value(tx, ty) = 0 And UnitBridgeFacing >= 0 Then
                                                            game.ProcessingObj.BuildInfra(AIUnit, tx2, ty2, 0, UnitBridgeFacing)
                                                            AddLog("ENGINEER " + game.Data.UnitObj(AIUnit).Name + " BUILD BRIDGE FROM " + "<" + Str(tx2) + "," + Str(ty2) + "> to " + "<" + Str(tx) + "," + Str(ty))
                                                        End If
                                                    End If
                                                End If
                                            End If
                                        End If
                                    End If
                                Else
                                    AddLog(game.Data.UnitObj(AIUnit).Name + " DID NOT MOVE. Because move prognosis thinks it can never reach that point. ")
                                End If
                            End If

                        End If
                    Next
                End If
            End If

        Next

        'Check engineer for route blowing

        If Attacker = False Then
            ' Each unit of the current regime in this group with PreDef -1, AIAttackStyle 1,
            ' category 1 or 4 and AIAttack -1 that stands in an area above 0 checks every bridge
            ' of that area.
            For i = 0 To game.Data.UnitCounter

                If game.Data.UnitObj(i).PreDef = -1 And game.Data.UnitObj(i).Regime = game.Data.Turn And game.Data.UnitObj(i).AIGroup = OpGroup Then
                    If game.Data.UnitObj(i).AIAttackStyle = 1 And (game.Data.UnitObj(i).TempCategory = 1 Or game.Data.UnitObj(i).TempCategory = 4) Then
                        ' unitslot is reused here as the area of the unit's hex, and movetype as
                        ' the bridge index.
                        unitslot = AreaMatrixNarrow(game.Data.UnitObj(i).X, game.Data.UnitObj(i).Y)
                        If unitslot > 0 And game.Data.UnitObj(i).AIAttack = -1 Then
                            If AreaBridges(unitslot).Counter > -1 Then
                                For movetype = 0 To AreaBridges(unitslot).Counter
                                    targetslot = AreaBridges(unitslot).Id(movetype)
                                    If targetslot > 0 Then
                                        ' And binds tighter than Or, so this accepts a unit
                                        ' standing on either end hex of the bridge.
                                        If AreaBridges(unitslot).Data1(movetype) = game.Data.UnitObj(i).X And AreaBridges(unitslot).Data2(movetype) = game.Data.UnitObj(i).Y Or AreaBridges(unitslot).Data3(movetype) = game.Data.UnitObj(i).X And AreaBridges(unitslot).Data4(movetype) = game.Data.UnitObj(i).Y Then
                                            ' The bridge is blown only when the regime holding the
                                            ' far area's center hex is hostile to the side whose
                                            ' turn it is.
                                            If game.HandyFunctionsObj.IsHostileNotSelf2(GetGameDataTurn(), GetRegime(game.Data.MapObj(0).HexObj(AreaCenter(targetslot).x, AreaCenter(targetslot).y).Regime)) = True Then

                                                game.EditObj.OrderX = game.Data.UnitObj(i).X
                                                game.EditObj.OrderY = game.Data.UnitObj(i).Y

                                                ' The facing is taken toward the end the unit is not
                                                ' on; a unit at (5,7) on a bridge (5,7)-(6,7) aims
                                                ' at (6,7).
                                                If AreaBridges(unitslot).Data1(movetype) = game.Data.UnitObj(i).X And AreaBridges(unitslot).Data2(movetype) = game.Data.UnitObj(i).Y Then
                                                    tempx = AreaBridges(unitslot).Data3(movetype)
                                                    tempy = AreaBridges(unitslot).Data4(movetype)
                                                Else
                                                    tempx = AreaBridges(unitslot).Data1(movetype)
                                                    tempy = AreaBridges(unitslot).Data2(movetype)
                                                End If
                                                UnitBridgeFacing = game.HandyFunctionsObj.HexFacing(game.EditObj.OrderX, game.EditObj.OrderY, 0, tempx, tempy, 0) - 1
                                                If UnitBridgeFacing >= 0 Then
                                                    ' Needs a bridge on the unit's hex in that direction
                                                    ' and both RuleVar(505) and RuleVar(809) equal to 0.
                                                    If game.Data.MapObj(0).HexObj(game.EditObj.OrderX, game.EditObj.OrderY).Bridge(UnitBridgeFacing) = True Then
                                                        If game.Data.RuleVar(505) = 0 And game.Data.RuleVar(809) = 0 Then

                                                            AddLog("BLOW BRIDGE ATTEMPT TOWARDS " + Str(tempx) + "," + Str(tempy))
                                                            game.ProcessingObj.BlowBridge(i, game.EditObj.OrderX, game.EditObj.OrderY, 0, UnitBridgeFacing)

                                                        End If
                                                    End If
                                                End If
                                                ' OrderX/OrderY hold the unit's hex only during the
                                                ' attempt and go back to -1 whether or not a bridge
                                                ' was blown.
                                                game.EditObj.OrderX = -1
                                                game.EditObj.OrderY = -1
                                            End If
                                        End If
                                    End If
                                Next
                            End If
                        End If
                    End If
                End If
            Next i
        End If

    End Sub


    ''' <summary>
    ''' Returns the index of the first entry whose Data1/Data2 equals unit unr's current hex, or -1
    ''' if none. Either test accepts any entry with that hex, so the Weight and Data3 checks do not
    ''' change the result.
    ''' </summary>
    Public Function GetSameCoordinateMarker(ByVal unr As Integer, ByVal tlist As SimpleList) As Integer
        Dim i As Integer

        For i = 0 To tlist.Counter
            If (tlist.Weight(i) = 5 Or tlist.Data3(i) = -1) And tlist.Data1(i) = game.Data.UnitObj(unr).X And tlist.Data2(i) = game.Data.UnitObj(unr).Y Then
                Return i
            End If
            If tlist.Data1(i) = game.Data.UnitObj(unr).X And tlist.Data2(i) = game.Data.UnitObj(unr).Y Then
                Return i
            End If
        Next
        Return -1
    End Function

    ''' <summary>
    ''' Picks a land target backed by both artillery and air markers, then a random entry in
    ''' tMarkerlist aimed at it that the unit in UnitSlot can reach, and returns that entry's index
    ''' or -1. The first pass counts the backed targets. The second chooses one of them using trnd
    ''' and then an entry using VB.Rnd.
    ''' </summary>
    Public Function ReturnShockAndAweMarker(ByVal tMarkerlist As SimpleList, ByVal trnd As Single, ByVal UnitSlot As Integer, ByVal unr As Integer) As Integer
        Dim scount As Integer
        Dim tcount As Integer
        Dim HasArt As Integer
        Dim HasAir As Integer

        Dim i As Integer
        Dim j As Integer
        Dim tt1 As Integer
        Dim tt2 As Integer

        Dim register1 As Integer
        Dim WinnerPrice As Integer


        scount = 0
        HasArt = 0
        HasAir = 0

        For i = 0 To MarkerList.Counter
            If MarkerList.Weight(i) = 1 Then
                HasArt = 0
                HasAir = 0

                For j = 0 To ArtMarkerList.Counter
                    If ArtMarkerList.Weight(j) = 1 And ArtMarkerList.Data3(j) = MarkerList.Data3(i) And ArtMarkerList.Data4(j) = MarkerList.Data4(i) Then
                        HasArt = 1
                    End If
                Next

                ' When ArtMarkerList has at most one entry (Counter below 1), artillery backing
                ' counts as present for every target; air is handled the same way below.
                If ArtMarkerList.Counter < 1 Then
                    HasArt = 1
                End If

                For j = 0 To AirMarkerList.Counter
                    If AirMarkerList.Weight(j) = 1 And AirMarkerList.Data3(j) = MarkerList.Data3(i) And AirMarkerList.Data4(j) = MarkerList.Data4(i) Then
                        HasAir = 1
                    End If
                Next j

                If AirMarkerList.Counter < 1 Then
                    HasAir = 1
                End If

                If HasArt = 1 And HasAir = 1 Then
                    scount = scount + 1
                End If
            End If
        Next

        ' With no backed target there is nothing to choose.
        If scount = 0 Then
            Return -1
        End If

        tcount = 0
        For i = 0 To MarkerList.Counter
            If MarkerList.Weight(i) = 1 Then
                HasArt = 0
                HasAir = 0

                For j = 0 To ArtMarkerList.Counter
                    If ArtMarkerList.Weight(j) = 1 And ArtMarkerList.Data3(j) = MarkerList.Data3(i) And ArtMarkerList.Data4(j) = MarkerList.Data4(i) Then
                        HasArt = 1
                    End If
                Next

                If ArtMarkerList.Counter < 1 Then
                    HasArt = 1
                End If


                For j = 0 To AirMarkerList.Counter
                    If AirMarkerList.Weight(j) = 1 And AirMarkerList.Data3(j) = MarkerList.Data3(i) And AirMarkerList.Data4(j) = MarkerList.Data4(i) Then
                        HasAir = 1
                    End If
                Next

                If AirMarkerList.Counter < 1 Then
                    HasAir = 1
                End If


                If HasArt = 1 And HasAir = 1 Then
                    tcount = tcount + 1
                    ' Chooses the backed target at position Int(trnd * scount) + 1 in list order;
                    ' with scount 3 and trnd 0.5 that is the 2nd. A trnd of 1 or more matches none
                    ' and ends at the final Return -1.
                    If tcount = CInt(Int(trnd * scount)) + 1 Then

                        register1 = 0

                        For j = 0 To tMarkerlist.Counter
                            ' An entry counts when its source hex is reachable for the slot
                            ' (MoveMatrix below 9999) or is the unit's own hex, and its target is
                            ' the chosen target.
                            If MoveMatrix(UnitSlot, tMarkerlist.Data1(j), tMarkerlist.Data2(j)) < 9999 Or (game.Data.UnitObj(unr).X = tMarkerlist.Data1(j) And game.Data.UnitObj(unr).Y = tMarkerlist.Data2(j)) Then
                                If tMarkerlist.Data3(j) = MarkerList.Data3(i) And tMarkerlist.Data4(j) = MarkerList.Data4(i) Then
                                    register1 = register1 + 1
                                End If
                            End If
                        Next j

                        ' WinnerPrice is a 1-based rank among the register1 matching entries; with
                        ' register1 3 it is 1, 2 or 3, and tt1, starting at 0, counts matches
                        ' until it reaches that rank.
                        WinnerPrice = CInt(Int(VB.Rnd() * register1)) + 1

                        If register1 > 0 Then
                            For j = 0 To tMarkerlist.Counter
                                If MoveMatrix(UnitSlot, tMarkerlist.Data1(j), tMarkerlist.Data2(j)) < 9999 Or (game.Data.UnitObj(unr).X = tMarkerlist.Data1(j) And game.Data.UnitObj(unr).Y = tMarkerlist.Data2(j)) Then
                                    If tMarkerlist.Data3(j) = MarkerList.Data3(i) And tMarkerlist.Data4(j) = MarkerList.Data4(i) Then
                                        tt1 = tt1 + 1
                                    End If
                                End If
                                If tt1 = WinnerPrice Then
                                    Return j
                                End If
                            Next
                        End If
                        ' If no reachable entry aims at the chosen target, -1 is returned without
                        ' trying another target.
                        Return -1
                    End If
                End If
            End If
        Next

        Return -1
    End Function

End Class
