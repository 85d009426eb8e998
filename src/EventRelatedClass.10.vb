Option Strict Off
Option Explicit On
Imports VB = Microsoft.VisualBasic
Partial Public Class EventRelatedClass

    ''' <summary>
    ''' Removes troops from every unit on hex (ix, iy) whose subformation People value equals ppl2.
    ''' Each item of such a subformation is rolled separately against percentage. Any unit left with
    ''' no subformations that is not an HQ is then deleted.
    ''' </summary>
    Public Sub ExecRemoveTroopsByPeople(ByVal ix As Integer, ByVal iy As Integer, ByVal ppl2 As Integer, ByVal percentage As Integer, ByVal datastring As String)
        Dim ii, jj, hh, j As Integer
        Dim k As Integer
        Dim totalvalue As SimpleList
        Dim loopcount As Int32
        Dim currentunitnr, Tp, xp, valuetoadd, nr, readiness, ap, mor, entrench As Integer
        ' Both loops run from the top index down to 0. Subformations and units can be removed
        ' while the loop runs, and this order leaves the indices still to visit where they were.
        For j = game.Data.MapObj(game.EditObj.EventMap).HexObj(ix, iy).UnitCounter To 0 Step -1
            currentunitnr = game.Data.MapObj(game.EditObj.EventMap).HexObj(ix, iy).UnitList(j)
            totalvalue = New SimpleList
            For hh = game.Data.UnitObj(currentunitnr).SFCount To 0 Step -1
                nr = game.Data.UnitObj(currentunitnr).SFList(hh)
                loopcount += 1
                Tp = game.Data.SFObj(nr).Type
                k = game.Data.SFObj(nr).People
                xp = game.Data.SFObj(nr).Xp
                readiness = game.Data.SFObj(nr).Rdn
                ap = game.Data.SFObj(nr).Ap
                mor = game.Data.SFObj(nr).Mor
                entrench = game.Data.SFObj(nr).CurrentEntrench
                ' Only an exact People match qualifies, so no value of ppl2 selects every
                ' subformation.
                If k = ppl2 Then
                    valuetoadd = 0
                    For ii = 1 To game.Data.SFObj(nr).Qty
                        ' Each of the Qty items gets its own roll; for example, Qty 10 and
                        ' percentage 30 removes about 3. Any percentage above 99 removes every
                        ' item whatever the roll, and a percentage of 0 or less removes none.
                        If DrawMod.RandyNumber.Next(1, 100) <= percentage Or percentage > 99 Then
                            valuetoadd += 1
                        End If
                    Next ii
                    If valuetoadd > 0 Then
                        ' Only the number of items that rolled a hit is removed, and RemoveTroops
                        ' is called once per subformation. It is given the subformation's type,
                        ' people and move type.
                        game.HandyFunctionsObj.RemoveTroops((currentunitnr), Tp, k, valuetoadd, game.Data.SFObj(nr).MoveType)
                    End If
                End If
            Next hh
            ' A unit whose SFCount is -1 has lost every subformation. It is taken off the hex list
            ' and then out of the game data. HQ units are kept even when they are empty.
            If game.Data.UnitObj(currentunitnr).SFCount = -1 And Not game.Data.UnitObj(currentunitnr).IsHQ Then
                game.Data.MapObj(game.EditObj.EventMap).HexObj(ix, iy).RemoveUnitFromList(currentunitnr)
                game.Data.RemoveUnit(currentunitnr, Nothing)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Works like ExecRemoveTroopsByPeople, except that a subformation is chosen by morale. For
    ''' example, with mor2 = 30 a subformation at morale 25 or 30 is rolled against percentage, and
    ''' one at 31 is left alone.
    ''' </summary>
    Public Sub ExecRemoveTroopsByLowMorale(ByVal ix As Integer, ByVal iy As Integer, ByVal mor2 As Integer, ByVal percentage As Integer, ByVal datastring As String)
        Dim ii, jj, hh, h1 As Integer
        Dim h2 As Integer
        Dim totalvalue As SimpleList
        Dim loopcount As Int32
        Dim currentunitnr, Tp, xp, valuetoadd, nr, readiness, ap, mor, entrench As Integer
        For h1 = game.Data.MapObj(game.EditObj.EventMap).HexObj(ix, iy).UnitCounter To 0 Step -1
            currentunitnr = game.Data.MapObj(game.EditObj.EventMap).HexObj(ix, iy).UnitList(h1)
            totalvalue = New SimpleList
            For hh = game.Data.UnitObj(currentunitnr).SFCount To 0 Step -1
                nr = game.Data.UnitObj(currentunitnr).SFList(hh)
                loopcount += 1
                Tp = game.Data.SFObj(nr).Type
                h2 = game.Data.SFObj(nr).People
                xp = game.Data.SFObj(nr).Xp
                readiness = game.Data.SFObj(nr).Rdn
                ap = game.Data.SFObj(nr).Ap
                mor = game.Data.SFObj(nr).Mor
                entrench = game.Data.SFObj(nr).CurrentEntrench
                ' The test is inclusive, so a subformation whose morale equals mor2 is affected.
                If mor <= mor2 Then
                    valuetoadd = 0
                    For ii = 1 To game.Data.SFObj(nr).Qty
                        If DrawMod.RandyNumber.Next(1, 100) <= percentage Or percentage > 99 Then
                            valuetoadd += 1
                        End If
                    Next ii
                    If valuetoadd > 0 Then
                        game.HandyFunctionsObj.RemoveTroops((currentunitnr), Tp, h2, valuetoadd, game.Data.SFObj(nr).MoveType)
                    End If
                End If
            Next hh
            ' Units emptied by the removals are deleted here, unless they are HQs, the same way as
            ' in the people-based version.
            If game.Data.UnitObj(currentunitnr).SFCount = -1 And Not game.Data.UnitObj(currentunitnr).IsHQ Then
                game.Data.MapObj(game.EditObj.EventMap).HexObj(ix, iy).RemoveUnitFromList(currentunitnr)
                game.Data.RemoveUnit(currentunitnr, Nothing)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Writes datastring into label slot 1 or slot 2 of hex (x, y), together with its label type.
    ''' Any other slot value changes nothing.
    ''' </summary>
    Public Sub ExecSetLabel(ByVal x As Integer, ByVal y As Integer, ByVal type As Integer, ByVal slot As Integer, ByVal datastring As String)
        ' When a previous action such as ExecReadinessLossByArea has left a positive count in
        ' TempVar(999), that count is appended. For example, "Units hit: " with TempVar(999) = 4
        ' becomes "Units hit: 4". Str$ puts a leading space before positive numbers, and Trim
        ' removes it.
        If game.Data.TempVar(999) > 0 Then
            datastring = datastring & VB.Trim(Str$(game.Data.TempVar(999)))
        End If
        If slot = 1 Then
            game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).LabelText1 = datastring
            game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).LabelType1 = type
        ElseIf slot = 2 Then
            game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).LabelText2 = datastring
            game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).LabelType2 = type
        End If
    End Sub

    ''' <summary>
    ''' Cuts the readiness of units standing in hexes whose AreaCode(areaslot) equals areavalue.
    ''' Each matching unit gets its own roll against chance. The number of units actually hit is
    ''' left in TempVar(999) for later actions to read.
    ''' </summary>
    Public Sub ExecReadinessLossByArea(ByVal areaslot As Integer, ByVal areavalue As Integer, ByVal rdnloss As Integer, ByVal chance As Integer, ByVal datastring As String)
        Dim i, j, k, l As Integer
        Dim m As Integer = 0
        For l = 0 To game.Data.UnitCounter
            ' Only units with PreDef = -1 and an X of zero or more are checked, so units that have
            ' no map position are never read from the hex array.
            If game.Data.UnitObj(l).PreDef = -1 And game.Data.UnitObj(l).X > -1 Then
                If game.Data.MapObj(game.EditObj.EventMap).HexObj(game.Data.UnitObj(l).X, game.Data.UnitObj(l).Y).AreaCode(areaslot) = areavalue Then
                    ' Units of a regime flagged Sleep are skipped entirely.
                    If Not game.Data.RegimeObj(game.Data.UnitObj(l).Regime).Sleep Then
                        ' Rnd() is below 1, so chance 100 or more always hits and a negative
                        ' chance never does.
                        If Rnd() * 100 <= chance Then
                            j = 0
                            For k = 0 To game.Data.UnitObj(l).SFCount
                                i = game.Data.UnitObj(l).SFList(k)
                                With game.Data
                                    ' The loss is a percentage of current readiness, not a flat
                                    ' amount. For example, Rdn 75 with rdnloss 10 gives CInt(7.5)
                                    ' = 8, which leaves 67. CInt rounds halves to the even number.
                                    .SFObj(i).Rdn = .SFObj(i).Rdn - CInt(game.Data.SFObj(i).Rdn * (rdnloss / 100))
                                    j = j + 1
                                End With
                            Next k
                            ' j counts the subformations that were changed, so a unit with no
                            ' subformations is not counted even when its roll succeeds.
                            If j > 0 Then m = m + 1
                        End If
                    End If
                End If
            End If
        Next l
        ' TempVar(999) is overwritten rather than added to, so it holds only this call's count,
        ' which is 0 when nothing matched.
        game.Data.TempVar(999) = m
    End Sub

    ''' <summary>
    ''' Sets the offensive modifier of every subformation in hex (ix, iy) whose type's UnitGroup
    ''' equals sftypegroup. An sftypegroup of -1 selects every subformation.
    ''' </summary>
    Public Sub ExecOffensiveMod(ByVal ix As Integer, ByVal iy As Integer, ByVal sftypegroup As Integer, ByVal tmod As Integer, ByVal datastring As String)
        Dim ii, jj, hh, j As Integer
        Dim k As Integer
        Dim totalvalue As SimpleList
        Dim loopcount As Int32
        Dim currentunitnr, Tp, xp, valuetoadd, nr, readiness, ap, mor, entrench As Integer

        For j = game.Data.MapObj(game.EditObj.EventMap).HexObj(ix, iy).UnitCounter To 0 Step -1
            currentunitnr = game.Data.MapObj(game.EditObj.EventMap).HexObj(ix, iy).UnitList(j)
            totalvalue = New SimpleList
            For hh = game.Data.UnitObj(currentunitnr).SFCount To 0 Step -1
                nr = game.Data.UnitObj(currentunitnr).SFList(hh)
                loopcount += 1
                Tp = game.Data.SFObj(nr).Type
                k = game.Data.SFObj(nr).People
                xp = game.Data.SFObj(nr).Xp
                readiness = game.Data.SFObj(nr).Rdn
                ap = game.Data.SFObj(nr).Ap
                mor = game.Data.SFObj(nr).Mor
                entrench = game.Data.SFObj(nr).CurrentEntrench
                If game.Data.SFTypeObj(Tp).UnitGroup = sftypegroup Or sftypegroup = -1 Then
                    ' The modifier is assigned, not added, so when several events apply, the last
                    ' value set wins.
                    game.Data.SFObj(nr).OffMod = tmod
                End If
            Next hh
        Next
    End Sub

    ''' <summary>
    ''' Defensive counterpart of ExecOffensiveMod: it sets DefMod to tmod for matching subformations
    ''' in one hex, and an sftypegroup of -1 matches every subformation.
    ''' </summary>
    Public Sub ExecDefensiveMod(ByVal ix As Integer, ByVal iy As Integer, ByVal sftypegroup As Integer, ByVal tmod As Integer, ByVal datastring As String)
        Dim ii, jj, hh, j As Integer
        Dim k As Integer
        Dim totalvalue As SimpleList
        Dim loopcount As Int32
        Dim currentunitnr, Tp, xp, valuetoadd, nr, readiness, ap, mor, entrench As Integer

        For j = game.Data.MapObj(game.EditObj.EventMap).HexObj(ix, iy).UnitCounter To 0 Step -1
            currentunitnr = game.Data.MapObj(game.EditObj.EventMap).HexObj(ix, iy).UnitList(j)
            totalvalue = New SimpleList
            For hh = game.Data.UnitObj(currentunitnr).SFCount To 0 Step -1
                nr = game.Data.UnitObj(currentunitnr).SFList(hh)
                loopcount += 1
                Tp = game.Data.SFObj(nr).Type
                k = game.Data.SFObj(nr).People
                xp = game.Data.SFObj(nr).Xp
                readiness = game.Data.SFObj(nr).Rdn
                ap = game.Data.SFObj(nr).Ap
                mor = game.Data.SFObj(nr).Mor
                entrench = game.Data.SFObj(nr).CurrentEntrench
                If game.Data.SFTypeObj(Tp).UnitGroup = sftypegroup Or sftypegroup = -1 Then
                    game.Data.SFObj(nr).DefMod = tmod
                End If
            Next hh
        Next
    End Sub

    ''' <summary>
    ''' Sets OffMod to tmod for subformations in hex (ix, iy) whose People value equals people. A
    ''' people value of -1 selects every subformation in the hex.
    ''' </summary>
    Public Sub ExecOffensiveModByPeople(ByVal ix As Integer, ByVal iy As Integer, ByVal people As Integer, ByVal tmod As Integer, ByVal datastring As String)
        Dim ii, jj, hh, j As Integer
        Dim k As Integer
        Dim totalvalue As SimpleList
        Dim loopcount As Int32
        Dim currentunitnr, Tp, xp, valuetoadd, nr, readiness, ap, mor, entrench As Integer

        For j = game.Data.MapObj(game.EditObj.EventMap).HexObj(ix, iy).UnitCounter To 0 Step -1
            currentunitnr = game.Data.MapObj(game.EditObj.EventMap).HexObj(ix, iy).UnitList(j)
            totalvalue = New SimpleList
            For hh = game.Data.UnitObj(currentunitnr).SFCount To 0 Step -1
                nr = game.Data.UnitObj(currentunitnr).SFList(hh)
                loopcount += 1
                Tp = game.Data.SFObj(nr).Type
                k = game.Data.SFObj(nr).People
                xp = game.Data.SFObj(nr).Xp
                readiness = game.Data.SFObj(nr).Rdn
                ap = game.Data.SFObj(nr).Ap
                mor = game.Data.SFObj(nr).Mor
                entrench = game.Data.SFObj(nr).CurrentEntrench
                If k = people Or people = -1 Then
                    game.Data.SFObj(nr).OffMod = tmod
                End If
            Next hh
        Next
    End Sub

    ''' <summary>
    ''' Defensive counterpart of ExecOffensiveModByPeople: it sets DefMod for subformations matched
    ''' by people, and -1 matches every subformation.
    ''' </summary>
    Public Sub ExecDefensiveModByPeople(ByVal ix As Integer, ByVal iy As Integer, ByVal people As Integer, ByVal tmod As Integer, ByVal datastring As String)
        Dim ii, jj, hh, j As Integer
        Dim k As Integer
        Dim totalvalue As SimpleList
        Dim loopcount As Int32
        Dim currentunitnr, Tp, xp, valuetoadd, nr, readiness, ap, mor, entrench As Integer

        For j = game.Data.MapObj(game.EditObj.EventMap).HexObj(ix, iy).UnitCounter To 0 Step -1
            currentunitnr = game.Data.MapObj(game.EditObj.EventMap).HexObj(ix, iy).UnitList(j)
            totalvalue = New SimpleList
            For hh = game.Data.UnitObj(currentunitnr).SFCount To 0 Step -1
                nr = game.Data.UnitObj(currentunitnr).SFList(hh)
                loopcount += 1
                Tp = game.Data.SFObj(nr).Type
                k = game.Data.SFObj(nr).People
                xp = game.Data.SFObj(nr).Xp
                readiness = game.Data.SFObj(nr).Rdn
                ap = game.Data.SFObj(nr).Ap
                mor = game.Data.SFObj(nr).Mor
                entrench = game.Data.SFObj(nr).CurrentEntrench
                If k = people Or people = -1 Then
                    game.Data.SFObj(nr).DefMod = tmod
                End If
            Next hh
        Next
    End Sub

    ''' <summary>
    ''' Sets OffMod across the whole map for units of regime regnr, using both a people filter and a
    ''' unit-group filter. Any of the three filters set to -1 is ignored.
    ''' </summary>
    Public Sub ExecOffensiveModByRegime(ByVal regnr As Integer, ByVal pplnr As Integer, ByVal sftypegroup As Integer, ByVal tmod As Integer, ByVal datastring As String)
        Dim ii, jj, hh, j, kk As Integer
        Dim k, backup As Integer
        Dim totalvalue As SimpleList
        Dim loopcount As Int32
        Dim currentunitnr, Tp, xp, valuetoadd, nr, readiness, ap, mor, entrench As Integer
        ' Units are found by scanning every hex's unit list, so a unit that sits in no hex list is
        ' never changed.
        For kk = 0 To game.Data.MapObj(game.EditObj.EventMap).MapWidth
            For jj = 0 To game.Data.MapObj(game.EditObj.EventMap).MapHeight
                For hh = game.Data.MapObj(game.EditObj.EventMap).HexObj(kk, jj).UnitCounter To 0 Step -1
                    currentunitnr = game.Data.MapObj(game.EditObj.EventMap).HexObj(kk, jj).UnitList(hh)
                    totalvalue = New SimpleList
                    If game.Data.UnitObj(currentunitnr).Regime = regnr Or regnr = -1 Then
                        For j = game.Data.UnitObj(currentunitnr).SFCount To 0 Step -1
                            nr = game.Data.UnitObj(currentunitnr).SFList(j)
                            loopcount += 1
                            Tp = game.Data.SFObj(nr).Type
                            k = game.Data.SFObj(nr).People
                            xp = game.Data.SFObj(nr).Xp
                            readiness = game.Data.SFObj(nr).Rdn
                            ap = game.Data.SFObj(nr).Ap
                            mor = game.Data.SFObj(nr).Mor
                            entrench = game.Data.SFObj(nr).CurrentEntrench
                            ' Both filters must pass. For example, pplnr = 2 with sftypegroup = -1
                            ' changes every people-2 subformation of the chosen regime.
                            If (k = pplnr Or pplnr = -1) AndAlso (game.Data.SFTypeObj(Tp).UnitGroup = sftypegroup Or sftypegroup = -1) Then
                                game.Data.SFObj(nr).OffMod = tmod
                            End If
                        Next j
                    End If
                Next hh
            Next jj
        Next kk
    End Sub

    ''' <summary>
    ''' Defensive counterpart of ExecOffensiveModByRegime: it works through the same map-wide scan
    ''' and the same -1 wildcards, but writes DefMod.
    ''' </summary>
    Public Sub ExecDefensiveModByRegime(ByVal regnr As Integer, ByVal pplnr As Integer, ByVal sftypegroup As Integer, ByVal tmod As Integer, ByVal datastring As String)
        Dim ii, jj, hh, j, kk As Integer
        Dim k, backup As Integer
        Dim totalvalue As SimpleList
        Dim loopcount As Int32
        Dim currentunitnr, Tp, xp, valuetoadd, nr, readiness, ap, mor, entrench As Integer
        For kk = 0 To game.Data.MapObj(game.EditObj.EventMap).MapWidth
            For jj = 0 To game.Data.MapObj(game.EditObj.EventMap).MapHeight
                For hh = game.Data.MapObj(game.EditObj.EventMap).HexObj(kk, jj).UnitCounter To 0 Step -1
                    currentunitnr = game.Data.MapObj(game.EditObj.EventMap).HexObj(kk, jj).UnitList(hh)
                    totalvalue = New SimpleList
                    If game.Data.UnitObj(currentunitnr).Regime = regnr Or regnr = -1 Then
                        For j = game.Data.UnitObj(currentunitnr).SFCount To 0 Step -1
                            nr = game.Data.UnitObj(currentunitnr).SFList(j)
                            loopcount += 1
                            Tp = game.Data.SFObj(nr).Type
                            k = game.Data.SFObj(nr).People
                            xp = game.Data.SFObj(nr).Xp
                            readiness = game.Data.SFObj(nr).Rdn
                            ap = game.Data.SFObj(nr).Ap
                            mor = game.Data.SFObj(nr).Mor
                            entrench = game.Data.SFObj(nr).CurrentEntrench
                            If (k = pplnr Or pplnr = -1) AndAlso (game.Data.SFTypeObj(Tp).UnitGroup = sftypegroup Or sftypegroup = -1) Then
                                game.Data.SFObj(nr).DefMod = tmod
                            End If
                        Next j
                    End If
                Next hh
            Next jj
        Next kk
    End Sub

    ''' <summary>
    ''' Grants research field res to regime reg when val = 1 and revokes it for any other val.
    ''' Location production slots are updated to match the change. Location ownership is tested
    ''' against game.Data.Turn, not against reg.
    ''' </summary>
    Public Sub ExecSetResearch(ByVal reg As Integer, ByVal res As Integer, ByVal val As Integer, ByVal slot As Integer, ByVal datastring As String)
        Dim sfcounter, itemcounter, loccounter, i, n, mdl As Integer
        If val = 1 Then
            game.Data.RegimeObj(reg).ResField(res) = True
            For itemcounter = 0 To game.Data.ItemTypeCounter
                ' An item type depends on res when any of its five ResFieldNeeded entries equals
                ' res.
                If game.Data.ItemTypeObj(itemcounter).ResFieldNeeded(0) = res Or game.Data.ItemTypeObj(itemcounter).ResFieldNeeded(1) = res Or game.Data.ItemTypeObj(itemcounter).ResFieldNeeded(2) = res Or game.Data.ItemTypeObj(itemcounter).ResFieldNeeded(3) = res Or game.Data.ItemTypeObj(itemcounter).ResFieldNeeded(4) = res Then
                    ' Blocks names the item type that this item replaces. A production slot
                    ' building that item switches to the new one, but only if CanProduceItem
                    ' allows the new item at that location for the regime of the current turn.
                    If game.Data.ItemTypeObj(itemcounter).Blocks > -1 Then
                        mdl = game.Data.ItemTypeObj(itemcounter).Blocks
                        For loccounter = 0 To game.Data.LocCounter
                            ' Only locations on hexes owned by the regime of the current turn are
                            ' updated.
                            If game.Data.MapObj(game.EditObj.EventMap).HexObj(game.Data.LocObj(loccounter).X, game.Data.LocObj(loccounter).Y).Regime = game.Data.Turn Then
                                For i = 0 To 3
                                    If game.Data.LocObj(loccounter).Production(i) = game.Data.ItemTypeObj(itemcounter).Blocks Then
                                        If game.HandyFunctionsObj.CanProduceItem(loccounter, game.Data.Turn, itemcounter, -1, False, True).result Then
                                            game.Data.LocObj(loccounter).Production(i) = itemcounter
                                            n += 1
                                        End If
                                    End If
                                Next i
                            End If
                        Next loccounter
                    End If
                End If
            Next itemcounter
            ' Then, for each subformation-type model owned by reg that has auto-improvement on for
            ' res, the model's improve event is fired once.
            For sfcounter = 0 To game.Data.SFTypeCounter
                If game.Data.SFTypeObj(sfcounter).ModelID > 0 And game.Data.SFTypeObj(sfcounter).ModelRegime = reg Then
                    itemcounter = game.Data.SFTypeCounter
                    mdl = game.Data.SFTypeObj(sfcounter).ModelItemType
                    loccounter = 0
                    i = 0
                    If game.Data.SFTypeObj(sfcounter).ModelAutoImprovement(res) = True Then
                        If game.Data.SFTypeObj(sfcounter).ModelLastState(res) = 0 And game.Data.SFTypeObj(sfcounter).ModelImproveEvent(res) > 0 Then
                            If game.Data.RegimeObj(reg).ResField(res) = True Then
                                ' The event gets SFTypeCounter, 0, 0 and the model's item type
                                ' through these four variables, which were set just above.
                                game.EventRelatedObj.DoCheckSpecificEvent(game.Data.SFTypeObj(sfcounter).ModelImproveEvent(res), -1, -1, -1, -1, itemcounter, loccounter, i, mdl)
                                game.Data.SFTypeObj(sfcounter).ModelLastState(res) = 1
                            End If
                        End If
                    End If
                End If
            Next sfcounter
        Else
            ' Revoking clears any production slot whose item needs res, setting it to -1. A slot
            ' is cleared only when CanProduceItem now refuses that item, so an item still allowed
            ' some other way keeps being produced.
            game.Data.RegimeObj(reg).ResField(res) = False
            For itemcounter = 0 To game.Data.ItemTypeCounter
                If game.Data.ItemTypeObj(itemcounter).ResFieldNeeded(0) = res Or game.Data.ItemTypeObj(itemcounter).ResFieldNeeded(1) = res Or game.Data.ItemTypeObj(itemcounter).ResFieldNeeded(2) = res Or game.Data.ItemTypeObj(itemcounter).ResFieldNeeded(3) = res Or game.Data.ItemTypeObj(itemcounter).ResFieldNeeded(4) = res Then
                    For loccounter = 0 To game.Data.LocCounter
                        If game.Data.MapObj(game.EditObj.EventMap).HexObj(game.Data.LocObj(loccounter).X, game.Data.LocObj(loccounter).Y).Regime = game.Data.Turn Then
                            For i = 0 To 3
                                If game.Data.LocObj(loccounter).Production(i) = itemcounter Then
                                    If Not game.HandyFunctionsObj.CanProduceItem(loccounter, game.Data.Turn, itemcounter, -1, False, True).result Then
                                        game.Data.LocObj(loccounter).Production(i) = -1
                                    End If
                                End If
                            Next i
                        End If
                    Next loccounter
                End If
            Next itemcounter
        End If
    End Sub
    ''' <summary>
    ''' Turns on unit transfer for regime regnr and stores the area slot and per-hex values it uses.
    ''' The tmod and datastring arguments are not read.
    ''' </summary>
    Public Sub ExecLoad_UnitTransfer(ByVal regnr As Integer, ByVal areaslot As Integer, ByVal perhex As Integer, ByVal tmod As Integer, ByVal datastring As String)
        game.Data.RegimeObj(regnr).LoadTransferUnit = True
        game.Data.RegimeObj(regnr).LoadAreaSlot = areaslot
        game.Data.RegimeObj(regnr).LoadPerHex = perhex
    End Sub
    ''' <summary>
    ''' Sets the LoadResearchTransfer flag of regime regnr. None of the other arguments is read.
    ''' </summary>
    Public Sub ExecLoad_ResearchTransfer(ByVal regnr As Integer, ByVal dat2 As Integer, ByVal perhex As Integer, ByVal tmod As Integer, ByVal datastring As String)
        game.Data.RegimeObj(regnr).LoadResearchTransfer = True
    End Sub
    ''' <summary>
    ''' Makes location type loctyp buildable when sett = 1 and unbuildable for any other value.
    ''' </summary>
    Public Sub ExecLoad_LocTypeBuildable(ByVal loctyp As Integer, ByVal sett As Integer, ByVal perhex As Integer, ByVal tmod As Integer, ByVal datastring As String)
        If sett = 1 Then
            game.Data.LocTypeObj(loctyp).Buildable = True
        Else
            game.Data.LocTypeObj(loctyp).Buildable = False
        End If
    End Sub

    ''' <summary>
    ''' Spreads the positive values of area layer area one ring outward: each neighbour gets at
    ''' least the source value divided by divider, rounded down. Values never go down, and the whole
    ''' pass is skipped when divider is zero or less.
    ''' </summary>
    Public Sub ExecAreaSpreadOut(ByVal area As Integer, ByVal divider As Integer, ByVal val3 As Integer, ByVal val4 As Integer, ByVal datastring As String)
        Dim a, x, y, newarea(,) As Integer
        Dim t, oldarealevel, newarealevel As Integer
        Dim tempHex As Coordinate
        ' The new values are built in a separate grid and written back only at the end. This makes
        ' each call spread exactly one ring, because a raised hex does not act as a source in the
        ' same pass.
        ReDim newarea(game.Data.MapObj(game.EditObj.EventMap).MapWidth, game.Data.MapObj(game.EditObj.EventMap).MapHeight)
        t = 1
        If divider > 0 Then
            For x = 0 To game.Data.MapObj(game.EditObj.EventMap).MapWidth
                For y = 0 To game.Data.MapObj(game.EditObj.EventMap).MapHeight
                    newarea(x, y) = game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).AreaCode(area)
                Next y
            Next x

            For x = 0 To game.Data.MapObj(game.EditObj.EventMap).MapWidth
                For y = 0 To game.Data.MapObj(game.EditObj.EventMap).MapHeight
                    ' Only hexes with a value above zero act as sources.
                    If game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).AreaCode(area) > 0 Then
                        oldarealevel = game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).AreaCode(area)
                        For a = 1 To 6
                            tempHex = game.HandyFunctionsObj.HexNeighbour(x, y, game.EditObj.EventMap, a)
                            If tempHex.onmap = True Then
                                ' For example, a hex at 100 with divider 2 lifts each on-map
                                ' neighbour to at least 50. A neighbour already at 60 stays at 60.
                                ' Calling the action again pushes 25 one ring further.
                                newarealevel = CInt(Int((oldarealevel / divider)))
                                If newarealevel > newarea(tempHex.x, tempHex.y) Then
                                    newarea(tempHex.x, tempHex.y) = newarealevel
                                    t = 1
                                End If
                            End If
                        Next a
                    End If
                Next y
            Next x

            ' Replaces the layer with the grid built above. Hexes that no source raised keep their
            ' old value, because the grid started as a copy of it.
            For x = 0 To game.Data.MapObj(game.EditObj.EventMap).MapWidth
                For y = 0 To game.Data.MapObj(game.EditObj.EventMap).MapHeight
                    game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).AreaCode(area) = newarea(x, y)
                Next y
            Next x

        End If
    End Sub

    ''' <summary>
    ''' Stores on location type loctyp what it becomes when destroyed: location type lt and sprite
    ''' sp.
    ''' </summary>
    Public Sub ExecLocDestruct(ByVal loctyp As Integer, ByVal lt As Integer, ByVal sp As Integer, ByVal val4 As Integer, ByVal datastring As String)
        Dim a(,) As Integer
        ReDim a(game.Data.MapObj(game.EditObj.EventMap).MapWidth, game.Data.MapObj(game.EditObj.EventMap).MapHeight)

        With game.Data.LocTypeObj(loctyp)
            .OnDestructLT = lt
            .OnDestructSpriteNr = sp
        End With
    End Sub
    ''' <summary>
    ''' Sets the point cost of research res to v for people group ppg, or for all groups 0 to 99
    ''' when ppg is -1.
    ''' </summary>
    Public Sub ExecSetResearchCost(ByVal res As Integer, ByVal ppg As Integer, ByVal v As Integer, ByVal val4 As Integer, ByVal datastring As String)
        Dim id As Integer
        For id = 0 To 99
            If id = ppg Or ppg = -1 Then
                game.Data.ResearchObj(res).PointCost(id) = v
            End If
        Next id
    End Sub
    ''' <summary>
    ''' Allows item type itm for people group ppg when v = 1 and forbids it for any other v. A ppg
    ''' of -1 applies the change to all groups 0 to 99.
    ''' </summary>
    Public Sub ExecSetItemPeopleGroup(ByVal itm As Integer, ByVal ppg As Integer, ByVal v As Integer, ByVal val4 As Integer, ByVal datastring As String)
        Dim id As Integer
        For id = 0 To 99
            If ppg = -1 Or ppg = id Then
                If v = 1 Then
                    game.Data.ItemTypeObj(itm).PeopleGroup(id) = True
                Else
                    game.Data.ItemTypeObj(itm).PeopleGroup(id) = False
                End If
            End If
        Next id
    End Sub
    ''' <summary>
    ''' Makes sure an action card exists at index too and sets its Title from datastring, after
    ''' replacing the tempvar tags in the text.
    ''' </summary>
    Public Sub ExecCopyActionCard(ByVal from As Integer, ByVal too As Integer, ByVal val3 As Integer, ByVal val4 As Integer, ByVal datastring As String)
        Dim tempstr, leftpart, varpart, rightpart As String
        Dim tempint, startpos, endpos, t As Integer

        ' New cards are added until the counter reaches too, and each one is filled with a clone
        ' of card from. If card too already exists, nothing is copied and only its Title changes.
        ' For example, with the counter at 5 and too = 7, cards 6 and 7 both become clones.
        While game.Data.ActionCardCounter < too
            game.Data.AddActionCard()
            game.Data.ActionCardObj(game.Data.ActionCardCounter) = game.Data.ActionCardObj(from).Clone
        End While

        ' Each pass replaces the first [tempvar]n[/tempvar] tag with the trimmed value of
        ' TempVar(n), and passes repeat until no complete tag is left. For example, "Lost
        ' [tempvar]5[/tempvar] men" with TempVar(5) = 3 gives "Lost 3 men".
        t = 1
        Do While t = 1
            t = 0
            startpos = VB.InStr(datastring, "[tempvar]")
            If startpos > 0 Then
                endpos = VB.InStr(datastring, "[/tempvar]")
                ' InStr returns positions starting at 1, with 0 meaning not found. If the first
                ' closing tag comes before the first opening tag, or there is none, the loop stops
                ' and the remaining tags stay in the text.
                If endpos > startpos Then
                    If endpos > 0 Then
                        ' varpart is the text between the two tags. Val reads its leading number,
                        ' so text that is not a number gives 0 and selects TempVar(0).
                        varpart = Mid$(datastring, startpos + Len("[tempvar]"), endpos - (startpos + Len("[tempvar]")))
                        tempint = Val(varpart)
                        rightpart = VB.Trim(Str$(game.Data.TempVar(tempint)))
                        leftpart = Left$(datastring, startpos - 1)
                        tempstr = leftpart & rightpart & Mid(datastring, endpos + Len("[/tempvar]"))
                        datastring = tempstr
                        t = 1
                    End If
                End If
            End If
        Loop
        ' The final title is stored only on card too, whether or not that card was created just
        ' now.
        game.Data.ActionCardObj(too).Title = datastring

    End Sub


    ''' <summary>
    ''' Stores two temporary values and an event picture number on action card nr. It then sets the
    ''' card's Text from datastring, with its tempvar tags replaced the same way as in
    ''' ExecCopyActionCard.
    ''' </summary>
    Public Sub ExecSetActionCard(ByVal nr As Integer, ByVal tv0 As Integer, ByVal tv1 As Integer, ByVal ev As Integer, ByVal datastring As String)
        Dim tempstr, leftpart, varpart, rightpart As String
        Dim tempint, startpos, endpos, t As Integer
        game.Data.ActionCardObj(nr).TempVar0 = tv0
        game.Data.ActionCardObj(nr).TempVar1 = tv1
        game.Data.ActionCardObj(nr).EventPicNr = ev
        t = 1
        Do While t = 1
            t = 0
            startpos = VB.InStr(datastring, "[tempvar]")
            If startpos > 0 Then
                endpos = VB.InStr(datastring, "[/tempvar]")
                If endpos > startpos Then
                    If endpos > 0 Then
                        varpart = Mid$(datastring, startpos + Len("[tempvar]"), endpos - (startpos + Len("[tempvar]")))
                        tempint = Val(varpart)
                        rightpart = VB.Trim(Str$(game.Data.TempVar(tempint)))
                        leftpart = Left$(datastring, startpos - 1)
                        tempstr = leftpart & rightpart & Mid(datastring, endpos + Len("[/tempvar]"))
                        datastring = tempstr
                        t = 1
                    End If
                End If
            End If
        Loop
        ' Unlike ExecCopyActionCard, this writes the Text field and never creates a card, so nr
        ' must already exist.
        game.Data.ActionCardObj(nr).Text = datastring
    End Sub
    ''' <summary>
    ''' Adds, as event pictures, the HQ sprite file of every regime whose HQSpriteNr is not -1, in
    ''' regime order. None of the arguments is read.
    ''' </summary>
    Public Sub ExecFlagsAsEventPics(ByVal dat1 As Integer, ByVal dat2 As Integer, ByVal dat3 As Integer, ByVal val4 As Integer, ByVal datastring As String)
        Dim i As Integer
        For i = 0 To game.Data.RegimeCounter
            If game.Data.RegimeObj(i).HQSpriteNr > -1 Then
                game.Data.AddEventPic(game.Data.RegimeObj(i).HQSpriteFileName)
            End If
        Next
    End Sub
    ''' <summary>
    ''' Gives the regime of the current turn the map knowledge of regime reg. For each hex it takes
    ''' the higher recon value, gives full sight of reg's own hexes and stacks, and copies reg's
    ''' remembered view of hexes it cannot see itself.
    ''' </summary>
    Public Sub ExecGetReconFrom(ByVal reg As Integer, ByVal dat2 As Integer, ByVal dat3 As Integer, ByVal val4 As Integer, ByVal datastring As String)
        Dim x, y As Integer

        For x = 0 To game.Data.MapObj(game.EditObj.EventMap).MapWidth
            For y = 0 To game.Data.MapObj(game.EditObj.EventMap).MapHeight
                ' Recon points only go up. For example, reg at 40 and the current regime at 10
                ' leaves the current regime at 40.
                If game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).ReconPts(reg) > game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).ReconPts(game.Data.Turn) Then
                    game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).ReconPts(game.Data.Turn) = game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).ReconPts(reg)
                End If
                ' Hexes owned by reg are fully revealed: recon is set to 999 and SeeNow to 1.
                If game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).Regime = reg Then
                    game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).ReconPts(game.Data.Turn) = 999
                    game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).SeeNow(game.Data.Turn) = 1
                End If
                If game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).UnitCounter > -1 Then
                    ' Only the first unit in the hex list is checked, so a stack counts as reg's
                    ' when its unit at index 0 belongs to reg.
                    If game.Data.UnitObj(game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).UnitList(0)).Regime = reg Then
                        game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).ReconPts(game.Data.Turn) = 999
                        game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).SeeNow(game.Data.Turn) = 1
                    End If
                End If
                ' MaxRecon follows the final recon value of the current regime, so it is set after
                ' all the raises above.
                game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).MaxRecon = game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).ReconPts(game.Data.Turn)
                ' If reg sees the hex now and the current regime does not, the current regime
                ' takes reg's sight together with the last landscape, sprite and regime that reg
                ' saw there.
                If game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).SeeNow(game.Data.Turn) = 0 And game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).SeeNow(reg) = 1 Then
                    game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).SeeNow(game.Data.Turn) = game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).SeeNow(reg)
                    game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).LastLT(game.Data.Turn) = game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).LastLT(reg)
                    game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).LastSpr(game.Data.Turn) = game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).LastSpr(reg)
                    game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).LastReg(game.Data.Turn) = game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).LastReg(reg)
                ElseIf game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).SeeNow(game.Data.Turn) = 0 AndAlso (game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).LastLT(game.Data.Turn) = -1 And game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).LastLT(reg) > -1) Then
                    game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).SeeNow(game.Data.Turn) = game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).SeeNow(reg)
                    game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).LastLT(game.Data.Turn) = game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).LastLT(reg)
                    game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).LastSpr(game.Data.Turn) = game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).LastSpr(reg)
                    game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).LastReg(game.Data.Turn) = game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).LastReg(reg)
                End If
            Next y
        Next x
    End Sub
    ''' <summary>
    ''' Adds dat2 experience to subformations of people dat1, or of every people when dat1 is -1.
    ''' The result is then raised to at least dat3 and capped at dat4.
    ''' </summary>
    Public Sub ExecAddExperience(ByVal dat1 As Integer, ByVal dat2 As Integer, ByVal dat3 As Integer, ByVal dat4 As Integer, ByVal datastring As String)
        Dim u, sf As Integer
        Dim sfnr As Integer

        For u = 0 To game.Data.UnitCounter
            ' All units with PreDef = -1 are included, whether or not they are on the map.
            If game.Data.UnitObj(u).PreDef = -1 Then
                For sf = 0 To game.Data.UnitObj(u).SFCount
                    sfnr = game.Data.UnitObj(u).SFList(sf)
                    If game.Data.SFObj(sfnr).People = dat1 Or dat1 = -1 Then
                        With game.Data
                            .SFObj(sfnr).Xp = .SFObj(sfnr).Xp + dat2
                            ' The floor is applied before the cap, so when dat3 is greater than
                            ' dat4 the result is dat4. For example, Xp 40 with dat2 15, dat3 0 and
                            ' dat4 50 becomes 55 and is then capped to 50.
                            If dat3 > game.Data.SFObj(sfnr).Xp Then game.Data.SFObj(sfnr).Xp = dat3
                            If game.Data.SFObj(sfnr).Xp > dat4 Then game.Data.SFObj(sfnr).Xp = dat4
                        End With
                    End If
                Next sf
            End If
        Next u

    End Sub

End Class
