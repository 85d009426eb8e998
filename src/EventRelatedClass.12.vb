Partial Public Class EventRelatedClass

    ''' <summary>
    ''' Each tag pair wraps a number (two comma-separated numbers for regimevar and hexname), which
    ''' is looked up and spliced in place of the whole pair. For example, "Turn
    ''' [gamevar]2[/gamevar]" with GameSlot(2)=15 finds the open tag at 6, reads the inner text from
    ''' 15 with length 16-15=1 as "2", and yields "Turn 15". Only the first open and first close tag
    ''' of a kind are found on each pass, so a close tag that comes before the first open tag ends
    ''' processing of that tag.
    ''' </summary>
    Public Sub Execmessagenote2(ByVal style As Integer, ByVal moddy As Integer, ByVal ppl As Integer, ByVal sftypegroup As Integer, ByVal datastring As String)
        ' gg = 1 means a substitution happened and the text must be scanned again.
        Dim gg As Integer = 1
        Dim foundfo As Integer
        Dim vbbuffer2 As String
        Dim vbbuffer3 As String
        Dim vbbuffer4 As String
        Dim ok As Integer
        Dim vbbuffer6 As Integer
        Dim gx As Integer
        Dim trixf As Integer

        ' Resolves tempstring tags fully before any other tag. Any tags inside the inserted
        ' strings are then expanded by the loops that follow.
        While gg = 1
            gg = 0
            foundfo = InStr(datastring, "[tempstring]")
            If foundfo > 0 Then
                ok = InStr(datastring, "[/tempstring]")
                If ok > foundfo And ok > 0 Then
                    ' The inner text starts just after the open tag, and its length is the close
                    ' tag's position minus that start.
                    vbbuffer3 = Mid(datastring, foundfo + Len("[tempstring]"), ok - (foundfo + Len("[tempstring]")))
                    ' Val reads only the leading numeric part, so text such as "abc" gives index
                    ' 0.
                    vbbuffer6 = Val(vbbuffer3)
                    vbbuffer4 = game.Data.RealTempString(vbbuffer6)
                    vbbuffer2 = Left(datastring, foundfo - 1) + vbbuffer4 + Mid(datastring, ok + Len("[/tempstring]"))
                    datastring = vbbuffer2
                    gg = 1
                End If
            End If
        End While
        gg = 1
        While gg = 1
            gg = 0
            foundfo = InStr(datastring, "[tempvar]")
            If foundfo > 0 Then
                ok = InStr(datastring, "[/tempvar]")
                If ok > foundfo And ok > 0 Then
                    vbbuffer3 = Mid(datastring, foundfo + Len("[tempvar]"), ok - (foundfo + Len("[tempvar]")))
                    vbbuffer6 = Val(vbbuffer3)
                    ' Str puts a leading space before non-negative numbers, so Trim is needed to
                    ' keep " 15" from leaving a gap in the sentence.
                    vbbuffer4 = Str(game.Data.TempVar(vbbuffer6))
                    vbbuffer4 = Trim(vbbuffer4)
                    vbbuffer2 = Left(datastring, foundfo - 1) + vbbuffer4 + Mid(datastring, ok + Len("[/tempvar]"))
                    datastring = vbbuffer2
                    gg = 1
                End If
            End If
        End While
        gg = 1
        ' Unlike the first two loops, this one handles every remaining tag kind in a single pass,
        ' with each block replacing at most one occurrence. The loop keeps running until a full
        ' pass matches nothing.
        While gg = 1
            gg = 0
            foundfo = InStr(datastring, "[gamevar]")
            If foundfo > 0 Then
                ok = InStr(datastring, "[/gamevar]")
                If ok > foundfo And ok > 0 Then
                    vbbuffer3 = Mid(datastring, foundfo + Len("[gamevar]"), ok - (foundfo + Len("[gamevar]")))
                    vbbuffer6 = Val(vbbuffer3)
                    vbbuffer4 = Str(game.Data.GameSlot(vbbuffer6))
                    vbbuffer4 = Trim(vbbuffer4)
                    vbbuffer2 = Left(datastring, foundfo - 1) + vbbuffer4 + Mid(datastring, ok + Len("[/gamevar]"))
                    datastring = vbbuffer2
                    gg = 1
                End If
            End If

            foundfo = InStr(datastring, "[regimename]")
            If foundfo > 0 Then
                ok = InStr(datastring, "[/regimename]")
                If ok > foundfo And ok > 0 Then
                    vbbuffer3 = Mid(datastring, foundfo + Len("[regimename]"), ok - (foundfo + Len("[regimename]")))
                    vbbuffer6 = Val(vbbuffer3)
                    vbbuffer4 = game.Data.RegimeObj(vbbuffer6).Name
                    vbbuffer2 = Left(datastring, foundfo - 1) + vbbuffer4 + Mid(datastring, ok + Len("[/regimename]"))
                    datastring = vbbuffer2
                    gg = 1
                End If
            End If
            foundfo = InStr(datastring, "[unitname]")
            If foundfo > 0 Then
                ok = InStr(datastring, "[/unitname]")
                If ok > foundfo And ok > 0 Then
                    vbbuffer3 = Mid(datastring, foundfo + Len("[unitname]"), ok - (foundfo + Len("[unitname]")))
                    vbbuffer6 = Val(vbbuffer3)
                    vbbuffer4 = game.Data.UnitObj(vbbuffer6).Name
                    vbbuffer2 = Left(datastring, foundfo - 1) + vbbuffer4 + Mid(datastring, ok + Len("[/unitname]"))
                    datastring = vbbuffer2
                    gg = 1
                End If
            End If
            foundfo = InStr(datastring, "[hisname]")
            If foundfo > 0 Then
                ok = InStr(datastring, "[/hisname]")
                If ok > foundfo And ok > 0 Then
                    vbbuffer3 = Mid(datastring, foundfo + Len("[hisname]"), ok - (foundfo + Len("[hisname]")))
                    vbbuffer6 = Val(vbbuffer3)
                    ' A unit linked to a historical record (Historical > -1) shows that record's
                    ' name; otherwise the unit's own name is used.
                    If game.Data.UnitObj(vbbuffer6).Historical > -1 Then
                        vbbuffer6 = game.Data.UnitObj(vbbuffer6).Historical
                        vbbuffer4 = game.Data.HistoricalUnitObj(vbbuffer6).Name
                    Else
                        vbbuffer4 = game.Data.UnitObj(vbbuffer6).Name
                    End If
                    vbbuffer2 = Left(datastring, foundfo - 1) + vbbuffer4 + Mid(datastring, ok + Len("[/hisname]"))
                    datastring = vbbuffer2
                    gg = 1
                End If
            End If
            foundfo = InStr(datastring, "[commander]")
            If foundfo > 0 Then
                ok = InStr(datastring, "[/commander]")
                If ok > foundfo And ok > 0 Then
                    vbbuffer3 = Mid(datastring, foundfo + Len("[commander]"), ok - (foundfo + Len("[commander]")))
                    vbbuffer6 = Val(vbbuffer3)
                    ' Without a historical record there is no commander name, so the unit's own
                    ' name is shown instead.
                    If game.Data.UnitObj(vbbuffer6).Historical > -1 Then
                        vbbuffer6 = game.Data.UnitObj(vbbuffer6).Historical
                        vbbuffer4 = game.Data.HistoricalUnitObj(vbbuffer6).CommanderName
                    Else
                        vbbuffer4 = game.Data.UnitObj(vbbuffer6).Name
                    End If
                    vbbuffer2 = Left(datastring, foundfo - 1) + vbbuffer4 + Mid(datastring, ok + Len("[/commander]"))
                    datastring = vbbuffer2
                    gg = 1
                End If
            End If

            foundfo = InStr(datastring, "[regimevar]")
            If foundfo > 0 Then
                ok = InStr(datastring, "[/regimevar]")
                If ok > foundfo And ok > 0 Then
                    vbbuffer3 = Mid(datastring, foundfo + Len("[regimevar]"), ok - (foundfo + Len("[regimevar]")))
                    ' The content must look like "regime,slot"; for example "3,7" inserts
                    ' RegimeSlot(7) of regime 3. A pair without a comma is left in the text and
                    ' does not set gg.
                    trixf = InStr(vbbuffer3, ",")
                    If trixf > 0 Then
                        vbbuffer4 = Left(vbbuffer3, trixf - 1)
                        vbbuffer6 = Val(vbbuffer4)
                        vbbuffer4 = Mid(vbbuffer3, trixf + 1)
                        gx = Val(vbbuffer4)
                        vbbuffer4 = Str(game.Data.RegimeObj(vbbuffer6).RegimeSlot(gx))
                        vbbuffer4 = Trim(vbbuffer4)

                        vbbuffer2 = Left(datastring, foundfo - 1) + vbbuffer4 + Mid(datastring, ok + Len("[/regimevar]"))
                        datastring = vbbuffer2
                        gg = 1
                    End If
                End If
            End If
            ' The content is "x,y" and is resolved on the current event map, for example "4,9"
            ' gives the name of hex (4,9).
            foundfo = InStr(datastring, "[hexname]")
            If foundfo > 0 Then
                ok = InStr(datastring, "[/hexname]")
                If ok > foundfo And ok > 0 Then
                    vbbuffer3 = Mid(datastring, foundfo + Len("[hexname]"), ok - (foundfo + Len("[hexname]")))
                    trixf = InStr(vbbuffer3, ",")
                    If trixf > 0 Then
                        vbbuffer4 = Left(vbbuffer3, trixf - 1)
                        vbbuffer6 = Val(vbbuffer4)
                        vbbuffer4 = Mid(vbbuffer3, trixf + 1)
                        gx = Val(vbbuffer4)
                        vbbuffer4 = game.HandyFunctionsObj.GetHexName(vbbuffer6, gx, game.EditObj.EventMap)

                        vbbuffer2 = Left(datastring, foundfo - 1) + vbbuffer4 + Mid(datastring, ok + Len("[/hexname]"))
                        datastring = vbbuffer2
                        gg = 1
                    End If
                End If
            End If
        End While
        ' The expanded text is stored for the caller rather than returned.
        game.EditObj.MessageNote2 = datastring
    End Sub
    ''' <summary>
    ''' rel 0 calls DeclareWar, 1 calls MakePeace and 2 calls MakeAlliance. Each call happens only
    ''' when reg1's current RegimeRel toward reg2 differs from rel, so repeating the action does
    ''' nothing. dat4 = 1 passes True as the third argument and any other value passes False. Any
    ''' other rel value changes nothing.
    ''' </summary>
    Sub ExecSetRelation(ByVal reg1 As Integer, ByVal reg2 As Integer, ByVal rel As Integer, ByVal dat4 As Integer, ByVal datastring As String)
        If rel = 0 And game.Data.RegimeObj(reg1).RegimeRel(reg2) <> 0 Then
            If dat4 = 1 Then
                game.ProcessingObj.DeclareWar(reg1, reg2, True, False)
            Else
                game.ProcessingObj.DeclareWar(reg1, reg2, False, False)
            End If
        ElseIf rel = 1 And game.Data.RegimeObj(reg1).RegimeRel(reg2) <> 1 Then
            If dat4 = 1 Then
                game.ProcessingObj.MakePeace(reg1, reg2, True, False)
            Else
                game.ProcessingObj.MakePeace(reg1, reg2, False, False)
            End If
        ElseIf rel = 2 And game.Data.RegimeObj(reg1).RegimeRel(reg2) <> 2 Then
            If dat4 = 1 Then
                game.ProcessingObj.MakeAlliance(reg1, reg2, True, False)
            Else
                game.ProcessingObj.MakeAlliance(reg1, reg2, False, False)
            End If
        End If
    End Sub
    ''' <summary>
    ''' After AddRegime, RegimeCounter is the index of the new slot, which is then filled with a
    ''' clone of reg1, named datastring and given UberRegime uber.
    ''' </summary>
    Sub ExecAddRegime(ByVal reg1 As Integer, ByVal uber As Integer, ByVal dat3 As Integer, ByVal dat4 As Integer, ByVal datastring As String)
        Dim fs As Integer

        game.Data.AddRegime()
        game.Data.RegimeObj(game.Data.RegimeCounter) = game.Data.RegimeObj(reg1).Clone
        game.Data.RegimeObj(game.Data.RegimeCounter).Name = datastring
        game.Data.RegimeObj(game.Data.RegimeCounter).UberRegime = uber
        ' Each existing regime fs gets the same relation toward the new regime as it has toward
        ' reg1, and the new regime mirrors that value back. This makes the copy start with reg1's
        ' diplomatic standing on both sides.
        For fs = 0 To game.Data.RegimeCounter - 1
            game.Data.RegimeObj(fs).RegimeRel(game.Data.RegimeCounter) = game.Data.RegimeObj(fs).RegimeRel(reg1)
            game.Data.RegimeObj(game.Data.RegimeCounter).RegimeRel(fs) = game.Data.RegimeObj(fs).RegimeRel(reg1)
        Next
        ' The clone needs its own sprites loaded before it can be drawn.
        game.Data.RegimeObj(game.Data.RegimeCounter).LoadSprites()
        ' Clears both temp counters on every regime, including the new one at index RegimeCounter.
        For fs = 0 To game.Data.RegimeCounter
            game.Data.RegimeObj(fs).TempCounter = Nothing
            game.Data.RegimeObj(fs).TempCounterHigh = Nothing
        Next fs
        ' A parent regime (uber > -1) is set to relation 2 in both directions, which overrides the
        ' values copied above. ExecSetRelation uses this value for alliances.
        If uber > -1 Then
            game.Data.RegimeObj(game.Data.RegimeCounter).RegimeRel(uber) = 2
            game.Data.RegimeObj(uber).RegimeRel(game.Data.RegimeCounter) = 2
        End If

    End Sub
    ''' <summary>
    ''' Passing reg1 = -1 looks the regime up by name. Because the loop never stops early, the last
    ''' matching index wins, and if nothing matches nothing is removed.
    ''' </summary>
    Sub ExecRemoveRegime(ByVal reg1 As Integer, ByVal dat2 As Integer, ByVal dat3 As Integer, ByVal dat4 As Integer, ByVal datastring As String)

        Dim b As Integer
        Dim uu As Integer
        Dim a As Integer
        Dim temp6 As Integer
        Dim temp7 As Integer
        Dim t As Integer
        If reg1 = -1 Then
            t = -1
            For a = 0 To game.Data.RegimeCounter
                If game.Data.RegimeObj(a).Name = datastring Then
                    t = a
                End If
            Next
            reg1 = t
        End If
        If reg1 > -1 Then
            ' With dat2 > -1, every hex on every map and every unit owned by reg1 is handed to
            ' dat2 before the removal. With dat2 = -1, ownership is left as it is.
            If dat2 > -1 Then
                For uu = 0 To game.Data.MapCounter
                    For temp6 = 0 To game.Data.MapObj(uu).MapWidth
                        For temp7 = 0 To game.Data.MapObj(uu).MapHeight
                            b = game.Data.MapObj(uu).HexObj(temp6, temp7).Regime
                            If b = reg1 Then
                                game.Data.MapObj(uu).HexObj(temp6, temp7).Regime = dat2
                            End If
                        Next temp7
                    Next temp6
                Next uu
                For a = 0 To game.Data.UnitCounter
                    b = game.Data.UnitObj(a).Regime
                    If b = reg1 Then
                        game.Data.UnitObj(a).Regime = dat2
                    End If
                Next
            End If
            ' Removal comes last so the hex and unit scans still compare against reg1's index
            ' while it is valid.
            game.Data.RemoveRegime(reg1)
        End If

    End Sub
    ''' <summary>
    ''' his arrives as an ID and is turned into an index. fff is the unit that carries that
    ''' historical record, and if there is none the call does nothing.
    ''' </summary>
    Sub ExecAddOOB(ByVal reg As Integer, ByVal his As Integer, ByVal dat3 As Integer, ByVal dat4 As Integer, ByVal datastring As String)
        Dim fff As Integer
        Dim iii As Integer
        his = game.HandyFunctionsObj.GetHistoricalUnitByID(his)
        fff = game.HandyFunctionsObj.GetUnitByHistorical(his)
        If fff > -1 Then
            game.Data.UnitObj(fff).Regime = reg
            ' Transfers to reg every unit sharing the historical record and every unit in fff's HQ
            ' chain. fff itself was already transferred above.
            For iii = 0 To game.Data.UnitCounter
                If game.Data.UnitObj(iii).Historical = his Then
                    game.Data.UnitObj(iii).Regime = reg
                End If
                If game.HandyFunctionsObj.IsUnitInHQChain(iii, fff) Then
                    If fff <> iii Then
                        game.Data.UnitObj(iii).Regime = reg
                    End If
                End If
            Next iii
        End If
    End Sub
    ''' <summary>
    ''' A colour component of -1 keeps its current value. The name is replaced only when datastring
    ''' has more than one character.
    ''' </summary>
    Sub ExecSetRegimeColor(ByVal reg1 As Integer, ByVal r As Integer, ByVal g As Integer, ByVal b As Integer, ByVal datastring As String)
        If r > -1 Then game.Data.RegimeObj(reg1).Red = r
        If g > -1 Then game.Data.RegimeObj(reg1).Green = g
        If b > -1 Then game.Data.RegimeObj(reg1).Blue = b
        If Len(datastring) > 1 Then game.Data.RegimeObj(reg1).Name = datastring
    End Sub
    ''' <summary>
    ''' Gathers every hex on the event map whose owner matches the owner of (cx,cy) and whose
    ''' distance from it is at most disperse, then picks one at random. Rnd lies in [0,1), so with
    ''' counter = 4 (five hexes) Int(5 * Rnd) picks an index from 0 to 4. With no candidates it
    ''' returns Nothing, and callers must check for that.
    ''' </summary>
    Function GetDisperseHex(ByVal cx As Integer, ByVal cy As Integer, ByVal disperse As Integer) As Coordinate
        Dim ttx As Integer
        Dim tty As Integer
        Dim ttmap As Integer
        ttmap = game.EditObj.EventMap
        Dim gc As New CoordList
        For ttx = 0 To game.Data.MapObj(ttmap).MapWidth
            For tty = 0 To game.Data.MapObj(ttmap).MapHeight
                If game.Data.MapObj(ttmap).HexObj(ttx, tty).Regime = game.Data.MapObj(ttmap).HexObj(cx, cy).Regime Then
                    If game.HandyFunctionsObj.Distance(ttx, tty, ttmap, cx, cy, ttmap, 9999) <= disperse Then
                        gc.AddCoord(ttx, tty, ttmap)
                    End If
                End If
            Next tty
        Next ttx
        If gc.counter > -1 Then
            Return gc.coord(Int((gc.counter + 1) * Rnd()))
        End If
        Return Nothing
    End Function
    ''' <summary>
    ''' Sets the value that the [gamevar] tag inserts into messages.
    ''' </summary>
    Sub ExecSetGameVar(ByVal dat1 As Integer, ByVal dat2 As Integer, ByVal dat3 As Integer, ByVal dat4 As Integer, ByVal datastring As String)
        game.Data.GameSlot(dat1) = dat2
    End Sub
    ''' <summary>
    ''' Sets the value that the [tempvar] tag inserts.
    ''' </summary>
    Sub ExecSetTempVar(ByVal dat1 As Integer, ByVal dat2 As Integer, ByVal dat3 As Integer, ByVal dat4 As Integer, ByVal datastring As String)
        game.Data.TempVar(dat1) = dat2
    End Sub
    ''' <summary>
    ''' dat1 is the regime, dat2 the slot and dat3 the value. This is the slot that the [regimevar]
    ''' tag reads.
    ''' </summary>
    Sub ExecSetRegimeVar(ByVal dat1 As Integer, ByVal dat2 As Integer, ByVal dat3 As Integer, ByVal dat4 As Integer, ByVal datastring As String)
        game.Data.RegimeObj(dat1).RegimeSlot(dat2) = dat3
    End Sub
    ''' <summary>
    ''' Writes TempString. The [tempstring] message tag reads RealTempString, which is a separate
    ''' member.
    ''' </summary>
    Sub ExecSetTempString(ByVal dat1 As Integer, ByVal dat2 As String, ByVal dat3 As Integer, ByVal dat4 As Integer, ByVal datastring As String)
        game.Data.TempString(dat1) = dat2
    End Sub
    ''' <summary>
    ''' dat1 is a list ID, not an index, and an unknown ID does nothing. dat2 is the row and dat3
    ''' the column of the cell set to dat4.
    ''' </summary>
    Sub ExecSetStringList(ByVal dat1 As Integer, ByVal dat2 As Integer, ByVal dat3 As Integer, ByVal dat4 As String, ByVal datastring As String)
        Dim lst As Integer
        lst = game.HandyFunctionsObj.GetStringListByID(dat1)
        If lst = -1 Then Exit Sub
        game.Data.StringListObj(lst).Data(dat2, dat3) = dat4
    End Sub
    ''' <summary>
    ''' dat1 = -1 means look the regime up by name, with the last match winning.
    ''' </summary>
    Sub ExecMoveRegimeUp(ByVal dat1 As Integer, ByVal dat2 As Integer, ByVal dat3 As Integer, ByVal dat4 As Integer, ByVal datastring As String)
        Dim i As Integer
        If dat1 = -1 Then
            Dim t As Integer
            t = -1
            For i = 0 To game.Data.RegimeCounter
                If game.Data.RegimeObj(i).Name = datastring Then
                    t = i
                End If
            Next
            dat1 = t
            If dat1 = -1 Then Exit Sub
        End If
        ' Calls MoveRegimeHigher once for each index from dat1 up to RegimeCounter - 1. For
        ' example, dat1 = 2 with RegimeCounter = 5 calls it with 2, 3 and 4.
        While dat1 < game.Data.RegimeCounter
            game.Data.MoveRegimeHigher(dat1)
            dat1 = dat1 + 1
        End While
    End Sub
    ''' <summary>
    ''' dat1 and dat2 give the hex on the event map, dat3 the regime and dat4 the recon level. dat3
    ''' is saved in tempreg because the loop reuses it as the loop variable over all regimes.
    ''' </summary>
    Sub ExecSetRecon(ByVal dat1 As Integer, ByVal dat2 As Integer, ByVal dat3 As Integer, ByVal dat4 As Integer, ByVal datastring As String)
        Dim f As Integer
        Dim tempreg As Integer
        tempreg = dat3
        For dat3 = 0 To game.Data.RegimeCounter
            ' Only regimes that IsAlliedOrSelf (with True) matches against the target regime
            ' receive the recon.
            If game.HandyFunctionsObj.IsAlliedOrSelf(dat3, tempreg, True) Then
                ' Recon is only ever raised to dat4 and never lowered.
                If game.Data.MapObj(game.EditObj.EventMap).HexObj(dat1, dat2).ReconPts(dat3) < dat4 Then
                    game.Data.MapObj(game.EditObj.EventMap).HexObj(dat1, dat2).ReconPts(dat3) = dat4
                    ' MaxRecon is raised only for the regime whose index equals Data.Turn.
                    If dat3 = game.Data.Turn Then
                        If game.Data.MapObj(game.EditObj.EventMap).HexObj(dat1, dat2).MaxRecon < dat4 Then
                            game.Data.MapObj(game.EditObj.EventMap).HexObj(dat1, dat2).MaxRecon = dat4
                        End If
                    End If
                End If
                ' Once the hex is visible, or when shroud is off, the last-seen landscape, sprite
                ' and owner are copied so this regime's view shows the hex as it is now.
                If game.Data.MapObj(game.EditObj.EventMap).HexObj(dat1, dat2).ReconPts(dat3) >= 1 Or game.Data.ShrowdOn = False Then
                    game.Data.MapObj(game.EditObj.EventMap).CanSee = True
                    game.Data.MapObj(game.EditObj.EventMap).HexObj(dat1, dat2).LastLT(dat3) = game.Data.MapObj(game.EditObj.EventMap).HexObj(dat1, dat2).LandscapeType
                    game.Data.MapObj(game.EditObj.EventMap).HexObj(dat1, dat2).LastSpr(dat3) = game.Data.MapObj(game.EditObj.EventMap).HexObj(dat1, dat2).SpriteNr
                    game.Data.MapObj(game.EditObj.EventMap).HexObj(dat1, dat2).LastReg(dat3) = game.Data.MapObj(game.EditObj.EventMap).HexObj(dat1, dat2).Regime
                End If
                ' With RuleVar(328) = 1, each receiving regime also passes the recon to the
                ' regimes that IsAlliedOrSelf (with False) matches. Those regimes are also marked
                ' SeeNow when their recon reaches 1.
                If game.Data.RuleVar(328) = 1 Then
                    For f = 0 To game.Data.RegimeCounter
                        If f <> dat3 And game.HandyFunctionsObj.IsAlliedOrSelf(f, dat3, False) Then
                            If game.Data.MapObj(game.EditObj.EventMap).HexObj(dat1, dat2).ReconPts(f) < dat4 Then
                                game.Data.MapObj(game.EditObj.EventMap).HexObj(dat1, dat2).ReconPts(f) = dat4
                            End If
                            If game.Data.MapObj(game.EditObj.EventMap).HexObj(dat1, dat2).ReconPts(f) >= 1 Or game.Data.ShrowdOn = False Then
                                game.Data.MapObj(game.EditObj.EventMap).CanSee = True
                                If game.Data.MapObj(game.EditObj.EventMap).HexObj(dat1, dat2).ReconPts(f) >= 1 Then
                                    game.Data.MapObj(game.EditObj.EventMap).HexObj(dat1, dat2).SeeNow(f) = 1
                                End If
                                game.Data.MapObj(game.EditObj.EventMap).HexObj(dat1, dat2).LastLT(f) = game.Data.MapObj(game.EditObj.EventMap).HexObj(dat1, dat2).LandscapeType
                                game.Data.MapObj(game.EditObj.EventMap).HexObj(dat1, dat2).LastSpr(f) = game.Data.MapObj(game.EditObj.EventMap).HexObj(dat1, dat2).SpriteNr
                                game.Data.MapObj(game.EditObj.EventMap).HexObj(dat1, dat2).LastReg(f) = game.Data.MapObj(game.EditObj.EventMap).HexObj(dat1, dat2).Regime
                            End If
                        End If
                    Next f
                End If
            End If
        Next
    End Sub
    ''' <summary>
    ''' Adds signed deltas to the unit's historical record and floors each result at 0. For example,
    ''' CombatMod 2 with dat2 = -5 gives -3, which is clamped to 0. Units without a historical
    ''' record are ignored.
    ''' </summary>
    Sub ExecChangeCommanderSkill(ByVal dat1 As Integer, ByVal dat2 As Integer, ByVal dat3 As Integer, ByVal dat4 As Integer, ByVal datastring As String)
        Dim historical As Integer
        historical = game.Data.UnitObj(dat1).Historical
        If historical = -1 Then Exit Sub
        game.Data.HistoricalUnitObj(historical).CombatMod = game.Data.HistoricalUnitObj(historical).CombatMod + dat2
        game.Data.HistoricalUnitObj(historical).MoraleMod = game.Data.HistoricalUnitObj(historical).MoraleMod + dat3
        game.Data.HistoricalUnitObj(historical).StaffSize = game.Data.HistoricalUnitObj(historical).StaffSize + dat4
        If game.Data.HistoricalUnitObj(historical).CombatMod < 0 Then game.Data.HistoricalUnitObj(historical).CombatMod = 0
        If game.Data.HistoricalUnitObj(historical).MoraleMod < 0 Then game.Data.HistoricalUnitObj(historical).MoraleMod = 0
        If game.Data.HistoricalUnitObj(historical).StaffSize < 0 Then game.Data.HistoricalUnitObj(historical).StaffSize = 0

    End Sub
    ''' <summary>
    ''' dat2 selects TempVar1, TempVar2 or TempVar3 to receive dat3. Any other dat2 changes nothing.
    ''' </summary>
    Sub ExecChangeCommanderTemp(ByVal dat1 As Integer, ByVal dat2 As Integer, ByVal dat3 As Integer, ByVal dat4 As Integer, ByVal datastring As String)
        Dim historical As Integer
        historical = game.Data.UnitObj(dat1).Historical
        If historical = -1 Then Exit Sub
        If dat2 = 1 Then
            game.Data.HistoricalUnitObj(historical).TempVar1 = dat3
        End If
        If dat2 = 2 Then
            game.Data.HistoricalUnitObj(historical).TempVar2 = dat3
        End If
        If dat2 = 3 Then
            game.Data.HistoricalUnitObj(historical).TempVar3 = dat3
        End If
    End Sub
    ''' <summary>
    ''' Replaces the whole description, including any trait text that the deck and auto-event
    ''' handlers appended.
    ''' </summary>
    Sub ExecChangeCommanderDescript(ByVal dat1 As Integer, ByVal dat2 As String, ByVal dat3 As Integer, ByVal dat4 As Integer, ByVal datastring As String)
        Dim historical As Integer
        historical = game.Data.UnitObj(dat1).Historical
        If historical = -1 Then Exit Sub
        game.Data.HistoricalUnitObj(historical).Descript = dat2
    End Sub
    ''' <summary>
    ''' Sprites are reloaded right after the file name changes so the new overlay shows without a
    ''' reload elsewhere.
    ''' </summary>
    Sub ExecChangeCommanderOverlay(ByVal dat1 As Integer, ByVal dat2 As String, ByVal dat3 As Integer, ByVal dat4 As Integer, ByVal datastring As String)
        Dim historical As Integer
        historical = game.Data.UnitObj(dat1).Historical
        If historical = -1 Then Exit Sub
        game.Data.HistoricalUnitObj(historical).OverdrawFileName = dat2
        game.Data.HistoricalUnitObj(historical).LoadSprites()

    End Sub
    ''' <summary>
    ''' dat2 is a string list ID. Each random row gives a card ID in column 1 (which CInt must
    ''' parse), a chance in column 2 and trait text in column 3. The method tries up to 100 random
    ''' rows to find a card the commander doesn't already hold. If every pick is a duplicate,
    ''' nothing is added.
    ''' </summary>
    Sub ExecCommanderAddDeckCard(ByVal dat1 As Integer, ByVal dat2 As Integer, ByVal dat3 As Integer, ByVal dat4 As Integer, ByVal datastring As String)
        Dim historical As Integer
        Dim sl As Integer
        Dim lens As Integer
        Dim tries As Integer
        Dim foundy As Integer
        Dim xxxx As Integer
        historical = game.Data.UnitObj(dat1).Historical
        If historical = -1 Then Exit Sub
        Dim temp1 As Integer = historical
        sl = game.HandyFunctionsObj.GetStringListByID(dat2)
        If sl < 0 Then Exit Sub
        tries = 0
        While tries < 100
            tries = tries + 1


            lens = game.ProcessingObj.GetRandomFromStringList(sl)
            If lens = -1 Then Exit Sub
            foundy = 1
            For xxxx = 0 To game.Data.HistoricalUnitObj(temp1).DeckCardCounter
                If game.Data.HistoricalUnitObj(temp1).DeckCard(xxxx) = CInt(game.Data.StringListObj(sl).Data(lens, 1)) Then foundy = 0
            Next
            If foundy = 1 Then
                ' Setting tries past 100 ends the loop right after the single card is added.
                tries = 200
                game.Data.HistoricalUnitObj(temp1).DeckCardCounter = game.Data.HistoricalUnitObj(temp1).DeckCardCounter + 1
                ' The counter is the highest index in use, so both arrays are resized to the new
                ' counter with Preserve, keeping DeckCard and DeckChance aligned.
                ReDim Preserve game.Data.HistoricalUnitObj(temp1).DeckCard(game.Data.HistoricalUnitObj(temp1).DeckCardCounter)
                ReDim Preserve game.Data.HistoricalUnitObj(temp1).DeckChance(game.Data.HistoricalUnitObj(temp1).DeckCardCounter)
                game.Data.HistoricalUnitObj(temp1).DeckCard(game.Data.HistoricalUnitObj(temp1).DeckCardCounter) = game.Data.StringListObj(sl).Data(lens, 1)
                game.Data.HistoricalUnitObj(temp1).DeckChance(game.Data.HistoricalUnitObj(temp1).DeckCardCounter) = Val(game.Data.StringListObj(sl).Data(lens, 2))

                ' The trait text is appended after a space only if the description doesn't already
                ' contain it, so repeated traits are not duplicated.
                If InStr(game.Data.HistoricalUnitObj(temp1).Descript, game.Data.StringListObj(sl).Data(lens, 3)) <= 0 Then
                    game.Data.HistoricalUnitObj(temp1).Descript = game.Data.HistoricalUnitObj(temp1).Descript + " " + game.Data.StringListObj(sl).Data(lens, 3)
                End If
            End If

        End While
    End Sub
    ''' <summary>
    ''' Follows the same pattern as ExecCommanderAddDeckCard but fills AutoEvent and AutoChance.
    ''' Column 1 of the list is the event and column 2 its chance.
    ''' </summary>
    Sub ExecCommanderAddAutoEvent(ByVal dat1 As Integer, ByVal dat2 As Integer, ByVal dat3 As Integer, ByVal dat4 As Integer, ByVal datastring As String)
        Dim historical As Integer
        Dim sl As Integer
        Dim lens As Integer
        Dim tries As Integer
        Dim foundy As Integer
        Dim xxxx As Integer
        historical = game.Data.UnitObj(dat1).Historical
        If historical = -1 Then Exit Sub
        Dim temp1 As Integer = historical
        sl = game.HandyFunctionsObj.GetStringListByID(dat2)
        If sl < 0 Then Exit Sub
        tries = 0
        While tries < 100
            tries = tries + 1


            lens = game.ProcessingObj.GetRandomFromStringList(sl)
            If lens = -1 Then Exit Sub
            foundy = 1
            For xxxx = 0 To game.Data.HistoricalUnitObj(temp1).AutoEventCounter
                If game.Data.HistoricalUnitObj(temp1).AutoEvent(xxxx) = CInt(game.Data.StringListObj(sl).Data(lens, 1)) Then foundy = 0
            Next
            If foundy = 1 Then
                ' Ends the retry loop after one successful add.
                tries = 200
                game.Data.HistoricalUnitObj(temp1).AutoEventCounter = game.Data.HistoricalUnitObj(temp1).AutoEventCounter + 1
                ReDim Preserve game.Data.HistoricalUnitObj(temp1).AutoEvent(game.Data.HistoricalUnitObj(temp1).AutoEventCounter)
                ReDim Preserve game.Data.HistoricalUnitObj(temp1).AutoChance(game.Data.HistoricalUnitObj(temp1).AutoEventCounter)
                game.Data.HistoricalUnitObj(temp1).AutoEvent(game.Data.HistoricalUnitObj(temp1).AutoEventCounter) = game.Data.StringListObj(sl).Data(lens, 1)
                game.Data.HistoricalUnitObj(temp1).AutoChance(game.Data.HistoricalUnitObj(temp1).AutoEventCounter) = Val(game.Data.StringListObj(sl).Data(lens, 2))

                If InStr(game.Data.HistoricalUnitObj(temp1).Descript, game.Data.StringListObj(sl).Data(lens, 3)) <= 0 Then
                    game.Data.HistoricalUnitObj(temp1).Descript = game.Data.HistoricalUnitObj(temp1).Descript + " " + game.Data.StringListObj(sl).Data(lens, 3)
                End If
            End If

        End While
    End Sub
    ''' <summary>
    ''' Creates a list and then adds dat1 rows and dat2 columns to the list at StringListCounter.
    ''' Each row is inserted at index Length and each column at index Width, so every new column is
    ''' titled "New Col".
    ''' </summary>
    Sub ExecAddStringList(ByVal dat1 As Integer, ByVal dat2 As Integer, ByVal dat3 As Integer, ByVal dat4 As Integer, ByVal datastring As String)
        game.Data.AddStringList()
        While dat1 > 0
            dat1 = dat1 - 1
            game.Data.StringListObj(game.Data.StringListCounter).AddRow(game.Data.StringListObj(game.Data.StringListCounter).Length)
        End While
        While dat2 > 0
            dat2 = dat2 - 1
            game.Data.StringListObj(game.Data.StringListCounter).AddCol(game.Data.StringListObj(game.Data.StringListCounter).Width, "New Col")
        End While
    End Sub
    ''' <summary>
    ''' Grows an existing list found by ID (dat1), adding dat2 rows and dat3 columns at the end. An
    ''' unknown ID does nothing, and zero or negative counts add nothing.
    ''' </summary>
    Sub ExecAddStringListCells(ByVal dat1 As Integer, ByVal dat2 As Integer, ByVal dat3 As Integer, ByVal dat4 As Integer, ByVal datastring As String)
        Dim lst As Integer
        lst = game.HandyFunctionsObj.GetStringListByID(dat1)
        If lst = -1 Then Exit Sub
        While dat2 > 0
            dat2 = dat2 - 1
            game.Data.StringListObj(lst).AddRow(game.Data.StringListObj(lst).Length)
        End While
        While dat3 > 0
            dat3 = dat3 - 1
            game.Data.StringListObj(lst).AddCol(game.Data.StringListObj(lst).Width, "New Col")
        End While
    End Sub

End Class
