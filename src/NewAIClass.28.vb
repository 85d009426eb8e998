Imports VB = Microsoft.VisualBasic
Partial Public Class NewAIClass
    'UPGRADE_WARNING: Array has a new behavior. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="9B7D5ADD-D8FE-4819-A36C-6DEDAF088CC7"'
    'UPGRADE_WARNING: Array has a new behavior. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="9B7D5ADD-D8FE-4819-A36C-6DEDAF088CC7"'
    'UPGRADE_WARNING: Array has a new behavior. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="9B7D5ADD-D8FE-4819-A36C-6DEDAF088CC7"'
    'UPGRADE_WARNING: Array has a new behavior. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="9B7D5ADD-D8FE-4819-A36C-6DEDAF088CC7"'
    'UPGRADE_WARNING: Array has a new behavior. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="9B7D5ADD-D8FE-4819-A36C-6DEDAF088CC7"'
    'UPGRADE_WARNING: Array has a new behavior. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="9B7D5ADD-D8FE-4819-A36C-6DEDAF088CC7"'
    'UPGRADE_WARNING: Array has a new behavior. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="9B7D5ADD-D8FE-4819-A36C-6DEDAF088CC7"'
    'UPGRADE_WARNING: Array has a new behavior. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="9B7D5ADD-D8FE-4819-A36C-6DEDAF088CC7"'
    'UPGRADE_WARNING: Array has a new behavior. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="9B7D5ADD-D8FE-4819-A36C-6DEDAF088CC7"'
    'UPGRADE_WARNING: Array has a new behavior. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="9B7D5ADD-D8FE-4819-A36C-6DEDAF088CC7"'
    'UPGRADE_WARNING: Array has a new behavior. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="9B7D5ADD-D8FE-4819-A36C-6DEDAF088CC7"'
    'UPGRADE_WARNING: Array has a new behavior. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="9B7D5ADD-D8FE-4819-A36C-6DEDAF088CC7"'
    'UPGRADE_WARNING: Array has a new behavior. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="9B7D5ADD-D8FE-4819-A36C-6DEDAF088CC7"'
    'UPGRADE_WARNING: Array has a new behavior. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="9B7D5ADD-D8FE-4819-A36C-6DEDAF088CC7"'
    'UPGRADE_WARNING: Array has a new behavior. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="9B7D5ADD-D8FE-4819-A36C-6DEDAF088CC7"'
    'UPGRADE_WARNING: Array has a new behavior. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="9B7D5ADD-D8FE-4819-A36C-6DEDAF088CC7"'
    'UPGRADE_WARNING: Array has a new behavior. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="9B7D5ADD-D8FE-4819-A36C-6DEDAF088CC7"'
    'UPGRADE_WARNING: Array has a new behavior. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="9B7D5ADD-D8FE-4819-A36C-6DEDAF088CC7"'
    'UPGRADE_WARNING: Array has a new behavior. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="9B7D5ADD-D8FE-4819-A36C-6DEDAF088CC7"'
    'UPGRADE_WARNING: Array has a new behavior. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="9B7D5ADD-D8FE-4819-A36C-6DEDAF088CC7"'
    ''' <summary>
    ''' Returns True when a unit of the side to move holds a slot with an assigned marker and that
    ''' marker's Data3/Data4 equal X,Y. TempCategory picks the list, so MakeMoveMatrix must have
    ''' filled the slots and the markers must already be assigned.
    ''' </summary>
    Public Function IsUnitPartOfMarker(ByVal unr As Integer, ByVal X As Integer, ByVal Y As Integer) As Boolean
        Dim n As Integer
        ' Units of other regimes are never part of a marker, whatever the slots hold.
        If game.Data.UnitObj(unr).Regime <> game.Data.Turn Then Return False

        For n = 1 To MoveMatrixCounter
            ' A slot whose marker is -1 is skipped. The scan goes on after a non-matching slot,
            ' but any out-of-range marker index ends it at once with False.
            If MoveMatrixUnit(n) = unr And MoveMatrixUnitMarker(n) > -1 Then
                If game.Data.UnitObj(unr).TempCategory = 1 Then
                    ' A marker index beyond the list's Counter cannot be read, so the answer is
                    ' False rather than an index error.
                    If MoveMatrixUnitMarker(n) > MarkerList.Counter Then Return False
                    If MarkerList.Data3(MoveMatrixUnitMarker(n)) = X Then
                        If MarkerList.Data4(MoveMatrixUnitMarker(n)) = Y Then
                            Return True
                        End If
                    End If
                ElseIf game.Data.UnitObj(unr).TempCategory = 2 Or game.Data.UnitObj(unr).TempCategory = 5 Then
                    If MoveMatrixUnitMarker(n) > ArtMarkerList.Counter Then Return False
                    If ArtMarkerList.Data3(MoveMatrixUnitMarker(n)) = X Then
                        If ArtMarkerList.Data4(MoveMatrixUnitMarker(n)) = Y Then
                            Return True
                        End If
                    End If
                ElseIf game.Data.UnitObj(unr).TempCategory = 3 Then
                    If MoveMatrixUnitMarker(n) > AirMarkerList.Counter Then Return False
                    If AirMarkerList.Data3(MoveMatrixUnitMarker(n)) = X Then
                        If AirMarkerList.Data4(MoveMatrixUnitMarker(n)) = Y Then
                            Return True
                        End If
                    End If
                ElseIf game.Data.UnitObj(unr).TempCategory = 4 Then
                    ' An empty engineer list (Counter -1) sends engineers to the general
                    ' MarkerList, which is the same choice MarkerHasCoord makes.
                    If EngineerMarkerList.Counter > -1 Then
                        If MoveMatrixUnitMarker(n) > EngineerMarkerList.Counter Then Return False
                        If EngineerMarkerList.Data3(MoveMatrixUnitMarker(n)) = X Then
                            If EngineerMarkerList.Data4(MoveMatrixUnitMarker(n)) = Y Then
                                Return True
                            End If
                        End If
                    Else
                        If MoveMatrixUnitMarker(n) > MarkerList.Counter Then Return False
                        If MarkerList.Data3(MoveMatrixUnitMarker(n)) = X Then
                            If MarkerList.Data4(MoveMatrixUnitMarker(n)) = Y Then
                                Return True
                            End If
                        End If
                    End If
                End If
            End If
        Next n
        ' This point is reached when no slot holds this unit with a marker, when the markers do
        ' not match, or when the category is not 1 to 5.
        Return False

    End Function

    Public Function MarkerHasCoord(ByVal slot As Integer) As Coordinate
        'MarkerSlot must be converted to coords.  It is used to get index for MoveMatrix and MoveMatrixCameFrom
        Dim retValue As Coordinate
        Dim unr As Integer

        retValue.onmap = False
        ' -1 stands for no slot, and the result is then off-map.
        If slot = -1 Then Return retValue
        unr = MoveMatrixUnit(slot)

        ' An unassigned marker (-1) or a TempCategory outside 1 to 5 falls through to the off-map
        ' result below. The marker index is read without checking the list's Counter, so it must
        ' already be within the chosen list.
        If MoveMatrixUnitMarker(slot) > -1 Then
            If game.Data.UnitObj(unr).TempCategory = 1 Then
                retValue.x = MarkerList.Data1(MoveMatrixUnitMarker(slot))
                retValue.y = MarkerList.Data2(MoveMatrixUnitMarker(slot))
                retValue.onmap = True
                Return retValue
            ElseIf game.Data.UnitObj(unr).TempCategory = 2 Or game.Data.UnitObj(unr).TempCategory = 5 Then
                retValue.x = ArtMarkerList.Data1(MoveMatrixUnitMarker(slot))
                retValue.y = ArtMarkerList.Data2(MoveMatrixUnitMarker(slot))
                retValue.onmap = True
                Return retValue
            ElseIf game.Data.UnitObj(unr).TempCategory = 3 Then
                retValue.x = AirMarkerList.Data1(MoveMatrixUnitMarker(slot))
                retValue.y = AirMarkerList.Data2(MoveMatrixUnitMarker(slot))
                retValue.onmap = True
                Return retValue
            ElseIf game.Data.UnitObj(unr).TempCategory = 4 Then
                ' This uses the same engineer fallback rule as IsUnitPartOfMarker, so both methods
                ' read from the same list.
                If EngineerMarkerList.Counter > -1 Then
                    retValue.x = EngineerMarkerList.Data1(MoveMatrixUnitMarker(slot))
                    retValue.y = EngineerMarkerList.Data2(MoveMatrixUnitMarker(slot))
                    retValue.onmap = True
                    Return retValue
                Else
                    retValue.x = MarkerList.Data1(MoveMatrixUnitMarker(slot))
                    retValue.y = MarkerList.Data2(MoveMatrixUnitMarker(slot))
                    retValue.onmap = True
                    Return retValue
                End If
            End If
        End If

        retValue.onmap = False
        Return retValue
    End Function
    ''' <summary>
    ''' For every placed unit of OpGroup that belongs to the side to move, this fills a slot with a
    ''' full-map cost map and path back-pointers. The unit's movement prediction supplies them, and
    ''' non-air units then get CompleteMoveMatrix's extension. The two flags filter on defenders
    ''' standing inside their own narrow defend area: OnlyOutside drops them, OnlyInside keeps only
    ''' them, with both False every unit is used, and with both True none is.
    ''' </summary>
    Public Sub MakeMoveMatrix(ByVal OnlyOutside As Boolean, ByVal OnlyInside As Boolean)
        Dim SlotCounter As Integer = 0
        Dim uNr As Integer
        Dim x As Integer
        Dim y As Integer
        ' Slot capacity comes from the array's upper bound; units beyond it are skipped without
        ' notice.
        Dim MaxElements As Integer = MoveMatrixUnit.GetUpperBound(0)
        Dim UseUnit As Integer
        Dim CloseRoad As Coordinate


        ' Slots are rebuilt from 1 on every call, so data from an earlier call stays only in slots
        ' above the new count.
        MoveMatrixCounter = 0

        For uNr = 0 To game.Data.UnitCounter
            If game.Data.UnitObj(uNr).PreDef = -1 Then
                If game.Data.UnitObj(uNr).AIGroup = OpGroup And _
                    game.Data.UnitObj(uNr).Regime = game.Data.Turn And _
                    game.Data.UnitObj(uNr).X > -1 Then

                    UseUnit = 1

                    ' Example with OnlyInside = True: a unit with AIAttack -1 whose hex lies in
                    ' its narrow AIDefend area gets 0 here, then 1 again below because OnlyOutside
                    ' is False. Any other unit stays at 0.
                    If OnlyInside Then UseUnit = 0
                    If game.Data.UnitObj(uNr).AIAttack = -1 And _
                       game.Data.UnitObj(uNr).AIDefend > -1 Then
                        If AreaMatrixNarrow(game.Data.UnitObj(uNr).X, game.Data.UnitObj(uNr).Y) = game.Data.UnitObj(uNr).AIDefend Then
                            UseUnit = 0
                            If Not OnlyOutside Then UseUnit = 1
                        End If
                    End If

                    If UseUnit = 1 Then
                        ' The comparison is strict, so the highest slot index that can be used is
                        ' MaxElements.
                        If SlotCounter < MaxElements Then
                            SlotCounter = SlotCounter + 1
                            MoveMatrixCounter = MoveMatrixCounter + 1
                            MoveMatrixUnit(SlotCounter) = uNr
                            ' TempSlot ties the unit back to its slot, so later code can go from
                            ' unit to matrix without scanning.
                            game.Data.UnitObj(uNr).TempSlot = SlotCounter
                            MoveMatrixUnitMarker(SlotCounter) = -1 'prosessed later
                            CloseRoad.onmap = False
                            If game.Data.UnitObj(uNr).TempStrategic Then
                                'this code makes it possible to separate a good friendly road "target" for returning to supply
                                CloseRoad = GetCloseFriendlyRoadHex(game.Data.UnitObj(uNr).X, game.Data.UnitObj(uNr).Y, 4, -1)
                            End If
                            MoveMatrixCloseRoad(SlotCounter) = CloseRoad

                            ' The prediction leaves its cost and came-from grids in
                            ' EditObj.TempValue(0) and TempCameFrom(0). These are shared buffers
                            ' that the next prediction overwrites, which is why they are copied
                            ' into this slot at once.
                            game.HandyFunctionsObj.MakeMovePrediction3(uNr, game.Data.UnitObj(uNr).X, game.Data.UnitObj(uNr).Y, 0, True, False, False, False, False, 0, False, True, False, False, False, False, False, -1, 0, Nothing, 9999)
                            For x = 0 To game.Data.MapObj(0).MapWidth
                                For y = 0 To game.Data.MapObj(0).MapHeight
                                    MoveMatrix(SlotCounter, x, y) = game.EditObj.TempValue(0).Value(x, y)
                                    ' The back-pointer parts are stored as Byte, so map
                                    ' coordinates must fit in 0–255.
                                    MoveMatrixCameFrom(SlotCounter, x, y).x = CType(game.EditObj.TempCameFrom(0).Value(x, y).x, Byte)
                                    MoveMatrixCameFrom(SlotCounter, x, y).y = CType(game.EditObj.TempCameFrom(0).Value(x, y).y, Byte)
                                    MoveMatrixCameFrom(SlotCounter, x, y).map = CType(game.EditObj.TempCameFrom(0).Value(x, y).map, Byte)
                                    MoveMatrixCameFrom(SlotCounter, x, y).onmap = game.EditObj.TempCameFrom(0).Value(x, y).onmap
                                Next y
                            Next x
                            ' Air units keep the plain prediction. Every other unit gets its
                            ' reachable area extended over friendly and enemy ground.
                            If Not game.HandyFunctionsObj.HasUnitAirSF(uNr, False, False, False) Then CompleteMoveMatrix(SlotCounter)

                            ' The completed costs are written back into the shared buffer, so
                            ' after the loop it holds the last processed unit's extended map.
                            For x = 0 To game.Data.MapObj(0).MapWidth
                                For y = 0 To game.Data.MapObj(0).MapHeight
                                    game.EditObj.TempValue(0).Value(x, y) = MoveMatrix(SlotCounter, x, y)
                                Next y
                            Next x

                        End If
                    End If
                End If
            End If
        Next uNr

    End Sub
    ''' <summary>
    ''' Selects the enemy units near the group and builds two movement-cost maps with back-pointers
    ''' for each: EnemyMatrix and EnemyMatrix2. Each unit uses the slot number that
    ''' SetEnemyMatrixUnits stored in its TempSlot.
    ''' </summary>
    Public Sub MakeEnemyMoveMatrix()
        Dim SlotCounter As Integer = 0
        Dim uNr As Integer
        Dim x As Integer
        Dim y As Integer
        Dim MaxElements As Integer = EnemyMatrixUnit.GetUpperBound(0)
        EnemyMatrixCounter = 0

        ' Clears TempSlot and the temporary position of every unit of another regime. Without
        ' this, a slot left from an earlier call would make a unit look selected.
        For uNr = 0 To game.Data.UnitCounter
            If game.Data.UnitObj(uNr).PreDef = -1 Then
                If GetRegime(game.Data.UnitObj(uNr).Regime) <> GetGameDataTurn() Then
                    game.Data.UnitObj(uNr).TempSlot = -1
                    game.Data.UnitObj(uNr).TempX = -1
                    game.Data.UnitObj(uNr).TempY = -1
                End If
            End If
        Next uNr

        ' The regime's ProdBonus sets the search radius in hex steps: 16 at 250 or more, 10 at 100
        ' or more, and 8 otherwise.
        If game.Data.RegimeObj(game.Data.Turn).ProdBonus >= 250 Then
            SetEnemyMatrixUnits(ROLETRANSPORTER)
        ElseIf game.Data.RegimeObj(game.Data.Turn).ProdBonus >= 100 Then
            SetEnemyMatrixUnits(ROLEARMOUR)
        Else
            SetEnemyMatrixUnits(8)
        End If

        For uNr = 0 To game.Data.UnitCounter
            If game.Data.UnitObj(uNr).PreDef = -1 Then
                If GetRegime(game.Data.UnitObj(uNr).Regime) <> GetGameDataTurn() Then
                    ' Only units that SetEnemyMatrixUnits gave a slot in this call have TempSlot
                    ' above -1, because of the reset above.
                    If game.Data.UnitObj(uNr).TempSlot > -1 Then
                        SlotCounter = game.Data.UnitObj(uNr).TempSlot

                        'EnemyMatrix
                        game.HandyFunctionsObj.MakeMovePrediction3(uNr, game.Data.UnitObj(uNr).X, game.Data.UnitObj(uNr).Y, 0, True, False, False, False, True, _
                            System.Math.Min(game.Data.UnitObj(uNr).SupplyConsume, game.HandyFunctionsObj.GetAverageRdn(uNr)), _
                            False, False, False, False, False, False, False, 999999, 0, Nothing, 9999)
                        ' The first prediction's result is copied out of the shared buffers before
                        ' the second prediction overwrites them.
                        For x = 0 To game.Data.MapObj(0).MapWidth
                            For y = 0 To game.Data.MapObj(0).MapHeight
                                EnemyMatrix(SlotCounter, x, y) = game.EditObj.TempValue(0).Value(x, y)
                                EnemyMatrixCameFrom(SlotCounter, x, y).x = CType(game.EditObj.TempCameFrom(0).Value(x, y).x, Byte)
                                EnemyMatrixCameFrom(SlotCounter, x, y).y = CType(game.EditObj.TempCameFrom(0).Value(x, y).y, Byte)
                                EnemyMatrixCameFrom(SlotCounter, x, y).map = CType(game.EditObj.TempCameFrom(0).Value(x, y).map, Byte)
                                EnemyMatrixCameFrom(SlotCounter, x, y).onmap = game.EditObj.TempCameFrom(0).Value(x, y).onmap
                            Next y
                        Next x

                        'EnemyMatrix2
                        game.HandyFunctionsObj.MakeMovePrediction3(uNr, game.Data.UnitObj(uNr).X, game.Data.UnitObj(uNr).Y, 0, True, False, False, False, True, System.Math.Min(100 - game.HandyFunctionsObj.GetLowestAp(uNr, False), game.HandyFunctionsObj.GetAverageRdn(uNr)), _
                            False, False, False, False, False, False, False, 999999, ROLESTRATEGICBOMBER, Nothing, 9999)
                        ' Holds the second prediction. It differs from the first in the
                        ' readiness-related argument, which is min(100 − lowest AP, average
                        ' readiness), and in passing 15 where the first passes 0.
                        For x = 0 To game.Data.MapObj(0).MapWidth
                            For y = 0 To game.Data.MapObj(0).MapHeight
                                EnemyMatrix2(SlotCounter, x, y) = game.EditObj.TempValue(0).Value(x, y)
                                EnemyMatrix2CameFrom(SlotCounter, x, y).x = CType(game.EditObj.TempCameFrom(0).Value(x, y).x, Byte)
                                EnemyMatrix2CameFrom(SlotCounter, x, y).y = CType(game.EditObj.TempCameFrom(0).Value(x, y).y, Byte)
                                EnemyMatrix2CameFrom(SlotCounter, x, y).map = CType(game.EditObj.TempCameFrom(0).Value(x, y).map, Byte)
                                EnemyMatrix2CameFrom(SlotCounter, x, y).onmap = game.EditObj.TempCameFrom(0).Value(x, y).onmap
                            Next y
                        Next x

                    End If
                End If
            End If
        Next uNr

    End Sub
    ''' <summary>
    ''' Walks outward in hex steps, up to dist, from the group's HQ, the group's units standing in
    ''' tArea and the HQ's defend and fallback area centres. Enemy ground units on the hexes it
    ''' reaches get EnemyMatrixCounter slots and a TempSlot. tArea must already hold this group's
    ''' marks from SetTArea. The return value is True only when the group has no HQ; otherwise it
    ''' stays False.
    ''' </summary>
    Public Function SetEnemyMatrixUnits(ByVal dist As Integer) As Boolean
        Dim x As Integer
        Dim y As Integer
        Dim uNr As Integer
        Dim n As Integer
        Dim Scores(,) As Integer
        Scores = New Integer(game.Data.MapObj(0).MapWidth, game.Data.MapObj(0).MapHeight) {}
        Dim MarkerList() As Integer
        ReDim MarkerList(99)
        Dim a As Integer
        Dim ctrl As Boolean
        Dim e As Integer
        Dim maxScore As Integer
        Dim groupHQ As Integer
        Dim nextc As Coordinate
        Dim dist2 As Integer
        Dim MaxUnits As Integer
        MaxUnits = EnemyMatrixUnit.GetUpperBound(0)
        ' -1 marks a hex as not reached; a score of 0 or more is its step distance from the
        ' nearest seed.
        For x = 0 To game.Data.MapObj(0).MapWidth
            For y = 0 To game.Data.MapObj(0).MapHeight
                Scores(x, y) = -1
            Next y
        Next x
        For uNr = 0 To game.Data.UnitCounter
            If game.Data.UnitObj(uNr).PreDef = -1 And _
               game.Data.UnitObj(uNr).X > -1 And _
               GetRegime(game.Data.UnitObj(uNr).Regime) = GetGameDataTurn() Then

                ' Seeds are this group's HQ units and its units standing on any marked tArea hex
                ' (value > 0).
                If game.Data.UnitObj(uNr).AIGroup = OpGroup And _
                   (game.Data.UnitObj(uNr).IsHQ Or tArea(game.Data.UnitObj(uNr).X, game.Data.UnitObj(uNr).Y) > 0) Then
                    Scores(game.Data.UnitObj(uNr).X, game.Data.UnitObj(uNr).Y) = 0
                End If
            End If
        Next uNr
        groupHQ = GetGroupHQ(OpGroup)
        ' With no HQ nothing is selected, EnemyMatrixCounter stays 0, and MakeEnemyMoveMatrix then
        ' builds no enemy maps.
        If groupHQ = -1 Then Return True
        If game.Data.UnitObj(groupHQ).AIDefend > -1 Then
            Scores(AreaCenter(game.Data.UnitObj(groupHQ).AIDefend).x, AreaCenter(game.Data.UnitObj(groupHQ).AIDefend).y) = 0
        End If
        If game.Data.UnitObj(groupHQ).AIFallback > -1 Then
            Scores(AreaCenter(game.Data.UnitObj(groupHQ).AIFallback).x, AreaCenter(game.Data.UnitObj(groupHQ).AIFallback).y) = 0
        End If


        'Find Closet hexes, can be several next to each other at same distance
        a = 1 'first run anyway
        dist2 = -1
        ' a works as a "something new found" flag. It starts at 1 so the first pass runs, each
        ' pass lowers it, and any newly reached hex sets it back to 1. For dist = 8, levels 0 to 7
        ' are expanded, so the scores go up to 8. The loop also stops one pass after a level adds
        ' nothing.
        While a >= 0 And dist2 < dist - 1
            a = a - 1
            dist2 = dist2 + 1
            For x = 0 To game.Data.MapObj(0).MapWidth
                For y = 0 To game.Data.MapObj(0).MapHeight
                    If Scores(x, y) = dist2 Then
                        For e = 1 To 6
                            'UPGRADE_WARNING: Couldn't resolve default property of object HexNeighbour(). Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
                            nextc = game.HandyFunctionsObj.HexNeighbour(x, y, 0, e)
                            If nextc.onmap Then
                                ' Only unreached hexes are scored, so each hex keeps the distance
                                ' of the first level that reaches it.
                                If Scores(nextc.x, nextc.y) = -1 Then
                                    ' Both branches add one step, so roads do not change the
                                    ' distance here.
                                    If game.Data.MapObj(0).HexObj(x, y).RoadType(e - 1) > -1 Then
                                        Scores(nextc.x, nextc.y) = dist2 + 1
                                    Else
                                        Scores(nextc.x, nextc.y) = dist2 + 1
                                    End If
                                    a = 1
                                End If
                            End If
                        Next e
                    End If
                Next y
            Next x
        End While

        For x = 0 To game.Data.MapObj(0).MapWidth
            For y = 0 To game.Data.MapObj(0).MapHeight
                ' Hexes at 0 are skipped, so enemy units standing on a seed hex, such as an
                ' AreaCenter that is enemy-held, are never selected.
                If Scores(x, y) > 0 Then
                    For n = 0 To game.Data.MapObj(0).HexObj(x, y).UnitCounter
                        uNr = game.Data.MapObj(0).HexObj(x, y).UnitList(n)
                        If GetRegime(game.Data.UnitObj(uNr).Regime) <> GetGameDataTurn() And _
                            Not game.HandyFunctionsObj.HasUnitAirSF(uNr, False, False, False) Then

                            ' Units without a movement type (TempType -1) and units beyond slot
                            ' capacity are skipped.
                            If EnemyMatrixCounter < MaxUnits And _
                                game.Data.UnitObj(uNr).TempType > -1 Then
                                ' Virtual units have their movement type set before its move cost
                                ' is read.
                                If game.Data.UnitObj(uNr).IsVirtual Then
                                    MakeTempMovementType(uNr)
                                End If


                                ' The move cost of the landscape type named by RuleVar(38), for
                                ' this unit's movement type.
                                e = game.Data.LandscapeTypeObj(CInt(game.Data.RuleVar(38))).MoveCost(game.Data.SFTypeObj(game.Data.UnitObj(uNr).TempType).MoveType)
                                ' Example: dist 8 with cost 3 gives 60 + 40/3 = 73.33, which CInt
                                ' rounds to 73. A unit is then taken only if its hex score is 73
                                ' or less. Since scores never exceed dist, only a large cost can
                                ' make this test fail.
                                maxScore = CInt(60 + (dist * 5) / e) 'Works for tank,infantry,mech,engineer, fighter,bomber does not have MoveCost

                                If Scores(x, y) <= maxScore Then
                                    EnemyMatrixCounter = EnemyMatrixCounter + 1
                                    EnemyMatrixUnit(EnemyMatrixCounter) = uNr
                                    game.Data.UnitObj(uNr).TempSlot = EnemyMatrixCounter
                                End If
                            End If
                        End If
                    Next n
                End If
            Next y
        Next x

        Return ctrl
    End Function
    ''' <summary>
    ''' Extends one slot's prediction beyond the hexes the unit can actually reach. Every hex with a
    ''' cost below 9999 is a starting point, and costs are relaxed outward, turn by turn, until no
    ''' hex improves. Each improvement also rewrites the hex's back-pointer, so a path can be traced
    ''' back. Every extended step costs at least 105, which keeps the new hexes dearer than most of
    ''' the real prediction.
    ''' </summary>
    Public Sub CompleteMoveMatrix(ByVal Slot As Integer)
        Dim c As Coordinate
        Dim c2 As Coordinate
        Dim x As Integer
        Dim y As Integer
        Dim dir As Integer
        Dim ctrl As Boolean
        Dim loopsearch As Integer
        Dim roadscore As Integer
        Dim HexScore(,) As Integer
        HexScore = New Integer(game.Data.MapObj(0).MapWidth, game.Data.MapObj(0).MapHeight) {}

        ' All reachable hexes start in wave 1; unreachable hexes keep 0 and are only visited once
        ' an improvement reaches them.
        For x = 0 To game.Data.MapObj(0).MapWidth
            For y = 0 To game.Data.MapObj(0).MapHeight
                If MoveMatrix(Slot, x, y) < 9999 Then
                    HexScore(x, y) = 1
                End If
            Next y
        Next x

        ' Only hexes improved in the previous pass (HexScore = loopsearch) are expanded. A hex
        ' improved during the current pass gets loopsearch + 1 and waits for the next pass.
        ctrl = True
        While ctrl
            ctrl = False
            loopsearch = loopsearch + 1
            For x = 0 To game.Data.MapObj(0).MapWidth
                For y = 0 To game.Data.MapObj(0).MapHeight
                    c.x = x
                    c.y = y
                    c.map = 0
                    c.onmap = True
                    If HexScore(x, y) = loopsearch Then
                        For dir = 1 To 6
                            'UPGRADE_WARNING: Couldn't resolve default property of object HexNeighbour(). Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
                            c2 = game.HandyFunctionsObj.HexNeighbour(x, y, 0, dir)
                            If c2.onmap Then
                                roadscore = 0
                                ' Step into a friendly or allied hex. Road sides add 10, landscape
                                ' type 6 adds 100, sea blocks with 9999, and other terrain adds
                                ' 20, each with a floor of 105. Example: from cost 40 along a
                                ' road, max(105, 50) = 105.
                                If game.HandyFunctionsObj.IsAlliedOrSelf(GetRegime(game.Data.MapObj(0).HexObj(c2.x, c2.y).Regime), GetGameDataTurn(), False) Then
                                    'useHexScore aprox. equals to distance to target hex
                                    If (game.Data.MapObj(0).HexObj(x, y).RoadType(dir - 1) > -1) Then
                                        roadscore = System.Math.Max(105, MoveMatrix(Slot, x, y) + ROLEARMOUR)
                                    ElseIf game.Data.MapObj(0).HexObj(c2.x, c2.y).LandscapeType = 6 Then
                                        roadscore = System.Math.Max(105, MoveMatrix(Slot, x, y) + 100)
                                    ElseIf game.Data.LandscapeTypeObj(game.Data.MapObj(0).HexObj(c2.x, c2.y).LandscapeType).IsSea Then
                                        roadscore = 9999
                                    Else
                                        'Normal moving terrain
                                        roadscore = System.Math.Max(105, MoveMatrix(Slot, x, y) + STRATEGY_MOVEDIVIDER)
                                    End If

                                ElseIf game.HandyFunctionsObj.IsHostileNotSelf2(game.Data.Turn, game.Data.MapObj(0).HexObj(c2.x, c2.y).Regime) Then

                                    ' Step into a hostile hex. An occupied hex adds 100 and sea
                                    ' blocks. A road adds 20, landscape type 6 adds 150, and other
                                    ' ground adds 50. In the three empty-hex cases, a result above
                                    ' 300 is blocked unless the source hex has a FullAdvanceMatrix
                                    ' entry or a positive TscoreMatrix value. Example: from 280 by
                                    ' road, 300 is kept; from 281, 301 becomes 9999.
                                    If game.Data.MapObj(0).HexObj(c2.x, c2.y).UnitCounter > -1 Then
                                        'enemy unit, no possible movement (should have been removed)
                                        roadscore = System.Math.Max(105, MoveMatrix(Slot, x, y) + 100)
                                    ElseIf game.Data.LandscapeTypeObj(game.Data.MapObj(0).HexObj(c2.x, c2.y).LandscapeType).IsSea Then
                                        roadscore = 9999
                                    ElseIf (game.Data.MapObj(0).HexObj(x, y).RoadType(dir - 1) > -1) Then
                                        'unmanned hexes
                                        roadscore = System.Math.Max(105, MoveMatrix(Slot, x, y) + STRATEGY_MOVEDIVIDER)
                                        If roadscore > 300 And (FullAdvanceMatrix(x, y) = 0 And TscoreMatrix(x, y) <= 0) Then
                                            roadscore = 9999
                                        End If
                                    ElseIf game.Data.MapObj(0).HexObj(c2.x, c2.y).LandscapeType = 6 Then
                                        'Continue Along road
                                        roadscore = System.Math.Max(105, MoveMatrix(Slot, x, y) + 150)
                                        If roadscore > 300 And (FullAdvanceMatrix(x, y) = 0 And TscoreMatrix(x, y) <= 0) Then
                                            roadscore = 9999
                                        End If
                                    Else
                                        'Onto non road hexes, expensive
                                        roadscore = System.Math.Max(105, MoveMatrix(Slot, x, y) + STRATEGY_MINIMUMEPATURN)
                                        If roadscore > 300 And (FullAdvanceMatrix(x, y) = 0 And TscoreMatrix(x, y) <= 0) Then
                                            roadscore = 9999
                                        End If
                                    End If
                                Else
                                    ' Hexes that are neither allied nor hostile cannot be entered.
                                    roadscore = 9999
                                End If

                                'Extra cost for crossing river without bridge
                                If game.Data.MapObj(0).HexObj(c.x, c.y).RiverType(dir - 1) > -1 And Not game.Data.MapObj(0).HexObj(c.x, c.y).Bridge(dir - 1) Then
                                    ' Crossing an unbridged river on the shared side costs 140
                                    ' more. Example: 200 + 50 into hostile open ground is 250, and
                                    ' with the river it is 390. A blocked 9999 plus 140 still
                                    ' fails the test below.
                                    roadscore = roadscore + 140
                                End If

                                ' A hex is updated only when the new cost is lower and not
                                ' blocked, so the loop ends once a full pass changes nothing.
                                If roadscore < MoveMatrix(Slot, c2.x, c2.y) And roadscore < 9999 Then
                                    MoveMatrix(Slot, c2.x, c2.y) = roadscore
                                    'UPGRADE_WARNING: Couldn't resolve default property of object MoveMatrixCameFrom(). Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
                                    MoveMatrixCameFrom(Slot, c2.x, c2.y).x = CType(c.x, Byte)
                                    'UPGRADE_WARNING: Couldn't resolve default property of object MoveMatrixCameFrom(). Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
                                    MoveMatrixCameFrom(Slot, c2.x, c2.y).y = CType(c.y, Byte)
                                    'UPGRADE_WARNING: Couldn't resolve default property of object MoveMatrixCameFrom().onmap. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
                                    MoveMatrixCameFrom(Slot, c2.x, c2.y).onmap = c.onmap
                                    ctrl = True
                                    HexScore(c2.x, c2.y) = loopsearch + 1
                                End If
                            End If
                        Next dir
                    End If
                Next y
            Next x
        End While

    End Sub
    ''' <summary>
    ''' Marks the group HQ's target areas in tArea and rebuilds DistToTArea and DistFromTArea as
    ''' fresh map-sized arrays. The marks are 1 attack, 2 defend, 5 follow-up, 6 fallback and 3 for
    ''' hexes whose SupplyMatrix equals OpGroup. Distances then spread out from the marked hexes.
    ''' The group must have an HQ, because its index is used directly, and tArea must already have
    ''' the map's size.
    ''' </summary>
    Public Sub SetTArea()
        Dim x As Integer
        Dim y As Integer
        Dim dir As Integer
        Dim n As Integer
        Dim HQ As Integer
        Dim c As Coordinate
        HQ = GetGroupHQ(OpGroup)
        ' ReDim fills DistFromTArea with 0, so marked hexes and hexes out of range keep 0 there.
        ReDim DistToTArea(game.Data.MapObj(0).MapWidth, game.Data.MapObj(0).MapHeight)
        ReDim DistFromTArea(game.Data.MapObj(0).MapWidth, game.Data.MapObj(0).MapHeight)

        For x = 0 To game.Data.MapObj(0).MapWidth
            For y = 0 To game.Data.MapObj(0).MapHeight
                tArea(x, y) = 0
                DistToTArea(x, y) = 9999
                ' Narrow areas are checked before wide ones, and attack before defend, follow-up
                ' and fallback. A hex in several areas gets the first match, and supply ground
                ' counts only when no area matches.
                If AreaMatrixNarrow(x, y) = game.Data.UnitObj(HQ).AIAttack Then
                    tArea(x, y) = 1
                    DistToTArea(x, y) = 0
                ElseIf AreaMatrixNarrow(x, y) = game.Data.UnitObj(HQ).AIDefend Then
                    tArea(x, y) = 2
                    DistToTArea(x, y) = 0
                ElseIf AreaMatrixNarrow(x, y) = game.Data.UnitObj(HQ).AIFollowup Then
                    tArea(x, y) = 5
                    DistToTArea(x, y) = 0
                ElseIf AreaMatrixNarrow(x, y) = game.Data.UnitObj(HQ).AIFallback Then
                    tArea(x, y) = 6
                    DistToTArea(x, y) = 0
                ElseIf AreaMatrixWide(x, y) = game.Data.UnitObj(HQ).AIAttack Then
                    tArea(x, y) = 1
                    DistToTArea(x, y) = 0
                ElseIf AreaMatrixWide(x, y) = game.Data.UnitObj(HQ).AIDefend Then
                    tArea(x, y) = 2
                    DistToTArea(x, y) = 0
                ElseIf AreaMatrixWide(x, y) = game.Data.UnitObj(HQ).AIFollowup Then
                    tArea(x, y) = 5
                    DistToTArea(x, y) = 0
                ElseIf AreaMatrixWide(x, y) = game.Data.UnitObj(HQ).AIFallback Then
                    tArea(x, y) = 6
                    DistToTArea(x, y) = 0
                ElseIf SupplyMatrix(x, y) = OpGroup Then
                    tArea(x, y) = 3 'value 3 (left ground)
                    DistToTArea(x, y) = 0
                End If
            Next y
        Next x

        ' Ten passes spread the distance by one hex each. Hexes more than 10 steps from any marked
        ' hex keep 9999.
        n = 0
        While n <= 9
            For x = 0 To game.Data.MapObj(0).MapWidth
                For y = 0 To game.Data.MapObj(0).MapHeight
                    If DistToTArea(x, y) = n Then
                        dir = 1
                        While dir <= 6
                            'UPGRADE_WARNING: Couldn't resolve default property of object HexNeighbour(). Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
                            c = game.HandyFunctionsObj.HexNeighbour(x, y, 0, dir)
                            If c.onmap Then
                                ' An unmarked neighbour first reached at level n gets distance n +
                                ' 1. If it already holds n + 1 from an earlier source in the same
                                ' pass, it is overwritten, so among equally near regions the
                                ' source scanned last, in x-then-y order, sets the type.
                                If DistToTArea(c.x, c.y) > n Then
                                    DistToTArea(c.x, c.y) = n + 1
                                    ' DistFromTArea carries the tArea value of the region the
                                    ' distance came from. Example: a hex two steps from an attack
                                    ' hex gets DistToTArea 2 and DistFromTArea 1.
                                    If n > 0 Then
                                        DistFromTArea(c.x, c.y) = DistFromTArea(x, y)
                                    Else
                                        DistFromTArea(c.x, c.y) = tArea(x, y)
                                    End If
                                End If
                            End If
                            dir = dir + 1
                        End While
                    End If
                Next y
            Next x
            n = n + 1
        End While
    End Sub
    ''' <summary>
    ''' Always returns 0 for every hex; the coordinates are not read.
    ''' </summary>
    Public Function GetLoseHexScore(ByVal ix As Integer, ByVal iy As Integer) As Integer
        Return 0
    End Function
    ''' <summary>
    ''' Reads the precomputed score for a hex, from the counterattack matrix when IsCounterAttack is
    ''' set. When j names a hex side (0–5) with a river, the score is cut to a quarter.
    ''' </summary>
    Public Function GetTscore(ByVal ix As Integer, ByVal iy As Integer, Optional ByVal j As Integer = -1, Optional ByVal IsCounterAttack As Boolean = False, Optional ByVal MakeLog As Boolean = False) As Integer
        Dim retValue As Integer

        If IsCounterAttack Then
            retValue = TscoreCounterMatrix(ix, iy)
        Else
            retValue = TscoreMatrix(ix, iy)
        End If

        If j > -1 AndAlso game.Data.MapObj(0).HexObj(ix, iy).RiverType(j) > -1 Then
            ' CInt rounds halves to even. For example 10 × 0.25 = 2.5 gives 2, and 7 × 0.25 = 1.75
            ' gives 2.
            retValue = CInt(retValue * 0.25)
        End If
        Return retValue

    End Function
End Class
