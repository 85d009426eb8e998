Option Strict Off
Option Explicit On

Imports VB = Microsoft.VisualBasic
Partial Public Class NewAIClass

    ''' <summary>
    ''' Remaps remembered attack targets that point past RealAreaCount into the current area
    ''' numbering. For each hex in an area above RealAreaCount, it checks whether the stored
    ''' OldAINarrow layer held the unit's old target number there. The current area with the most
    ''' such hexes becomes the new target, and ties go to the lower number because the comparison is
    ''' strict. For example, if old area 42 overlaps 5 hexes of area 40 and 3 of area 41, AIAttack
    ''' becomes 40. With no overlap the target becomes -1.
    ''' </summary>
    Sub ResetExtraAreaMemory()

        Dim AreaCounter(AreaCount) As Integer
        Dim BestArea As Integer
        Dim BestValue As Integer
        For h = 0 To game.Data.UnitCounter
            If game.Data.UnitObj(h).X > -1 And game.Data.UnitObj(h).PreDef = -1 Then
                If GetRegime(game.Data.UnitObj(h).Regime) = GetGameDataTurn() Then
                    If game.Data.UnitObj(h).AIAttack > RealAreaCount Then
                        ' Cleared for every unit so counts never carry over from the previous
                        ' unit.
                        ReDim AreaCounter(AreaCount)
                        For i = 0 To game.Data.MapObj(0).MapWidth
                            For j = 0 To game.Data.MapObj(0).MapHeight
                                If AreaMatrixNarrow(i, j) > RealAreaCount Then
                                    If game.Data.RegimeObj(GetGameDataTurn()).OldAINarrow(0).Value(i, j) = game.Data.UnitObj(h).AIAttack Then
                                        AreaCounter(AreaMatrixNarrow(i, j)) = AreaCounter(AreaMatrixNarrow(i, j)) + 1
                                    End If
                                End If
                            Next
                        Next

                        BestArea = 0
                        BestValue = 0
                        For k = 0 To AreaCount
                            If AreaCounter(k) > BestValue Then
                                BestValue = AreaCounter(k)
                                BestArea = k
                            End If
                        Next

                        ' Only areas above RealAreaCount can gain counts, so 0 here means no hex
                        ' matched at all.
                        If BestArea > 0 Then
                            game.Data.UnitObj(h).AIAttack = BestArea
                        Else
                            game.Data.UnitObj(h).AIAttack = -1
                        End If
                    End If
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Needs AreaCenter and AreaCount from the area build and is run before MakeGroups in InitAI.
    ''' Friendly areas scan a 17 by 17 box around their centre and ignore weak stacks, so a lone
    ''' low-power unit does not count as a nearby enemy.
    ''' </summary>
    Sub MakeDistanceEnemyToArea()

        Dim GoOn As Integer
        Dim Xc As Integer
        Dim Yc As Integer
        Dim x As Integer
        Dim y As Integer
        Dim i As Integer
        Dim BestDistance As Integer
        Dim TempDistance As Integer
        Dim TempStrength As Integer
        Dim StrengthLimit As Integer
        Dim RangeLimit As Integer
        StrengthLimit = GetAverageEnemyUnitPowerPointsAbsolute()
        ' Sets the half-width of the square scanned around each area centre. It also bounds which
        ' hexes can count, so any result other than 99 comes from this box.
        RangeLimit = 8

        ReDim AreaClosestEnemy(AreaCount)
        For k = 1 To AreaCount
            Xc = AreaCenter(k).x
            Yc = AreaCenter(k).y
            BestDistance = 99
            ' Areas not held by the side to move get 0 and are never scanned.
            If GetRegime(game.Data.MapObj(0).HexObj(Xc, Yc).Regime) <> GetGameDataTurn() Then
                AreaClosestEnemy(k) = 0
            Else
                For x = Xc - RangeLimit To Xc + RangeLimit
                    For y = Yc - RangeLimit To Yc + RangeLimit
                        If x > -1 And y > -1 And x <= game.Data.MapObj(0).MapWidth And y <= game.Data.MapObj(0).MapHeight Then
                            If GetRegime(game.Data.MapObj(0).HexObj(x, y).Regime) <> GetGameDataTurn() Then
                                If game.Data.MapObj(0).HexObj(x, y).UnitCounter > -1 Then
                                    GoOn = 0
                                    For h = 0 To game.Data.MapObj(0).HexObj(x, y).UnitCounter
                                        TempStrength = GetUnitPower(game.Data.MapObj(0).HexObj(x, y).UnitList(h), False, -1, -1, -1, -1, False, 10, False, False, False)
                                        ' A stack counts when any one of its units exceeds a tenth
                                        ' of the average enemy unit power. For example, with an
                                        ' average of 400 a unit above 40 qualifies. The division
                                        ' is floating point, so 45/10 = 4.5 and a power of 5
                                        ' passes.
                                        If TempStrength > StrengthLimit / 10 Then
                                            GoOn = 1
                                            Exit For
                                        End If
                                    Next
                                    If GoOn = 1 Then
                                        TempDistance = game.HandyFunctionsObj.Distance(Xc, Yc, 0, x, y, 0, 9999)
                                        If TempDistance < BestDistance Then
                                            BestDistance = TempDistance
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    Next
                Next
                AreaClosestEnemy(k) = BestDistance
            End If
        Next


    End Sub

    ''' <summary>
    ''' Drives the whole turn, and the call order matters. InitialCalculations allocates the
    ''' matrices, the area build must come before ResetExtraAreaMemory and the enemy distances, and
    ''' MakeGroups sets GroupCounter before the assessment and strategy search read it. Every early
    ''' exit clears game.AIRunning.
    ''' </summary>
    Sub InitAI()
        Dim m As Integer

        game.EditObj.TempAIString = "Preparing AI Initialization"
        game.EditObj.AIProgressNow = 0
        game.EditObj.AIProgressMax = 100

        LogCounter = -1
        LogCounter2 = -1
        ' If the same regime runs twice in a row the guard is reset and the run proceeds. The run
        ' stops when the previous regime is this regime's UberRegime.
        If LastRegime = game.Data.Turn Then
            LastRegime = -1
        ElseIf LastRegime > -1 And game.Data.RegimeObj(game.Data.Turn).UberRegime = LastRegime Then
            game.AIRunning = False
            Exit Sub
        End If
        ' AndAlso keeps RegimeObj(LastRegime) from being indexed with -1. The run also stops when
        ' the previous regime shares the same UberRegime, which must not be -1.
        If LastRegime > -1 AndAlso (game.Data.RegimeObj(game.Data.Turn).UberRegime > -1 And game.Data.RegimeObj(game.Data.Turn).UberRegime = game.Data.RegimeObj(LastRegime).UberRegime) Then
            game.AIRunning = False
            Exit Sub
        End If

        ' Recorded before any work so the checks above see this regime on the next call.
        LastRegime = game.Data.Turn
        InitialCalculations()
        MakeCombatMatrix()
        MakeTempMovementTypes()
        MakeTempCategories()
        MakeAreaMatrix()
        ResetExtraAreaMemory()
        MakeDistanceEnemyToArea()
        MakeGroups()
        ' A negative count means no groups were formed, so there is nothing to plan.
        If GroupCounter < 0 Then
            game.AIRunning = False
            Exit Sub
        End If
        game.EventRelatedObj.DoCheckEvents(6)
        MakeCorpsAndAreaAssesment()
        FindBestStrategy(False)

        AddLog("BEST STRATEGY CALCULCATIONS")
        ' After the search, the chosen strategy is scored once more with every area placed in
        ' group 1, and the result is logged.
        For h = 0 To AreaCount
            AreaGroup(h) = 1
        Next
        CurrentAreaGroup = 1
        GetStrategyScore(BestStrategy, True, 1)
        AddLog("BEST STRATEGY")
        ' BestStrategy entries are decoded by Id range. Below 99000 the Id is a group index with
        ' five step areas. From 99000 to 198999 it is a stance entry, for example 99003 is group 3
        ' with Data1 as its stance. From 199000 up it is an air entry whose Data1 is another group
        ' index, or -1 for none.
        If VB.IsNothing(BestStrategy) = False Then
            For h = 0 To BestStrategy.Counter
                If BestStrategy.Id(h) < 99000 Then
                    m = BestStrategy.Id(h)
                    AddLog(GroupName(m) & ", STEP1=" & GetAreaName(BestStrategy.Data1(h), True) & ", STEP2=" & GetAreaName(BestStrategy.Data2(h), True) & ", STEP3=" & GetAreaName(BestStrategy.Data3(h), True) & ", STEP4=" & GetAreaName(BestStrategy.Data4(h), True) & ", STEP5=" & GetAreaName(BestStrategy.Data5(h), True))
                ElseIf BestStrategy.Id(h) < 199000 Then
                    m = BestStrategy.Id(h) - 99000
                    AddLog(GroupName(m) & ", STANCE=" & Str(BestStrategy.Data1(h)))
                Else
                    m = BestStrategy.Id(h) - 199000
                    If BestStrategy.Data1(h) > -1 Then
                        AddLog(GroupName(m) & ", AIRFORCE TOO=" & GroupName(BestStrategy.Data1(h)))
                    End If
                End If
            Next
        End If
        game.EditObj.TempAIString = "Make Supply Matrix"
        game.EditObj.AIProgressNow = 0
        game.EditObj.AIProgressMax = 100
        ' Supply is computed before the strategy is carried out and computed again after the
        ' strategic transfers change unit positions.
        MakeSupplyMatrix(False)
        game.EditObj.TempAIString = "Implement Best Strategy"
        game.EditObj.AIProgressNow = 0
        game.EditObj.AIProgressMax = 100
        ImplementBestStrategy()
        game.EditObj.TempAIString = "Re-order Groups"
        game.EditObj.AIProgressNow = 0
        game.EditObj.AIProgressMax = 100
        ' Regrouping and HQ changes only run when TempAIGroup is -1.
        If game.EditObj.TempAIGroup = -1 Then
            ReOrderGroups()
            game.EditObj.TempAIString = "Changing HQs"
            game.EditObj.AIProgressNow = 0
            game.EditObj.AIProgressMax = 100
            ChangingHQs()
        End If
        game.EditObj.TempAIString = "Init Strategic Transfers"
        game.EditObj.AIProgressNow = 0
        game.EditObj.AIProgressMax = 100

        InitStrategicTransfers(True)
        InitSetAirIntercept()

        MakeSupplyMatrix(False)
        ' Stores each grouped unit's assigned areas and stance as text. Here the check compares
        ' Regime to Turn directly rather than going through GetRegime.
        For h = 0 To game.Data.UnitCounter
            If game.Data.UnitObj(h).Regime = game.Data.Turn And game.Data.UnitObj(h).AIGroup > -1 Then
                game.Data.UnitObj(h).TempAIString = " Fallback = " & GetAreaName(game.Data.UnitObj(h).AIFallback, True) & ", Defend = " & GetAreaName(game.Data.UnitObj(h).AIDefend, True) & ", Attack= " & GetAreaName(game.Data.UnitObj(h).AIAttack, True) & ", Followup = " & GetAreaName(game.Data.UnitObj(h).AIFollowup, True) & ", Stance = " & VB.Str(game.Data.UnitObj(h).AIAttackStyle)
            End If
        Next
        game.EditObj.TempAIString = "Preparing AI execution"
        game.EditObj.AIProgressNow = 0
        game.EditObj.AIProgressMax = 100
        WriteLog()
        game.AIRunning = False
    End Sub

    ''' <summary>
    ''' Uses inclusive VB upper bounds, so every map-sized array covers 0..MapWidth by 0..MapHeight.
    ''' It collects garbage first because several large 91-layer arrays are reallocated on every AI
    ''' turn.
    ''' </summary>
    Sub InitialCalculations()
        System.GC.Collect()
        ReDim EnemyMatrix(90, game.Data.MapObj(0).MapWidth, game.Data.MapObj(0).MapHeight)
        ReDim EnemyMatrixCameFrom(90, game.Data.MapObj(0).MapWidth, game.Data.MapObj(0).MapHeight)
        ReDim tArea(game.Data.MapObj(0).MapWidth, game.Data.MapObj(0).MapHeight)
        ReDim MoveMatrix(90, game.Data.MapObj(0).MapWidth, game.Data.MapObj(0).MapHeight)
        ReDim MoveMatrixCameFrom(90, game.Data.MapObj(0).MapWidth, game.Data.MapObj(0).MapHeight)
        ReDim TempOwner(game.Data.MapObj(0).MapWidth, game.Data.MapObj(0).MapHeight)
        ReDim TempCounterOwner(game.Data.MapObj(0).MapWidth, game.Data.MapObj(0).MapHeight)

        ' Every unit, placed or not, gets FinalX and FinalY cleared and its current position saved
        ' in OldX and OldY.
        For h = 0 To game.Data.UnitCounter
            game.Data.UnitObj(h).FinalX = -1
            game.Data.UnitObj(h).FinalY = -1
            game.Data.UnitObj(h).OldX = game.Data.UnitObj(h).X
            game.Data.UnitObj(h).OldY = game.Data.UnitObj(h).Y
        Next

        ' Caches power and combat improvement for placed, non-predefined units only. Other units
        ' keep whatever values they held before.
        For h = 0 To game.Data.UnitCounter
            If game.Data.UnitObj(h).X > -1 And game.Data.UnitObj(h).PreDef = -1 Then
                game.Data.UnitObj(h).TempUnitPower = GetUnitPower(h, False, -1, -1, -1, -1, False, 10, False, False, False)
                game.Data.UnitObj(h).TempCombatImprovePercent = game.HandyFunctionsObj.GetCombatImprovePercent(h)
            End If
        Next


        ReDim AreaMatrixNarrow(game.Data.MapObj(0).MapWidth, game.Data.MapObj(0).MapHeight)
        ReDim AreaMatrixWide(game.Data.MapObj(0).MapWidth, game.Data.MapObj(0).MapHeight)
        ReDim CombatMatrix(game.Data.SFTypeCounter, game.Data.SFTypeCounter)

        ' Higher ProdBonus gives a bigger search. For example, ProdBonus 150 gives 3000 strategy
        ' moves and 400 moves for the best move, while 250 or more gives 5000 and 500.
        If game.Data.RegimeObj(game.Data.Turn).ProdBonus >= 250 Then
            DIFFICULTY_LEVEL_STRATEGY_MOVES = 5000
            DIFFICULTY_LEVEL_MOVES_FOR_BEST_MOVE = 500
        ElseIf game.Data.RegimeObj(game.Data.Turn).ProdBonus >= 100 Then
            DIFFICULTY_LEVEL_STRATEGY_MOVES = 3000
            DIFFICULTY_LEVEL_MOVES_FOR_BEST_MOVE = 400
        Else
            DIFFICULTY_LEVEL_STRATEGY_MOVES = 1500
            DIFFICULTY_LEVEL_MOVES_FOR_BEST_MOVE = 200
        End If
        If game.Data.RuleVar(358) <= 0 Then
            ATTACK_MINIMUM_ACTUAL_ATTACK = 55
        Else
            ATTACK_MINIMUM_ACTUAL_ATTACK = game.Data.RuleVar(358)
        End If
        ' With RuleVar 813 at 0 or 1 the threshold is multiplied by AIConservative, so a factor of
        ' 2 turns 55 into 110.
        If game.Data.RuleVar(813) = 0 Or game.Data.RuleVar(813) = 1 Then
            ATTACK_MINIMUM_ACTUAL_ATTACK = ATTACK_MINIMUM_ACTUAL_ATTACK * game.Data.RegimeObj(game.Data.Turn).AIConservative
        End If
    End Sub

    ''' <summary>
    ''' Must run after MakeGroups and the area build, because it sizes its outputs from GroupCounter
    ''' and AreaCount. It reads AreaMatrixNarrow before filling its gaps near the end, so the enemy
    ''' strength pass only sees hexes that are in narrow areas. CorpsStrength is not resized here
    ''' and must already have GroupCounter+1 slots.
    ''' </summary>
    Sub MakeCorpsAndAreaAssesment()
        Dim T As Integer
        Dim h As Integer
        Dim i As Integer
        Dim j As Integer
        Dim k As Integer
        Dim PowerNow As Integer
        Dim x As Integer
        Dim y As Integer
        Dim EPNow As Integer
        Dim AreaNr As Integer
        Dim TempStr As String
        Dim AreaStrengthEnemy() As Integer
        Dim AreaSupplyAvailable(AreaCount) As Integer
        Dim AreaStrength0() As Integer
        Dim XCenter As Integer
        Dim YCenter As Integer
        Dim MoveType As Integer
        '
        'to keep track of original reachability
        ReDim HisAreaDistance(GroupCounter, AreaCount)
        ReDim HisAreaDistanceFriendly(GroupCounter, AreaCount)
        '
        ReDim CorpsStartLoc(GroupCounter)
        ReDim CorpsEngineer(GroupCounter)
        ReDim CorpsLandStrength(GroupCounter)
        ReDim CorpsAirStrength(GroupCounter)
        '
        AddLog("CORPS STRENGTH ASSESMENT")
        For k = 0 To GroupCounter
            PowerNow = 0
            T = 0
            EPNow = 0
            For h = 0 To game.Data.UnitCounter
                If game.Data.UnitObj(h).PreDef = -1 AndAlso (game.Data.UnitObj(h).IsHQ = False And GetRegime(game.Data.UnitObj(h).Regime) = GetGameDataTurn() And game.Data.UnitObj(h).AIGroup = k) Then
                    '
                    j = GetUnitPower(h, True, -1, -1, -1, 0, False, 10, False, False, False)
                    ' Armour share adds half its percentage and role 8 adds its full percentage,
                    ' applied one after the other. For example, power 100 with 100% armour gives
                    ' 150, and 20% role 8 then gives 180.
                    j = j + j * (GetAIRolePercent(h, ROLEARMOUR) / 200)
                    ' infantry icreasing percentage
                    j = CLng(j + j * (GetAIRolePercent(h, 8) / 100))
                    '
                    PowerNow = PowerNow + j
                    T = T + GetUnitPower(h, True, -1, -1, -1, 2, False, 10, False, False, False)
                    EPNow = EPNow + game.HandyFunctionsObj.GetUnitEPGrowth(h)
                    ' Only units of TempCategory 1 add to CorpsLandStrength, while CorpsStrength
                    ' takes every counted unit.
                    If game.Data.UnitObj(h).TempCategory = 1 Then
                        CorpsLandStrength(k) = CorpsLandStrength(k) + j
                    End If
                End If
            Next
            CorpsStrength(k) = PowerNow
            CorpsAirStrength(k) = T
            If EPNow >= STRATEGY_MINIMUMEPATURN Then
                CorpsEngineer(k) = True
            End If
            CorpsStartLoc(k) = GetStartArea(k)
            ' This coordinate is only used in the log line. The one recomputed with True on the
            ' next call is the start point for both move predictions.
            Dim coord As Coordinate = GetAverageCorpsUnitCoord(k, -1, False)
            AddLog(GroupName(k) & " ==> LAND=" & Str(PowerNow) & ", AIR=" & Str(T) & "  Engineer=" & Str(CorpsEngineer(k)) & "   (avgloc=" & Str(coord.x) & "," & Str(coord.y) & ")")

            coord = GetAverageCorpsUnitCoord(k, -1, True)

            MoveType = GetAverageMoveTypeCorpsUnit(k)
            ' MakeMovePrediction2 leaves its costs in game.EditObj.TempValue(0), and these are
            ' read straight away at each area centre. The second prediction overwrites the same
            ' layer, so the reads cannot be moved after it.
            game.HandyFunctionsObj.MakeMovePrediction2(game.Data.Turn, MoveType, 0, 600, coord.x, coord.y, 0, True, False, False, True, False, False, False, False, False, False, False, 0, False, True, False, False, -1, -1, -1, -1, 0, 9999, -1, 0)
            For h = 1 To AreaCount
                HisAreaDistance(k, h) = game.EditObj.TempValue(0).Value(AreaCenter(h).x, AreaCenter(h).y)
                If HisAreaDistance(k, h) < 9999 Then
                End If
            Next
            game.HandyFunctionsObj.MakeMovePrediction2(game.Data.Turn, MoveType, 0, 600, coord.x, coord.y, 0, True, True, False, True, False, False, False, False, False, False, False, 0, False, True, False, False, -1, -1, -1, -1, 0, 9999, -1, 0)
            For h = 1 To AreaCount
                HisAreaDistanceFriendly(k, h) = game.EditObj.TempValue(0).Value(AreaCenter(h).x, AreaCenter(h).y)
                If HisAreaDistanceFriendly(k, h) < 9999 Then
                End If
            Next
        Next
        '
        ReDim AreaStrength(AreaCount)
        ReDim AreaStrengthEnemy(AreaCount)
        ReDim AreaStrength0(AreaCount)
        '
        For x = 0 To game.Data.MapObj(0).MapWidth
            For y = 0 To game.Data.MapObj(0).MapHeight
                AreaNr = AreaMatrixNarrow(x, y)
                If AreaNr > 0 Then
                    For h = 0 To game.Data.MapObj(0).HexObj(x, y).UnitCounter
                        i = game.Data.MapObj(0).HexObj(x, y).UnitList(h)
                        If GetRegime(game.Data.UnitObj(i).Regime) <> GetGameDataTurn() Then
                            EPNow = GetUnitPower(i, False, -1, -1, -1, -1, False, 10, True, False, False)
                            AreaStrength(AreaNr) = AreaStrength(AreaNr) + EPNow
                            If game.Data.UnitObj(i).LastSupplyPercent > -1 Then
                                AreaStrengthEnemy(AreaNr) = AreaStrengthEnemy(AreaNr) + (EPNow * game.Data.UnitObj(i).LastSupplyPercent)
                            End If
                        End If
                    Next
                End If
            Next
        Next
        ReDim StartEnemySupplyGone(AreaCount)
        For k = 1 To AreaCount
            StartEnemySupplyGone(k) = 0
            If AreaStrength(k) > 0 And game.Data.Round > 1 Then
                ' The result is the power-weighted average supply percent. For example, 300 power
                ' at 100% plus 100 power at 0% gives 30000/400 = 75, which leaves the flag at 0.
                ' If every unit is at 20%, the average is 20 and the flag is 1.
                EPNow = CInt(AreaStrengthEnemy(k) / AreaStrength(k))
                If EPNow < 10 Then
                    StartEnemySupplyGone(k) = 2
                ElseIf EPNow < 50 Then
                    StartEnemySupplyGone(k) = 1
                End If
            End If
            'Area strength might increase due to supply lines being absed....
            If GetRegime(game.Data.MapObj(0).HexObj(AreaCenter(k).x, AreaCenter(k).y).Regime) <> GetGameDataTurn() Then
                EPNow = 0
                ' Neighbours are narrow-border values strictly between 0 and 99, excluding the
                ' area itself, whose centre is not held by the side to move.
                For h = 1 To AreaCount ' first veryify that this has unfriendly neighbours
                    If AreaNarrowBorder(h, k) > 0 And AreaNarrowBorder(h, k) < 99 And h <> k Then
                        If GetRegime(game.Data.MapObj(0).HexObj(AreaCenter(h).x, AreaCenter(h).y).Regime) <> GetGameDataTurn() Then
                            EPNow = EPNow + 1
                        End If
                    End If
                Next
                If EPNow > 0 Then
                    For h = 1 To AreaCount
                        If AreaNarrowBorder(h, k) > 0 And AreaNarrowBorder(h, k) < 99 And h <> k Then
                            If GetRegime(game.Data.MapObj(0).HexObj(AreaCenter(h).x, AreaCenter(h).y).Regime) <> GetGameDataTurn() Then
                                ' Each of the n neighbours gains a third of this area's strength
                                ' divided by n, and this area loses the same total. For example,
                                ' 300 split over 2 neighbours gives each +50 and this area -100.
                                ' The changes go into AreaStrength0 so later areas still read the
                                ' unadjusted values.
                                AreaStrength0(h) = AreaStrength0(h) + CInt(AreaStrength(k) / 3 / EPNow)
                                AreaStrength0(k) = AreaStrength0(k) - CInt(AreaStrength(k) / 3 / EPNow)
                            End If
                        End If
                    Next
                End If
            End If
        Next
        For h = 1 To AreaCount
            AreaStrength(h) = AreaStrength(h) + AreaStrength0(h)
        Next
        AddLog("AREA STRENGTH ASSESMENT")

        '
        ReDim AreaSupplyBorder(AreaCount, AreaCount)
        ReDim AreasupplyborderSea(AreaCount, AreaCount)
        ReDim AreaSupplyBorderEither(AreaCount, AreaCount)
        ReDim AreaSupplyBorderCount(AreaCount)
        For j = 1 To AreaCount
            AreaSupplyBorderCount(j) = -1
            AddLog("------  " & GetAreaName(j, True) & " , " & VB.Str(AreaFuzzyVP(j)) & " fuzzy VP ------------------------------------")
            For h = 0 To AreaBridges(j).Counter
                AddLog("* Bridge too " & GetAreaName(AreaBridges(j).Id(h), True))
            Next h
            For h = 1 To SeaCount
                If SeaBorder(h, j) > 0 Then
                    AddLog("* Connection to Sea # " & VB.Str(h))
                End If
            Next h
            For i = 1 To AreaCount
                If AreaBorder(j, i) > 0 Or AreaNarrowBorder(j, i) > 0 Or AreaBroadBorder(j, i) > 0 Then
                    AddLog(GetAreaName(j, True) & " => " & GetAreaName(i, True) & " BOR" & VB.Str(AreaBorder(j, i)) & " NARROWBOR" & VB.Str(AreaNarrowBorder(j, i)) & " AREABROADBOR" & VB.Str(AreaBroadBorder(j, i)) & " NO BRIDGE = " & VB.Str(AreaBorderNoBridge(j, i)))
                End If
                ' h is reused here as a flag, after serving as the loop variable in the bridge and
                ' sea log loops above.
                h = 0
                If AreaNarrowBorder(j, i) > 0 Then
                    h = 1
                    AreaSupplyBorderCount(j) = AreaSupplyBorderCount(j) + 1
                    AreaSupplyBorder(j, AreaSupplyBorderCount(j)) = i
                    AreaSupplyBorderEither(j, AreaSupplyBorderCount(j)) = i
                End If
                If AreaSeaConnect(j, i) = True Then
                    If h = 0 Then
                        AreaSupplyBorderCount(j) = AreaSupplyBorderCount(j) + 1
                    End If
                    AreasupplyborderSea(j, AreaSupplyBorderCount(j)) = i
                    AreaSupplyBorderEither(j, AreaSupplyBorderCount(j)) = i
                End If
            Next i
        Next j
        '
        AddLog("AREASTRENGTH:")
        For h = 1 To AreaStrength.GetUpperBound(0)
            TempStr = game.HandyFunctionsObj.GetHexName(AreaCenter(h).x, AreaCenter(h).y, 0)
            If AreaStrength(h) > 0 Then
                AddLog(VB.Str(h) & ") " & TempStr & " ==> " & VB.Str(AreaStrength(h)))
            End If
        Next
        '
        ReDim AreaSteps(AreaCount, AreaCount)
        For h = 1 To AreaCount
            For k = 1 To AreaCount
                If h <> k Then
                    AreaSteps(h, k) = GetAreaBorderSteps(h, k, 7)
                Else
                    AreaSteps(h, k) = 9999
                End If
            Next
        Next
        '
        ' AI VPs
        '
        AverageVP = 0
        T = 0
        ' For example, one hex with VP 10 and another with AIVP 20 give 30 / 2 = 15.
        For x = 0 To game.Data.MapObj(0).MapWidth
            For y = 0 To game.Data.MapObj(0).MapHeight
                If game.Data.MapObj(0).HexObj(x, y).VP > 0 Or game.Data.RegimeObj(GetGameDataTurn()).AIVP(0).Value(x, y) > 0 Then
                    AverageVP = AverageVP + game.Data.MapObj(0).HexObj(x, y).VP + game.Data.RegimeObj(GetGameDataTurn()).AIVP(0).Value(x, y)
                    T += 1
                End If
                ' Hexes left out of any narrow area take their wide area number. This happens
                ' after the strength pass, so that pass never counted them.
                If AreaMatrixNarrow(x, y) = 0 Then
                    AreaMatrixNarrow(x, y) = AreaMatrixWide(x, y)
                End If
            Next
        Next
        If T = 0 Then
            AverageVP = 0
        Else
            AverageVP = CInt(AverageVP / T)
        End If
        '
        ReDim TempGroupHQ(GroupCounter)
        For h = 0 To GroupCounter
            TempGroupHQ(h) = GetGroupHQ(h)
        Next
        '
    End Sub

End Class
