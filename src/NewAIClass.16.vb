Option Strict Off
Option Explicit On
Partial Public Class NewAIClass

    ''' <summary>
    ''' Runs a movement prediction from each supply source and keeps the lowest value per hex, then
    ''' seeds hexes with headquarters groups and spreads group numbers first along the came-from
    ''' path and then up to four hexes outward. OnlyReal stops the work right after the first real
    ''' pass.
    ''' </summary>
    Public Sub MakeSupplyMatrix(Optional ByVal OnlyReal As Boolean = False)
        Dim a, b As Integer
        Dim c, d, Tid1, Tid3, x2, y2, h1, RulerRegime As Integer
        Dim Owner(,) As Integer
        Dim Checked(,) As Integer
        Dim Neighbour As Coordinate
        Dim SourceFound As Boolean

        ' VB ReDim bounds are inclusive, so each array has MapWidth + 1 columns and MapHeight + 1
        ' rows, which matches the 0-to-MapWidth loops below.
        ReDim Owner(Me.game.Data.MapObj(0).MapWidth, Me.game.Data.MapObj(0).MapHeight)
        ReDim Checked(Me.game.Data.MapObj(0).MapWidth, Me.game.Data.MapObj(0).MapHeight)

        ReDim SupplyMatrix(Me.game.Data.MapObj(0).MapWidth, Me.game.Data.MapObj(0).MapHeight)
        ReDim SupplyMatrixPrognosis(Me.game.Data.MapObj(0).MapWidth, Me.game.Data.MapObj(0).MapHeight)
        ReDim SupplyMatrixPrognosisEasyRoads(Me.game.Data.MapObj(0).MapWidth, Me.game.Data.MapObj(0).MapHeight)
        ReDim SupplyMatrixReal(Me.game.Data.MapObj(0).MapWidth, Me.game.Data.MapObj(0).MapHeight)
        ReDim SupplyMatrixPrognosisCameFrom(Me.game.Data.MapObj(0).MapWidth, Me.game.Data.MapObj(0).MapHeight)
        ReDim SupplyMatrixRealCameFrom(Me.game.Data.MapObj(0).MapWidth, Me.game.Data.MapObj(0).MapHeight)
        ReDim SupplyMatrixDistance(Me.game.Data.MapObj(0).MapWidth, Me.game.Data.MapObj(0).MapHeight)

        For b = 0 To Me.game.Data.MapObj(0).MapWidth
            For c = 0 To Me.game.Data.MapObj(0).MapHeight
                SupplyMatrix(b, c) = -1
                ' Starting at 9999 lets the first source's value always win in the minimum checks
                ' below.
                SupplyMatrixReal(b, c) = 9999
                SupplyMatrixPrognosis(b, c) = 9999
                SupplyMatrixPrognosisEasyRoads(b, c) = 9999
                SupplyMatrixDistance(b, c) = -1
                Owner(b, c) = 0
            Next c
        Next b

        ' When rule variable 335 is positive, supply sources come from four slot groups of the
        ' regime starting at that index: offsets 0 and 1 give the hex, and a positive value at
        ' offset 3 turns the group on. Otherwise each area that IsAreaSupplySource accepts is a
        ' source.
        If Me.game.Data.RuleVar(335) > 0 Then
            For a = 0 To 3
                If Me.game.Data.RegimeObj(GetGameDataTurn()).RegimeSlot((Me.game.Data.RuleVar(335) + 3) + (a * 4)) > 0 Then

                    RulerRegime = Me.game.Data.MapObj(0).HexObj(Me.game.Data.RegimeObj(GetGameDataTurn()).RegimeSlot((Me.game.Data.RuleVar(335) + 0) + (a * 4)), Me.game.Data.RegimeObj(GetGameDataTurn()).RegimeSlot((Me.game.Data.RuleVar(335) + 1) + (a * 4))).Regime

                    ' A slot hex only counts as a source when its current regime is the side's own
                    ' or an ally's.
                    If Me.game.HandyFunctionsObj.IsAlliedOrSelf(RulerRegime, GetGameDataTurn(), False) Then
                        SourceFound = True

                        'ORDINARY
                        Me.game.HandyFunctionsObj.MakeMovePrediction2(GetGameDataTurn(), CInt(Me.game.Data.RuleVar(99)), 99, CInt(Me.game.Data.RuleVar(3)), Me.game.Data.RegimeObj(GetGameDataTurn()).RegimeSlot((Me.game.Data.RuleVar(335) + 0) + (a * 4)), Me.game.Data.RegimeObj(GetGameDataTurn()).RegimeSlot((Me.game.Data.RuleVar(335) + 1) + (a * 4)), 0, True, True, False, True, False, False, False, False, False, False, False, 0, False, False, False, False, -1, -1, -1, -1, 0, 9999, -1, 0)

                        For b = 0 To Me.game.Data.MapObj(0).MapWidth
                            For c = 0 To Me.game.Data.MapObj(0).MapHeight
                                ' Keeps the minimum over sources. Example: source A gives 12 and
                                ' source B gives 7 at one hex, so the hex keeps 7 and B's
                                ' came-from link.
                                If SupplyMatrixReal(b, c) > Me.game.EditObj.TempValue(0).Value(b, c) Then
                                    SupplyMatrixReal(b, c) = Me.game.EditObj.TempValue(0).Value(b, c)
                                    SupplyMatrixRealCameFrom(b, c) = Me.game.EditObj.TempCameFrom(0).Value(b, c)
                                End If
                            Next c
                        Next b

                        ' Exits the whole Sub, not just this loop, so later sources, the prognosis
                        ' arrays and the group assignment are not processed.
                        If OnlyReal Then Exit Sub

                        ' The second call differs from the first only in one flag; its values are
                        ' merged into SupplyMatrixPrognosisEasyRoads without a came-from link.
                        Me.game.HandyFunctionsObj.MakeMovePrediction2(GetGameDataTurn(), CInt(Me.game.Data.RuleVar(99)), 99, CInt(Me.game.Data.RuleVar(3)), Me.game.Data.RegimeObj(GetGameDataTurn()).RegimeSlot((Me.game.Data.RuleVar(335) + 0) + (a * 4)), Me.game.Data.RegimeObj(GetGameDataTurn()).RegimeSlot((Me.game.Data.RuleVar(335) + 1) + (a * 4)), 0, True, False, False, True, False, False, False, False, False, False, False, 0, False, False, False, False, -1, -1, -1, -1, 0, 9999, -1, 0)

                        For b = 0 To Me.game.Data.MapObj(0).MapWidth
                            For c = 0 To Me.game.Data.MapObj(0).MapHeight
                                If SupplyMatrixPrognosisEasyRoads(b, c) > Me.game.EditObj.TempValue(0).Value(b, c) Then
                                    SupplyMatrixPrognosisEasyRoads(b, c) = Me.game.EditObj.TempValue(0).Value(b, c)
                                End If
                            Next c
                        Next b

                        ' The third call differs from the second in one more flag, and it is the
                        ' last call, so its TempCameFrom is what the path walk at the group stage
                        ' follows.
                        Me.game.HandyFunctionsObj.MakeMovePrediction2(GetGameDataTurn(), CInt(Me.game.Data.RuleVar(99)), 99, CInt(Me.game.Data.RuleVar(3)), Me.game.Data.RegimeObj(GetGameDataTurn()).RegimeSlot((Me.game.Data.RuleVar(335) + 0) + (a * 4)), Me.game.Data.RegimeObj(GetGameDataTurn()).RegimeSlot((Me.game.Data.RuleVar(335) + 1) + (a * 4)), 0, True, False, False, True, False, False, False, False, False, False, False, 0, True, False, False, False, -1, -1, -1, -1, 0, 9999, -1, 0)


                        For b = 0 To Me.game.Data.MapObj(0).MapWidth
                            For c = 0 To Me.game.Data.MapObj(0).MapHeight

                                If SupplyMatrixPrognosis(b, c) > Me.game.EditObj.TempValue(0).Value(b, c) Then
                                    SupplyMatrixPrognosis(b, c) = Me.game.EditObj.TempValue(0).Value(b, c)
                                    SupplyMatrixPrognosisCameFrom(b, c) = Me.game.EditObj.TempCameFrom(0).Value(b, c)
                                End If
                            Next c
                        Next b

                    End If

                End If
            Next a
        Else
            ' The loop includes AreaCount, so AreaCenter must have that many + 1 entries.
            For a = 0 To Me.AreaCount
                If IsAreaSupplySource(a, Me.game.Data.Turn) Then
                    SourceFound = True
                    'ORDINARY
                    Me.game.HandyFunctionsObj.MakeMovePrediction2(GetGameDataTurn(), CInt(Me.game.Data.RuleVar(99)), 99, CInt(Me.game.Data.RuleVar(3)), Me.AreaCenter(a).x, Me.AreaCenter(a).y, 0, True, True, False, True, False, False, False, False, False, False, False, 0, False, False, False, False, -1, -1, -1, -1, 0, 9999, -1, 0)

                    For b = 0 To Me.game.Data.MapObj(0).MapWidth
                        For c = 0 To Me.game.Data.MapObj(0).MapHeight
                            If SupplyMatrixReal(b, c) > Me.game.EditObj.TempValue(0).Value(b, c) Then
                                SupplyMatrixReal(b, c) = Me.game.EditObj.TempValue(0).Value(b, c)
                                SupplyMatrixRealCameFrom(b, c) = Me.game.EditObj.TempCameFrom(0).Value(b, c)
                            End If
                        Next c
                    Next b

                    ' As in the slot branch, this leaves the whole Sub after the first area
                    ' source's real pass.
                    If OnlyReal Then Exit Sub

                    Me.game.HandyFunctionsObj.MakeMovePrediction2(GetGameDataTurn(), CInt(Me.game.Data.RuleVar(99)), 99, CInt(Me.game.Data.RuleVar(3)), Me.AreaCenter(a).x, Me.AreaCenter(a).y, 0, True, False, False, True, False, False, False, False, False, False, False, 0, False, False, False, False, -1, -1, -1, -1, 0, 9999, -1, 0)

                    For b = 0 To Me.game.Data.MapObj(0).MapWidth
                        For c = 0 To Me.game.Data.MapObj(0).MapHeight
                            If SupplyMatrixPrognosisEasyRoads(b, c) > Me.game.EditObj.TempValue(0).Value(b, c) Then
                                SupplyMatrixPrognosisEasyRoads(b, c) = Me.game.EditObj.TempValue(0).Value(b, c)
                            End If
                        Next c
                    Next b

                    Me.game.HandyFunctionsObj.MakeMovePrediction2(GetGameDataTurn(), CInt(Me.game.Data.RuleVar(99)), 99, CInt(Me.game.Data.RuleVar(3)), Me.AreaCenter(a).x, Me.AreaCenter(a).y, 0, True, False, False, True, False, False, False, False, False, False, False, 0, True, False, False, False, -1, -1, -1, -1, 0, 9999, -1, 0)

                    For b = 0 To Me.game.Data.MapObj(0).MapWidth
                        For c = 0 To Me.game.Data.MapObj(0).MapHeight
                            If SupplyMatrixPrognosis(b, c) > Me.game.EditObj.TempValue(0).Value(b, c) Then
                                SupplyMatrixPrognosis(b, c) = Me.game.EditObj.TempValue(0).Value(b, c)
                                SupplyMatrixPrognosisCameFrom(b, c) = Me.game.EditObj.TempCameFrom(0).Value(b, c)
                            End If
                        Next c
                    Next b
                End If
            Next a

        End If
        ' Without any supply source no hex is charged an easy-road supply cost.
        If Not SourceFound Then ReDim SupplyMatrixPrognosisEasyRoads(Me.game.Data.MapObj(0).MapWidth, Me.game.Data.MapObj(0).MapHeight)
        ' Each group with a headquarters unit seeds one hex. When two groups seed the same hex,
        ' the group with the higher index overwrites the earlier one in SupplyMatrix.
        For h1 = 0 To Me.GroupCounter
            Tid1 = GetGroupHQ(h1)
            If Tid1 > -1 Then
                If Me.GroupType(h1) <= 5 Then
                    x2 = Me.game.Data.UnitObj(Tid1).X
                    y2 = Me.game.Data.UnitObj(Tid1).Y
                    ' A headquarters unit with a defend area that stands outside both its defend
                    ' and attack areas is seeded at its defend area's center instead. This happens
                    ' only when that area number is between 1 and AreaCount, so an area of 0 keeps
                    ' the unit's own hex.
                    If Me.game.Data.UnitObj(Tid1).AIDefend > -1 Then
                        If Not (Me.AreaMatrixWide(x2, y2) = Me.game.Data.UnitObj(Tid1).AIDefend Or Me.AreaMatrixWide(x2, y2) = Me.game.Data.UnitObj(Tid1).AIAttack) Then
                            If Me.game.Data.UnitObj(Tid1).AIDefend > 0 And Me.game.Data.UnitObj(Tid1).AIDefend <= Me.AreaCount Then
                                x2 = Me.AreaCenter(Me.game.Data.UnitObj(Tid1).AIDefend).x
                                y2 = Me.AreaCenter(Me.game.Data.UnitObj(Tid1).AIDefend).y
                            End If
                        End If
                    End If
                    SupplyMatrix(x2, y2) = h1
                    ' Owner and Checked both start at 1 on the seeds. They are the first level of
                    ' the two spreads below.
                    Owner(x2, y2) = 1
                    Checked(x2, y2) = 1
                End If
            End If
        Next h1

        ' Walks back from each seed along the latest prediction's came-from links. Each step marks
        ' the next hex with level c + 1, so Owner ends up flagging every hex on the paths toward
        ' the source. Hexes already marked stop the walk, which ends the loop.
        c = 0
        Do
            d = 0
            c = c + 1
            For Tid1 = 0 To Me.game.Data.MapObj(0).MapWidth
                For Tid3 = 0 To Me.game.Data.MapObj(0).MapHeight
                    If Owner(Tid1, Tid3) = c Then
                        Neighbour = Me.game.EditObj.TempCameFrom(0).Value(Tid1, Tid3)
                        If Neighbour.onmap And Owner(Neighbour.x, Neighbour.y) = 0 Then
                            Owner(Neighbour.x, Neighbour.y) = c + 1
                            d = 1
                        End If
                    End If
                Next Tid3
            Next Tid1
        Loop Until d = 0

        ' Breadth-first spread of group numbers over the path hexes flagged by Owner. Each hex
        ' takes the group of the neighbour that reached it in the earliest round, and within one
        ' round scan order decides, so a hex between two seeds goes to the nearer one.
        c = 0
        Do
            d = 0
            c = c + 1
            For Tid1 = 0 To Me.game.Data.MapObj(0).MapWidth
                For Tid3 = 0 To Me.game.Data.MapObj(0).MapHeight
                    If Checked(Tid1, Tid3) = c And Owner(Tid1, Tid3) > 0 Then
                        For b = 1 To 6
                            Neighbour = Me.game.HandyFunctionsObj.HexNeighbour(Tid1, Tid3, 0, b)
                            ' Only hexes on the marked paths can be claimed, so groups do not
                            ' spread into the rest of the map here.
                            If Neighbour.onmap And Owner(Neighbour.x, Neighbour.y) > 0 And Checked(Neighbour.x, Neighbour.y) = 0 Then
                                Checked(Neighbour.x, Neighbour.y) = c + 1
                                SupplyMatrix(Neighbour.x, Neighbour.y) = SupplyMatrix(Tid1, Tid3)
                                d = 1
                            End If
                        Next b
                    End If
                Next Tid3
            Next Tid1
        Loop Until d = 0

        ' Resets Owner to level 1 on every hex that now has a group, and gives those hexes
        ' distance 0, to start the outward spread.
        For Tid1 = 0 To Me.game.Data.MapObj(0).MapWidth
            For Tid3 = 0 To Me.game.Data.MapObj(0).MapHeight
                Owner(Tid1, Tid3) = 0
                If SupplyMatrix(Tid1, Tid3) > -1 Then
                    Owner(Tid1, Tid3) = 1
                    SupplyMatrixDistance(Tid1, Tid3) = 0
                End If
            Next Tid3
        Next Tid1

        c = 0
        Do
            d = 0
            c = c + 1
            For Tid1 = 0 To Me.game.Data.MapObj(0).MapWidth
                For Tid3 = 0 To Me.game.Data.MapObj(0).MapHeight
                    If Owner(Tid1, Tid3) = c Then
                        For b = 1 To 6
                            Neighbour = Me.game.HandyFunctionsObj.HexNeighbour(Tid1, Tid3, 0, b)
                            ' The regime check is on the hex being spread from, not on the
                            ' neighbour. A hex of another regime can still receive a group, but it
                            ' never passes the group on.
                            If Neighbour.onmap AndAlso (Me.game.Data.MapObj(0).HexObj(Tid1, Tid3).Regime = GetGameDataTurn() And Owner(Neighbour.x, Neighbour.y) = 0) Then
                                Owner(Neighbour.x, Neighbour.y) = c + 1
                                SupplyMatrix(Neighbour.x, Neighbour.y) = SupplyMatrix(Tid1, Tid3)
                                ' Ring c sets distance c on the hexes it reaches. Example: a hex
                                ' two steps from the network is reached in round 2 and gets
                                ' distance 2.
                                SupplyMatrixDistance(Neighbour.x, Neighbour.y) = c
                                d = 1
                            End If
                        Next b
                    End If
                Next Tid3
            Next Tid1


        Loop Until d = 0 Or c >= 4

    End Sub

    ''' <summary>
    ''' Fills SupplyCounterMatrix with the lowest prediction value over the slot-based sources,
    ''' using its own set of prediction flags. It has no area-source branch, so with rule variable
    ''' 335 at 0 or below every hex stays 9999.
    ''' </summary>
    Public Sub MakeSupplyCounterOwnerMatrix()
        Dim a, b, c As Integer
        Dim Owner(,) As Integer
        Dim Checked(,) As Integer

        ReDim Owner(Me.game.Data.MapObj(0).MapWidth, Me.game.Data.MapObj(0).MapHeight)
        ReDim Checked(Me.game.Data.MapObj(0).MapWidth, Me.game.Data.MapObj(0).MapHeight)
        ReDim SupplyCounterMatrix(Me.game.Data.MapObj(0).MapWidth, Me.game.Data.MapObj(0).MapHeight)


        For b = 0 To Me.game.Data.MapObj(0).MapWidth
            For c = 0 To Me.game.Data.MapObj(0).MapHeight
                SupplyCounterMatrix(b, c) = 9999
                Owner(b, c) = 0
            Next c
        Next b

        If Me.game.Data.RuleVar(335) > 0 Then
            For a = 0 To 3
                ' Unlike MakeSupplyMatrix, a slot hex counts here no matter which regime holds it
                ' now.
                If Me.game.Data.RegimeObj(GetGameDataTurn()).RegimeSlot((Me.game.Data.RuleVar(335) + 3) + (a * 4)) > 0 Then
                    'ORDINARY
                    Me.game.HandyFunctionsObj.MakeMovePrediction2(GetGameDataTurn(), CInt(Me.game.Data.RuleVar(99)), 99, CInt(Me.game.Data.RuleVar(3)), Me.game.Data.RegimeObj(GetGameDataTurn()).RegimeSlot((Me.game.Data.RuleVar(335) + 0) + (a * 4)), Me.game.Data.RegimeObj(GetGameDataTurn()).RegimeSlot((Me.game.Data.RuleVar(335) + 1) + (a * 4)), 0, True, True, False, True, False, False, False, False, False, False, False, 0, True, False, True, False, -1, -1, -1, -1, 0, 9999, -1, 0)

                    For b = 0 To Me.game.Data.MapObj(0).MapWidth
                        For c = 0 To Me.game.Data.MapObj(0).MapHeight
                            ' Same minimum merge as in MakeSupplyMatrix; no came-from links are
                            ' kept.
                            If SupplyCounterMatrix(b, c) > Me.game.EditObj.TempValue(0).Value(b, c) Then
                                SupplyCounterMatrix(b, c) = Me.game.EditObj.TempValue(0).Value(b, c)
                            End If
                        Next c
                    Next b
                End If
            Next a

        End If


    End Sub

    ''' <summary>
    ''' Same as MakeSupplyCounterOwnerMatrix, but one more prediction flag is set and the result
    ''' goes to SupplyTempOwnerMatrix. Hexes stay 9999 when no slot source is active or the rule
    ''' variable is not positive.
    ''' </summary>
    Public Sub MakeSupplyTempOwnerMatrix()
        Dim a, b, c As Integer
        Dim Owner(,) As Integer
        Dim Checked(,) As Integer

        ReDim Owner(Me.game.Data.MapObj(0).MapWidth, Me.game.Data.MapObj(0).MapHeight)
        ReDim Checked(Me.game.Data.MapObj(0).MapWidth, Me.game.Data.MapObj(0).MapHeight)
        ReDim SupplyTempOwnerMatrix(Me.game.Data.MapObj(0).MapWidth, Me.game.Data.MapObj(0).MapHeight)

        For b = 0 To Me.game.Data.MapObj(0).MapWidth
            For c = 0 To Me.game.Data.MapObj(0).MapHeight
                SupplyTempOwnerMatrix(b, c) = 9999
                Owner(b, c) = 0
            Next c
        Next b

        If Me.game.Data.RuleVar(335) > 0 Then
            For a = 0 To 3
                If Me.game.Data.RegimeObj(GetGameDataTurn()).RegimeSlot((Me.game.Data.RuleVar(335) + 3) + (a * 4)) > 0 Then
                    'ORDINARY
                    Me.game.HandyFunctionsObj.MakeMovePrediction2(GetGameDataTurn(), CInt(Me.game.Data.RuleVar(99)), 99, CInt(Me.game.Data.RuleVar(3)), Me.game.Data.RegimeObj(GetGameDataTurn()).RegimeSlot((Me.game.Data.RuleVar(335) + 0) + (a * 4)), Me.game.Data.RegimeObj(GetGameDataTurn()).RegimeSlot((Me.game.Data.RuleVar(335) + 1) + (a * 4)), 0, True, True, False, True, False, False, False, False, False, False, False, 0, True, False, True, True, -1, -1, -1, -1, 0, 9999, -1, 0)

                    For b = 0 To Me.game.Data.MapObj(0).MapWidth
                        For c = 0 To Me.game.Data.MapObj(0).MapHeight
                            If SupplyTempOwnerMatrix(b, c) > Me.game.EditObj.TempValue(0).Value(b, c) Then
                                SupplyTempOwnerMatrix(b, c) = Me.game.EditObj.TempValue(0).Value(b, c)
                            End If
                        Next c
                    Next b
                End If
            Next a

        End If

    End Sub

    ''' <summary>
    ''' Scores every hex whose area code, in the area's slot, matches the area's code, then returns
    ''' the hex that sorts first in a SimpleList of those scores.
    ''' </summary>
    Public Function GetDefindedAreaCapitol(ByVal areanr As Integer) As Coordinate
        Dim a, b, c, d As Integer
        Dim Returncoordinate As Coordinate
        Dim LocList As SimpleList


        LocList = New SimpleList

        a = 0
        For b = 0 To Me.game.Data.MapObj(0).MapWidth
            For c = 0 To Me.game.Data.MapObj(0).MapHeight
                If Me.game.Data.AreaObj(areanr).Code = Me.game.Data.MapObj(0).HexObj(b, c).AreaCode(Me.game.Data.AreaObj(areanr).Slot) Then
                    d = 0
                    a = a + 1
                    ' A hex with a location scores 10, and each victory point adds 10 more.
                    ' Example: a location hex with 3 VP scores 10 + 30 = 40; a plain hex with no
                    ' VP scores 0 but is still listed.
                    If Me.game.Data.MapObj(0).HexObj(b, c).Location > -1 Then d = ROLEARMOUR
                    If Me.game.Data.MapObj(0).HexObj(b, c).VP > 0 Then d = d + (Me.game.Data.MapObj(0).HexObj(b, c).VP * ROLEARMOUR)
                    ' The counter a only gives each entry a running number in scan order. The
                    ' score d and the hex coordinates b and c go in next to it.
                    LocList.Add(a, d, b, c, 0, 0, 0, True)
                End If
            Next c
        Next b
        LocList.Sort()

        ' When no hex matched the area, the list holds no entries and the result stays off the map
        ' with onmap False; callers should check onmap before using x and y.
        Returncoordinate.onmap = False
        If LocList.Counter > -1 Then
            Returncoordinate.onmap = True
            Returncoordinate.x = LocList.Data1(0)
            Returncoordinate.y = LocList.Data2(0)
        End If

        Return Returncoordinate
    End Function

End Class
