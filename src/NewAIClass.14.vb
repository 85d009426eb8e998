Imports System.Math

Partial Public Class NewAIClass


    ''' <summary>
    ''' Runs for every group with an HQ and writes the AIDefend, AIAttack, AIFollowup, AIFallback
    ''' and AIAttackStyle fields of the current regime's units. It then normalises those orders for
    ''' all units, moves air units, may restore earlier orders, and pools groups.
    ''' </summary>
    Public Sub ImplementBestStrategy()
        Dim k As Integer
        Dim i As Integer
        Dim j As Integer
        Dim Strategy As Integer
        Dim SupersedeGroups() As Boolean
        Dim RemoveGroups() As Boolean
        Dim MovedUnits() As Boolean
        Dim i2 As Integer
        Dim AnAreaNr As Integer
        Dim Source As Integer
        Dim Target As Integer
        Dim Hex As Coordinate
        Dim X As Integer
        Dim Y As Integer
        Dim LineCount As Integer

        ' Sized afresh on each call, so groups without an HQ keep 0 here.
        ReDim CorpsSource(GroupCounter)
        For j = 0 To GroupCounter
            ' A group with no HQ (-1) gets no new orders and keeps whatever its units already
            ' hold.
            TempGroupHQ(j) = GetGroupHQ(j)

            ' find best strategy
            If TempGroupHQ(j) > -1 Then


                ' Only groups with a strategy row get new area orders; the attack style rows below
                ' are applied either way.
                Strategy = BestStrategy.FindNr(j, -1, -1, -1, -1, -1)
                If Strategy > -1 Then

                    ' All six orders are cleared for the group's units that are on the map (X >
                    ' -1), not predefined (PreDef = -1) and owned by the current turn's regime;
                    ' the same filter picks the units in every later loop.
                    For i = 0 To game.Data.UnitCounter
                        If game.Data.UnitObj(i).PreDef = -1 Then
                            If game.Data.UnitObj(i).X > -1 And game.Data.UnitObj(i).AIGroup = j And GetRegime(game.Data.UnitObj(i).Regime) = GetGameDataTurn() Then
                                game.Data.UnitObj(i).AIDefend = -1
                                game.Data.UnitObj(i).AIAttack = -1
                                game.Data.UnitObj(i).AIFollowup = -1
                                game.Data.UnitObj(i).AIFallback = -1
                                game.Data.UnitObj(i).AIRightFlank = -1
                                game.Data.UnitObj(i).AILeftFlank = -1
                            End If
                        End If
                    Next i

                    ' setting new fallback area
                    Y = GetGroupHQ(j)
                    ' The defend area is the start area when its centre is held by our own or an
                    ' allied regime; otherwise it is the first held area met on the trace back
                    ' from the HQ hex.
                    If Y > -1 Then
                        i2 = -1
                        Hex.onmap = True
                        Hex.x = game.Data.UnitObj(Y).X
                        Hex.y = game.Data.UnitObj(Y).Y
                        AnAreaNr = GetStartArea(j)
                        CorpsStartLoc(j) = AnAreaNr
                        If AnAreaNr > 0 Then
                            If game.HandyFunctionsObj.IsAlliedOrSelf(GetRegime(game.Data.MapObj(0).HexObj(AreaCenter(AnAreaNr).x, AreaCenter(AnAreaNr).y).Regime), GetGameDataTurn(), False) Then
                                i2 = AnAreaNr
                            End If
                        End If

                        Hex = SupplyMatrixRealCameFrom(Hex.x, Hex.y)
                        If i2 = -1 Then
                            Hex.onmap = True
                            Y = GetGroupHQ(j)
                            Hex.x = game.Data.UnitObj(Y).X
                            Hex.y = game.Data.UnitObj(Y).Y
                            ' Each step reads the area under the hex and then moves to the hex
                            ' recorded in the prognosis matrix; the loop stops at the first held
                            ' area or when a step leaves the map.
                            Do While i2 = -1 And Hex.onmap
                                AnAreaNr = AreaMatrixWide(Hex.x, Hex.y)
                                If AnAreaNr > 0 Then
                                    If game.HandyFunctionsObj.IsAlliedOrSelf(GetRegime(game.Data.MapObj(0).HexObj(AreaCenter(AnAreaNr).x, AreaCenter(AnAreaNr).y).Regime), GetGameDataTurn(), False) Then
                                        i2 = AnAreaNr
                                    End If
                                End If
                                Hex = SupplyMatrixPrognosisCameFrom(Hex.x, Hex.y)
                            Loop
                        End If

                        ' When no held area was met, the area under the last coordinate of the
                        ' trace is used even if it is enemy-held; 0 there leaves the group without
                        ' a defend area.
                        If i2 = -1 Then
                            AnAreaNr = AreaMatrixWide(Hex.x, Hex.y)
                            If AnAreaNr > 0 Then
                                i2 = AnAreaNr
                            End If
                        End If

                        If i2 > -1 Then
                            LineCount = Hex.x
                            X = Hex.y

                            ' The defend area goes to every on-map unit of the group; this loop
                            ' does not test PreDef.
                            For i = 0 To game.Data.UnitCounter
                                If game.Data.UnitObj(i).X > -1 And game.Data.UnitObj(i).AIGroup = j And GetRegime(game.Data.UnitObj(i).Regime) = GetGameDataTurn() Then
                                    game.Data.UnitObj(i).AIDefend = i2
                                End If
                            Next i

                            AnAreaNr = i2
                            i2 = -1
                        End If
                    End If

                    ' Line 1
                    Y = 0
                    ' i2 is now a flag: 0 while no line has given orders, 1 once one has.
                    i2 = 0
                    ' does the COG have a mode for attacking ?
                    Y = GetGroupHQ(j)
                    ' Five lines of the strategy chain are looked at, or three when the HQ's
                    ' attack style is 1.
                    LineCount = 5
                    If game.Data.UnitObj(Y).AIAttackStyle = 1 Then
                        LineCount = 3
                    End If
                    For i = 1 To LineCount

                        AnAreaNr = -1
                        Source = -1
                        Target = -1
                        If i = 1 Then
                            AnAreaNr = BestStrategy.Data1(Strategy)
                            Source = BestStrategy.Data2(Strategy)
                            Target = CorpsStartLoc(j) ' this is mostly used for losing AIAREAs
                        End If
                        If i = 1 And CorpsFirstAreaBattle(j) = BestStrategy.Data1(Strategy) Then
                            LineCount = 6
                        End If
                        If i = 2 Then
                            AnAreaNr = BestStrategy.Data2(Strategy)
                            Source = BestStrategy.Data3(Strategy)
                            Target = BestStrategy.Data1(Strategy)
                        End If
                        If i = 2 And CorpsFirstAreaBattle(j) = BestStrategy.Data2(Strategy) Then
                            LineCount = 6
                        End If
                        If i = 3 Then
                            AnAreaNr = BestStrategy.Data3(Strategy)
                            Source = BestStrategy.Data4(Strategy)
                            Target = BestStrategy.Data2(Strategy)
                        End If
                        If i = 3 And CorpsFirstAreaBattle(j) = BestStrategy.Data3(Strategy) Then
                            LineCount = 6
                        End If
                        If i = 4 Then
                            AnAreaNr = BestStrategy.Data4(Strategy)
                            Source = BestStrategy.Data5(Strategy)
                            Target = BestStrategy.Data3(Strategy)
                        End If
                        If i = 4 And CorpsFirstAreaBattle(j) = BestStrategy.Data4(Strategy) Then
                            LineCount = 6
                        End If
                        If i = 5 Then
                            AnAreaNr = BestStrategy.Data5(Strategy)
                            Source = -1
                            Target = BestStrategy.Data4(Strategy)
                        End If

                        ' if AreaNr = start area then ONLY defend
                        If i = 1 And AnAreaNr = CorpsStartLoc(j) Then
                            ' When the first area of the chain is the start area itself, the group
                            ' only defends; it keeps the defend area found above.
                            For k = 0 To game.Data.UnitCounter
                                If game.Data.UnitObj(k).PreDef = -1 Then
                                    If game.Data.UnitObj(k).X > -1 And game.Data.UnitObj(k).AIGroup = j And GetRegime(game.Data.UnitObj(k).Regime) = GetGameDataTurn() Then
                                        game.Data.UnitObj(k).AIAttack = -1
                                        game.Data.UnitObj(k).AIFollowup = -1
                                    End If
                                End If
                            Next k
                            i2 = 1
                            Exit For
                        End If

                        ' An area equal to the next entry of the chain ends the chain; if it is
                        ' held, the group defends it and stops looking.
                        If AnAreaNr = Source AndAlso AnAreaNr > -1 AndAlso game.HandyFunctionsObj.IsAlliedOrSelf(GetRegime(game.Data.MapObj(0).HexObj(AreaCenter(AnAreaNr).x, AreaCenter(AnAreaNr).y).Regime), GetGameDataTurn(), False) Then
                            For k = 0 To game.Data.UnitCounter
                                If game.Data.UnitObj(k).PreDef = -1 Then
                                    If game.Data.UnitObj(k).X > -1 And game.Data.UnitObj(k).AIGroup = j And GetRegime(game.Data.UnitObj(k).Regime) = GetGameDataTurn() Then
                                        game.Data.UnitObj(k).AIDefend = AnAreaNr
                                        game.Data.UnitObj(k).AIAttack = -1
                                        game.Data.UnitObj(k).AIFollowup = -1
                                    End If
                                End If
                            Next k
                            i2 = 1
                            Exit For
                        End If

                        ' The first area in the chain that is neither ours nor allied becomes the
                        ' attack target, and the search ends there.
                        If AnAreaNr > 0 Then
                            If Not game.HandyFunctionsObj.IsAlliedOrSelf(GetRegime(game.Data.MapObj(0).HexObj(AreaCenter(AnAreaNr).x, AreaCenter(AnAreaNr).y).Regime), GetGameDataTurn(), False) Then
                                For k = 0 To game.Data.UnitCounter
                                    If game.Data.UnitObj(k).PreDef = -1 Then
                                        If game.Data.UnitObj(k).X > -1 And game.Data.UnitObj(k).AIGroup = j And GetRegime(game.Data.UnitObj(k).Regime) = GetGameDataTurn() Then
                                            game.Data.UnitObj(k).AIFollowup = -1
                                            If Source > -1 Then
                                                If Not game.HandyFunctionsObj.IsAlliedOrSelf(GetRegime(game.Data.MapObj(0).HexObj(AreaCenter(AnAreaNr).x, AreaCenter(AnAreaNr).y).Regime), GetGameDataTurn(), False) Then
                                                    game.Data.UnitObj(k).AIFollowup = Source
                                                End If
                                            End If
                                            game.Data.UnitObj(k).AIAttack = AnAreaNr
                                            game.Data.UnitObj(k).AIDefend = Target
                                        End If
                                    End If
                                Next k
                                i2 = 1
                                Exit For
                            End If
                        End If
                    Next i

                    ' No line gave orders, so the group defends the deepest entry of the chain
                    ' that is set. Example: Data1 to Data5 = 7, 4, 2, -1, -1 give area 2, but with
                    ' CorpsFirstAreaBattle = 4 the Data2 check replaces it with 4.
                    If i2 = 0 Then
                        AnAreaNr = BestStrategy.Data5(Strategy)
                        If AnAreaNr > -1 And CorpsFirstAreaBattle(j) = BestStrategy.Data4(Strategy) Then
                            AnAreaNr = BestStrategy.Data4(Strategy)
                        End If
                        If AnAreaNr = -1 Then
                            AnAreaNr = BestStrategy.Data4(Strategy)
                        End If
                        If AnAreaNr > -1 And CorpsFirstAreaBattle(j) = BestStrategy.Data3(Strategy) Then
                            AnAreaNr = BestStrategy.Data3(Strategy)
                        End If
                        If AnAreaNr = -1 Then
                            AnAreaNr = BestStrategy.Data3(Strategy)
                        End If
                        If AnAreaNr > -1 And CorpsFirstAreaBattle(j) = BestStrategy.Data2(Strategy) Then
                            AnAreaNr = BestStrategy.Data2(Strategy)
                        End If
                        If AnAreaNr = -1 Then
                            AnAreaNr = BestStrategy.Data2(Strategy)
                        End If
                        If AnAreaNr > -1 And CorpsFirstAreaBattle(j) = BestStrategy.Data1(Strategy) Then
                            AnAreaNr = BestStrategy.Data1(Strategy)
                        End If
                        If AnAreaNr = -1 Then
                            AnAreaNr = BestStrategy.Data1(Strategy)
                        End If
                        ' Only a real area (above 0) is used; the fallback is cleared here and set
                        ' again below from the new defend area.
                        If AnAreaNr > 0 Then
                            For k = 0 To game.Data.UnitCounter
                                If game.Data.UnitObj(k).PreDef = -1 Then
                                    If game.Data.UnitObj(k).X > -1 And game.Data.UnitObj(k).AIGroup = j And GetRegime(game.Data.UnitObj(k).Regime) = GetGameDataTurn() Then
                                        game.Data.UnitObj(k).AIFallback = -1
                                        game.Data.UnitObj(k).AIDefend = AnAreaNr
                                        game.Data.UnitObj(k).AIAttack = -1
                                        i2 = 1
                                    End If
                                End If
                            Next k
                        End If
                    End If

                    ' An attack target that is already ours or allied becomes the defend area
                    ' instead, with attack and follow-up cleared.
                    For k = 0 To game.Data.UnitCounter
                        If game.Data.UnitObj(k).PreDef = -1 Then
                            If game.Data.UnitObj(k).X > -1 And game.Data.UnitObj(k).AIGroup = j And GetRegime(game.Data.UnitObj(k).Regime) = GetGameDataTurn() Then
                                If game.Data.UnitObj(k).AIAttack > -1 Then
                                    If game.HandyFunctionsObj.IsAlliedOrSelf(GetRegime(game.Data.MapObj(0).HexObj(AreaCenter(game.Data.UnitObj(k).AIAttack).x, AreaCenter(game.Data.UnitObj(k).AIAttack).y).Regime), GetGameDataTurn(), False) Then
                                        game.Data.UnitObj(k).AIDefend = game.Data.UnitObj(k).AIAttack
                                        game.Data.UnitObj(k).AIAttack = -1
                                        game.Data.UnitObj(k).AIFollowup = -1
                                    End If
                                End If
                            End If
                        End If
                    Next k


                    ' reset fall back dependent on defence position
                    Y = GetGroupHQ(j)
                    ' The fallback is taken from the HQ's defend area, and all units of the group
                    ' get it.
                    If Y > -1 Then
                        If game.Data.UnitObj(Y).AIDefend > -1 Then
                            Hex.onmap = True
                            Hex.x = AreaCenter(game.Data.UnitObj(Y).AIDefend).x
                            Hex.y = AreaCenter(game.Data.UnitObj(Y).AIDefend).y

                            i2 = -1
                            AnAreaNr = game.Data.UnitObj(Y).AIDefend
                            ' The trace starts at the defend area's centre and takes the first
                            ' held area that differs from the defend area, first along the real
                            ' matrix and then along the prognosis matrix.
                            Do While i2 = -1 And Hex.onmap
                                Source = AreaMatrixWide(Hex.x, Hex.y)
                                If Source > 0 And Source <> AnAreaNr Then
                                    If game.HandyFunctionsObj.IsAlliedOrSelf(GetRegime(game.Data.MapObj(0).HexObj(AreaCenter(Source).x, AreaCenter(Source).y).Regime), GetGameDataTurn(), False) Then
                                        i2 = Source
                                    End If
                                End If
                                Hex = SupplyMatrixRealCameFrom(Hex.x, Hex.y)
                            Loop

                            If i2 = -1 Then
                                Hex.onmap = True
                                Hex.x = AreaCenter(game.Data.UnitObj(Y).AIDefend).x
                                Hex.y = AreaCenter(game.Data.UnitObj(Y).AIDefend).y

                                i2 = -1
                                Do While i2 = -1 And Hex.onmap
                                    Source = AreaMatrixWide(Hex.x, Hex.y)
                                    If Source > 0 And Source <> AnAreaNr Then
                                        If game.HandyFunctionsObj.IsAlliedOrSelf(GetRegime(game.Data.MapObj(0).HexObj(AreaCenter(Source).x, AreaCenter(Source).y).Regime), GetGameDataTurn(), False) Then
                                            i2 = Source
                                        End If
                                    End If
                                    Hex = SupplyMatrixPrognosisCameFrom(Hex.x, Hex.y)
                                Loop
                            End If

                            ' When neither trace finds one, AIFallback stays -1 as cleared above.
                            If i2 > -1 Then
                                For k = 0 To game.Data.UnitCounter
                                    If game.Data.UnitObj(k).PreDef = -1 Then
                                        If game.Data.UnitObj(k).X > -1 And game.Data.UnitObj(k).AIGroup = j And GetRegime(game.Data.UnitObj(k).Regime) = GetGameDataTurn() Then
                                            game.Data.UnitObj(k).AIFallback = i2
                                        End If
                                    End If
                                Next k
                            End If
                        End If
                    End If
                End If

                ' Style 2 is the default for every group with an HQ; a j + 99000 row in
                ' BestStrategy overrides it.
                For k = 0 To game.Data.UnitCounter
                    If game.Data.UnitObj(k).PreDef = -1 Then
                        If game.Data.UnitObj(k).X > -1 And game.Data.UnitObj(k).AIGroup = j And GetRegime(game.Data.UnitObj(k).Regime) = GetGameDataTurn() Then
                            game.Data.UnitObj(k).AIAttackStyle = 2
                        End If
                    End If
                Next k

                Strategy = BestStrategy.FindNr(j + 99000, -1, -1, -1, -1, -1)
                If Strategy > -1 Then
                    For k = 0 To game.Data.UnitCounter
                        If game.Data.UnitObj(k).PreDef = -1 Then
                            If game.Data.UnitObj(k).X > -1 And game.Data.UnitObj(k).AIGroup = j And GetRegime(game.Data.UnitObj(k).Regime) = GetGameDataTurn() Then
                                game.Data.UnitObj(k).AIAttackStyle = BestStrategy.Data1(Strategy)
                            End If
                        End If
                    Next k
                End If
            End If
        Next j

        ' After all groups: units of the current regime whose attack target is not held turn style
        ' 1 into style 3, and units with no attack target get style 1.
        For k = 0 To game.Data.UnitCounter
            If game.Data.UnitObj(k).PreDef = -1 And GetRegime(game.Data.UnitObj(k).Regime) = GetGameDataTurn() Then
                If game.Data.UnitObj(k).AIAttack > -1 Then
                    Source = game.Data.UnitObj(k).AIAttack
                    If Not game.HandyFunctionsObj.IsAlliedOrSelf(GetRegime(game.Data.MapObj(0).HexObj(AreaCenter(Source).x, AreaCenter(Source).y).Regime), GetGameDataTurn(), False) Then
                        If game.Data.UnitObj(k).AIAttackStyle = 1 Then
                            game.Data.UnitObj(k).AIAttackStyle = 3
                        End If
                    End If
                Else
                    game.Data.UnitObj(k).AIAttackStyle = 1
                End If
            End If

            ' Style 1 units only defend: an attack area moves into an empty defend slot, and
            ' attack and follow-up are cleared.
            If game.Data.UnitObj(k).AIAttackStyle = 1 Then
                If game.Data.UnitObj(k).AIAttack > -1 And game.Data.UnitObj(k).AIDefend = -1 Then
                    game.Data.UnitObj(k).AIDefend = game.Data.UnitObj(k).AIAttack
                End If
                ' although area is free, dont want to 'follow' here
                game.Data.UnitObj(k).AIAttack = -1
                game.Data.UnitObj(k).AIFollowup = -1
            End If


            ' A follow-up that equals the defend or fallback area is dropped.
            If game.Data.UnitObj(k).AIFollowup = game.Data.UnitObj(k).AIDefend Then game.Data.UnitObj(k).AIFollowup = -1
            If game.Data.UnitObj(k).AIFollowup = game.Data.UnitObj(k).AIFallback Then game.Data.UnitObj(k).AIFollowup = -1
        Next k


        For j = 0 To GroupCounter
            i = GetGroupHQ(j)
            ' The HQ's orders are logged and copied to CorpsSource and CorpsTarget.
            If i > -1 Then
                AddLog(GroupName(j) + "FALLBACK = " + GetAreaName(game.Data.UnitObj(i).AIFallback, True) + ", DEF = " + GetAreaName(game.Data.UnitObj(i).AIDefend, True) + ", ATTACK = " + GetAreaName(game.Data.UnitObj(i).AIAttack, True) + ", FOLLOWUP= " + GetAreaName(game.Data.UnitObj(i).AIFollowup, True) + ", STANCE = " + Str(game.Data.UnitObj(i).AIAttackStyle))
                CorpsSource(j) = game.Data.UnitObj(i).AIDefend
                CorpsTarget(j) = game.Data.UnitObj(i).AIAttack
                If CorpsSource(j) = -1 Then CorpsSource(j) = GetStartArea(j)
            End If
        Next j


        ReDim SupersedeGroups(GroupCounter)
        ReDim RemoveGroups(GroupCounter)
        For j = 0 To GroupCounter
            SupersedeGroups(j) = True
            RemoveGroups(j) = True
            If GroupType(j) <= 5 And CorpsStartLoc(j) > 0 Then
                For k = 0 To GroupCounter
                    If GroupType(k) <= 5 And CorpsStartLoc(k) = CorpsStartLoc(j) Then
                        If CorpsStrength(k) > CorpsStrength(j) Then
                            SupersedeGroups(j) = False
                        End If
                    End If
                    If GroupType(k) <= 5 And game.Data.UnitObj(j).AIAttack = game.Data.UnitObj(k).AIAttack Then
                        If CorpsStrength(k) > CorpsStrength(j) Then
                            RemoveGroups(j) = False
                        End If
                    End If
                Next k
            End If
        Next j

        ' detaching airunits from ground units if they attack different targets
        ' also weeding out moved units
        Dim Airlist As New SimpleList
        ' MovedUnits marks units already reassigned, so a unit moved into a later group is not
        ' moved again when that group's row is handled.
        ReDim MovedUnits(game.Data.UnitCounter)
        For j = 0 To GroupCounter
            ' A j + 199000 row names in Data1 the group i that receives group j's air units.
            Strategy = BestStrategy.FindNr(j + 199000, -1, -1, -1, -1, -1)
            If Strategy > -1 Then
                If BestStrategy.Data1(Strategy) > -1 Then
                    i = BestStrategy.Data1(Strategy)
                    WriteLog()

                    If i > -1 Then
                        ' AnAreaNr holds a unit index here, not an area.
                        AnAreaNr = GetGroupHQ(i) ' in that group find HQ unit
                        If AnAreaNr > -1 Then
                            ' When group i's HQ unit is not itself an HQ, the HQ it reports to is
                            ' used.
                            If Not game.Data.UnitObj(AnAreaNr).IsHQ Then AnAreaNr = game.Data.UnitObj(AnAreaNr).HQ ' find air HQ
                            If AnAreaNr > -1 Then
                                For k = 0 To game.Data.UnitCounter
                                    If game.Data.UnitObj(k).PreDef = -1 Then
                                        ' Only on-map units of group j owned by the current regime
                                        ' with HasUnitAirSF true are moved; the units on the
                                        ' ground stay.
                                        If MovedUnits(k) = False And game.Data.UnitObj(k).AIGroup = j And GetRegime(game.Data.UnitObj(k).Regime) = GetGameDataTurn() And game.Data.UnitObj(k).X > -1 Then
                                            If game.HandyFunctionsObj.HasUnitAirSF(k, False, False, False) Then
                                                ' at this stage, the AIREA vars is no longer AIREA, but corps function
                                                ' they are reassigned a new corps in SetUnitHQ
                                                GetHighestFuzzyVPGroup(j)
                                                ' Each air unit is attached to the HQ found above
                                                ' and joins group i.
                                                game.ProcessingObj.SetUnitHq(k, AnAreaNr, False)
                                                game.Data.UnitObj(k).AIGroup = i
                                                MovedUnits(k) = True
                                            End If
                                        End If
                                    End If
                                Next k
                            End If
                        End If
                    End If
                End If
            End If
        Next j

        ' not using pooling... use tempgroups
        If game.Data.RuleVar(832) > 0 And game.Data.Round > 1 Then ' but not base setups?
            ' For each group with an HQ, the orders just computed are kept in Source, Target,
            ' Strategy and i2, and may be replaced by the group's stored orders from the last
            ' call.
            For j = 0 To GroupCounter
                AnAreaNr = GetGroupHQ(j)
                If AnAreaNr > -1 Then
                    Source = game.Data.UnitObj(AnAreaNr).AIAttack
                    Target = game.Data.UnitObj(AnAreaNr).AIDefend
                    Strategy = game.Data.UnitObj(AnAreaNr).AIFollowup
                    i2 = game.Data.UnitObj(AnAreaNr).AIFallback
                    ' Stored orders come back only when the stored attack area differs from the
                    ' new one, the HQ has style 3 or Attacker is set, the new attack is not the
                    ' stored follow-up, and the area is a normal one. Example: stored attack 7 and
                    ' new attack 9; if 7's centre is still hostile, the units go back to attacking
                    ' 7.
                    If GroupAttack(j) > 0 And GroupAttack(j) <> game.Data.UnitObj(AnAreaNr).AIAttack And (game.Data.UnitObj(AnAreaNr).AIAttackStyle = 3 Or Attacker) Then
                        If GroupAttack(j) <= AreaCount Then
                            If game.Data.UnitObj(AnAreaNr).AIAttack <> GroupFollowUp(j) Then
                                If Not AreaIsExtra(GroupAttack(j)) Then
                                    ' Unlike the other checks, this one tests hostility of the raw
                                    ' hex regime against game.Data.Turn.
                                    If game.HandyFunctionsObj.IsHostileNotSelf(game.Data.MapObj(0).HexObj(AreaCenter(GroupAttack(j)).x, AreaCenter(GroupAttack(j)).y).Regime, game.Data.Turn) Then
                                        For k = 0 To game.Data.UnitCounter
                                            If game.Data.UnitObj(k).PreDef = -1 Then
                                                If game.Data.UnitObj(k).AIGroup = j And GetRegime(game.Data.UnitObj(k).Regime) = GetGameDataTurn() And game.Data.UnitObj(k).X > -1 Then
                                                    ' Values of -1 pass this range check, so stored
                                                    ' empty orders are restored as empty.
                                                    If GroupAttack(j) <= AreaCount And GroupDefend(j) <= AreaCount And GroupFollowUp(j) <= AreaCount And GroupFallBack(j) <= AreaCount Then
                                                        game.Data.UnitObj(k).AIAttack = GroupAttack(j)
                                                        game.Data.UnitObj(k).AIDefend = GroupDefend(j)
                                                        game.Data.UnitObj(k).AIFollowup = GroupFollowUp(j)
                                                        game.Data.UnitObj(k).AIFallback = GroupFallBack(j)
                                                    End If
                                                End If
                                            End If
                                        Next k
                                    End If
                                End If
                            End If
                        End If
                    End If
                    AnAreaNr = GetGroupHQ(j)
                    ' The orders computed in this call, before any restore, are stored for the
                    ' next call.
                    GroupAttack(j) = Source
                    GroupDefend(j) = Target
                    GroupFollowUp(j) = Strategy
                    GroupFallBack(j) = i2
                End If
            Next j
        ElseIf game.Data.RuleVar(832) = 1 Then
            ' this avoids temporary grouping
            For j = 0 To GroupCounter
                ' Reached when RuleVar(832) is 1 in round 1 or earlier; orders are only recorded.
                ' Other positive values record nothing in those rounds.
                AnAreaNr = GetGroupHQ(j)
                If AnAreaNr > -1 Then
                    GroupAttack(j) = game.Data.UnitObj(AnAreaNr).AIAttack
                    GroupDefend(j) = game.Data.UnitObj(AnAreaNr).AIDefend
                    GroupFollowUp(j) = game.Data.UnitObj(AnAreaNr).AIFollowup
                    GroupFallBack(j) = game.Data.UnitObj(AnAreaNr).AIFallback
                End If
            Next j
        End If

        ' TEMPORARY GROUPING
        For k = 0 To game.Data.UnitCounter
            ' TempGroup is reset for every unit, so it only shows transfers made in this call.
            game.Data.UnitObj(k).TempGroup = -1
        Next k

        ' Every ordered pair of groups is compared; j takes units from i when both have HQs and
        ' the same start area, and their HQs have equal attack, defend and follow-up. j must also
        ' have the higher land strength.
        For j = 0 To GroupCounter
            For i = 0 To GroupCounter
                AnAreaNr = GetGroupHQ(j)
                i2 = GetGroupHQ(i)
                If AnAreaNr > -1 And i2 > -1 Then
                    ' The receiving group's HQ unit must be a real HQ; a group never takes units
                    ' from itself, because its strength is not above its own.
                    If game.Data.UnitObj(AnAreaNr).IsHQ And CorpsStartLoc(j) = CorpsStartLoc(i) Then
                        If game.Data.UnitObj(AnAreaNr).AIAttack = game.Data.UnitObj(i2).AIAttack And game.Data.UnitObj(AnAreaNr).AIDefend = game.Data.UnitObj(i2).AIDefend And game.Data.UnitObj(AnAreaNr).AIFollowup = game.Data.UnitObj(i2).AIFollowup Then
                            ' Groups of equal strength do not pool. Example: groups 3 and 5 with
                            ' strengths 800 and 500 and matching orders, so group 5's units move
                            ' to group 3.
                            If CorpsLandStrength(j) > CorpsLandStrength(i) Then
                                For k = 0 To game.Data.UnitCounter
                                    If game.Data.UnitObj(k).AIGroup = i And GetRegime(game.Data.UnitObj(k).Regime) = GetGameDataTurn() And game.Data.UnitObj(k).X > -1 And game.Data.UnitObj(k).PreDef = -1 Then
                                        ' The limit is checked for each unit against
                                        ' GetGroupUnits(j): below 50 for ordinary units, and below
                                        ' 60 for units of category 2 or 3.
                                        If GetGroupUnits(j) < STRATEGY_MINIMUMEPATURN And game.Data.UnitObj(k).TempCategory <> 2 And game.Data.UnitObj(k).TempCategory <> 3 Then
                                            ' The giving group's HQ unit (i2) always stays in its
                                            ' own group.
                                            If k <> i2 Then
                                                game.Data.UnitObj(k).AIGroup = j

                                                ' TempGroup keeps the first group a unit came from,
                                                ' even when the unit is passed on again in the same
                                                ' call.
                                                If game.Data.UnitObj(k).TempGroup = -1 Then
                                                    game.Data.UnitObj(k).TempGroup = i
                                                End If
                                                AddLog("TEMPORARILY TRANSFER " + game.Data.UnitObj(k).Name + ", ORIGNAL FROM= " + GroupName(game.Data.UnitObj(k).TempGroup) + ", NOW FROM " + GroupName(i) + " TO " + GroupName(j))
                                            End If
                                            ' be a bit more flexible with aiforce, dont want to get stranded here, but we want a decent stack
                                        ElseIf GetGroupUnits(j) < 60 And (game.Data.UnitObj(k).TempCategory = 2 Or game.Data.UnitObj(k).TempCategory = 3) Then
                                            If k <> i2 Then
                                                game.Data.UnitObj(k).AIGroup = j

                                                If game.Data.UnitObj(k).TempGroup = -1 Then
                                                    game.Data.UnitObj(k).TempGroup = i
                                                End If
                                                AddLog("TEMPORARILY TRANSFER " + game.Data.UnitObj(k).Name + ", ORIGNAL FROM= " + GroupName(game.Data.UnitObj(k).TempGroup) + ", NOW FROM " + GroupName(i) + " TO " + GroupName(j))
                                            End If
                                        End If
                                    End If
                                Next k
                            End If
                        End If
                    End If
                End If
            Next i
        Next j

    End Sub

    ''' <summary>
    ''' Returns the first AI area from 1 to AreaCount whose historical area equals hisarea, or -1;
    ''' area 0 is never returned.
    ''' </summary>
    Public Function GetHisAreaAsAIArea(ByVal hisarea As Integer) As Integer
        Dim i As Integer

        For i = 1 To AreaCount
            If AreaIsHistoricalArea(i) = hisarea Then
                GetHisAreaAsAIArea = i
                Exit Function
            End If
        Next i
        GetHisAreaAsAIArea = -1
    End Function


    ''' <summary>
    ''' Adds up VP for the current turn's side, over the hexes or areas of CurrentAreaGroup or of
    ''' the whole map, with the AI's own VP layer and the extra area VP unless OnlyVP is set.
    ''' </summary>
    Public Function GetTotalVPonMap(Optional ByVal OnlyVP As Boolean = False) As Integer
        Dim i As Integer
        Dim j As Integer
        Dim Summe As Integer

        ' Hex by hex: each hex adds its map VP plus the regime's AIVP(0) value. Example: a hex in
        ' area 5 with AreaGroup(5) = CurrentAreaGroup, VP 3 and AIVP 10 adds 13, or 3 with OnlyVP.
        If Attacker = True Or OnlyVP Then
            For i = 0 To game.Data.MapObj(0).MapWidth
                For j = 0 To game.Data.MapObj(0).MapHeight
                    ' With an area group set, hexes whose area is 0 or in another group are left
                    ' out.
                    If CurrentAreaGroup > 0 Then
                        If AreaMatrixWide(i, j) > 0 Then
                            If AreaGroup(AreaMatrixWide(i, j)) = CurrentAreaGroup Then
                                Summe = Summe + game.Data.MapObj(0).HexObj(i, j).VP
                                If OnlyVP = False Then
                                    Summe = Summe + game.Data.RegimeObj(GetGameDataTurn()).AIVP(0).Value(i, j)
                                End If
                            End If
                        End If
                    Else
                        Summe = Summe + game.Data.MapObj(0).HexObj(i, j).VP
                        If OnlyVP = False Then
                            Summe = Summe + game.Data.RegimeObj(GetGameDataTurn()).AIVP(0).Value(i, j)
                        End If
                    End If
                Next j
            Next i
        ElseIf CurrentAreaGroup > 0 Then
            ' Area by area: AreaFuzzyVP of every area in the group is added, index 0 included.
            For i = 0 To AreaCount
                If AreaGroup(i) = CurrentAreaGroup Then
                    Summe = Summe + AreaFuzzyVP(i)
                End If
            Next i
        Else ' not ATTACKER, not ONLYVP ,  CURRENTAREAGROUP = 0
            For i = 0 To AreaCount
                Summe = Summe + AreaFuzzyVP(i)
            Next i
        End If

        ' ReDim without Preserve, so any values AreaExtraVP held are reset to zero when it has to
        ' grow.
        If AreaExtraVP.GetUpperBound(0) < AreaCount Then
            ReDim AreaExtraVP(AreaCount)
        End If

        ' Extra VP count for areas whose AreaGroup equals CurrentAreaGroup; with CurrentAreaGroup
        ' 0 these are the areas in group 0.
        If Not OnlyVP Then
            For i = 0 To AreaCount
                If AreaGroup(i) = CurrentAreaGroup Then
                    Summe = Summe + AreaExtraVP(i)
                End If
            Next i
        End If
        GetTotalVPonMap = Summe
    End Function

    ''' <summary>
    ''' Same totals as GetTotalVPonMap, but only hexes, or area centres, whose regime is the current
    ''' turn's own regime count; allied ground is left out.
    ''' </summary>
    Public Function GetStartVPonMap(Optional ByVal OnlyVP As Boolean = False) As Integer
        Dim i As Integer
        Dim j As Integer
        Dim Summe As Integer

        If Attacker = True Or OnlyVP Then
            For i = 0 To game.Data.MapObj(0).MapWidth
                For j = 0 To game.Data.MapObj(0).MapHeight
                    ' Ownership is tested per hex here, and by the area centre in the area-based
                    ' branches below.
                    If GetRegime(game.Data.MapObj(0).HexObj(i, j).Regime) = GetGameDataTurn() Then
                        If CurrentAreaGroup > 0 Then
                            If AreaMatrixWide(i, j) > 0 Then
                                If AreaGroup(AreaMatrixWide(i, j)) = CurrentAreaGroup Then
                                    Summe = Summe + game.Data.MapObj(0).HexObj(i, j).VP
                                    If OnlyVP = False Then
                                        Summe = Summe + game.Data.RegimeObj(GetGameDataTurn()).AIVP(0).Value(i, j)
                                    End If
                                End If
                            End If
                        Else
                            Summe = Summe + game.Data.MapObj(0).HexObj(i, j).VP
                            If OnlyVP = False Then
                                Summe = Summe + game.Data.RegimeObj(GetGameDataTurn()).AIVP(0).Value(i, j)
                            End If
                        End If
                    End If
                Next j
            Next i
        ElseIf CurrentAreaGroup > 0 Then
            For i = 0 To AreaCount
                If AreaGroup(i) = CurrentAreaGroup Then
                    If GetRegime(game.Data.MapObj(0).HexObj(AreaCenter(i).x, AreaCenter(i).y).Regime) = GetGameDataTurn() Then
                        Summe = Summe + AreaFuzzyVP(i)
                    End If
                End If
            Next i
        Else ' not ATTACKER, not ONLYVP ,  CURRENTAREAGROUP = 0
            For i = 0 To AreaCount
                If GetRegime(game.Data.MapObj(0).HexObj(AreaCenter(i).x, AreaCenter(i).y).Regime) = GetGameDataTurn() Then
                    Summe = Summe + AreaFuzzyVP(i)
                End If
            Next i
        End If

        ' AreaExtraVP is indexed up to AreaCount here without the resize that GetTotalVPonMap
        ' does.
        If Not OnlyVP Then
            For i = 0 To AreaCount
                If AreaGroup(i) = CurrentAreaGroup Then
                    If GetRegime(game.Data.MapObj(0).HexObj(AreaCenter(i).x, AreaCenter(i).y).Regime) = GetGameDataTurn() Then
                        Summe = Summe + AreaExtraVP(i)
                    End If
                End If
            Next i
        End If

        GetStartVPonMap = Summe

    End Function

End Class
