''' <summary>
''' One battle on one hex (GameClass.TempCombat). Init gathers the attacking units' sub-formations
''' and those of the hostile units on the target hex, DoBattle fights the rounds, EndBattle takes
''' the attackers' AP, removes the destroyed sub-formations and units, takes the hex and writes the
''' battle to the history.
''' Attack types as the history reads them: 1 movement contact, 2 land, 12 sea, 11 land artillery,
''' 13 sea artillery, 14 airstrike, 15 bombing run, 17 anticap dogfight, 19 paradrop, 21 amphibious,
''' 31 event or declaration of war (attackers already in the hex).
''' </summary>
Public Class CombatClass
    Private game As GameClass

    Public TargetX As Integer
    Public TargetY As Integer
    Public TargetMap As Integer
    Public CombatKind As Integer
    Public AttackType As Integer
    Public AttReg As Integer
    Public DefReg As Integer
    ''' <summary>Attacking and defending unit numbers, as they were at Init.</summary>
    Public AttList As UnitList
    Public DefList As UnitList

    ''' <summary>
    ''' The fighting sub-formations, index 0 to PartCounter (-1 = none): SF number, owning unit, side
    ''' (True = attacker), Qty at the start and individuals killed so far.
    ''' </summary>
    Public PartCounter As Integer = -1
    Public PartSF() As Integer
    Public PartUnit() As Integer
    Public PartAttacker() As Boolean
    Public PartStartQty() As Integer
    Public PartKilled() As Integer
    Public PartType() As Integer
    ''' <summary>Hexes the attackers stood on at Init (for the attack directions), 0 to AttHexCounter.</summary>
    Public AttHexCounter As Integer = -1
    Public AttHexX() As Integer
    Public AttHexY() As Integer
    Public AttHexMap() As Integer

    ''' <summary>Regime that won (-1 before DoBattle), rounds fought and whether the hex changed hands.</summary>
    Public WinnerRegime As Integer = -1
    Public BattleFought As Boolean
    Public RoundsFought As Integer
    Public Conquered As Boolean

    Public Sub New(ByRef tgame As GameClass)
        game = tgame
    End Sub

    ''' <summary>True for the attack types that only strike the hex (artillery, air) and never take it.</summary>
    Private Function IsStrike() As Boolean
        Return AttackType = 11 Or AttackType = 13 Or AttackType = 14 Or AttackType = 15 Or AttackType = 17
    End Function

    ''' <summary>Whether sub-formation type t takes part on the attacking side for this attack type.</summary>
    Private Function AttackerQualifies(ByVal t As Integer) As Boolean
        Select Case AttackType
            Case 11, 13
                Return game.Data.SFTypeObj(t).ArtRange > 0
            Case 14, 15, 17
                Return game.Data.SFTypeObj(t).Theater = 2
            Case 12
                Return game.Data.SFTypeObj(t).Theater = 1
            Case 31
                Return True
            Case Else
                ' Land attacks; on a sea hex the navy fights.
                If game.Data.LandscapeTypeObj(game.Data.MapObj(TargetMap).HexObj(TargetX, TargetY).LandscapeType).IsSea Then Return game.Data.SFTypeObj(t).Theater = 1
                Return game.Data.SFTypeObj(t).Theater = 0
        End Select
    End Function

    Private Sub AddPart(ByVal sf As Integer, ByVal unr As Integer, ByVal attacker As Boolean)
        PartCounter += 1
        ReDim Preserve PartSF(PartCounter)
        ReDim Preserve PartUnit(PartCounter)
        ReDim Preserve PartAttacker(PartCounter)
        ReDim Preserve PartStartQty(PartCounter)
        ReDim Preserve PartKilled(PartCounter)
        ReDim Preserve PartType(PartCounter)
        PartType(PartCounter) = game.Data.SFObj(sf).Type
        PartSF(PartCounter) = sf
        PartUnit(PartCounter) = unr
        PartAttacker(PartCounter) = attacker
        PartStartQty(PartCounter) = game.Data.SFObj(sf).Qty
        PartKilled(PartCounter) = 0
    End Sub

    ''' <summary>
    ''' Sets up the battle on hex target (target.map is the map) with the units in units as
    ''' attackers. Defenders are the units on the hex whose regime is at war (relation 0) with the
    ''' attackers' regime. Returns OK with the battle hex and the attackers' hexes in CList.
    ''' </summary>
    Public Function Init(ByVal target As Coordinate, ByVal kind As Integer, ByRef units As UnitList, ByVal attacktype As Integer) As OrderResult
        Dim i, j, unr, sf As Integer
        Dim result As New OrderResult
        result.CList = New CoordList
        TargetX = target.x
        TargetY = target.y
        TargetMap = target.map
        CombatKind = kind
        Me.AttackType = attacktype
        AttList = New UnitList
        DefList = New UnitList
        PartCounter = -1
        AttHexCounter = -1
        WinnerRegime = -1
        RoundsFought = 0
        BattleFought = False
        Conquered = False
        AttReg = -1
        DefReg = game.Data.MapObj(TargetMap).HexObj(TargetX, TargetY).Regime

        If Not IsNothing(units) Then
            For i = 0 To units.counter
                unr = units.unr(i)
                If AttReg = -1 Then AttReg = game.Data.UnitObj(unr).Regime
                AttList.add(unr, -1)
                game.Data.UnitObj(unr).DidAttack = True
                result.CList.AddCoord(game.Data.UnitObj(unr).X, game.Data.UnitObj(unr).Y, game.Data.UnitObj(unr).Map)
                AttHexCounter += 1
                ReDim Preserve AttHexX(AttHexCounter)
                ReDim Preserve AttHexY(AttHexCounter)
                ReDim Preserve AttHexMap(AttHexCounter)
                AttHexX(AttHexCounter) = game.Data.UnitObj(unr).X
                AttHexY(AttHexCounter) = game.Data.UnitObj(unr).Y
                AttHexMap(AttHexCounter) = game.Data.UnitObj(unr).Map
                For j = 0 To game.Data.UnitObj(unr).SFCount
                    sf = game.Data.UnitObj(unr).SFList(j)
                    If game.Data.SFObj(sf).Qty > 0 And AttackerQualifies(game.Data.SFObj(sf).Type) Then AddPart(sf, unr, True)
                Next
            Next
        End If

        If AttReg > -1 Then
            For i = 0 To game.Data.MapObj(TargetMap).HexObj(TargetX, TargetY).UnitCounter
                unr = game.Data.MapObj(TargetMap).HexObj(TargetX, TargetY).UnitList(i)
                If game.Data.UnitObj(unr).Regime <> AttReg AndAlso AttList.CheckIfPresent(unr) = False AndAlso game.Data.RegimeObj(AttReg).RegimeRel(game.Data.UnitObj(unr).Regime) = 0 Then
                    If DefList.counter = -1 Then DefReg = game.Data.UnitObj(unr).Regime
                    DefList.add(unr, -1)
                    For j = 0 To game.Data.UnitObj(unr).SFCount
                        sf = game.Data.UnitObj(unr).SFList(j)
                        If game.Data.SFObj(sf).Qty > 0 Then AddPart(sf, unr, False)
                    Next
                End If
            Next
        End If

        result.CList.AddCoord(TargetX, TargetY, TargetMap)
        result.OK = True
        Return result
    End Function

    ''' <summary>Living individuals of one side.</summary>
    Private Function SideQty(ByVal attacker As Boolean) As Integer
        Dim p, n As Integer
        For p = 0 To PartCounter
            If PartAttacker(p) = attacker Then n += game.Data.SFObj(PartSF(p)).Qty
        Next
        Return n
    End Function

    ''' <summary>Picks a living individual of the given side at random and returns its part index (-1 if none).</summary>
    Private Function PickTarget(ByVal attacker As Boolean, ByVal total As Integer) As Integer
        Dim p, r As Integer
        If total < 1 Then Return -1
        r = Int(Rnd() * total)
        For p = 0 To PartCounter
            If PartAttacker(p) = attacker And game.Data.SFObj(PartSF(p)).Qty > 0 Then
                r -= game.Data.SFObj(PartSF(p)).Qty
                If r < 0 Then Return p
            End If
        Next
        Return -1
    End Function

    ''' <summary>
    ''' Fire score of one individual of part p against part t: the type's attack score against the
    ''' target's unit group (AttackPower when attacking, AttackPowerDef when defending, AttackArt for
    ''' artillery strikes), scaled by readiness, experience, morale, the landscape attack modifier,
    ''' a river between attacker and hex and the counter attack rules 101-104.
    ''' </summary>
    Private Function FireScore(ByVal p As Integer, ByVal t As Integer, ByVal lt As Integer) As Single
        Dim st, tt, d As Integer
        Dim s, pen As Single
        st = game.Data.SFObj(PartSF(p)).Type
        tt = game.Data.SFObj(PartSF(t)).Type
        If PartAttacker(p) Then
            If AttackType = 11 Or AttackType = 13 Then
                s = game.Data.SFTypeObj(st).AttackArt(game.Data.SFTypeObj(tt).UnitGroup)
            Else
                s = game.Data.SFTypeObj(st).AttackPower(game.Data.SFTypeObj(tt).UnitGroup)
            End If
            s = s * game.Data.SFTypeObj(st).CombatModAtt(lt)
            ' Attacking across a river on the hex's side costs the river's AttackPenalty for the
            ' shooter's unit group (as NewAIClass.GetRiverMod reckons it), times RuleVar(5) over a
            ' bridge.
            If Not IsStrike() Then
                d = game.HandyFunctionsObj.HexFacing(TargetX, TargetY, TargetMap, game.Data.UnitObj(PartUnit(p)).X, game.Data.UnitObj(PartUnit(p)).Y, TargetMap)
                If d > 0 Then
                    With game.Data.MapObj(TargetMap).HexObj(TargetX, TargetY)
                        If .RiverType(d - 1) > -1 Then
                            pen = game.Data.RiverTypeObj(.RiverType(d - 1)).AttackPenalty(game.Data.SFTypeObj(st).UnitGroup)
                            If .Bridge(d - 1) Then pen = pen * game.Data.RuleVar(5)
                            s = s * (1 - pen)
                        End If
                    End With
                End If
            End If
            If game.Data.LandscapeTypeObj(lt).IsSea Or AttackType = 12 Or IsStrike() Then
                s = s * game.Data.RuleVar(103)
            Else
                s = s * game.Data.RuleVar(101)
            End If
        Else
            s = game.Data.SFTypeObj(st).AttackPowerDef(game.Data.SFTypeObj(tt).UnitGroup)
            If game.Data.LandscapeTypeObj(lt).IsSea Or AttackType = 12 Or IsStrike() Then
                s = s * game.Data.RuleVar(104)
            Else
                s = s * game.Data.RuleVar(102)
            End If
        End If
        ' Readiness counts in full, experience adds up to Xp percent, morale 50 is neutral.
        s = s * (game.Data.SFObj(PartSF(p)).Rdn / 100)
        s = s * (1 + game.Data.SFObj(PartSF(p)).Xp / 100)
        s = s * (0.5 + game.Data.SFObj(PartSF(p)).Mor / 100)
        Return s
    End Function

    ''' <summary>
    ''' Hit points of one individual of part t against a shot from part p: HitPoints (attacking) or
    ''' HitPointsDef (defending) against the shooter's unit group, DefPower (all hit points) where
    ''' that is 0. A defender adds its entrenchment, at least the landscape DefBonus for its group,
    ''' as a percentage and the landscape defence modifier; a defender that is hit has up to
    ''' RuleVar(116) of its hit points cut by low readiness.
    ''' </summary>
    Private Function HitPointScore(ByVal t As Integer, ByVal p As Integer, ByVal lt As Integer) As Single
        Dim st, tt As Integer
        Dim h, ent As Single
        st = game.Data.SFObj(PartSF(p)).Type
        tt = game.Data.SFObj(PartSF(t)).Type
        If PartAttacker(t) Then
            h = game.Data.SFTypeObj(tt).HitPoints(game.Data.SFTypeObj(st).UnitGroup)
        Else
            h = game.Data.SFTypeObj(tt).HitPointsDef(game.Data.SFTypeObj(st).UnitGroup)
        End If
        If h <= 0 Then h = game.Data.SFTypeObj(tt).DefPower
        If Not PartAttacker(t) Then
            ent = game.Data.SFObj(PartSF(t)).CurrentEntrench
            If game.Data.LandscapeTypeObj(lt).DefBonus(game.Data.SFTypeObj(tt).UnitGroup) > ent Then ent = game.Data.LandscapeTypeObj(lt).DefBonus(game.Data.SFTypeObj(tt).UnitGroup)
            h = h * (1 + ent / 100)
            h = h * game.Data.SFTypeObj(tt).CombatModDef(lt)
            h = h * (1 - game.Data.RuleVar(116) * (1 - game.Data.SFObj(PartSF(t)).Rdn / 100))
        End If
        If h < 1 Then h = 1
        Return h
    End Function

    ''' <summary>
    ''' Fights up to 10 rounds (one for artillery and air strikes). In each round every individual
    ''' of the attackers fires its Attacks shots at random living defenders and, unless counter
    ''' fire is off (RuleVar(807) = 1, or an artillery strike without RuleVar(142), or an air
    ''' strike), every defender fires back; a shot kills when Rnd * (score + hit points) is below the
    ''' score, otherwise it costs the target readiness. Losses of a round are applied together. The
    ''' attackers break off when they are gone, have lost half their individuals, or their average
    ''' readiness has fallen to RuleVar(60); the attackers win when no defender is left.
    ''' </summary>
    Public Sub DoBattle()
        Dim p, t, s, shots, lt, r, maxrounds, attTotal, defTotal, attStart As Integer
        Dim f, h As Single
        Dim kills(), hits() As Integer
        Dim counterfire As Boolean

        If AttReg = -1 Or DefList.counter = -1 Then Exit Sub
        If SideQty(True) = 0 Then Exit Sub
        BattleFought = True
        If SideQty(False) = 0 Then
            ' Nothing on the hex can fight: the attackers win at once.
            WinnerRegime = AttReg
            Exit Sub
        End If
        lt = game.Data.MapObj(TargetMap).HexObj(TargetX, TargetY).LandscapeType
        maxrounds = 10
        If IsStrike() Then maxrounds = 1
        counterfire = True
        If game.Data.RuleVar(807) = 1 Then counterfire = False
        If (AttackType = 11 Or AttackType = 13) And game.Data.RuleVar(142) = 0 Then counterfire = False
        If AttackType = 14 Or AttackType = 15 Then counterfire = False
        attStart = SideQty(True)

        For r = 1 To maxrounds
            RoundsFought = r
            ReDim kills(PartCounter)
            ReDim hits(PartCounter)
            attTotal = SideQty(True)
            defTotal = SideQty(False)
            For p = 0 To PartCounter
                If PartAttacker(p) Or counterfire Then
                    shots = game.Data.SFObj(PartSF(p)).Qty * Math.Max(1, game.Data.SFTypeObj(game.Data.SFObj(PartSF(p)).Type).Attacks)
                    For s = 1 To shots
                        If PartAttacker(p) Then t = PickTarget(False, defTotal) Else t = PickTarget(True, attTotal)
                        If t = -1 Then Exit For
                        f = FireScore(p, t, lt)
                        If f > 0 Then
                            h = HitPointScore(t, p, lt)
                            If Rnd() * (f + h) < f Then
                                kills(t) += 1
                                ' Experience for the shooter, RuleVar(119) per kill spread over its individuals.
                                game.Data.SFObj(PartSF(p)).Xp += CInt(game.Data.RuleVar(119) / Math.Max(1, game.Data.SFObj(PartSF(p)).Qty))
                                If game.Data.SFObj(PartSF(p)).Xp > game.Data.RuleVar(81) Then game.Data.SFObj(PartSF(p)).Xp = game.Data.RuleVar(81)
                            Else
                                hits(t) += 1
                            End If
                        End If
                    Next
                End If
            Next

            ' The round's losses and readiness drops are applied together.
            For t = 0 To PartCounter
                If kills(t) > game.Data.SFObj(PartSF(t)).Qty Then kills(t) = game.Data.SFObj(PartSF(t)).Qty
                game.Data.SFObj(PartSF(t)).Qty -= kills(t)
                PartKilled(t) += kills(t)
                If game.Data.SFObj(PartSF(t)).Qty > 0 Then
                    ' Each shot survived costs the sub-formation its share of half the readiness;
                    ' every round fought costs the attackers RuleVar(106) and the defenders
                    ' RuleVar(107) times 5 readiness.
                    f = 50 * hits(t) / game.Data.SFObj(PartSF(t)).Qty
                    If PartAttacker(t) Then f += 5 * game.Data.RuleVar(106) Else f += 5 * game.Data.RuleVar(107)
                    game.Data.SFObj(PartSF(t)).Rdn -= CInt(f)
                    If game.Data.SFObj(PartSF(t)).Rdn < game.Data.RuleVar(60) Then game.Data.SFObj(PartSF(t)).Rdn = game.Data.RuleVar(60)
                End If
            Next

            attTotal = SideQty(True)
            defTotal = SideQty(False)
            If defTotal = 0 And attTotal > 0 Then
                WinnerRegime = AttReg
                Exit For
            End If
            If attTotal = 0 Or attTotal * 2 <= attStart Or AverageRdn(True) <= game.Data.RuleVar(60) Then
                WinnerRegime = DefReg
                Exit For
            End If
        Next
        If WinnerRegime = -1 Then WinnerRegime = DefReg

        ' Surviving defenders lose RuleVar(127) percent of their entrenchment (pinned).
        For t = 0 To PartCounter
            If Not PartAttacker(t) And game.Data.SFObj(PartSF(t)).Qty > 0 Then
                game.Data.SFObj(PartSF(t)).CurrentEntrench = CInt(game.Data.SFObj(PartSF(t)).CurrentEntrench * (1 - game.Data.RuleVar(127) / 100))
            End If
        Next
    End Sub

    ''' <summary>Readiness of one side's living sub-formations, weighted by Qty.</summary>
    Private Function AverageRdn(ByVal attacker As Boolean) As Single
        Dim p, n As Integer
        Dim sum As Single
        For p = 0 To PartCounter
            If PartAttacker(p) = attacker And game.Data.SFObj(PartSF(p)).Qty > 0 Then
                n += game.Data.SFObj(PartSF(p)).Qty
                sum += game.Data.SFObj(PartSF(p)).Qty * game.Data.SFObj(PartSF(p)).Rdn
            End If
        Next
        If n = 0 Then Return 0
        Return sum / n
    End Function

    ''' <summary>
    ''' Takes the attackers' AP (PayAp), writes the kill and loss statistics, records the battle in
    ''' the history, removes the destroyed sub-formations and units, and gives the hex to the
    ''' attackers when none of its defenders is left (never a sea hex, never after an artillery or
    ''' air strike).
    ''' </summary>
    Public Sub EndBattle()
        Dim p, i, unr, tp, pp As Integer
        Dim ppAtt, ppDef As Integer
        Dim deadSF As New SimpleList
        Dim deadUnit As New SimpleList
        Dim hexes As New CoordList
        Dim hx As HexClass

        If Not BattleFought Then Exit Sub
        PayAp()
        hx = game.Data.MapObj(TargetMap).HexObj(TargetX, TargetY)

        ' Statistics: a loss for the regime that owned the killed individuals, a kill for the other side.
        For p = 0 To PartCounter
            If PartKilled(p) > 0 Then
                tp = PartType(p)
                pp = PartKilled(p) * game.Data.SFTypeObj(tp).PowerPts
                If PartAttacker(p) Then ppAtt += pp Else ppDef += pp
                AddStat(game.Data.UnitObj(PartUnit(p)).Regime, tp, PartKilled(p), True)
                If PartAttacker(p) Then AddStat(DefReg, tp, PartKilled(p), False) Else AddStat(AttReg, tp, PartKilled(p), False)
            End If
        Next
        If AttReg > -1 Then
            hx.PowerPointsLost(AttReg) += ppAtt
            hx.PowerPointsKilled(AttReg) += ppDef
        End If
        If DefReg > -1 Then
            hx.PowerPointsLost(DefReg) += ppDef
            hx.PowerPointsKilled(DefReg) += ppAtt
        End If

        ' Where each fighting unit stood, for working out recon and ZOC afresh once losses are taken.
        Dim spots As New SimpleList
        For p = 0 To PartCounter
            unr = PartUnit(p)
            If game.Data.UnitObj(unr).X > -1 Then spots.Add(game.Data.UnitObj(unr).Regime, 0, game.Data.UnitObj(unr).X, game.Data.UnitObj(unr).Y, game.Data.UnitObj(unr).Map, 0, 0, True)
        Next

        ' Sub-formations at Qty 0 go, then units left without any; both from the highest number
        ' down, because removal renumbers everything above.
        For p = 0 To PartCounter
            If game.Data.SFObj(PartSF(p)).Qty <= 0 Then
                deadSF.Add(PartSF(p), PartSF(p), 0, 0, 0, 0, 0, False)
                unr = PartUnit(p)
                hexes.AddCoord(game.Data.UnitObj(unr).X, game.Data.UnitObj(unr).Y, game.Data.UnitObj(unr).Map)
            End If
        Next
        deadSF.Sort()
        For i = deadSF.Counter To 0 Step -1
            game.Data.RemoveSF(deadSF.Id(i))
        Next
        ' Units that lost their last sub-formation here go; so do defenders without any left when
        ' the attackers won.
        For p = 0 To PartCounter
            If game.Data.UnitObj(PartUnit(p)).SFCount = -1 AndAlso deadUnit.FindNr(PartUnit(p), -1, -1, -1, -1, -1) = -1 Then deadUnit.Add(PartUnit(p), PartUnit(p), 0, 0, 0, 0, 0, False)
        Next
        If WinnerRegime = AttReg Then
            For i = 0 To DefList.counter
                If game.Data.UnitObj(DefList.unr(i)).SFCount = -1 AndAlso deadUnit.FindNr(DefList.unr(i), -1, -1, -1, -1, -1) = -1 Then deadUnit.Add(DefList.unr(i), DefList.unr(i), 0, 0, 0, 0, 0, False)
            Next
        End If
        deadUnit.Sort()
        For i = deadUnit.Counter To 0 Step -1
            game.Data.RemoveUnit(deadUnit.Id(i), game)
        Next

        ' The hex is taken when no unit at war with the attackers is left on it.
        If Not IsStrike() And WinnerRegime = AttReg And game.Data.LandscapeTypeObj(hx.LandscapeType).IsSea = False Then
            Conquered = True
            For i = 0 To hx.UnitCounter
                If game.Data.UnitObj(hx.UnitList(i)).Regime <> AttReg AndAlso game.Data.RegimeObj(AttReg).RegimeRel(game.Data.UnitObj(hx.UnitList(i)).Regime) = 0 Then Conquered = False
            Next
            If Conquered Then
                ' As in ProcessingClass.ExecuteMovement: with RuleVar(840) the hex goes back to its
                ' first owner when that is the attacker or an ally.
                If game.Data.RuleVar(840) = 1 And hx.OrigOwner > -1 AndAlso game.HandyFunctionsObj.IsAlliedOrSelf(AttReg, hx.OrigOwner, False) Then
                    If hx.Regime > -1 Then hx.LastReg(hx.Regime) = hx.OrigOwner
                    hx.Regime = hx.OrigOwner
                ElseIf game.Data.RegimeObj(AttReg).UberRegime > -1 Then
                    hx.Regime = game.Data.RegimeObj(AttReg).UberRegime
                Else
                    hx.Regime = AttReg
                End If
                If hx.Location > -1 Then
                    game.Data.LocObj(hx.Location).HQ = -1
                    For i = 0 To 3
                        game.Data.LocObj(hx.Location).Production(i) = -1
                        game.Data.LocObj(hx.Location).ProdPercent(i) = 0
                        game.Data.LocObj(hx.Location).ProdPointRemainder(i) = 0
                    Next
                    ' As a town taken by moving in (ProcessingClass.ExecuteMovement): its type's
                    ' AutoProd starts again at 100%.
                    If game.Data.LocTypeObj(game.Data.LocObj(hx.Location).Type).AutoProd > -1 Then
                        game.Data.LocObj(hx.Location).Production(0) = game.Data.LocTypeObj(game.Data.LocObj(hx.Location).Type).AutoProd
                        game.Data.LocObj(hx.Location).ProdPercent(0) = 100
                        game.HandyFunctionsObj.UpgradeProduction(hx.Location)
                    End If
                    game.ProcessingObj.LocationProductionPrognosis()
                End If
            End If
        End If

        ' The losses shrank (or ended) the units' recon and ZOC, which removal alone can't take
        ' off the map once their sub-formations are gone.
        For i = 0 To spots.Counter
            game.HandyFunctionsObj.SetHexReconAndZOCAround(spots.Data1(i), spots.Data2(i), spots.Data3(i), spots.Id(i))
        Next

        ' History: one step for the battle hex with the losses and attack directions, plus the
        ' hexes that lost units.
        game.Data.StepNr += 1
        AddBattleHistory()
        For i = 0 To hexes.counter
            If Not (hexes.coord(i).x = TargetX And hexes.coord(i).y = TargetY And hexes.coord(i).map = TargetMap) And hexes.coord(i).x > -1 Then
                game.HandyFunctionsObj.HistoryAddHex(hexes.coord(i).x, hexes.coord(i).y, hexes.coord(i).map, AttReg, -1, -1, -1, Nothing, -1, "", -1)
            End If
        Next
        If game.Data.RuleVar(843) > 0 Then game.EventRelatedObj.DoCheckSpecificEvent(CInt(game.Data.RuleVar(843)), -1, -1, -1, -1, -1, -1, -1, -1)
    End Sub

    ''' <summary>
    ''' Takes from each attacking sub-formation the AP its attack asked of it (as MapWindowClass.
    ''' AttackReach and the AI's JoinUnits functions ask it): the step into the hex for land and sea
    ''' attacks, the flight (distance times GetSlowestAirSpeed) for an airstrike, and all its AP for
    ''' an artillery strike, a bombing run and, with RuleVar(341) = 1, an airstrike. On top comes
    ''' RuleVar(325) per round fought, times the attackers' stack points over 100, at most 10 times
    ''' RuleVar(325). AP never goes below 0.
    ''' </summary>
    Private Sub PayAp()
        Dim p, unr, cost, stack, extra As Integer
        For p = 0 To PartCounter
            If PartAttacker(p) Then stack += PartStartQty(p) * game.Data.SFTypeObj(PartType(p)).PowerPts
        Next
        extra = Math.Min(10 * game.Data.RuleVar(325), game.Data.RuleVar(325) * RoundsFought * stack / 100)
        For p = 0 To PartCounter
            If PartAttacker(p) Then
                unr = PartUnit(p)
                With game.Data.UnitObj(unr)
                    Select Case AttackType
                        Case 2, 12
                            cost = game.HandyFunctionsObj.MoveApCostPreview(unr, .X, .Y, .Map, TargetX, TargetY, TargetMap, True, False, False, False, False, False, False, False, -1, 0)
                        Case 14
                            cost = game.HandyFunctionsObj.Distance(.X, .Y, .Map, TargetX, TargetY, TargetMap, 9999) * game.NewAIObj.GetSlowestAirSpeed(unr)
                            If game.Data.RuleVar(341) = 1 Then cost = game.Data.SFObj(PartSF(p)).Ap
                        Case 11, 13, 15
                            cost = game.Data.SFObj(PartSF(p)).Ap
                    End Select
                End With
                game.Data.SFObj(PartSF(p)).Ap = Math.Max(0, game.Data.SFObj(PartSF(p)).Ap - cost - extra)
            End If
        Next
    End Sub

    ''' <summary>Adds qty to the regime's SKills (kills) or SLoss (loss = True) of type tp in this round.</summary>
    Private Sub AddStat(ByVal reg As Integer, ByVal tp As Integer, ByVal qty As Integer, ByVal loss As Boolean)
        If reg < 0 Then Exit Sub
        If loss Then
            If game.Data.RegimeObj(reg).SLoss.GetUpperBound(0) >= tp And game.Data.RegimeObj(reg).SLoss.GetUpperBound(1) >= game.Data.Round Then game.Data.RegimeObj(reg).SLoss(tp, game.Data.Round) += qty
        Else
            If game.Data.RegimeObj(reg).SKills.GetUpperBound(0) >= tp And game.Data.RegimeObj(reg).SKills.GetUpperBound(1) >= game.Data.Round Then game.Data.RegimeObj(reg).SKills(tp, game.Data.Round) += qty
        End If
    End Sub

    ''' <summary>
    ''' Adds the battle step through HistoryAddHex, with the attack type, the winner and the six
    ''' attack directions (1 where an attacker stood on that neighbour of the hex), then puts the
    ''' losses per side and sub-formation type (LossAttacker 1/0, LossOK survivors, LossDEAD killed)
    ''' and both regimes on every step that call added.
    ''' </summary>
    Private Sub AddBattleHistory()
        Dim before(game.Data.RegimeCounter) As Integer
        Dim dirs As New Neighbours
        Dim lossType(0), lossAtt(0), lossOK(0), lossDead(0) As Integer
        Dim lossCounter As Integer = -1
        Dim r, i, k, p, tp, side As Integer
        Dim nc As Coordinate
        Dim st As HistoryStepClass
        Dim info As String

        For i = 0 To AttHexCounter
            For k = 1 To 6
                nc = game.HandyFunctionsObj.HexNeighbour(TargetX, TargetY, TargetMap, k)
                If nc.onmap AndAlso nc.x = AttHexX(i) And nc.y = AttHexY(i) And nc.map = AttHexMap(i) Then dirs.data(k - 1) = 1
            Next
        Next

        For p = 0 To PartCounter
            tp = PartType(p)
            If PartAttacker(p) Then side = 1 Else side = 0
            k = -1
            For i = 0 To lossCounter
                If lossType(i) = tp And lossAtt(i) = side Then k = i
            Next
            If k = -1 Then
                lossCounter += 1
                ReDim Preserve lossType(lossCounter)
                ReDim Preserve lossAtt(lossCounter)
                ReDim Preserve lossOK(lossCounter)
                ReDim Preserve lossDead(lossCounter)
                k = lossCounter
                lossType(k) = tp
                lossAtt(k) = side
            End If
            lossDead(k) += PartKilled(p)
            lossOK(k) += PartStartQty(p) - PartKilled(p)
        Next

        info = game.Data.RegimeObj(AttReg).Name & " attacks"
        If Conquered Then info = info & " and takes the hex"
        For r = 0 To game.Data.RegimeCounter
            before(r) = game.Data.RegimeObj(r).HistoryStepCounter
        Next
        game.HandyFunctionsObj.HistoryAddHex(TargetX, TargetY, TargetMap, AttReg, -1, -1, -1, dirs, AttackType, info, WinnerRegime)

        For r = 0 To game.Data.RegimeCounter
            For i = before(r) + 1 To game.Data.RegimeObj(r).HistoryStepCounter
                st = game.Data.RegimeObj(r).HistoryStep(i)
                st.LossCounter = lossCounter
                ReDim st.LossAttacker(lossCounter)
                ReDim st.LossDEAD(lossCounter)
                ReDim st.LossOK(lossCounter)
                ReDim st.LossSFType(lossCounter)
                For k = 0 To lossCounter
                    st.LossAttacker(k) = lossAtt(k)
                    st.LossDEAD(k) = lossDead(k)
                    st.LossOK(k) = lossOK(k)
                    st.LossSFType(k) = lossType(k)
                Next
                st.LossAttReg = AttReg
                st.LossDefReg = DefReg
            Next
        Next
    End Sub
End Class
