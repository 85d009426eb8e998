Partial Public Class EventRelatedClass

    ''' <summary>
    ''' Ignores all five parameters, which share the signature every Exec routine here uses. For
    ''' each unit whose PreDef is -1, it steps every subformation through as many upgrades as
    ''' CanUpgrade allows. The inner Do loop re-reads the changed Type each pass, so a chain of two
    ''' upgrades is applied twice in one call.
    ''' </summary>
    Sub ExecMaxResearch(ByVal dat1 As Integer, ByVal dat2 As Integer, ByVal dat3 As Integer, ByVal val4 As Integer, ByVal datastring As String)
        Dim count As Integer
        Dim count2 As Integer
        ' UnitCounter is the highest valid index, so the loop bound is inclusive; SFCount is also
        ' used as an inclusive last index below.
        For count = 0 To game.Data.UnitCounter
            If game.Data.UnitObj(count).PreDef = -1 Then
                For count2 = 0 To game.Data.UnitObj(count).SFCount
                    Do While game.HandyFunctionsObj.CanUpgrade(game.Data.UnitObj(count).SFList(count2), count, True) = True

                        ' Replaces the subformation's type with the UpgradeToo of its current
                        ' type. CanUpgrade is then asked again about the new type, so the loop
                        ' ends only when it returns False.
                        game.Data.SFObj(game.Data.UnitObj(count).SFList(count2)).Type = game.Data.SFTypeObj(game.Data.SFObj(game.Data.UnitObj(count).SFList(count2)).Type).UpgradeToo
                    Loop
                Next count2


            End If
        Next count
    End Sub


    Sub ExecHexActionCard(ByVal dat1 As Integer, ByVal dat2 As Integer, ByVal dat3 As Integer, ByVal val4 As Integer, ByVal datastring As String)
        ' Stores dat3 as the card given when hex (dat1, dat2) is conquered, on the map chosen by
        ' EditObj.EventMap rather than on a map passed in.
        game.Data.MapObj(game.EditObj.EventMap).HexObj(dat1, dat2).CardUponConquest = dat3
    End Sub

    Sub ExecChangeAIPower(ByVal reg As Integer, ByVal x As Integer, ByVal y As Integer, ByVal pow As Integer, ByVal datastring As String)
        ' Writes pow into layer 0 of the regime's AIPower grid at (x, y); no other layer is
        ' touched.
        game.Data.RegimeObj(reg).AIPower(0).Value(x, y) = pow

    End Sub

    Sub ExecPlayEventWav(ByVal dat1 As Integer, ByVal dat2 As Integer, ByVal dat3 As Integer, ByVal val4 As Integer, ByVal datastring As String)
        ' Only records the file name given in datastring; nothing is played here.
        game.EditObj.TempEventWav = datastring
    End Sub
    Sub ExecChangeCampaignRoomBackground(ByVal dat1 As Integer, ByVal dat2 As Integer, ByVal dat3 As Integer, ByVal val4 As Integer, ByVal datastring As String)

        ' Stores dat1 as the campaign-room background bitmap value as given, with no range check.
        game.EditObj.CampaignRoomBitmap = dat1
    End Sub
    Sub ExecsetCampaignRoomtitle(ByVal dat1 As Integer, ByVal dat2 As Integer, ByVal dat3 As Integer, ByVal val4 As Integer, ByVal datastring As String)

        ' Replaces the campaign-room title with datastring as given, with no placeholder
        ' substitution.
        game.EditObj.CampaignRoomTitle = datastring
    End Sub
    Sub ExecChangeAI(ByVal dat1 As Integer, ByVal dat2 As Integer, ByVal dat3 As Integer, ByVal val4 As Integer, ByVal datastring As String)
        ' Only dat2 = 1 turns AI control on, and dat3 then becomes the production bonus. Any other
        ' dat2, such as 0 or 2, turns AI off and resets the bonus to 0, so a bonus never outlives
        ' AI control.
        If dat2 = 1 Then
            game.Data.RegimeObj(dat1).AI = True
            game.Data.RegimeObj(dat1).ProdBonus = dat3

        Else
            game.Data.RegimeObj(dat1).AI = False
            game.Data.RegimeObj(dat1).ProdBonus = 0
        End If

    End Sub
    Sub ExecPlayEventbackgroundWav(ByVal dat1 As Integer, ByVal dat2 As Integer, ByVal dat3 As Integer, ByVal val4 As Integer, ByVal datastring As String)
        ' The path is the application path plus "sound/" plus datastring. With intro sound on it
        ' is played at once; otherwise it is only stored in LastSong.
        If game.EditObj.IntroSoundOn = True Then PlayEventBackground(game.AppPath & "sound/" & datastring, game.EditObj) Else LastSong = game.AppPath & "sound/" & datastring
    End Sub
    Sub ExecHistoricalMove(ByVal his As Integer, ByVal def As Integer, ByVal att As Integer, ByVal stance As Integer, ByVal datastring As String)
        Dim id As Integer

        ' Converts the scenario-level historical ID into an index into HistoricalUnitObj. The same
        ' lookup style turns def and att into area indexes below.
        id = game.HandyFunctionsObj.GetHistoricalUnitByID(his)

        game.Data.HistoricalUnitObj(id).TempDefend = game.HandyFunctionsObj.GetAreaByID(def)
        game.Data.HistoricalUnitObj(id).TempAttack = game.HandyFunctionsObj.GetAreaByID(att)
        ' Any stance outside 1 to 3 falls back to 2. For example, 0 or 5 becomes 2, while 3 is
        ' kept.
        If stance < 1 Or stance > 3 Then stance = 2
        game.Data.HistoricalUnitObj(id).TempStance = stance
    End Sub

    Sub ExecHistoricalToGroup(ByVal his As Integer, ByVal his2 As Integer, ByVal dat3 As Integer, ByVal dat4 As Integer, ByVal datastring As String)
        'takes the group of his2's units, and puts all [his] units into this group to ensure that they move together in the AI moves
        Dim unr1 As Integer
        Dim groupnr As Integer
        Dim unr2 As Integer
        Dim count As Integer

        ' Both IDs are turned into historical-unit indexes; the group copy below runs only when
        ' both lookups gave an index above -1.
        unr1 = game.HandyFunctionsObj.GetHistoricalUnitByID(his)
        unr2 = game.HandyFunctionsObj.GetHistoricalUnitByID(his2)

        If unr1 > -1 And unr2 > -1 Then
            ' Scans every unit that belongs to his2's historical unit. If several match, the
            ' AIGroup of the last one in index order wins.
            For count = 0 To game.Data.UnitCounter
                If game.Data.UnitObj(count).Historical = unr2 Then groupnr = game.Data.UnitObj(count).AIGroup

            Next count

        End If
        ' groupnr starts at 0 as an Integer default, so it stays 0 when a lookup failed or no unit
        ' matched.
        If groupnr > 0 Then 'if not found or his2 had no group or group 0, nothing happens
            For count = 0 To game.Data.UnitCounter
                ' Every unit of the historical unit his is moved into the found group. Units whose
                ' Historical points elsewhere are left in their own groups.
                If game.Data.UnitObj(count).Historical = unr1 Then game.Data.UnitObj(count).AIGroup = groupnr
            Next count
        End If

    End Sub


    Sub ExecHistoricalUnitForAddUnit(ByVal his As Integer, ByVal cop As Integer, ByVal nr As Integer, ByVal val4 As Integer, ByVal datastring As String)
        'if cop = 1 then it will make a copy of the hisunit, otherwise it will use the original hisunit
        Dim comma As Integer
        Dim hisunr As Integer
        Dim tempstring As String
        Dim tempstring2 As String
        Dim tempstring3 As String
        Dim ok As Integer
        Dim pos1 As Integer
        Dim slotnr As Integer

        ' An ID below 1 means no historical unit. TempHisUnit is set to -1 and the name text is
        ' not processed at all.
        If his < 1 Then
            game.EditObj.TempHisUnit = -1
            Exit Sub
        End If
        Dim regime As Integer
        ' hisunr is the index of the source historical unit. It is either copied or handed on
        ' unchanged through TempHisUnit at the end.
        hisunr = game.HandyFunctionsObj.GetHistoricalUnitByID(his)
        'A certain character set will represent the position of the tempstring ([tempstring]34[/tempstring]) inside a string
        'ie: the unit will [tempstring]34[/tempstring]
        Dim t1 As Integer
        Dim t2 As Integer
        Dim value As Integer

        'A certain character set will represent the value of the tempstring ([tempstring]34[/tempstring]) inside a string
        'ie: the unit will fight
        ok = 1
        ' Each pass replaces the first [tempstring]n[/tempstring] with RealTempString(n) and then
        ' searches again from the start, so every occurrence is replaced. A pass ends the loop
        ' when there is no opening tag or when the first closing tag does not come after the first
        ' opening tag.
        Do While ok = 1
            ok = 0
            t1 = InStr(datastring, "[tempstring]")
            If t1 > 0 Then
                t2 = InStr(datastring, "[/tempstring]")
                If t2 > t1 And t2 > 0 Then
                    tempstring2 = Mid(datastring, t1 + Len("[tempstring]"), t2 - (t1 + Len("[tempstring]")))
                    ' Val reads the leading number, so "34" gives 34 and "06" gives 6. Text with
                    ' no leading digits gives 0.
                    value = Val(tempstring2)

                    tempstring3 = game.Data.RealTempString(value)

                    ' Rebuilds the string as the text before the opening tag, the substituted
                    ' text, then everything after the closing tag.
                    tempstring = Left(datastring, t1 - 1) & tempstring3 & Mid(datastring, t2 + Len("[/tempstring]"))

                    datastring = tempstring
                    ok = 1
                End If
            End If
        Loop

        'A certain character set will represent the position of the tempvar ([tempvar]06[/tempvar]) inside a string
        'ie: the unit got [tempvar]06[/tempvar] experience
        'A certain character set will represent the value of the tempvar ([tempvar]06[/tempvar]) inside a string
        'ie: the unit got 3 experience
        ok = 1
        ' Same pattern for tempvars. For example, "got [tempvar]06[/tempvar] xp" with TempVar(6) =
        ' 3 becomes "got 3 xp". Str puts a leading space before positive numbers, and Trim removes
        ' it.
        Do While ok = 1
            ok = 0
            t1 = InStr(datastring, "[tempvar]")
            If t1 > 0 Then
                t2 = InStr(datastring, "[/tempvar]")
                If t2 > t1 And t2 > 0 Then
                    tempstring2 = Mid(datastring, t1 + Len("[tempvar]"), t2 - (t1 + Len("[tempvar]")))
                    value = Val(tempstring2)

                    tempstring3 = Trim(Str(game.Data.TempVar(value)))

                    tempstring = Left(datastring, t1 - 1) & tempstring3 & Mid(datastring, t2 + Len("[/tempvar]"))

                    datastring = tempstring
                    ok = 1
                End If
            End If
        Loop

        'A certain character set will represent the position of the gamevar ([gamevar]06[/gamevar]) inside a string
        'ie: the unit got [gamevar]06[/gamevar] experience
        'A certain character set will represent the value of the gamevar ([gamevar]06[/gamevar]) inside a string
        'ie: the unit got 3 experience
        ok = 1
        ' Same pattern again for game slots. "[gamevar]2[/gamevar]" is replaced by the trimmed
        ' text of GameSlot(2).
        Do While ok = 1
            ok = 0
            t1 = InStr(datastring, "[gamevar]")
            If t1 > 0 Then
                t2 = InStr(datastring, "[/gamevar]")
                If t2 > t1 And t2 > 0 Then
                    tempstring2 = Mid(datastring, t1 + Len("[gamevar]"), t2 - (t1 + Len("[gamevar]")))
                    value = Val(tempstring2)

                    tempstring3 = Trim(Str(game.Data.GameSlot(value)))

                    tempstring = Left(datastring, t1 - 1) & tempstring3 & Mid(datastring, t2 + Len("[/gamevar]"))

                    datastring = tempstring
                    ok = 1
                End If
            End If
        Loop
        ' Unlike the tags above, only the first [regimevar] is replaced, because this block is not
        ' inside a loop. The content must be "regime,slot": "2,5" is replaced by
        ' RegimeObj(2).RegimeSlot(5). Content with no comma leaves the tag in the text.
        t1 = InStr(datastring, "[regimevar]")
        If t1 > 0 Then
            t2 = InStr(datastring, "[/regimevar]")
            If t2 > t1 And t2 > 0 Then
                tempstring2 = Mid(datastring, t1 + Len("[regimevar]"), t2 - (t1 + Len("[regimevar]")))
                pos1 = InStr(tempstring2, ",")
                If pos1 > 0 Then
                    tempstring3 = Left(tempstring2, pos1 - 1)
                    regime = Val(tempstring3)
                    tempstring3 = Mid(tempstring2, pos1 + 1)
                    slotnr = Val(tempstring3)
                    tempstring3 = Trim(Str(game.Data.RegimeObj(regime).RegimeSlot(slotnr)))

                    tempstring = Left(datastring, t1 - 1) & tempstring3 & Mid(datastring, t2 + Len("[/regimevar]"))

                    datastring = tempstring
                    ok = 1
                End If
            End If
        End If
        If cop = 1 Then

            ' A new historical unit is added, and the entry at HistoricalUnitCounter is then
            ' overwritten with a clone of the source. The copy starts with all of the source's
            ' settings before its name and counter text are changed.
            game.Data.AddHistoricalUnit()
            game.Data.HistoricalUnitObj(game.Data.HistoricalUnitCounter) = game.Data.HistoricalUnitObj(hisunr).Clone
            ' A comma in the processed text splits it into a name part (before) and a counter part
            ' (after).
            comma = InStr(datastring, ",")
            If comma > 0 Then
                If nr > 0 Then
                    tempstring = Trim(Str(nr))
                    ' Picks the English ordinal suffix. The Mod 100 tests keep 11, 12 and 13 (and
                    ' 111, 112, ...) on "th". For example, 21 gives "21st", 12 gives "12th" and
                    ' 103 gives "103rd".
                    If (nr + 10) Mod 10 = 1 And Not ((nr + 100) Mod 100 = 11) Then
                        tempstring = tempstring & "st"
                    ElseIf (nr + 10) Mod 10 = 2 And Not ((nr + 100) Mod 100 = 12) Then
                        tempstring = tempstring & "nd"
                    ElseIf (nr + 10) Mod 10 = 3 And Not ((nr + 100) Mod 100 = 13) Then
                        tempstring = tempstring & "rd"
                    Else
                        tempstring = tempstring & "th"
                    End If

                    ' With text "Division,Div" and nr = 3, the name becomes "3rd Division" and the
                    ' counter text becomes "3Div", with no space before the counter part.
                    tempstring = tempstring & " " & Left(datastring, comma - 1)
                    tempstring2 = Trim(Str(nr)) & Mid(datastring, comma + 1)
                Else
                    ' With nr of 0 or less, no number is added. "Division,Div" gives the name
                    ' "Division" and the counter text "Div".
                    tempstring = Left(datastring, comma - 1)
                    tempstring2 = Mid(datastring, comma + 1)
                End If

            Else
                If nr > 0 Then
                    tempstring = Trim(Str(nr))
                    If (nr + 10) Mod 10 = 1 And Not ((nr + 100) Mod 100 = 11) Then
                        tempstring = tempstring & "st"
                    ElseIf (nr + 10) Mod 10 = 2 And Not ((nr + 100) Mod 100 = 12) Then
                        tempstring = tempstring & "nd"
                    ElseIf (nr + 10) Mod 10 = 3 And Not ((nr + 100) Mod 100 = 13) Then
                        tempstring = tempstring & "rd"
                    Else
                        tempstring = tempstring & "th"
                    End If

                    ' With no comma and nr = 3, the name is "3rd Division" and the counter text is
                    ' only "3".
                    tempstring = tempstring & " " & datastring
                    tempstring2 = Trim(Str(nr))
                Else
                    ' With no comma and no number, the whole text is used as both the name and the
                    ' counter text.
                    tempstring = datastring
                    tempstring2 = datastring
                End If

            End If
            ' Publishes the index of the new copy so that later event steps can use it. The else
            ' branch publishes the original index instead.
            game.EditObj.TempHisUnit = game.Data.HistoricalUnitCounter
            game.Data.HistoricalUnitObj(game.Data.HistoricalUnitCounter).Name = tempstring
            game.Data.HistoricalUnitObj(game.Data.HistoricalUnitCounter).CounterString = tempstring2
            ' Only a positive val4 replaces the Counter value; otherwise the value cloned from the
            ' source is kept.
            If val4 > 0 Then
                game.Data.HistoricalUnitObj(game.Data.HistoricalUnitCounter).Counter = val4
            End If

        Else
            game.EditObj.TempHisUnit = hisunr
        End If
    End Sub

    ''' <summary>
    ''' Adds moddy to the readiness of the unit's subformations. ppl filters by people and
    ''' sftypegroup filters by the type's unit group, and -1 in either one matches everything.
    ''' </summary>
    Sub ExecUnitRdnModifier(ByVal unr As Integer, ByVal moddy As Integer, ByVal ppl As Integer, ByVal sftypegroup As Integer, ByVal datastring As String)
        Dim count2 As Integer
        Dim newtype As Integer

        ' An index outside 0 to UnitCounter does nothing, so a bad unit number in an event is
        ' skipped.
        If unr < 0 Or unr > game.Data.UnitCounter Then Exit Sub
        For count2 = 0 To game.Data.UnitObj(unr).SFCount
            newtype = game.Data.UnitObj(unr).SFList(count2)
            If (game.Data.SFObj(newtype).People = ppl Or ppl = -1) AndAlso (game.Data.SFTypeObj(game.Data.SFObj(newtype).Type).UnitGroup = sftypegroup Or sftypegroup = -1) Then

                ' The result is clamped to the range 0 to 100. For example, 95 + 10 gives 100 and
                ' 5 - 20 gives 0.
                game.Data.SFObj(newtype).Rdn += moddy
                If 0 > game.Data.SFObj(newtype).Rdn Then game.Data.SFObj(newtype).Rdn = 0
                If game.Data.SFObj(newtype).Rdn > 100 Then game.Data.SFObj(newtype).Rdn = 100
            End If
        Next count2
    End Sub
    ''' <summary>
    ''' Same filtering and 0 to 100 clamp as the readiness routine, but applied to morale.
    ''' </summary>
    Sub ExecUnitMorModifier(ByVal unr As Integer, ByVal moddy As Integer, ByVal ppl As Integer, ByVal sftypegroup As Integer, ByVal datastring As String)
        Dim count2 As Integer
        Dim newtype As Integer

        If unr < 0 Or unr > game.Data.UnitCounter Then Exit Sub
        For count2 = 0 To game.Data.UnitObj(unr).SFCount
            newtype = game.Data.UnitObj(unr).SFList(count2)
            If (game.Data.SFObj(newtype).People = ppl Or ppl = -1) AndAlso (game.Data.SFTypeObj(game.Data.SFObj(newtype).Type).UnitGroup = sftypegroup Or sftypegroup = -1) Then

                game.Data.SFObj(newtype).Mor += moddy
                If 0 > game.Data.SFObj(newtype).Mor Then game.Data.SFObj(newtype).Mor = 0
                If game.Data.SFObj(newtype).Mor > 100 Then game.Data.SFObj(newtype).Mor = 100
            End If
        Next count2
    End Sub
    ''' <summary>
    ''' Same filtering as the readiness routine, applied to experience. The upper cap comes from
    ''' RuleVar(81) instead of 100.
    ''' </summary>
    Sub ExecUnitXpModifier(ByVal unr As Integer, ByVal moddy As Integer, ByVal ppl As Integer, ByVal sftypegroup As Integer, ByVal datastring As String)
        Dim count2 As Integer
        Dim newtype As Integer

        If unr < 0 Or unr > game.Data.UnitCounter Then Exit Sub
        For count2 = 0 To game.Data.UnitObj(unr).SFCount
            newtype = game.Data.UnitObj(unr).SFList(count2)
            If (game.Data.SFObj(newtype).People = ppl Or ppl = -1) AndAlso (game.Data.SFTypeObj(game.Data.SFObj(newtype).Type).UnitGroup = sftypegroup Or sftypegroup = -1) Then

                game.Data.SFObj(newtype).Xp += moddy
                If 0 > game.Data.SFObj(newtype).Xp Then game.Data.SFObj(newtype).Xp = 0
                ' The clamp value is converted with CInt because the rule value is compared as
                ' read but Xp holds an integer.
                If game.Data.SFObj(newtype).Xp > game.Data.RuleVar(81) Then game.Data.SFObj(newtype).Xp = CInt(game.Data.RuleVar(81))
            End If
        Next count2
    End Sub
    ''' <summary>
    ''' Action points are filtered by movement type instead of people. A subformation matches when
    ''' either its type's MoveType or its own MoveType equals movetype, or when movetype is -1.
    ''' </summary>
    Sub ExecUnitApModifier(ByVal unr As Integer, ByVal moddy As Integer, ByVal movetype As Integer, ByVal sftypegroup As Integer, ByVal datastring As String)
        Dim count2 As Integer
        Dim newtype As Integer

        If unr < 0 Or unr > game.Data.UnitCounter Then Exit Sub
        For count2 = 0 To game.Data.UnitObj(unr).SFCount
            newtype = game.Data.UnitObj(unr).SFList(count2)
            If (game.Data.SFTypeObj(game.Data.SFObj(newtype).Type).MoveType = movetype Or movetype = -1 Or game.Data.SFObj(newtype).MoveType = movetype) AndAlso (game.Data.SFTypeObj(game.Data.SFObj(newtype).Type).UnitGroup = sftypegroup Or sftypegroup = -1) Then

                game.Data.SFObj(newtype).Ap += moddy
                If 0 > game.Data.SFObj(newtype).Ap Then game.Data.SFObj(newtype).Ap = 0
                ' The cap moves with moddy, so the routine can raise points above 100. With Ap 95
                ' and moddy 20, Ap becomes 115 and stays there under the cap of 120. With Ap 90
                ' and moddy -20, Ap becomes 70 under a cap of 80.
                If game.Data.SFObj(newtype).Ap > 100 + moddy Then game.Data.SFObj(newtype).Ap = 100 + moddy
            End If
        Next count2
    End Sub

    Sub ExecUnitGiveTroops(ByVal unr As Integer, ByVal predef As Integer, ByVal dat3 As Integer, ByVal dat4 As Integer, ByVal datastring As String)
        Dim count2 As Integer
        Dim newtype As Integer

        If unr < 0 Or unr > game.Data.UnitCounter Then Exit Sub
        ' predef is replaced by the result of GetPreDef, and that result is then used directly as
        ' a UnitObj index for the template unit.
        predef = game.HandyFunctionsObj.GetPreDef(predef)

        For count2 = 0 To game.Data.UnitObj(predef).SFCount
            newtype = game.Data.UnitObj(predef).SFList(count2)

            ' Each template subformation is copied into unr only when CanAddTroops accepts its
            ' type, people and move type; rejected ones are skipped silently.
            If game.HandyFunctionsObj.CanAddTroops(unr, game.Data.SFObj(newtype).Type, game.Data.SFObj(newtype).People, game.Data.SFObj(newtype).MoveType) = True Then
                ' The added troops take the template's quantity, experience, readiness and morale.
                ' The other arguments are fixed values passed the same way for every subformation.
                game.HandyFunctionsObj.AddTroops3(unr, game.Data.SFObj(newtype).Type, game.Data.SFObj(newtype).People, game.Data.SFObj(newtype).Qty, game.Data.SFObj(newtype).Xp, game.Data.SFObj(newtype).Rdn, 0, game.Data.SFObj(newtype).Mor, -1, 0, 0, 0, -1, 0)
            End If
        Next
    End Sub
    ''' <summary>
    ''' Adds moddy to the offensive modifier of the matching subformations, with no upper or lower
    ''' bound. Bonuses from several events add up.
    ''' </summary>
    Sub ExecUnitOffensiveBonus(ByVal unr As Integer, ByVal moddy As Integer, ByVal ppl As Integer, ByVal sftypegroup As Integer, ByVal datastring As String)
        Dim count2 As Integer
        Dim newtype As Integer

        If unr < 0 Or unr > game.Data.UnitCounter Then Exit Sub
        For count2 = 0 To game.Data.UnitObj(unr).SFCount
            newtype = game.Data.UnitObj(unr).SFList(count2)
            If (game.Data.SFObj(newtype).People = ppl Or ppl = -1) AndAlso (game.Data.SFTypeObj(game.Data.SFObj(newtype).Type).UnitGroup = sftypegroup Or sftypegroup = -1) Then

                game.Data.SFObj(newtype).OffMod += moddy
                ' moddy = 0 works as a reset instead of a no-op. For example, OffMod 15 with moddy
                ' 10 gives 25, and a later call with 0 sets it back to 0.
                If moddy = 0 Then game.Data.SFObj(newtype).OffMod = 0

            End If
        Next count2
    End Sub
    ''' <summary>
    ''' Same rules as the offensive bonus, applied to DefMod: moddy is added, and 0 clears the
    ''' modifier.
    ''' </summary>
    Sub ExecUnitDefensiveBonus(ByVal unr As Integer, ByVal moddy As Integer, ByVal ppl As Integer, ByVal sftypegroup As Integer, ByVal datastring As String)
        Dim count2 As Integer
        Dim newtype As Integer

        If unr < 0 Or unr > game.Data.UnitCounter Then Exit Sub
        For count2 = 0 To game.Data.UnitObj(unr).SFCount
            newtype = game.Data.UnitObj(unr).SFList(count2)
            If (game.Data.SFObj(newtype).People = ppl Or ppl = -1) AndAlso (game.Data.SFTypeObj(game.Data.SFObj(newtype).Type).UnitGroup = sftypegroup Or sftypegroup = -1) Then

                game.Data.SFObj(newtype).DefMod += moddy
                If moddy = 0 Then game.Data.SFObj(newtype).DefMod = 0

            End If
        Next count2
    End Sub
    ''' <summary>
    ''' Only ever sets the flag to True; moddy, ppl, sftypegroup and datastring are ignored.
    ''' </summary>
    Sub ExecUnitSelectable(ByVal unr As Integer, ByVal moddy As Integer, ByVal ppl As Integer, ByVal sftypegroup As Integer, ByVal datastring As String)

        If unr < 0 Or unr > game.Data.UnitCounter Then Exit Sub

        game.Data.UnitObj(unr).TempUnitSelectable = True

    End Sub
    Sub Execmessagestyle(ByVal style As Integer, ByVal moddy As Integer, ByVal ppl As Integer, ByVal sftypegroup As Integer, ByVal datastring As String)
        'sets message style to "style" and loads the message from "datastring"
        Dim tempstring As String
        Dim tempstring2 As String

        'A certain character set will represent the value of the tempstring
        'ie: the unit will [tempstring]34[/tempstring]

        Dim ok As Integer
        ok = 1
        Dim t1 As Integer
        Dim t2 As Integer
        Dim pos1 As Integer

        Dim value As Integer

        Dim slotnr As Integer
        ' Tempstrings are expanded first in their own loop. Replacement text that itself holds
        ' [tempstring] tags is found again, because each pass searches from the start of the
        ' string.
        Do While ok = 1
            ok = 0
            t1 = InStr(datastring, "[tempstring]")
            If t1 > 0 Then
                t2 = InStr(datastring, "[/tempstring]")
                If t2 > t1 And t2 > 0 Then
                    tempstring2 = Mid(datastring, t1 + Len("[tempstring]"), t2 - (t1 + Len("[tempstring]")))
                    value = Val(tempstring2)

                    tempstring = game.Data.RealTempString(value)

                    tempstring2 = Left(datastring, t1 - 1) & tempstring & Mid(datastring, t2 + Len("[/tempstring]"))

                    datastring = tempstring2
                    ok = 1
                End If
            End If
        Loop


        'A certain character set will represent the position of the tempvar ([tempvar]06[/tempvar]) inside a string
        'ie: the unit got [tempvar]06[/tempvar] experience
        'A certain character set will represent the value of the tempvar ([tempvar]06[/tempvar]) inside a string
        'ie: the unit got 3 experience
        ok = 1
        ' Tempvars are expanded after tempstrings, so a tempvar tag that comes out of a tempstring
        ' replacement is also filled in.
        Do While ok = 1
            ok = 0
            t1 = InStr(datastring, "[tempvar]")
            If t1 > 0 Then
                t2 = InStr(datastring, "[/tempvar]")
                If t2 > t1 And t2 > 0 Then
                    tempstring2 = Mid(datastring, t1 + Len("[tempvar]"), t2 - (t1 + Len("[tempvar]")))
                    value = Val(tempstring2)

                    tempstring = Trim(Str(game.Data.TempVar(value)))

                    tempstring2 = Left(datastring, t1 - 1) & tempstring & Mid(datastring, t2 + Len("[/tempvar]"))

                    datastring = tempstring2
                    ok = 1
                End If
            End If
        Loop

        'A certain character set will represent the position of the gamevar ([gamevar]06[/gamevar]) inside a string
        'ie: the unit got [gamevar]06[/gamevar] experience
        'A certain character set will represent the value of the gamevar ([gamevar]06[/gamevar]) inside a string
        'ie: the unit got 3 experience
        ok = 1
        ' A single loop handles all remaining tag kinds. Each pass replaces at most the first
        ' occurrence of each kind, and ok stays 0 only after a pass that replaced nothing. Mixed
        ' tags are therefore resolved across several passes.
        Do While ok = 1
            ok = 0
            t1 = InStr(datastring, "[gamevar]")
            If t1 > 0 Then
                t2 = InStr(datastring, "[/gamevar]")
                If t2 > t1 And t2 > 0 Then
                    tempstring2 = Mid(datastring, t1 + Len("[gamevar]"), t2 - (t1 + Len("[gamevar]")))
                    value = Val(tempstring2)

                    tempstring = Trim(Str(game.Data.GameSlot(value)))

                    tempstring2 = Left(datastring, t1 - 1) & tempstring & Mid(datastring, t2 + Len("[/gamevar]"))

                    datastring = tempstring2
                    ok = 1
                End If
            End If
            t1 = InStr(datastring, "[regimename]")
            If t1 > 0 Then
                t2 = InStr(datastring, "[/regimename]")
                If t2 > t1 And t2 > 0 Then
                    tempstring2 = Mid(datastring, t1 + Len("[regimename]"), t2 - (t1 + Len("[regimename]")))
                    value = Val(tempstring2)

                    ' [regimename]n[/regimename] becomes the Name of regime n.
                    tempstring = game.Data.RegimeObj(value).Name

                    tempstring2 = Left(datastring, t1 - 1) & tempstring & Mid(datastring, t2 + Len("[/regimename]"))

                    datastring = tempstring2
                    ok = 1
                End If
            End If
            t1 = InStr(datastring, "[unitname]")
            If t1 > 0 Then
                t2 = InStr(datastring, "[/unitname]")
                If t2 > t1 And t2 > 0 Then
                    tempstring2 = Mid(datastring, t1 + Len("[unitname]"), t2 - (t1 + Len("[unitname]")))
                    value = Val(tempstring2)

                    ' [unitname]n[/unitname] becomes the current Name of unit index n.
                    tempstring = game.Data.UnitObj(value).Name

                    tempstring2 = Left(datastring, t1 - 1) & tempstring & Mid(datastring, t2 + Len("[/unitname]"))

                    datastring = tempstring2
                    ok = 1
                End If
            End If
            t1 = InStr(datastring, "[hisname]")
            If t1 > 0 Then
                t2 = InStr(datastring, "[/hisname]")
                If t2 > t1 And t2 > 0 Then
                    tempstring2 = Mid(datastring, t1 + Len("[hisname]"), t2 - (t1 + Len("[hisname]")))
                    value = Val(tempstring2)

                    ' [hisname] prefers the name of the unit's historical unit. A unit with
                    ' Historical = -1 falls back to its own unit name.
                    If game.Data.UnitObj(value).Historical > -1 Then

                        value = game.Data.UnitObj(value).Historical

                        tempstring = game.Data.HistoricalUnitObj(value).Name

                    Else
                        tempstring = game.Data.UnitObj(value).Name
                    End If

                    tempstring2 = Left(datastring, t1 - 1) & tempstring & Mid(datastring, t2 + Len("[/hisname]"))

                    datastring = tempstring2
                    ok = 1
                End If
            End If
            t1 = InStr(datastring, "[commander]")
            If t1 > 0 Then
                t2 = InStr(datastring, "[/commander]")
                If t2 > t1 And t2 > 0 Then
                    tempstring2 = Mid(datastring, t1 + Len("[commander]"), t2 - (t1 + Len("[commander]")))
                    value = Val(tempstring2)

                    ' [commander] gives the historical unit's CommanderName. A unit with no
                    ' historical unit gets its own unit name, not a commander name.
                    If game.Data.UnitObj(value).Historical > -1 Then

                        value = game.Data.UnitObj(value).Historical

                        tempstring = game.Data.HistoricalUnitObj(value).CommanderName

                    Else
                        tempstring = game.Data.UnitObj(value).Name
                    End If

                    tempstring2 = Left(datastring, t1 - 1) & tempstring & Mid(datastring, t2 + Len("[/commander]"))

                    datastring = tempstring2
                    ok = 1
                End If
            End If
            t1 = InStr(datastring, "[regimevar]")
            If t1 > 0 Then
                t2 = InStr(datastring, "[/regimevar]")
                If t2 > t1 And t2 > 0 Then
                    tempstring2 = Mid(datastring, t1 + Len("[regimevar]"), t2 - (t1 + Len("[regimevar]")))
                    ' Same "regime,slot" form as in ExecHistoricalUnitForAddUnit; content without
                    ' a comma leaves the tag in the text.
                    pos1 = InStr(tempstring2, ",")
                    If pos1 > 0 Then
                        tempstring = Left(tempstring2, pos1 - 1)
                        value = Val(tempstring)
                        tempstring = Mid(tempstring2, pos1 + 1)
                        slotnr = Val(tempstring)
                        tempstring = Trim(Str(game.Data.RegimeObj(value).RegimeSlot(slotnr)))

                        tempstring2 = Left(datastring, t1 - 1) & tempstring & Mid(datastring, t2 + Len("[/regimevar]"))

                        datastring = tempstring2
                        ok = 1
                    End If
                End If
            End If
            t1 = InStr(datastring, "[hexname]")
            If t1 > 0 Then
                t2 = InStr(datastring, "[/hexname]")
                If t2 > t1 And t2 > 0 Then
                    tempstring2 = Mid(datastring, t1 + Len("[hexname]"), t2 - (t1 + Len("[hexname]")))
                    ' [hexname]x,y[/hexname] is replaced by GetHexName for that hex on the event
                    ' map. For example, "4,7" names hex (4, 7).
                    pos1 = InStr(tempstring2, ",")
                    If pos1 > 0 Then
                        tempstring = Left(tempstring2, pos1 - 1)
                        value = Val(tempstring)
                        tempstring = Mid(tempstring2, pos1 + 1)
                        slotnr = Val(tempstring)
                        tempstring = game.HandyFunctionsObj.GetHexName(value, slotnr, game.EditObj.EventMap)

                        tempstring2 = Left(datastring, t1 - 1) & tempstring & Mid(datastring, t2 + Len("[/hexname]"))

                        datastring = tempstring2
                        ok = 1
                    End If
                End If
            End If
        Loop

        ' Style and text are only stored here in EditObj. The text stored has every tag replaced
        ' that had a comma-separated or numeric form the code could match.
        game.EditObj.MessageStyle = style
        game.EditObj.MessageNote = datastring

    End Sub

End Class
