Partial Public Class EventRelatedClass

    ''' <summary>
    ''' Sums the combat strength of the current turn's own units near location loc, so the computer
    ''' opponent can weigh a spot. Each subformation adds PowerPts times Qty. When aigroup is 0 or
    ''' more, that amount is scaled by AIRoleScore(aigroup) percent, and subformations whose score
    ''' is zero or less add nothing. Whatever the aigroup, hexes are scanned only on map 0, even
    ''' though loc may lie elsewhere.
    ''' </summary>
    Public Function CheckAIGetFriendlyStrength(ByVal loc As Integer, ByVal aigroup As Integer, ByVal dist As Integer, ByVal y2 As Integer) As Integer
        Dim i, j, k, m As Integer
        Dim un, sf, tp As Integer
        Dim tx, ty As Integer
        Dim total As Integer
        Dim hqun As Integer
        Dim hqok As Integer

        tx = game.Data.LocObj(loc).X
        ty = game.Data.LocObj(loc).Y
        ' The loops below read EditObj.TempValue(0) after this call, centred on loc's coordinates
        ' with reach dist, and treat a value under 9999 as in range. The call runs before the
        ' aigroup check, so it happens even when the function then returns 0.
        DrawMod.TGame.HandyFunctionsObj.MakeMovePrediction2(game.Data.Turn, CInt(game.Data.RuleVar(0)), 0, CInt(game.Data.RuleVar(78)), tx, ty, 0, False, True, False, False, True, True, True, False, False, False, False, 0, False, False, False, False, -1, -1, -1, -1, 0, dist, -1, 0)
        total = 0
        ' Groups above 49 always yield 0, but only after the prediction call has run.
        If aigroup > 49 Then Return 0
        ' Both bounds are inclusive, so MapWidth and MapHeight act as the last valid indexes.
        For i = 0 To game.Data.MapObj(0).MapWidth
            For j = 0 To game.Data.MapObj(0).MapHeight
                ' When dist is 999 or more this test always passes, so every hex on map 0 counts
                ' and range no longer matters.
                If game.EditObj.TempValue(0).Value(i, j) < 9999 Or dist >= 999 Then
                    For k = 0 To game.Data.MapObj(0).HexObj(i, j).UnitCounter
                        m = game.Data.MapObj(0).HexObj(i, j).UnitList(k)
                        If game.Data.UnitObj(m).Regime = game.Data.Turn Then
                            ' SFCount is used as the last index of SFList, not as a count.
                            For un = 0 To game.Data.UnitObj(m).SFCount
                                sf = game.Data.UnitObj(m).SFList(un)
                                tp = game.Data.SFObj(sf).Type
                                If aigroup < 0 Then
                                    total = total + game.Data.SFTypeObj(tp).PowerPts * game.Data.SFObj(sf).Qty
                                ElseIf game.Data.SFTypeObj(tp).AIRoleScore(aigroup) > 0 Then
                                    ' VB's / is floating division, so the score becomes a fraction
                                    ' before CInt rounds. Example: PowerPts 3 and Qty 5 give 15. A
                                    ' score of 50 makes that 7.5, and CInt's round-to-even turns
                                    ' it into 8.
                                    total = total + CInt(CDbl(game.Data.SFTypeObj(tp).PowerPts * game.Data.SFObj(sf).Qty) * (CDbl(game.Data.SFTypeObj(tp).AIRoleScore(aigroup) / 100)))
                                End If
                            Next un
                        End If
                    Next k
                ElseIf game.Data.LandscapeTypeObj(game.Data.MapObj(0).HexObj(i, j).LandscapeType).IsSea = True Then
                    ' This branch handles sea hexes outside the predicted range. Units there count
                    ' only if their HQ stands on a hex the prediction reached.
                    For k = 0 To game.Data.MapObj(0).HexObj(i, j).UnitCounter
                        m = game.Data.MapObj(0).HexObj(i, j).UnitList(k)
                        If game.Data.UnitObj(m).Regime = game.Data.Turn Then
                            hqun = game.Data.UnitObj(m).HQ
                            hqok = 0
                            If hqun > -1 Then
                                ' An HQ with X of -1 is off the map, so its units on out-of-range
                                ' sea hexes add nothing.
                                If game.Data.UnitObj(hqun).X > -1 Then
                                    If game.EditObj.TempValue(0).Value(game.Data.UnitObj(hqun).X, game.Data.UnitObj(hqun).Y) < 9999 Then
                                        For un = 0 To game.Data.UnitObj(m).SFCount
                                            sf = game.Data.UnitObj(m).SFList(un)
                                            tp = game.Data.SFObj(sf).Type
                                            If aigroup < 0 Then
                                                total = total + game.Data.SFTypeObj(tp).PowerPts * game.Data.SFObj(sf).Qty
                                                ' hqok records that at least one subformation of
                                                ' this unit was added through its HQ.
                                                hqok = 1
                                            ElseIf game.Data.SFTypeObj(tp).AIRoleScore(aigroup) > 0 Then
                                                total = total + CInt(CDbl(game.Data.SFTypeObj(tp).PowerPts * game.Data.SFObj(sf).Qty) * (CDbl(game.Data.SFTypeObj(tp).AIRoleScore(aigroup) / 100)))
                                                hqok = 1
                                            End If
                                        Next un
                                    End If
                                End If
                            End If
                            If hqok = 0 And dist >= 999 Then
                                If aigroup < 0 Then
                                    total = total + game.Data.SFTypeObj(tp).PowerPts * game.Data.SFObj(sf).Qty
                                    hqok = 1
                                ElseIf game.Data.SFTypeObj(tp).AIRoleScore(aigroup) > 0 Then
                                    total = total + CInt(CDbl(game.Data.SFTypeObj(tp).PowerPts * game.Data.SFObj(sf).Qty) * (CDbl(game.Data.SFTypeObj(tp).AIRoleScore(aigroup) / 100)))
                                    hqok = 1
                                End If
                            End If
                        End If
                    Next k
                End If
            Next j
        Next i

        ' The function returns its value by assigning to its own name, not with Return.
        CheckAIGetFriendlyStrength = total
    End Function

    ''' <summary>
    ''' Adds pp to the regime's resource points, and pp may be negative. A result below zero is
    ''' clamped to 0, with no upper limit. regnr -1 does nothing. Every Exec action here has the
    ''' same five-parameter shape, and parameters an action does not use are ignored.
    ''' </summary>
    Public Sub ExecGiveRegimeResP(ByVal regnr As Integer, ByVal pp As Integer, ByVal data3 As Integer, ByVal data4 As Integer, ByVal datastring As String)
        If regnr > -1 Then
            game.Data.RegimeObj(regnr).ResPts = game.Data.RegimeObj(regnr).ResPts + pp
            If game.Data.RegimeObj(regnr).ResPts < 0 Then game.Data.RegimeObj(regnr).ResPts = 0
        End If
    End Sub

    ''' <summary>
    ''' Appends one message to the queues of the chosen regimes. regnr1 of -1 means every regime
    ''' from 0 to RegimeCounter. Otherwise regnr1 gets it, plus regnr2 when regnr2 is not -1. If
    ''' both name the same regime, it receives the message twice. Each message carries the pending
    ''' sound from EditObj.TempEventWav.
    ''' </summary>
    Public Sub ExecMessage(ByVal regnr1 As Integer, ByVal regnr2 As Integer, ByVal backpic As Integer, ByVal frontpic As Integer, ByVal datastring As String)
        Dim i, j As Integer

        If regnr1 = -1 Then
            For i = 0 To game.Data.RegimeCounter
                ' MessCounter serves both as the count and as the new slot's index. Example: a
                ' counter of 2 becomes 3, the four arrays grow to upper bound 3, and slot 3 is
                ' written.
                game.Data.RegimeObj(i).MessCounter = game.Data.RegimeObj(i).MessCounter + 1
                j = game.Data.RegimeObj(i).MessCounter
                ' ReDim Preserve keeps earlier messages. All four arrays must be resized together
                ' so they stay parallel by index.
                ReDim Preserve game.Data.RegimeObj(i).MessString(j)
                ReDim Preserve game.Data.RegimeObj(i).MessBackPic(j)
                ReDim Preserve game.Data.RegimeObj(i).MessFrontPic(j)
                ReDim Preserve game.Data.RegimeObj(i).MessWav(j)
                game.Data.RegimeObj(i).MessString(j) = datastring
                game.Data.RegimeObj(i).MessBackPic(j) = backpic
                game.Data.RegimeObj(i).MessFrontPic(j) = frontpic
                game.Data.RegimeObj(i).MessWav(j) = game.EditObj.TempEventWav
            Next i
        Else
            i = regnr1
            game.Data.RegimeObj(i).MessCounter = game.Data.RegimeObj(i).MessCounter + 1
            j = game.Data.RegimeObj(i).MessCounter
            ReDim Preserve game.Data.RegimeObj(i).MessString(j)
            ReDim Preserve game.Data.RegimeObj(i).MessBackPic(j)
            ReDim Preserve game.Data.RegimeObj(i).MessFrontPic(j)
            ReDim Preserve game.Data.RegimeObj(i).MessWav(j)
            game.Data.RegimeObj(i).MessString(j) = datastring
            game.Data.RegimeObj(i).MessBackPic(j) = backpic
            game.Data.RegimeObj(i).MessFrontPic(j) = frontpic
            game.Data.RegimeObj(i).MessWav(j) = game.EditObj.TempEventWav
            If regnr2 > -1 Then
                i = regnr2
                game.Data.RegimeObj(i).MessCounter = game.Data.RegimeObj(i).MessCounter + 1
                j = game.Data.RegimeObj(i).MessCounter
                ReDim Preserve game.Data.RegimeObj(i).MessString(j)
                ReDim Preserve game.Data.RegimeObj(i).MessBackPic(j)
                ReDim Preserve game.Data.RegimeObj(i).MessFrontPic(j)
                ReDim Preserve game.Data.RegimeObj(i).MessWav(j)
                game.Data.RegimeObj(i).MessString(j) = datastring
                game.Data.RegimeObj(i).MessBackPic(j) = backpic
                game.Data.RegimeObj(i).MessFrontPic(j) = frontpic
                game.Data.RegimeObj(i).MessWav(j) = game.EditObj.TempEventWav
            End If
        End If

        ' Clearing the pending sound means it attaches to this one call only. A later message with
        ' no new sound stores an empty value.
        game.EditObj.TempEventWav = ""
    End Sub

    ''' <summary>
    ''' Toggles the relation between two regimes, 0 to 1 or 1 to 0. Any other current value leaves
    ''' newrel at its default of 0. Both directions are written from regnr1's view, so the pair ends
    ''' up symmetric even if it was not before.
    ''' </summary>
    Public Sub ExecChangeDip(ByVal regnr1 As Integer, ByVal regnr2 As Integer, ByVal data3 As Integer, ByVal data4 As Integer, ByVal datastring As String)
        Dim currel, newrel As Integer
        currel = game.Data.RegimeObj(regnr1).RegimeRel(regnr2)
        If currel = 0 Then
            newrel = 1
        End If
        If currel = 1 Then
            newrel = 0
        End If
        game.Data.RegimeObj(regnr1).RegimeRel(regnr2) = newrel
        game.Data.RegimeObj(regnr2).RegimeRel(regnr1) = newrel
    End Sub

    Public Sub ExecSetWinner(ByVal regnr As Integer, ByVal data2 As Integer, ByVal data3 As Integer, ByVal data4 As Integer, ByVal datastring As String)
        ' Stores regnr as is, with no range check, and does nothing else here.
        game.Data.Winner = regnr
    End Sub

    Public Sub ExecAddRegimeMorale(ByVal regnr As Integer, ByVal mut As Integer, ByVal data3 As Integer, ByVal data4 As Integer, ByVal datastring As String)
        ' mut may be negative. Morale is clamped at 0 from below, with no upper limit.
        game.Data.RegimeObj(regnr).BaseMorale = game.Data.RegimeObj(regnr).BaseMorale + mut
        If game.Data.RegimeObj(regnr).BaseMorale < 0 Then game.Data.RegimeObj(regnr).BaseMorale = 0
    End Sub

    ''' <summary>
    ''' Spawns a copy of a template unit at x,y on EditObj.EventMap for regime regnr. First it
    ''' expands placeholder tags in datastring, which then becomes the unit's name. It clones the
    ''' first unit whose PreDef matches predef and resets orders, supply, entrenchment and upgrades.
    ''' Then it names the unit, links it to a historical record and the nearest HQ, and either takes
    ''' the hex or fights for it.
    ''' </summary>
    Public Sub ExecAddUnit(ByVal predef As Integer, ByVal x As Integer, ByVal y As Integer, ByVal regnr As Integer, ByVal datastring As String)
        Dim i As Integer
        Dim die As Integer
        Dim tempstr As String
        Dim strcount As Integer
        Dim copyhisunit As Integer

        Dim allied, ok As Boolean
        Dim j As Integer
        Dim ClosestDefHQ As Integer
        Dim dist As Integer
        Dim closedist As Integer
        Dim tempc As Coordinate

        Dim tempstring, tempstr2 As String
        Dim t2, t, t3, t4 As Integer

        ' Each pass replaces the first [tempstring]n[/tempstring] with RealTempString(n) and
        ' repeats until none is left. If a closing tag comes before the first opening tag, the
        ' test fails and the remaining tags stay unexpanded.
        die = 1
        Do While die = 1
            die = 0
            ' InStr is 1-based and returns 0 when the tag is absent, so Left(datastring, strcount
            ' - 1) keeps exactly the text before the tag.
            strcount = InStr(datastring, "[tempstring]", CompareMethod.Binary)
            If strcount > 0 Then
                t2 = InStr(datastring, "[/tempstring]", CompareMethod.Binary)
                If t2 > strcount And t2 > 0 Then
                    tempstr2 = Mid(datastring, strcount + Len("[tempstring]"), t2 - (strcount + Len("[tempstring]")))
                    ' Val reads a leading number and gives 0 for text that is not numeric, so a
                    ' malformed index selects entry 0.
                    t4 = CInt(Val(tempstr2))
                    tempstr2 = game.Data.RealTempString(t4)
                    tempstring = Left(datastring, strcount - 1) + tempstr2 + Mid(datastring, t2 + Len("[/tempstring]"))
                    datastring = tempstring
                    die = 1
                End If
            End If
        Loop
        die = 1
        Do While die = 1
            die = 0
            ' Same scheme for numeric temp variables. Example: "Guard [tempvar]3[/tempvar]" with
            ' TempVar(3) = 7 becomes "Guard 7".
            strcount = InStr(datastring, "[tempvar]", CompareMethod.Binary)
            If strcount > 0 Then
                t2 = InStr(datastring, "[/tempvar]", CompareMethod.Binary)
                If t2 > strcount And t2 > 0 Then
                    tempstr2 = Mid(datastring, strcount + Len("[tempvar]"), t2 - (strcount + Len("[tempvar]")))
                    t4 = CInt(Val(tempstr2))
                    ' Str puts a leading space before non-negative numbers, and Trim removes it.
                    tempstr2 = Trim(Str(game.Data.TempVar(t4)))
                    tempstring = Left(datastring, strcount - 1) + tempstr2 + Mid(datastring, t2 + Len("[/tempvar]"))
                    datastring = tempstring
                    die = 1
                End If
            End If
        Loop
        die = 1
        Do While die = 1
            die = 0
            ' Same scheme for game slots, replaced with GameSlot(n).
            strcount = InStr(datastring, "[gamevar]", CompareMethod.Binary)
            If strcount > 0 Then
                t2 = InStr(datastring, "[/gamevar]", CompareMethod.Binary)
                If t2 > strcount And t2 > 0 Then
                    tempstr2 = Mid(datastring, strcount + Len("[gamevar]"), t2 - (strcount + Len("[gamevar]")))
                    t4 = CInt(Val(tempstr2))
                    tempstr2 = Trim(Str(game.Data.GameSlot(t4)))
                    tempstring = Left(datastring, strcount - 1) + tempstr2 + Mid(datastring, t2 + Len("[/gamevar]"))
                    datastring = tempstring
                    die = 1
                End If
            End If
        Loop
        ' Only the first [regimevar]r,s[/regimevar] is expanded, to RegimeObj(r).RegimeSlot(s),
        ' because this block does not loop. Without a comma inside, the tag is left untouched.
        strcount = InStr(datastring, "[regimevar]", CompareMethod.Binary)
        If strcount > 0 Then
            t2 = InStr(datastring, "[/regimevar]", CompareMethod.Binary)
            If t2 > strcount And t2 > 0 Then
                tempstr = Mid(datastring, strcount + Len("[regimevar]"), t2 - (strcount + Len("[regimevar]")))
                t3 = InStr(tempstr, ",", CompareMethod.Binary)
                If t3 > 0 Then
                    tempstr2 = Left(tempstr, t3 - 1)
                    t4 = CInt(Val(tempstr2))
                    tempstr2 = Mid(tempstr, t3 + 1)
                    t = CInt(Val(tempstr2))
                    tempstr2 = Trim(Str(game.Data.RegimeObj(t4).RegimeSlot(t)))
                    tempstring = Left(datastring, strcount - 1) + tempstr2 + Mid(datastring, t2 + Len("[/regimevar]"))
                    datastring = tempstring
                    die = 1
                End If
            End If
        End If

        copyhisunit = -1
        ' The template is the lowest-index unit whose PreDef matches. If none matches, the routine
        ' leaves with no unit and no other change.
        For i = 0 To game.Data.UnitCounter
            If game.Data.UnitObj(i).PreDef = predef Then
                copyhisunit = i
                Exit For
            End If
        Next i
        If copyhisunit = -1 Then Exit Sub

        ' die is reused here as the new unit's index, as returned by AddUnit.
        die = game.Data.AddUnit(x, y, game.EditObj.EventMap)
        game.HandyFunctionsObj.CopyUnit(die, copyhisunit, True)
        game.HandyFunctionsObj.SetOnlyZOCAround(x, y, game.EditObj.EventMap, regnr, die)
        game.HandyFunctionsObj.SetOnlyReconAround(x, y, game.EditObj.EventMap, regnr, die)

        ' When rule value 343 equals 1 and the clone is an HQ, a new historical record is added.
        ' It is tagged with regnr, attached to the unit as HistoricalUnitCounter, and
        ' RecruitOfficer is run for it.
        If game.Data.RuleVar(343) = 1 And game.Data.UnitObj(die).IsHQ = True Then
            game.Data.AddHistoricalUnit()
            game.Data.UnitObj(die).Historical = game.Data.HistoricalUnitCounter
            game.Data.HistoricalUnitObj(game.Data.HistoricalUnitCounter).TempRegime = regnr
            game.ProcessingObj.RecruitOfficer(regnr, False, game.Data.HistoricalUnitCounter, -1)
        End If

        ' A non-empty expanded datastring names the unit. Otherwise the name copied from the
        ' template stays, unless the step below replaces it.
        If Len(datastring) > 0 Then game.Data.UnitObj(die).Name = datastring
        game.Data.UnitObj(die).Regime = regnr
        game.Data.UnitObj(die).TempOwner = regnr
        ' Clearing PreDef stops the clone from being found as a template later. It also lets it
        ' qualify in the HQ search below, which accepts only units with PreDef -1.
        game.Data.UnitObj(die).PreDef = -1

        ' These standing-order and consumption values are reset to fixed defaults, whatever the
        ' template carried.
        game.Data.UnitObj(die).SODefendPercent = 50
        game.Data.UnitObj(die).SOSupReqPercent = 100
        game.Data.UnitObj(die).SOInterceptRdnStop = 100
        game.Data.UnitObj(die).SOReplacementPercent = 100
        game.Data.UnitObj(die).SupplyConsume = 100

        ' A non-HQ unit gets exactly its supply need. An HQ keeps its copied stock and gets its
        ' need added on top.
        If game.Data.UnitObj(die).IsHQ = False Then
            game.Data.UnitObj(die).Supply = game.HandyFunctionsObj.UnitSupplyNeed(die, False)
        Else
            game.Data.UnitObj(die).Supply = game.Data.UnitObj(die).Supply + game.HandyFunctionsObj.UnitSupplyNeed(die, False)
        End If

        game.Data.UnitObj(die).X = x
        game.Data.UnitObj(die).Y = y

        ok = True
        ' Repeats passes until one makes no upgrade, so a chain such as A to B to C finishes.
        ' Entrenchment is set before the upgrade in each pass. Because the last pass upgrades
        ' nothing, every subformation ends up entrenched for its final type's unit group.
        Do While ok = True
            ok = False
            For i = 0 To game.Data.UnitObj(die).SFCount
                j = game.Data.UnitObj(die).SFList(i)
                game.Data.SFObj(j).CurrentEntrench = game.HandyFunctionsObj.GetMinimumEntrench(game.Data.UnitObj(die).X, game.Data.UnitObj(die).Y, game.EditObj.EventMap, game.Data.SFTypeObj(game.Data.SFObj(j).Type).UnitGroup)
                If game.Data.SFTypeObj(game.Data.SFObj(j).Type).UpgradeToo > -1 Then
                    If game.HandyFunctionsObj.CanUpgrade(j, die, True) = True Then
                        ok = True
                        game.Data.SFObj(j).Type = game.Data.SFTypeObj(game.Data.SFObj(j).Type).UpgradeToo
                    End If
                End If
            Next i
        Loop
        ' Computed after the upgrades, so the baseline reflects the final subformation types.
        game.Data.UnitObj(die).StartPower = game.HandyFunctionsObj.GetPowerPtsAbsolute(die, True, True)

        ' A name shorter than 2 characters is replaced by the regime's next serial number with an
        ' ordinal suffix. Non-HQ units draw from UnitNumber and UnitName, HQs from HQNumber and
        ' HQName.
        If Len(game.Data.UnitObj(die).Name) < 2 Then
            tempstr = ""
            If game.Data.UnitObj(die).IsHQ = False Then
                game.Data.RegimeObj(regnr).UnitNumber = game.Data.RegimeObj(regnr).UnitNumber + 1
                tempstr = Trim(Str(game.Data.RegimeObj(regnr).UnitNumber))
                ' The Mod 100 tests send 11, 12 and 13 to "th". Example: 22 gives 32 Mod 10 = 2
                ' and 122 Mod 100 = 22, so "22nd". 112 gives 2 but also 12, so "112th".
                If (game.Data.RegimeObj(regnr).UnitNumber + 10) Mod 10 = 1 And Not ((game.Data.RegimeObj(regnr).UnitNumber + 100) Mod 100 = 11) Then
                    tempstr = tempstr + "st"
                ElseIf (game.Data.RegimeObj(regnr).UnitNumber + 10) Mod 10 = 2 And Not ((game.Data.RegimeObj(regnr).UnitNumber + 100) Mod 100 = 12) Then
                    tempstr = tempstr + "nd"
                ElseIf (game.Data.RegimeObj(regnr).UnitNumber + 10) Mod 10 = 3 And Not ((game.Data.RegimeObj(regnr).UnitNumber + 100) Mod 100 = 13) Then
                    tempstr = tempstr + "rd"
                Else
                    tempstr = tempstr + "th"
                End If
                tempstr = tempstr + " " + game.Data.RegimeObj(regnr).UnitName
                game.Data.UnitObj(die).Name = tempstr
            Else
                game.Data.RegimeObj(regnr).HQNumber = game.Data.RegimeObj(regnr).HQNumber + 1
                tempstr = Trim(Str(game.Data.RegimeObj(regnr).HQNumber))
                If (game.Data.RegimeObj(regnr).HQNumber + 10) Mod 10 = 1 And Not ((game.Data.RegimeObj(regnr).HQNumber + 100) Mod 100 = 11) Then
                    tempstr = tempstr + "st"
                ElseIf (game.Data.RegimeObj(regnr).HQNumber + 10) Mod 10 = 2 And Not ((game.Data.RegimeObj(regnr).HQNumber + 100) Mod 100 = 12) Then
                    tempstr = tempstr + "nd"
                ElseIf (game.Data.RegimeObj(regnr).HQNumber + 10) Mod 10 = 3 And Not ((game.Data.RegimeObj(regnr).HQNumber + 100) Mod 100 = 13) Then
                    tempstr = tempstr + "rd"
                Else
                    tempstr = tempstr + "th"
                End If
                tempstr = tempstr + " " + game.Data.RegimeObj(regnr).HQName
                game.Data.UnitObj(die).Name = tempstr
            End If
        End If

        ' With a pending historical unit, the name comes from that record only when datastring
        ' gave none. This overrides any serial name above, though the serial counter has already
        ' advanced. The record's StartSize also grows by one.
        If game.EditObj.TempHisUnit > -1 Then
            If Len(datastring) < 1 Then
                game.Data.UnitObj(die).Name = game.Data.HistoricalUnitObj(game.EditObj.TempHisUnit).Name
            End If
            game.Data.UnitObj(die).Historical = game.EditObj.TempHisUnit
            game.Data.HistoricalUnitObj(game.EditObj.TempHisUnit).StartSize = game.Data.HistoricalUnitObj(game.EditObj.TempHisUnit).StartSize + 1
            game.Data.HistoricalUnitObj(game.EditObj.TempHisUnit).TempRegime = game.Data.UnitObj(die).Regime
        End If

        'Shift to nearby HQ:
        closedist = 9999
        ' The nearest qualifying HQ must belong to regnr, not be a template, and not be this unit.
        ' Because the comparison is strict, a tie keeps the lower index. An HQ whose distance
        ' reaches the 9999 starting value is never chosen.
        ClosestDefHQ = -1
        For i = 0 To game.Data.UnitCounter
            If game.Data.UnitObj(i).Regime = regnr Then
                If game.Data.UnitObj(i).PreDef = -1 Then
                    If game.Data.UnitObj(i).IsHQ = True And i <> die Then
                        dist = game.HandyFunctionsObj.Distance(game.Data.UnitObj(i).X, game.Data.UnitObj(i).Y, game.Data.UnitObj(i).Map, x, y, game.EditObj.EventMap, 9999)
                        If dist < closedist Then
                            closedist = dist
                            ClosestDefHQ = i
                        End If
                    End If
                End If
            End If
        Next i

        If ClosestDefHQ > -1 Then
            game.Data.UnitObj(die).HQ = ClosestDefHQ
            game.Data.UnitObj(die).Regime = game.Data.UnitObj(ClosestDefHQ).Regime
        End If

        ' A relation value of 2 with the hex's owner counts as allied here. AndAlso keeps an
        ' unowned hex (-1) from being used as an index.
        If game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).Regime > -1 AndAlso game.Data.RegimeObj(regnr).RegimeRel(game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).Regime) = 2 Then
            allied = True
        End If

        ' There are three outcomes. On an own or allied hex nothing more happens. With visible
        ' enemies present, the new unit alone attacks. Otherwise the hex is claimed unless it is
        ' sea, and a history entry is logged.
        If game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).Regime = regnr Or allied = True Then
            'nothing happens
        ElseIf game.HandyFunctionsObj.VisibleEnemyUnitsInHex(x, y, game.EditObj.EventMap, regnr, True, False, False) = True Then
            game.TempCombat = New CombatClass(game)
            tempc = New Coordinate
            tempc.x = x
            tempc.y = y
            game.EditObj.TempUnitList = New UnitList
            game.EditObj.TempUnitList.add(die, -1)
            ' The battle runs in the order Init, DoBattle, EndBattle, with a fresh unit list
            ' holding only the new unit.
            game.TempCombat.Init(tempc, 1, game.EditObj.TempUnitList, 31)
            game.TempCombat.DoBattle()
            game.TempCombat.EndBattle()
        Else
            If Not game.Data.LandscapeTypeObj(game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).LandscapeType).IsSea Then
                game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).Regime = regnr
            End If
            ' StepNr is advanced before the history entry is added.
            game.Data.StepNr = game.Data.StepNr + 1
            game.HandyFunctionsObj.HistoryAddHex(x, y, game.EditObj.EventMap, -1, -1, -1, -1, Nothing, -1, "Unit appears", -1)
        End If

        ' A positive rule value 843 is passed to DoCheckSpecificEvent as an event number, fired
        ' after every unit this routine places.
        If game.Data.RuleVar(843) > 0 Then
            game.EventRelatedObj.DoCheckSpecificEvent(CInt(game.Data.RuleVar(843)), -1, -1, -1, -1, -1, -1, -1, -1)
        End If
    End Sub

    ''' <summary>
    ''' Builds the scenario path and stores it in Data.LoadGame; loading does not happen here.
    ''' Data.ScenarioDir takes precedence over ModScenarioDir, then the default scenarios folder. A
    ''' directory of one character or less is ignored. AppPath is joined directly, so it must
    ''' already end in a separator.
    ''' </summary>
    Public Sub ExecLoad(ByVal regnr As Integer, ByVal mut As Integer, ByVal data3 As Integer, ByVal data4 As Integer, ByVal datastring As String)
        Dim path As String
        path = game.AppPath + "scenarios\" + datastring
        If game.Data.ScenarioDir.Length > 1 Then
            path = game.AppPath + game.Data.ScenarioDir + "\" + datastring
        ElseIf game.ModScenarioDir.Length > 1 Then
            path = game.AppPath + game.ModScenarioDir + "\" + datastring
        End If
        If System.IO.File.Exists(path) Then
            game.Data.LoadGame = path
        Else
            ' For a missing file, a message box is shown and LoadGame is left unchanged.
            MsgBox("Load Exec specified file that does not exist: " + path)
        End If
    End Sub

    Public Sub ExecSetSleep(ByVal regnr As Integer, ByVal sleepset As Integer, ByVal data3 As Integer, ByVal data4 As Integer, ByVal datastring As String)
        ' Only the value 1 puts the regime to sleep. Any other value wakes it.
        If sleepset = 1 Then
            game.Data.RegimeObj(regnr).Sleep = True
        Else
            game.Data.RegimeObj(regnr).Sleep = False
        End If
    End Sub

    ''' <summary>
    ''' Merges regime regnr into toregnr: its hexes change owner and per-round statistics are added
    ''' in. Only unitstoo = 1 transfers units; any other value removes them. Production is reset
    ''' only when unitstoo is below 1. Afterwards, production that toregnr cannot make is cleared
    ''' from every location it owns on map 0.
    ''' </summary>
    Public Sub ExecJoinRegime(ByVal regnr As Integer, ByVal toregnr As Integer, ByVal unitstoo As Integer, ByVal data4 As Integer, ByVal datastring As String)
        Dim i, j, k, m As Integer
        Dim lo, un As Integer
        If unitstoo < 1 Then
            For lo = 0 To game.Data.LocCounter
                If game.Data.MapObj(game.EditObj.EventMap).HexObj(game.Data.LocObj(lo).X, game.Data.LocObj(lo).Y).Regime = regnr Then
                    ' Each pass clears slot k. With an AutoProd type, slot 0 is then set again, so
                    ' the net result is slot 0 at 100 percent on AutoProd and slots 1 to 3 empty.
                    For k = 0 To 3
                        game.Data.LocObj(lo).Production(k) = -1
                        game.Data.LocObj(lo).ProdPercent(k) = 0
                        game.Data.LocObj(lo).ProdPointRemainder(k) = 0
                        If game.Data.LocTypeObj(game.Data.LocObj(lo).Type).AutoProd > -1 Then
                            game.Data.LocObj(lo).ProdPercent(0) = 100
                            game.Data.LocObj(lo).Production(0) = game.Data.LocTypeObj(game.Data.LocObj(lo).Type).AutoProd
                        End If
                    Next k
                End If
            Next lo
        End If
        For i = 0 To game.Data.MapObj(game.EditObj.EventMap).MapWidth
            For j = 0 To game.Data.MapObj(game.EditObj.EventMap).MapHeight
                If game.Data.MapObj(game.EditObj.EventMap).HexObj(i, j).Regime = regnr Then
                    game.Data.MapObj(game.EditObj.EventMap).HexObj(i, j).Regime = toregnr
                    k = game.Data.MapObj(game.EditObj.EventMap).HexObj(i, j).Location
                    ' A location on a transferred hex also loses its HQ link, along with all four
                    ' production slots.
                    If k > -1 And unitstoo < 1 Then
                        For m = 0 To 3
                            game.Data.LocObj(k).ProdPercent(m) = 0
                            game.Data.LocObj(k).ProdPointRemainder(m) = 0
                            game.Data.LocObj(k).ProdPercent(m) = 0
                            game.Data.LocObj(k).Production(m) = -1
                        Next m
                        game.Data.LocObj(k).HQ = -1
                    End If
                    If toregnr > -1 Then
                        ' The receiving regime gets full recon on each gained hex. MaxRecon is
                        ' raised only when that regime is the one whose turn it is.
                        game.Data.MapObj(game.EditObj.EventMap).HexObj(i, j).ReconPts(toregnr) = 999
                        If game.Data.Turn = toregnr And toregnr <> -1 Then
                            game.Data.MapObj(game.EditObj.EventMap).HexObj(i, j).MaxRecon = 999
                        End If
                    End If
                End If
            Next j
        Next i

        ' Walking from the highest index down means that, if RemoveUnit shifts later units down,
        ' removing one cannot make the loop skip another.
        For un = game.Data.UnitCounter To 0 Step -1
            If game.Data.UnitObj(un).Regime = regnr Then
                If unitstoo = 1 Then
                    game.Data.UnitObj(un).Regime = toregnr
                    ' Transferred units drop the old regime's AI plan and goal.
                    game.Data.UnitObj(un).AIPlanRef = Nothing
                    game.Data.UnitObj(un).AIUnitGoal = 0
                Else
                    game.Data.RemoveUnit(un, game)
                End If
            End If
        Next un
        For i = 0 To game.Data.SFTypeCounter
            ' Statistics for rounds 0 through Round are added into toregnr. regnr keeps its own
            ' copies, and nothing is merged if either regime is -1.
            For k = 0 To game.Data.Round
                If regnr > -1 And toregnr > -1 Then
                    game.Data.RegimeObj(toregnr).SLoss(i, k) = game.Data.RegimeObj(toregnr).SLoss(i, k) + game.Data.RegimeObj(regnr).SLoss(i, k)
                    game.Data.RegimeObj(toregnr).SKills(i, k) = game.Data.RegimeObj(toregnr).SKills(i, k) + game.Data.RegimeObj(regnr).SKills(i, k)
                    game.Data.RegimeObj(toregnr).SPresent(i, k) = game.Data.RegimeObj(toregnr).SPresent(i, k) + game.Data.RegimeObj(regnr).SPresent(i, k)
                End If
            Next k
        Next i
        For i = 0 To game.Data.ItemTypeCounter
            For k = 0 To game.Data.Round
                If regnr > -1 And toregnr > -1 Then
                    game.Data.RegimeObj(toregnr).SProd(i, k) = game.Data.RegimeObj(toregnr).SProd(i, k) + game.Data.RegimeObj(regnr).SProd(i, k)
                End If
            Next k
        Next i
        ' Each production slot at a location toregnr owns, including locations it held before the
        ' merge, is checked with CanProduceItem. A slot that fails is emptied.
        For lo = 0 To game.Data.LocCounter
            If game.Data.MapObj(0).HexObj(game.Data.LocObj(lo).X, game.Data.LocObj(lo).Y).Regime = toregnr Then
                For k = 0 To 3
                    If game.Data.LocObj(lo).Production(k) > -1 Then
                        If Not game.HandyFunctionsObj.CanProduceItem(lo, toregnr, game.Data.LocObj(lo).Production(k), -1, False, True).result Then
                            game.Data.LocObj(lo).ProdPercent(k) = 0
                            game.Data.LocObj(lo).ProdPointRemainder(k) = 0
                            game.Data.LocObj(lo).ProdPercent(k) = 0
                            game.Data.LocObj(lo).Production(k) = -1
                        End If
                    End If
                Next k
            End If
        Next lo
    End Sub

End Class
