Imports System.Math

Partial Public Class NewAIClass

    ''' <summary>
    ''' Scratch grids and lists sized for a map of up to 151 by 151 hexes and up to 5000 entries;
    ''' they are public and shared by the AI routines rather than held per call.
    ''' </summary>
    Public ptemp(150, 150) As Integer
    Public ptemp2(150, 150) As Integer
    Public ptemp3(150, 150) As Integer
    Public atemp(4999) As Integer
    Public atemp2(4999) As Integer
    Public ptempb(4999) As Boolean
    Public stemp(4999) As Integer
    ''' <summary>
    ''' Boolean map companion to the integer scratch grids, created at 151 by 151 when the class is
    ''' built.
    ''' </summary>
    Public pmatrix As MapMatrix2Boolean = New MapMatrix2Boolean(150, 150)
    Public TscoreMatrix(150, 150) As Integer
    Public TscoreCounterMatrix(150, 150) As Integer
    ''' <summary>
    ''' Declared with minimal bounds such as (0) or (1,1); each must be resized to the map, area or
    ''' group count before use, as MakeFighterCoverage does for FighterMatrix and ExecuteAI does for
    ''' TempGroupHQ.
    ''' </summary>
    Public AreaClosestEnemy(0) As Integer
    Public SupplyMatrix(1, 1) As Integer
    Public SupplyCounterMatrix(1, 1) As Integer
    Public SupplyTempOwnerMatrix(1, 1) As Integer
    Public SupplyMatrixReal(1, 1) As Integer
    Public SupplyMatrixPrognosis(1, 1) As Integer
    Public SupplyMatrixPrognosisEasyRoads(1, 1) As Integer
    Public SupplyMatrixRealCameFrom(1, 1) As Coordinate
    Public SupplyMatrixPrognosisCameFrom(1, 1) As Coordinate
    Public SupplyMatrixOpHQReal(1, 1) As Integer
    Public SupplyMatrixOpHQPrognosis(1, 1) As Integer
    Public SupplyMatrixOpHQRealCameFrom(1, 1) As Coordinate
    Public SupplyMatrixOpHQPrognosisCameFrom(1, 1) As Coordinate
    Public FullAdvanceMatrix(150, 150) As Integer
    Public SupplyMatrixEnemyReal(1, 1) As Integer
    Public SupplyMatrixEnemyPrognosis(1, 1) As Integer
    Public SupplyMatrixEnemyRealCameFrom(1, 1) As Coordinate
    Public SupplyMatrixEnemyPrognosisCameFrom(1, 1) As Coordinate
    Public SupplyMatrixDistance(1, 1) As Integer
    Public AdvanceAxisMatrix(150, 150) As Integer
    Public HexOccupyMatrix(1, 1) As Integer
    Public FighterMatrix(1, 1) As Integer
    ''' <summary>
    ''' Three-dimensional grids of 91 layers of 151 by 151 cells: 91 * 22801 = 2,074,891 cells each,
    ''' so every one of these six arrays is a large allocation made when the object is created.
    ''' </summary>
    Public MoveMatrix(90, 150, 150) As Integer
    Public MoveMatrixCameFrom(90, 150, 150) As sCoordinate
    Public MoveMatrixUnit(90) As Integer
    Public MoveMatrixCloseRoad(90) As Coordinate
    Public AreaSupplyBorderCount(0) As Integer
    Public AreaSupplyBorder(0, 0) As Integer
    Public AreaSupplyBorderEither(0, 0) As Integer
    Public AreasupplyborderSea(0, 0) As Integer
    Public RandomAreaNeighbourCount(0) As Integer
    Public RandomAreaNeighbour(0, 0) As Integer
    Public EnemyMatrix(90, 150, 150) As Integer
    Public EnemyMatrixCameFrom(90, 150, 150) As sCoordinate
    Public EnemyMatrixUnit(90) As Integer
    Public EnemyMatrix2CameFrom(90, 150, 150) As sCoordinate
    Public EnemyMatrix2(90, 150, 150) As Integer
    Public MoveMatrixUnitMarker(90) As Integer
    Public TempMoveMatrixUnitMarker(90) As Integer
    ''' <summary>
    ''' One SimpleList slot per index 0 to 4999, matching the size of the atemp and stemp scratch
    ''' lists.
    ''' </summary>
    Public HistoryMove(4999) As SimpleList
    Public CombatMatrix(1, 1) As Single
    Public tArea(1, 1) As Integer
    Public DistToTArea(1, 1) As Integer
    Public DistFromTArea(1, 1) As Integer
    Public TempOwner(1, 1) As Integer
    Public TempCounterOwner(1, 1) As Integer
    Public AreaGroup(1) As Integer
    Public AreaExtraVP(1) As Integer
    Public OldExtraVP(1) As Integer
    Public AreaMatrixNarrow(1, 1) As Integer
    Public AreaMatrixWide(1, 1) As Integer
    Public AreaBorderNoBridge(1, 1) As Integer
    Public AreaIsExtra(1) As Boolean
    Public AreaBroadBorder(1, 1) As Integer
    Public AreaNarrowBorder(1, 1) As Integer
    Public AreaBorder(1, 1) As Integer
    Public AreaWideBorder(1, 1) As Integer
    Public HisAreaDistance(1, 1) As Integer
    Public HisAreaDistanceFriendly(1, 1) As Integer
    Public AreaCenter(1) As Coordinate
    Public AreaBridges(1) As SimpleList
    Public AreaFuzzyVP(1) As Integer
    Public AreaDefensive(1) As Integer
    Public CorpsStrength(1) As Integer
    Public AreaStrength(1) As Integer
    Public CounterAttackPossible(1, 1) As Integer
    Public CorpsStrategic(1) As Boolean
    Public CorpsLoc(1) As Integer
    Public CorpsTarget(1) As Integer
    Public CorpsSource(1) As Integer
    Public CorpsMove(1) As Integer
    Public CorpsEngineer(1) As Boolean
    Public AreaOwner(1) As Integer
    Public AreaEnemy(1) As Integer
    Public AreaStartEnemy(1) As Integer
    Public AreaIsHistoricalArea(1) As Integer
    Public AreaCounterPower(1) As Integer
    Public AreaCounterDirections(1, 9) As Integer
    Public AreaCounterRegime(1, 9) As Integer
    Public AreaCounterStep(1) As Integer
    Public CorpsMoveProgress(1) As Integer
    Public CorpsStance(1) As Integer
    Public CorpsStartLoc(1) As Integer
    Public CorpsFirstAreaBattle(1) As Integer
    Public CorpsTopRatio(1) As Single
    Public TempGroupHQ(1) As Integer
    Public CorpsTempStrength(1) As Integer
    Public FriendlySupply(1) As Integer
    Public StartFriendlySupply(1) As Integer
    Public EnemySupply(1) As Integer
    Public AreaSteps(1, 1) As Integer
    Public CorpsEntrench(1) As Integer
    Public EnemySupplyGone(1) As Integer
    Public StartEnemySupplyGone(1) As Integer
    Public CorpsAirStrength(1) As Integer
    Public CorpsTempAirStrength(1) As Integer
    Public CorpsAirEffect(1) As Integer
    Public corpsstartStrength(1) As Integer
    Public CorpsLandStrength(1) As Integer
    Public CorpsPowerLeft(1) As Integer
    Public CorpsAttack(1) As Integer
    Public CorpsDefend(1) As Integer
    Public GroupType(1) As Integer
    Public GroupHis(1) As Integer
    Public GroupName(1) As String
    Public GroupAttack(1) As Integer
    Public GroupDefend(1) As Integer
    Public GroupFallBack(1) As Integer
    Public GroupFollowUp(1) As Integer
    Public TempGroupTarget(1) As Integer
    Public GroupHQNeed(1) As Integer
    Public SeaBorder(1, 1) As Integer
    Public SeaMatrix(1, 1) As Integer
    ''' <summary>
    ''' Difficulty settings; the first takes its start value from the STRATEGY_MINIMUMEPATURN
    ''' constant, the second is a fixed 500.
    ''' </summary>
    Public DIFFICULTY_LEVEL_MOVES_FOR_BEST_MOVE As Integer = STRATEGY_MINIMUMEPATURN
    Public DIFFICULTY_LEVEL_STRATEGY_MOVES As Integer = 500
    ''' <summary>
    ''' Single-precision multipliers for artillery, air and land defence strength, kept as fields so
    ''' they can be changed at run time.
    ''' </summary>
    Public CONST_ARTMULTI As Single = 2
    Public CONST_AIRMULTI As Single = 1.5
    Public CONST_LANDDEFMULTI As Single = 2
    ''' <summary>
    ''' Strategy working arrays, also declared at minimal size and resized by the code that fills
    ''' them.
    ''' </summary>
    Public StrTempCorps(0) As Integer
    Public StrTempCorpsMod(0) As Single
    Public StrCurSides(0) As Integer
    Public StrCounterAttack(0, 0) As Integer
    Public StrLandEnemySupply(0) As Integer
    Public StartStrLandEnemySupply(0) As Integer
    Public StrOrigAreaOwner(0) As Integer
    Public StrAreaEntrench(0) As Integer
    Public StrAreaNegPow(0) As Integer
    Public LogTxt(0) As String
    Public LogTxt2(0) As String

    ''' <summary>
    ''' Only stores the game reference and sets LastRegime to -1; all other state keeps its declared
    ''' size until the AI routines resize it.
    ''' </summary>
    Public Sub New(ByVal tgame As GameClass)

        game = tgame
        LastRegime = -1

    End Sub
    ''' <summary>
    ''' Plays action cards for every unit of the regime whose turn it is; the eventgroup argument
    ''' does not affect which cards are chosen.
    ''' </summary>
    Public Sub PlayCards(ByVal eventgroup As Integer)
        Dim c As Integer
        Dim cn As Integer
        Dim card As Integer
        Dim unr As Integer
        Dim xs As Integer
        Dim ys As Integer
        Dim tlist As SimpleList

        For c = 0 To game.Data.UnitCounter
            ' Only real units (PreDef -1) that belong to a historical unit and to the moving
            ' regime can hold cards.
            If game.Data.UnitObj(c).PreDef = -1 And game.Data.UnitObj(c).Historical > -1 And game.Data.UnitObj(c).Regime = game.Data.Turn Then
                unr = game.Data.UnitObj(c).Historical
                ' Always takes HandCard(0). The loop ends either through an Exit Do or when
                ' HandCardCounter drops to -1, and that counter only changes inside the called
                ' processing methods.
                Do While game.Data.HistoricalUnitObj(unr).HandCardCounter > -1
                    card = game.Data.HistoricalUnitObj(unr).HandCard(0)
                    ' Any pre-execute event runs first, with the holding unit selected so the
                    ' event can refer to it.
                    If game.Data.ActionCardObj(card).PreExecuteEvent > -1 Then
                        game.EditObj.UnitSelected = c
                        game.ProcessingObj.PlayCardPreEvent(card)
                    End If
                    ' A card with an AI label runs that event to choose a target. AreaX and AreaY
                    ' are reset to -1 first, so any value other than -1 afterwards came from the
                    ' event.
                    If game.Data.ActionCardObj(card).AILabel > 0 Then
                        game.EditObj.AreaX = -1
                        game.EditObj.AreaY = -1
                        game.EventRelatedObj.DoCheckSpecificEvent(game.Data.ActionCardObj(card).AILabel, game.Data.ActionCardObj(card).TempVar0, game.Data.ActionCardObj(card).TempVar1, c, -1, -1, -1, -1, -1)
                        ' The event chose a hex and the card targets an area slot, so the card is
                        ' played at that hex and the unit stops playing cards.
                        If game.EditObj.AreaX > -1 And game.EditObj.AreaY > -1 And game.Data.ActionCardObj(card).AreaSlot > -1 And game.Data.ActionCardObj(card).AreaValue > -1 Then
                            game.ProcessingObj.PlayCardByUnit(c, card)
                            Exit Do
                        ElseIf game.EditObj.AreaX > -1 And game.Data.ActionCardObj(card).UnitSelect = True Then
                            game.EditObj.UnitSelected = game.EditObj.AreaX
                            game.EditObj.AreaX = -1
                            game.EditObj.AreaY = -1
                            game.ProcessingObj.PlayCardByUnit(c, card)
                        Else
                            Exit Do
                        End If

                    Else

                        ' Without an AI label, a unit-selecting card picks among units flagged
                        ' TempUnitSelectable. Each gets weight Rnd times its divisional power, so
                        ' power 100 rolls 0 to 100 against 0 to 10 for power 10, and stronger
                        ' units usually win.
                        If game.Data.ActionCardObj(card).UnitSelect = True Then
                            tlist = New SimpleList
                            For cn = 0 To game.Data.UnitCounter
                                If game.Data.UnitObj(cn).TempUnitSelectable = True Then
                                    tlist.Add(cn, CInt(Rnd() * GetDivisionalPower(cn, -1)), 0, 0, 0, 0, 0, True)
                                End If
                            Next
                            If tlist.Counter > -1 Then
                                tlist.Sort()
                                ' After Sort the last entry holds the highest weight, and that
                                ' unit is selected.
                                game.EditObj.UnitSelected = tlist.Id(tlist.Counter)
                                game.ProcessingObj.PlayCardByUnit(c, card)
                                Exit Do
                            Else
                                Exit Do
                            End If
                        Else
                            ' An area card gathers every hex whose AreaCode in the card's slot
                            ' equals the card's value. Each hex gets a random weight from 0 to
                            ' 5000, and the Id x*1000+y stays unique because y never reaches 1000
                            ' on these maps.
                            If game.Data.ActionCardObj(card).AreaSlot > -1 And game.Data.ActionCardObj(card).AreaValue > -1 Then
                                tlist = New SimpleList
                                For xs = 0 To game.Data.MapObj(0).MapWidth
                                    For ys = 0 To game.Data.MapObj(0).MapHeight
                                        If game.Data.MapObj(0).HexObj(xs, ys).AreaCode(game.Data.ActionCardObj(card).AreaSlot) = game.Data.ActionCardObj(card).AreaValue Then
                                            tlist.Add(xs * 1000 + ys, CInt(Rnd() * 5000), xs, ys, 0, 0, 0, True)
                                        End If
                                    Next
                                Next
                                If tlist.Counter > -1 Then
                                    tlist.Sort()
                                    ' Entry 0 after sorting is the lowest random weight, which
                                    ' gives a uniformly random matching hex; Data1 and Data2 carry
                                    ' its x and y.
                                    game.EditObj.AreaX = tlist.Data1(0)
                                    game.EditObj.AreaY = tlist.Data2(0)
                                    game.ProcessingObj.PlayCardByUnit(c, card)
                                    Exit Do
                                Else
                                    Exit Do
                                End If
                            Else
                                ' A card needing no target is played directly and the loop moves
                                ' on to the next card in hand.
                                game.ProcessingObj.PlayCardByUnit(c, card)
                            End If
                        End If

                    End If
                Loop
            End If
        Next
    End Sub
    ''' <summary>
    ''' Runs one AI turn in a fixed order: cards, temporary categories and fighter coverage first,
    ''' then each corps' move and attack, then strategic transfers and group reset, and finally a
    ''' supply matrix rebuild. AIRunning is cleared on every exit path.
    ''' </summary>
    Public Sub ExecuteAI()

        Dim c As Integer
        Dim d As Integer
        Dim c2 As Integer
        Dim cx As Integer
        Dim sort As SimpleList

        ' With no AI groups there is nothing to plan, so the turn ends at once.
        If GroupCounter < 0 Then
            game.AIRunning = False
            Exit Sub
        End If

        game.EditObj.TempAIString = "Setting up Execution"
        game.EditObj.AIProgressNow = 0
        game.EditObj.AIProgressMax = 100

        PlayCards(0)

        MakeTempCategories()

        MakeFighterCoverage()

        ' Resized with Preserve to one slot per group and then refilled, so every group's HQ is
        ' cached before any corps moves.
        ReDim Preserve TempGroupHQ(GroupCounter)

        For c = 0 To GroupCounter
            TempGroupHQ(c) = GetGroupHQ(c)
        Next

        'sort the corps based on military importance

        sort = New SimpleList
        ' A group's score is the absolute power of its own units plus their air-only power times
        ' STRATEGY_MOVEDIVIDER. Each unit with AIAttackStyle 3 whose followup equals its attack or
        ' is -1 adds 9000, which lifts such groups well above the rest.
        For c = 0 To GroupCounter
            c2 = 0
            For d = 0 To game.Data.UnitCounter
                If game.Data.UnitObj(d).Regime = game.Data.Turn Then
                    If game.Data.UnitObj(d).AIGroup = c Then
                        c2 += game.HandyFunctionsObj.GetPowerPtsAbsolute(d, True, True)
                        c2 += game.HandyFunctionsObj.GetPowerPtsAbsoluteForAirOnly(d) * STRATEGY_MOVEDIVIDER
                        If game.Data.UnitObj(d).AIAttackStyle = 3 AndAlso (game.Data.UnitObj(d).AIAttack = game.Data.UnitObj(d).AIFollowup Or game.Data.UnitObj(d).AIFollowup = -1) Then
                            c2 += 9000
                        End If
                    End If
                End If
            Next
            sort.Add(c, c2, 0, 0, 0, 0, 0, True)
        Next
        ' The list is reverse-sorted by this score, and the corps are then handled in that order.
        sort.ReverseSort()
        For cx = 0 To sort.Counter
            c = sort.Id(cx)
            ' TempAIGroup -1 runs every corps; any other value runs just that one corps and ends
            ' the turn after it.
            If game.EditObj.TempAIGroup = -1 Or game.EditObj.TempAIGroup = c Then

                c2 = 0
                ' c2 becomes 1 at the first own real unit of this group that is on the map (X >
                ' -1); groups without one are skipped entirely.
                For d = 0 To game.Data.UnitCounter
                    If game.Data.UnitObj(d).Regime = game.Data.Turn And game.Data.UnitObj(d).AIGroup = c And game.Data.UnitObj(d).PreDef = -1 And game.Data.UnitObj(d).X > -1 Then
                        c2 += 1
                        Exit For
                    End If

                Next
                If c2 > 0 Then

                    ' OpGroup is shared state; it is set before the logging and before
                    ' MoveAndAttackCorps, which takes no parameters.
                    OpGroup = c

                    AddLog("")
                    AddLog("Move And Attack for Corps = " & GroupName(OpGroup))

                    ' A group without an HQ (-1) is only logged as empty and does not move.
                    d = GetGroupHQ(OpGroup)
                    If d > -1 Then
                        AddLog("Fallback = " & GetAreaName(game.Data.UnitObj(d).AIFallback, True))
                        AddLog("Defend = " & GetAreaName(game.Data.UnitObj(d).AIDefend, True))
                        AddLog("Attack = " & GetAreaName(game.Data.UnitObj(d).AIAttack, True))
                        AddLog("Followup = " & GetAreaName(game.Data.UnitObj(d).AIFollowup, True))
                        AddLog("AttackStyle = " & Str(game.Data.UnitObj(d).AIAttackStyle))
                        AddLog("--*||*--")

                        MoveAndAttackCorps()
                    Else
                        AddLog("EMPTY CORPS")
                    End If

                    ' In single-group mode, strategic transfers, group reset and the supply
                    ' rebuild below are all skipped.
                    If game.EditObj.TempAIGroup = c Then
                        game.AIRunning = False
                        Exit Sub
                    End If

                End If
            End If
        Next
        If game.EditObj.TempAIGroup = c Then
            game.AIRunning = False
            Exit Sub
        End If
        ' Strategic transfers run only for a regime with no UberRegime (-1).
        If game.Data.RegimeObj(game.Data.Turn).UberRegime = -1 Then
            ExecuteStrategicTransfers(True)
        End If
        SetBackTempGroups()

        For c = 0 To game.Data.UnitCounter
            ' The AIGroup range check keeps GroupName from being indexed outside 0 to
            ' GroupCounter; units passing it get a readable summary of their orders in
            ' TempAIString.
            If GetRegime(game.Data.UnitObj(c).Regime) = GetGameDataTurn() And game.Data.UnitObj(c).AIGroup > -1 AndAlso game.Data.UnitObj(c).AIGroup <= GroupCounter Then
                game.Data.UnitObj(c).TempAIString = "Group =" & GroupName(game.Data.UnitObj(c).AIGroup) & ", Def= " & GetAreaName(game.Data.UnitObj(c).AIDefend, False) & ", Att= " & GetAreaName(game.Data.UnitObj(c).AIAttack, False) & ", Fol= " & GetAreaName(game.Data.UnitObj(c).AIFollowup, False) & ", Fall= " & GetAreaName(game.Data.UnitObj(c).AIFallback, False) & ", St= " & Str(game.Data.UnitObj(c).AIAttackStyle)
            End If
        Next

        ' The supply matrix is rebuilt last, after all moves and transfers, with the False option.
        MakeSupplyMatrix(False)

        game.AIRunning = False

    End Sub
    ''' <summary>
    ''' Builds FighterMatrix, the summed fighter power that hostile regimes can bring over each hex
    ''' this turn.
    ''' </summary>
    Public Sub MakeFighterCoverage()
        Dim ux As Integer
        Dim x As Integer
        Dim y As Integer
        Dim rdn As Integer
        Dim power As Integer
        Dim per As Integer

        ' ReDim without Preserve zeroes the grid at map size, so coverage from earlier turns never
        ' carries over.
        ReDim FighterMatrix(game.Data.MapObj(0).MapWidth, game.Data.MapObj(0).MapHeight)

        For ux = 0 To game.Data.UnitCounter
            ' Only real units of other regimes that are hostile to the moving regime and have air
            ' subformations are counted.
            If game.Data.UnitObj(ux).Regime <> game.Data.Turn And game.Data.UnitObj(ux).PreDef = -1 Then
                If game.HandyFunctionsObj.IsHostileNotSelf(game.Data.UnitObj(ux).Regime, game.Data.Turn) = True Then
                    If game.HandyFunctionsObj.HasUnitAirSF(ux, False, False, False) = True Then

                        ' Only the fighter-role share of the unit counts; a unit with no fighter
                        ' role (0 percent) adds nothing.
                        per = GetAIRolePercent(ux, ROLEFIGHTER)
                        If per > 0 Then

                            ' The reach is the lowest air readiness times RuleVar(147); a reach of
                            ' 0 or less skips the unit.
                            rdn = CInt((game.HandyFunctionsObj.GetLowestAirRdn(ux, True) * game.Data.RuleVar(147)))
                            If rdn > 0 Then
                                ' The prediction fills TempValue(0) with the cost to reach each
                                ' hex from the unit's position.
                                game.HandyFunctionsObj.MakeMovePrediction(ux, game.Data.UnitObj(ux).X, game.Data.UnitObj(ux).Y, game.Data.UnitObj(ux).Map, False, False, True, False, True, rdn, False, False, False, False, False, True, False, -1)
                                For x = 0 To game.Data.MapObj(0).MapWidth
                                    For y = 0 To game.Data.MapObj(0).MapHeight
                                        ' Every hex within reach gets the same amount, and
                                        ' overlapping units add up. For example, power 400 with a
                                        ' 50 percent fighter role adds 200 to each hex in range.
                                        If game.EditObj.TempValue(0).Value(x, y) <= rdn Then
                                            power = GetUnitPower(ux, True, -1, -1, -1, 2, False, 10, False, False, False)
                                            power = CInt(power * (per / 100))
                                            FighterMatrix(x, y) += power
                                        End If
                                    Next
                                Next
                            End If

                        End If

                    End If
                End If
            End If
        Next

    End Sub
    ''' <summary>
    ''' Sets the interception threshold of the moving regime's air units from how its side's air
    ''' power compares with everyone else's; RuleVar(842) 0 turns this off.
    ''' </summary>
    Public Sub InitSetAirIntercept()
        Dim tpower As Integer
        Dim epower As Integer
        Dim unr As Integer
        Dim power As Integer
        Dim alliedstronger As Boolean
        Dim ratio As Integer
        If game.Data.RuleVar(842) = 0 Then
            Exit Sub
        End If
        For unr = 0 To game.Data.UnitCounter
            If game.Data.UnitObj(unr).PreDef = -1 Then
                power = game.HandyFunctionsObj.GetPowerPtsAbsoluteForAirOnly(unr)
                If power > 0 Then
                    ' Any regime that is not allied or self counts on the enemy side, neutrals
                    ' included.
                    If game.HandyFunctionsObj.IsAlliedOrSelf(game.Data.Turn, game.Data.UnitObj(unr).Regime, False) = False Then
                        epower = epower + power
                    Else
                        tpower = tpower + power
                    End If
                End If
            End If
        Next
        ' Friendly power is scaled by RuleVar(842) before the comparison.
        tpower = CInt(tpower * game.Data.RuleVar(842))
        ' Friendly power at or above enemy power caps the ratio at 100. This also covers epower 0,
        ' so the division below never divides by zero.
        If tpower >= epower Then
            ratio = 100
        Else
            ' Example: scaled friendly 300 against enemy 600 gives a ratio of 50, so
            ' alliedstronger has a 50 percent chance of being set.
            ratio = CInt((100 * tpower) / CDbl(epower))
        End If
        If ratio > (Rnd() * 100) Then
            alliedstronger = True
        End If
        For unr = 0 To game.Data.UnitCounter
            If game.Data.UnitObj(unr).PreDef = -1 Then
                power = game.HandyFunctionsObj.GetPowerPtsAbsoluteForAirOnly(unr)
                If power > 0 And game.Data.Turn = game.Data.UnitObj(unr).Regime Then
                    ' When the side counts as stronger, each own air unit flips a coin between
                    ' threshold 75 and STRATEGY_MINIMUMEPATURN; otherwise every one gets 100.
                    If alliedstronger = True Then
                        If Rnd() > 0.5 Then
                            game.Data.UnitObj(unr).SOInterceptRdnStop = 75
                        Else
                            game.Data.UnitObj(unr).SOInterceptRdnStop = STRATEGY_MINIMUMEPATURN
                        End If
                    Else
                        game.Data.UnitObj(unr).SOInterceptRdnStop = 100
                    End If
                End If
            End If
        Next

    End Sub
    ''' <summary>
    ''' Adds up AreaStartEnemy over all areas bordering the given one. Only border values 1 to 98
    ''' count, so 0 and values of 99 and above are excluded, and non-positive enemy values add
    ''' nothing.
    ''' </summary>
    Public Function GetEnemyOnArea(ByVal area As Integer) As Integer
        Dim a As Integer
        Dim a2 As Integer
        For a = 0 To AreaCount
            If AreaBorder(a, area) > 0 And AreaBorder(a, area) < 99 Then
                If AreaStartEnemy(a) > 0 Then
                    a2 += AreaStartEnemy(a)
                End If
            End If
        Next
        Return a2
    End Function

    Public Function GetRatioOnArea(ByVal area As Integer) As Single
        Dim power As Integer
        Dim a2 As Integer
        Dim c As Integer
        Dim hq As Integer
        Dim did As Integer
        ' Each group adds its CorpsStrength once, for the first of its defend, attack or fallback
        ' areas that narrowly borders the area with a value of 1 to 98. The did flag stops a group
        ' from being counted twice.
        For c = 0 To GroupCounter
            hq = GetGroupHQ(c)
            If hq > -1 Then
                If game.Data.UnitObj(hq).AIDefend > AreaCount Then
                    Return 1
                End If
                did = 0
                If game.Data.UnitObj(hq).AIDefend > -1 Then
                    If AreaNarrowBorder(game.Data.UnitObj(hq).AIDefend, area) > 0 And AreaNarrowBorder(game.Data.UnitObj(hq).AIDefend, area) < 99 Then
                        power += CorpsStrength(c)
                        did = 1
                    End If
                End If
                If game.Data.UnitObj(hq).AIAttack > -1 And did = 0 Then
                    If AreaNarrowBorder(game.Data.UnitObj(hq).AIAttack, area) > 0 And AreaNarrowBorder(game.Data.UnitObj(hq).AIAttack, area) < 99 Then
                        power += CorpsStrength(c)
                        did = 1
                    End If
                End If
                If game.Data.UnitObj(hq).AIFallback > -1 And did = 0 Then
                    If AreaNarrowBorder(game.Data.UnitObj(hq).AIFallback, area) > 0 And AreaNarrowBorder(game.Data.UnitObj(hq).AIFallback, area) < 99 Then
                        power += CorpsStrength(c)
                        did = 1
                    End If
                End If
            End If
        Next
        ' The result is friendly power over AreaStrength, for example 3000 / 1500 = 2.0. It is 999
        ' when the area has no strength but friendly power exists, and 0 when no group borders it.
        a2 = AreaStrength(area)
        If power > 0 Then
            If a2 = 0 Then
                Return 999
            Else
                AddLog("Area = " & GetAreaName(area, True) & ", Ratio = " & Str(CSng(power / a2)))
                Return power / a2
            End If
        Else
            Return 0
        End If
    End Function

    ''' <summary>
    ''' True only for a unit tied to a historical unit whose NoSplit flag is set; a unit with no
    ''' historical (-1) is always False.
    ''' </summary>
    Public Function HasThisHQNoSplit(ByVal unr As Integer) As Boolean
        If game.Data.UnitObj(unr).Historical = -1 Then
            Return False
        End If
        If game.Data.HistoricalUnitObj(game.Data.UnitObj(unr).Historical).NoSplit = True Then
            Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' Lays roads of type RuleVar(32) from the centre of each narrow area to the own-held locations
    ''' in it that lack a good enough road path; RuleVar(32) -1 turns this off.
    ''' </summary>
    Public Sub InitFreeRoads()
        Dim ar As Integer
        Dim ar2 As Integer
        Dim ar3 As Integer
        Dim cx As Integer
        Dim x As Integer
        Dim y As Integer
        Dim rg As Integer
        Dim log As Boolean
        Dim mn As Coordinate
        Dim f As Integer

        If game.Data.RuleVar(32) = -1 Then
            Exit Sub
        End If

        For cx = 0 To game.Data.LocCounter

            x = game.Data.LocObj(cx).X
            y = game.Data.LocObj(cx).Y

            rg = game.Data.MapObj(0).HexObj(x, y).Regime

            ' Only locations on hexes held by the moving regime are considered.
            If rg = game.Data.Turn Then

                f = 0

                ar = AreaMatrixNarrow(x, y)

                If ar > -1 Then

                    ' Runs a move prediction for the moving regime from the area centre, filling
                    ' the TempValue(0) costs and the TempCameFrom(0) steps read below.
                    game.HandyFunctionsObj.MakeMovePrediction2(game.Data.Turn, CInt(game.Data.RuleVar(99)), 99, CInt(game.Data.RuleVar(3)), AreaCenter(ar).x, AreaCenter(ar).y, 0, True, True, False, True, False, False, False, False, False, False, False, 0, False, False, False, False, -1, -1, -1, -1, 0, 9999, -1, 0)

                    If game.EditObj.TempValue(0).Value(x, y) > game.Data.RuleVar(51) Then 'does not have a path on roads for whole distance
                        If game.EditObj.TempValue(0).Value(x, y) < 999 Then
                            log = True
                            ' Walks the came-from chain from the location back towards the centre.
                            ' Each step gets a road on the side facing the previous hex and on the
                            ' matching opposite side of that hex, and the walk ends when the chain
                            ' leaves the map at the start.
                            Do While log = True
                                log = False
                                mn = game.EditObj.TempCameFrom(0).Value(x, y)
                                If mn.onmap = True Then
                                    ' HexFacing returns 1 to 6, so subtracting 1 gives the road
                                    ' index 0 to 5.
                                    f = CInt(game.HandyFunctionsObj.HexFacing(x, y, 0, mn.X, mn.Y, 0)) - 1
                                    game.Data.MapObj(0).HexObj(x, y).RoadType(f) = game.Data.RuleVar(32)
                                    ' The opposite side is three steps around, wrapped into 0 to
                                    ' 5; facing index 4 gives 7, which wraps to 1.
                                    f += 3
                                    If f > 5 Then
                                        f -= 6
                                    End If
                                    game.Data.MapObj(0).HexObj(mn.X, mn.Y).RoadType(f) = game.Data.RuleVar(32)
                                    log = True
                                    ' x and y now follow the chain, which is harmless because each
                                    ' location reloads them at the top of the loop.
                                    x = mn.X
                                    y = mn.Y
                                End If
                            Loop
                        End If
                    End If
                End If
            End If
        Next

    End Sub
    ''' <summary>
    ''' Repeats rounds of building choice: each round lists every affordable construction with a
    ''' positive priority and builds only the best one. Rounds continue until a round finds no
    ''' candidate, so the loop depends on each build changing the regime's points, slots or map.
    ''' </summary>
    Public Sub InitDecisions()
        Dim unused As Integer
        Dim c As Integer
        Dim c2 As Integer
        Dim did As Integer
        Dim buildable As Integer
        Dim Coord As Coordinate
        Dim priority As Integer
        Dim list As SimpleList
        Dim r As Integer
        Dim x As Integer
        Dim y As Integer
        Dim dtype As Integer
        Dim ltype As Integer
        Dim level As Integer

        Do
            level += 1
            AddLog("INIT DECISION ROUND " & Str(level))

            did = 0
            list = New SimpleList
            For c = 0 To game.Data.LocTypeCounter
                If game.Data.LocTypeObj(c).AICanBuild = True Then
                    buildable = 1
                    ' A type is buildable only if the regime has enough ResPts for its PPCost,
                    ' holds at least each required slot quantity, and has every listed research
                    ' field.
                    If game.Data.RegimeObj(game.Data.Turn).ResPts < game.Data.LocTypeObj(c).PPCost Then
                        buildable = 0
                    End If
                    For c2 = 0 To 4
                        If game.Data.LocTypeObj(c).VarType(c2) > -1 Then
                            If game.Data.RegimeObj(game.Data.Turn).RegimeSlot(game.Data.LocTypeObj(c).VarType(c2)) < game.Data.LocTypeObj(c).VarQty(c2) Then
                                buildable = 0
                            End If
                        End If
                        If game.Data.LocTypeObj(c).Research(c2) > -1 Then
                            If game.Data.RegimeObj(game.Data.Turn).ResField(game.Data.LocTypeObj(c).Research(c2)) = False Then
                                buildable = 0
                            End If
                        End If
                    Next
                    If buildable = 1 Then
                        game.EditObj.AreaX = -1
                        game.EditObj.AreaY = -1
                        ' AreaX and AreaY were reset to -1, so an AILocEvent that finds no site
                        ' leaves Coord.x at -1 and the type is skipped.
                        If game.Data.LocTypeObj(c).AILocEvent > -1 Then
                            game.EventRelatedObj.DoCheckSpecificEvent(game.Data.LocTypeObj(c).AILocEvent, c, -1, -1, -1, -1, -1, -1, -1)
                            Coord.x = game.EditObj.AreaX
                            Coord.y = game.EditObj.AreaY
                        Else
                            Coord = AutoFindLocationForLocType(c)
                        End If
                        If Coord.x > -1 Then
                            ' A site is used only when TempValue(0) holds exactly 1 at it.
                            If game.EditObj.TempValue(0).Value(Coord.x, Coord.y) = 1 Then

                                priority = game.Data.LocTypeObj(c).AIPriority
                                ' The AIEvent's result comes back in AreaX and is added to the
                                ' base AIPriority; a total of 0 or less drops the candidate.
                                If game.Data.LocTypeObj(c).AIEvent > -1 Then
                                    game.EventRelatedObj.DoCheckSpecificEvent(game.Data.LocTypeObj(c).AIEvent, c, -1, -1, -1, -1, -1, -1, -1)
                                    priority += game.EditObj.AreaX
                                End If

                                If priority > 0 Then
                                    ' unused gives each entry a unique Id, and Data1 = 1 marks it
                                    ' as a build decision.
                                    unused += 1
                                    list.Add(unused, priority, 1, c, Coord.x, Coord.y, 0, True)
                                    did = 1
                                End If
                            End If
                        End If
                    End If
                End If
            Next
            list.Sort()
            For r = 0 To list.Counter
                AddLog(Str(list.Id(r)) & ", weight=" & Str(list.Weight(r)) & " data= " & Str(list.Data1(r)) & "," & Str(list.Data2(r)) & "," & Str(list.Data3(r)) & ",")
            Next
            ' After Sort the last entry has the highest priority; with priorities 20 and 35, only
            ' the 35 type is built this round.
            If list.Counter > -1 Then
                dtype = list.Data1(list.Counter)
                ltype = list.Data2(list.Counter)
                x = list.Data3(list.Counter)
                y = list.Data4(list.Counter)
                If dtype = 1 Then
                    game.ProcessingObj.Build(-1, x, y, 0, ltype, game.Data.Turn)
                End If
            End If
        Loop While did = 1


    End Sub


End Class
