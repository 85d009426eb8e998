Partial Public Class EventRelatedClass


    ''' <summary>
    ''' Clears history entries of action cards through RemoveHistoryActionCard. A regime of -1
    ''' covers every regime and a card of -1 covers every card, so -1 and -1 clears every
    ''' regime-card pair. val3, val4 and datastring are ignored.
    ''' </summary>
    Public Sub ExecRemoveHisActionCard(ByVal cardnr As Integer, ByVal regimenr As Integer, ByVal val3 As Integer, ByVal val4 As Integer, ByVal datastring As String)
        Dim reg As Integer
        Dim card As Integer
        ' With -1, the nested loops visit all (RegimeCounter+1) x (ActionCardCounter+1) pairs.
        ' Otherwise only the given regime's row is visited.
        If regimenr = -1 Then
            For reg = 0 To game.Data.RegimeCounter
                For card = 0 To game.Data.ActionCardCounter
                    ' Either every card index matches (cardnr = -1), or only the one equal to
                    ' cardnr does.
                    If cardnr = -1 Or card = cardnr Then
                        game.HandyFunctionsObj.RemoveHistoryActionCard(reg, card)
                    End If
                Next
            Next
        Else
            For card = 0 To game.Data.ActionCardCounter
                If cardnr = -1 Or card = cardnr Then
                    game.HandyFunctionsObj.RemoveHistoryActionCard(regimenr, card)
                End If
            Next
        End If
    End Sub

    Public Sub ExecHQPeopleConflict(ByVal regnr As Integer, ByVal pplnr As Integer, ByVal morloss As Integer, ByVal chance As Integer, ByVal datastring As String)
        Dim counter As Integer = 0
    End Sub

    ''' <summary>
    ''' Cuts readiness by a percentage for every subformation of a chosen people (or any people with
    ''' -1) in on-map units of a regime (or all regimes with -1) that stand on a given landscape
    ''' type. The number of units affected is left in TempVar(999) so the calling script can read
    ''' it.
    ''' </summary>
    Public Sub ExecLTReadinessLoss(ByVal regnr As Integer, ByVal pplnr As Integer, ByVal rdnloss As Integer, ByVal ltnr As Integer, ByVal datastring As String)
        Dim counter As Integer = 0
        Dim unit As Integer
        Dim i As Integer
        Dim sf As Integer
        Dim did As Integer
        For unit = 0 To game.Data.UnitCounter
            ' Skips units whose PreDef is not -1 and units off the map (X = -1), since the
            ' landscape test below needs a hex position.
            If game.Data.UnitObj(unit).PreDef = -1 And game.Data.UnitObj(unit).X > -1 Then
                If (game.Data.UnitObj(unit).Regime = regnr Or regnr = -1) Then
                    ' The landscape is looked up on the map currently selected as
                    ' EditObj.EventMap, not on a map passed in as a parameter.
                    If game.Data.MapObj(game.EditObj.EventMap).HexObj(game.Data.UnitObj(unit).X, game.Data.UnitObj(unit).Y).LandscapeType = ltnr Then
                        did = 0
                        For i = 0 To game.Data.UnitObj(unit).SFCount
                            sf = game.Data.UnitObj(unit).SFList(i)
                            If game.Data.SFObj(sf).People = pplnr Or pplnr = -1 Then
                                ' The loss is taken from current readiness, so it shrinks in
                                ' proportion. Example: Rdn 75, rdnloss 10 gives CInt(7.5) = 8
                                ' (CInt rounds halves to even), leaving 67. A loss of 100 gives 0.
                                game.Data.SFObj(sf).Rdn = game.Data.SFObj(sf).Rdn - CInt(game.Data.SFObj(sf).Rdn * (rdnloss / 100))
                                did += 1
                            End If
                        Next
                        ' Counts units, not subformations: a unit with three matching
                        ' subformations adds 1.
                        If did > 0 Then
                            counter += 1
                        End If
                    End If
                End If
            End If
        Next
        ' TempVar(999) is overwritten even when no unit matched, and is then 0.
        game.Data.TempVar(999) = counter
    End Sub

    ''' <summary>
    ''' Same selection and counting as ExecLTReadinessLoss, but lowers morale (Mor) instead of
    ''' readiness. TempVar(999) again receives the number of affected units.
    ''' </summary>
    Public Sub ExecLTMoraleLoss(ByVal regnr As Integer, ByVal pplnr As Integer, ByVal morloss As Integer, ByVal ltnr As Integer, ByVal datastring As String)
        Dim counter As Integer = 0
        Dim unit As Integer
        Dim i As Integer
        Dim sf As Integer
        Dim did As Integer
        For unit = 0 To game.Data.UnitCounter
            If game.Data.UnitObj(unit).PreDef = -1 And game.Data.UnitObj(unit).X > -1 Then
                If (game.Data.UnitObj(unit).Regime = regnr Or regnr = -1) Then
                    If game.Data.MapObj(game.EditObj.EventMap).HexObj(game.Data.UnitObj(unit).X, game.Data.UnitObj(unit).Y).LandscapeType = ltnr Then
                        did = 0
                        For i = 0 To game.Data.UnitObj(unit).SFCount
                            sf = game.Data.UnitObj(unit).SFList(i)
                            If game.Data.SFObj(sf).People = pplnr Or pplnr = -1 Then
                                ' Example: Mor 50, morloss 25 gives CInt(12.5) = 12 (banker's
                                ' rounding), leaving 38.
                                game.Data.SFObj(sf).Mor = game.Data.SFObj(sf).Mor - CInt(game.Data.SFObj(sf).Mor * (morloss / 100))
                                did += 1
                            End If
                        Next
                        If did > 0 Then
                            counter += 1
                        End If
                    End If
                End If
            End If
        Next
        game.Data.TempVar(999) = counter
    End Sub

    ''' <summary>
    ''' Sets the item type's ProdWeight to the given cost. The other arguments are ignored.
    ''' </summary>
    Public Sub ExecSetItemCost(ByVal itemnr As Integer, ByVal cost As Integer, ByVal val3 As Integer, ByVal val4 As Integer, ByVal datastring As String)
        Dim counter As Integer = 0
        game.Data.ItemTypeObj(itemnr).ProdWeight = cost
    End Sub

    ''' <summary>
    ''' Sets a regime's base morale and rescales the current morale of its troops by the same ratio.
    ''' Subordinate regimes (UberRegime = regnr) get the new base value, and their units are
    ''' rescaled too.
    ''' </summary>
    Public Sub ExecSetBaseMorale(ByVal regnr As Integer, ByVal morale As Integer, ByVal val3 As Integer, ByVal val4 As Integer, ByVal datastring As String)
        Dim counter As Integer = 0
        Dim reg As Integer
        Dim unit As Integer
        Dim sf As Integer
        Dim i As Integer
        Dim percentnr As Single
        ' Ratio of new to old base morale. Example: old 80, new 60 gives 0.75. This must be read
        ' before the base value is overwritten on the next lines.
        percentnr = CSng(morale / game.Data.RegimeObj(regnr).BaseMorale)
        ' When the ratio is exactly 1, nothing changes: neither the subordinate regimes' base
        ' morale nor any unit.
        If percentnr = 1 Then Exit Sub
        game.Data.RegimeObj(regnr).BaseMorale = morale
        ' Subordinates get the absolute new value, not a scaled one, even if their own base
        ' differed from the parent's.
        For reg = 0 To game.Data.RegimeCounter
            If game.Data.RegimeObj(reg).UberRegime = regnr Then
                game.Data.RegimeObj(reg).BaseMorale = morale
            End If
        Next
        For unit = 0 To game.Data.UnitCounter
            ' Unlike the landscape methods, there is no X test here, so units off the map are
            ' rescaled as well.
            If game.Data.UnitObj(unit).PreDef = -1 Then
                If (game.Data.UnitObj(unit).Regime = regnr Or game.Data.RegimeObj(game.Data.UnitObj(unit).Regime).UberRegime = regnr) Then
                    For i = 0 To game.Data.UnitObj(unit).SFCount
                        sf = game.Data.UnitObj(unit).SFList(i)
                        ' Example with ratio 0.75: Mor 40 becomes CInt(30) = 30, and Mor 45
                        ' becomes CInt(33.75) = 34.
                        game.Data.SFObj(sf).Mor = CInt(game.Data.SFObj(sf).Mor * percentnr)
                    Next
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Writes the victory points of hex (x, y) on the current event map. The coordinates must lie
    ''' inside that map's HexObj bounds.
    ''' </summary>
    Public Sub ExecSetVP(ByVal x As Integer, ByVal y As Integer, ByVal vp As Integer, ByVal val4 As Integer, ByVal datastring As String)
        Dim counter As Integer = 0
        game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).VP = vp
    End Sub

    ''' <summary>
    ''' Removes action cards from regimes' hands through RemoveAllActionCardofType. It uses the same
    ''' -1 wildcards as ExecRemoveHisActionCard, so -1 for both empties every hand of every type.
    ''' </summary>
    Public Sub ExecRemoveActionCard(ByVal cardnr As Integer, ByVal regimenr As Integer, ByVal val3 As Integer, ByVal val4 As Integer, ByVal datastring As String)
        Dim reg As Integer
        Dim card As Integer
        If regimenr = -1 Then
            For reg = 0 To game.Data.RegimeCounter
                For card = 0 To game.Data.ActionCardCounter
                    If card = cardnr Or cardnr = -1 Then
                        game.HandyFunctionsObj.RemoveAllActionCardofType(reg, card)
                    End If
                Next
            Next
        Else
            For card = 0 To game.Data.ActionCardCounter
                If card = cardnr Or cardnr = -1 Then
                    game.HandyFunctionsObj.RemoveAllActionCardofType(regimenr, card)
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Stores the percentage as a fraction on the regime. For example, 35 becomes 0.35.
    ''' </summary>
    Public Sub ExecAIConservative(ByVal regnr As Integer, ByVal percent As Integer, ByVal val3 As Integer, ByVal val4 As Integer, ByVal datastring As String)
        game.Data.RegimeObj(regnr).AIConservative = CSng(percent / 100)
    End Sub

    ''' <summary>
    ''' Plays an action card for a regime by running the card's ExecuteEvent, charging its PPCost
    ''' and restoring TempVar afterwards. If the regime holds the card, one copy leaves its hand and
    ''' the event receives the card's TempVar0 and TempVar1. Otherwise the event still runs and is
    ''' charged, with all parameters -1. Cards whose ExecuteEvent is -1 do nothing.
    ''' </summary>
    Public Sub ExecPlayActionCard(ByVal regnr As Integer, ByVal cardnr As Integer, ByVal val3 As Integer, ByVal val4 As Integer, ByVal datastring As String)
        Dim i As Integer
        Dim ii As Integer
        ' Holds the caller's 1000 TempVar slots while the card's event uses them. RealTempString
        ' is not saved here.
        Dim tempstore(999) As Integer
        ' This local name hides the Integer-array field of the same name. It is a fresh
        ' EventRelatedClass on the same game, so the card's event runs with its own functioncall
        ' and functiontemp state.
        Dim functiontemp As New EventRelatedClass(game)
        ' Scans the regime's hand; the first slot holding this card number is the one played.
        For ii = 0 To game.Data.RegimeObj(regnr).ActionCardCounter
            If game.Data.RegimeObj(regnr).ActionCard(ii) = cardnr Then
                If game.Data.ActionCardObj(cardnr).ExecuteEvent > -1 Then
                    ' Saves each slot, then zeroes it, so the card's event starts with clean
                    ' temporary variables apart from the two parameters passed.
                    For i = 0 To 999
                        tempstore(i) = game.Data.TempVar(i)
                        game.Data.TempVar(i) = 0
                    Next
                    functiontemp.DoCheckSpecificEvent(game.Data.ActionCardObj(cardnr).ExecuteEvent, game.Data.ActionCardObj(cardnr).TempVar0, _
                    game.Data.ActionCardObj(cardnr).TempVar1, -1, -1, -1, -1, -1, -1)
                    ' Cost is clamped so resource points never go negative. Example: ResPts 5 with
                    ' PPCost 8 gives -3, then 0.
                    game.Data.RegimeObj(regnr).ResPts -= game.Data.ActionCardObj(cardnr).PPCost
                    If game.Data.RegimeObj(regnr).ResPts < 0 Then game.Data.RegimeObj(regnr).ResPts = 0
                    For i = 0 To 999
                        game.Data.TempVar(i) = tempstore(i)
                    Next
                    ' The hand slot is removed only after the event has run and TempVar is
                    ' restored. Exit Sub stops the scan so only one copy is spent and the fallback
                    ' below is skipped.
                    game.Data.RegimeObj(regnr).RemoveActionCard(ii)
                    Exit Sub
                End If
            End If
        Next
        ' Reached when the card is not in the hand. Here TempVar is saved but not zeroed, so the
        ' event sees the caller's temporary values.
        If game.Data.ActionCardObj(cardnr).ExecuteEvent > -1 Then
            For i = 0 To 999
                tempstore(i) = game.Data.TempVar(i)
            Next
            functiontemp.DoCheckSpecificEvent(game.Data.ActionCardObj(cardnr).ExecuteEvent, -1, -1, -1, -1, -1, -1, -1, -1)
            game.Data.RegimeObj(regnr).ResPts -= game.Data.ActionCardObj(cardnr).PPCost
            If game.Data.RegimeObj(regnr).ResPts < 0 Then game.Data.RegimeObj(regnr).ResPts = 0
            For i = 0 To 999
                game.Data.TempVar(i) = tempstore(i)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Runs another event by number, as a subroutine that leaves no trace in the caller's state.
    ''' All 1000 TempVar and RealTempString slots, plus the message and map fields of EditObj, are
    ''' saved before the call and put back afterwards. Nothing the called event writes to those
    ''' slots survives, not even TempVar(999).
    ''' </summary>
    Public Sub ExecExecuteEvent(ByVal eventnr As Integer, ByVal val2 As Integer, ByVal val3 As Integer, ByVal val4 As Integer, ByVal datastring As String)
        Dim msg2 As String, msg1 As String
        Dim msgstyle As Integer
        Dim prevhisunit As Integer
        Dim prevmap As Integer
        Dim i As Integer
        Dim tempstore(999) As Integer
        Dim tempstores(999) As String
        ' Full snapshot of both temporary arrays before the nested event can change them.
        For i = 0 To 999
            tempstore(i) = game.Data.TempVar(i)
            tempstores(i) = game.Data.RealTempString(i)
        Next
        Dim param0 As Integer = -1
        Dim param1 As Integer = -1
        Dim param2 As Integer = -1
        Dim param3 As Integer = -1
        ' Slots 0, 1, 4 and 5 become the event's four parameters. Any value below -1 is passed as
        ' -1, just like an unset slot.
        If game.Data.TempVar(0) > -1 Then param0 = game.Data.TempVar(0)
        If game.Data.TempVar(1) > -1 Then param1 = game.Data.TempVar(1)
        If game.Data.TempVar(4) > -1 Then param2 = game.Data.TempVar(4)
        If game.Data.TempVar(5) > -1 Then param3 = game.Data.TempVar(5)
        ' The nested event may switch message style, the stored unit or the event map. Saving them
        ' here lets the caller continue on the same map and messages.
        msgstyle = game.EditObj.MessageStyle
        prevhisunit = game.EditObj.TempHisUnit
        prevmap = game.EditObj.EventMap
        msg1 = game.EditObj.MessageNote
        msg2 = game.EditObj.MessageNote2
        Me.DoCheckSpecificEvent(eventnr, param0, param1, param2, param3, -1, -1, -1, -1)
        game.EditObj.MessageStyle = msgstyle
        game.EditObj.TempHisUnit = prevhisunit
        game.EditObj.EventMap = prevmap
        game.EditObj.MessageNote = msg1
        game.EditObj.MessageNote2 = msg2
        ' Restores every slot, so results written by the nested event are discarded.
        For i = 0 To 999
            game.Data.TempVar(i) = tempstore(i)
            game.Data.RealTempString(i) = tempstores(i)
        Next
    End Sub

    ''' <summary>
    ''' Calls an event by name, like a function. It saves state as ExecExecuteEvent does, but
    ''' restores only TempVar and RealTempString slots 0 to 899. Slots 900 to 999 written by the
    ''' function stay set for the caller, acting as return values. The caller's own 900 to 999
    ''' values are also copied into functiontemp and functiontemps first.
    ''' </summary>
    Public Sub ExecCallFunction(ByVal eventname As String, ByVal val2 As Integer, ByVal val3 As Integer, ByVal val4 As Integer, ByVal datastring As String)
        Dim msg2 As String, msg1 As String
        Dim msgstyle As Integer
        Dim prevhisunit As Integer
        Dim prevmap As Integer
        Dim i As Integer
        Dim tempstore(999) As Integer
        Dim tempstores(999) As String
        For i = 0 To 999
            tempstore(i) = game.Data.TempVar(i)
            tempstores(i) = game.Data.RealTempString(i)
            ' Only the top hundred slots go into the fields. The lower ones are kept just in the
            ' local arrays.
            If i >= 900 Then
                functiontemp(i) = tempstore(i)
                functiontemps(i) = tempstores(i)
            End If
        Next
        Dim param0 As Integer = -1
        Dim param1 As Integer = -1
        Dim param2 As Integer = -1
        Dim param3 As Integer = -1
        If game.Data.TempVar(0) > -1 Then param0 = game.Data.TempVar(0)
        If game.Data.TempVar(1) > -1 Then param1 = game.Data.TempVar(1)
        If game.Data.TempVar(4) > -1 Then param2 = game.Data.TempVar(4)
        If game.Data.TempVar(5) > -1 Then param3 = game.Data.TempVar(5)
        msgstyle = game.EditObj.MessageStyle
        prevhisunit = game.EditObj.TempHisUnit
        prevmap = game.EditObj.EventMap
        msg1 = game.EditObj.MessageNote
        msg2 = game.EditObj.MessageNote2

        Dim eve As Integer = -1
        For i = 0 To game.Data.EventCounter
            ' The name match ignores case, and the first event with that name wins, so duplicate
            ' names after the first are never reached.
            If LCase(game.Data.EventObj(i).Name) = LCase(eventname) Then
                eve = i
                Exit For
            End If
        Next
        ' An unknown name shows a message box and returns before any state has changed.
        If eve = -1 Then
            MsgBox("Could not find function '" & eventname & "'")
            Exit Sub
        End If
        ' functioncall marks that DoCheckSpecificEvent is running as a function call. It is
        ' cleared right after the call returns normally.
        functioncall = True
        DoCheckSpecificEvent(eve, param0, param1, param2, param3, -1, -1, -1, -1)
        functioncall = False

        game.EditObj.MessageStyle = msgstyle
        game.EditObj.TempHisUnit = prevhisunit
        game.EditObj.EventMap = prevmap
        game.EditObj.MessageNote = msg1
        game.EditObj.MessageNote2 = msg2
        ' Stops at 899 on purpose, so slots 900 to 999 keep whatever the function left in them.
        For i = 0 To 899
            game.Data.TempVar(i) = tempstore(i)
            game.Data.RealTempString(i) = tempstores(i)
        Next
    End Sub

    Public Sub ExecChangeActionCardName(ByVal cardnr As Integer, ByVal val2 As Integer, ByVal val3 As Integer, ByVal val4 As Integer, ByVal datastring As String)
        'change action card name
        game.Data.ActionCardObj(cardnr).Title = datastring
    End Sub

    Public Sub ExecChangeActionCardCost(ByVal cardnr As Integer, ByVal newcost As Integer, ByVal val3 As Integer, ByVal val4 As Integer, ByVal datastring As String)
        'change action card cost
        game.Data.ActionCardObj(cardnr).PPCost = newcost
    End Sub


    ''' <summary>
    ''' Swaps a landscape type's pre-hex sprite for an image file named in datastring. The name is
    ''' relative to the "graphics/" folder under AppPath.
    ''' </summary>
    Public Sub ExecReplaceLandscapeSprite(ByVal ltnr As Integer, ByVal val2 As Integer, ByVal val3 As Integer, ByVal val4 As Integer, ByVal datastring As String)
        ' The file is checked on disk first. A missing file shows a message box naming it and
        ' leaves the landscape type unchanged.
        If System.IO.File.Exists(game.AppPath & "graphics/" & datastring) = True Then
            game.Data.LandscapeTypeObj(ltnr).ReplacePreHexPicSprite(datastring)
        Else
            MsgBox("Faulty file name in event: " & datastring)
        End If
    End Sub

    ''' <summary>
    ''' For every item type whose ItemGroup equals the argument, clears all 100 PeopleGroup flags.
    ''' Several item types can be affected by one call.
    ''' </summary>
    Public Sub ExecDisableItemType(ByVal itemtype As Integer, ByVal val2 As Integer, ByVal val3 As Integer, ByVal val4 As Integer, ByVal datastring As String)
        Dim itm As Integer
        Dim pplcount As Integer
        For itm = 0 To game.Data.ItemTypeCounter
            If game.Data.ItemTypeObj(itm).ItemGroup = itemtype Then
                For pplcount = 0 To 99
                    game.Data.ItemTypeObj(itm).PeopleGroup(pplcount) = False
                Next
            End If
        Next
    End Sub

    ''' <summary>
    ''' Converts every troop of SF type "from" in units standing on hexes of the event map whose
    ''' AreaCode in slot areaslot equals areacode. Converted troops become type "too", keeping
    ''' people, experience, readiness, action points, morale, entrenchment and move type. If "too"
    ''' is -1, they are just removed. Units left with no subformations are removed from their hex
    ''' and from the game. TempVar(999) receives the total troop quantity handled.
    ''' </summary>
    Public Sub ExecMutateSFType(ByVal areaslot As Integer, ByVal areacode As Integer, ByVal from As Integer, ByVal too As Integer, ByVal datastring As String)
        Dim counter As Integer = 0
        Dim unit As Integer
        Dim sf As Integer
        Dim sfcount As Integer
        Dim xx As Integer
        Dim yy As Integer
        Dim unitcount As Integer
        Dim l As Integer
        Dim sflist As SimpleList
        Dim sfid As Integer
        Dim qty As Integer
        Dim pplnr As Integer
        Dim xp As Integer
        Dim rdn As Integer
        Dim ap As Integer
        Dim mor As Integer
        Dim entrench As Integer
        Dim movetype As Integer
        For xx = 0 To game.Data.MapObj(game.EditObj.EventMap).MapWidth
            For yy = 0 To game.Data.MapObj(game.EditObj.EventMap).MapHeight
                ' Scans every hex of the event map, so cost grows with map size even when few
                ' hexes match.
                If game.Data.MapObj(game.EditObj.EventMap).HexObj(xx, yy).AreaCode(areaslot) = areacode Then
                    ' Runs backwards because an emptied unit is taken out of this hex's UnitList
                    ' below, and stepping down keeps the remaining indices valid.
                    For unitcount = game.Data.MapObj(game.EditObj.EventMap).HexObj(xx, yy).UnitCounter To 0 Step -1
                        unit = game.Data.MapObj(game.EditObj.EventMap).HexObj(xx, yy).UnitList(unitcount)

                        sflist = New SimpleList
                        For sfcount = game.Data.UnitObj(unit).SFCount To 0 Step -1
                            sf = game.Data.UnitObj(unit).SFList(sfcount)
                            ' Collects matching subformations first and changes them in a second
                            ' loop, so the unit's SFList is not altered while it is being read.
                            If game.Data.SFObj(sf).Type = from Then
                                If game.Data.Turn = game.Data.UnitObj(unit).Regime Then
                                    ' The weight is not used in this method: no Sort follows, and
                                    ' every collected entry is processed.
                                    sflist.Add(sf, -99000 + game.Data.SFObj(sf).Qty, 0, 0, 0, 0, 0, True)
                                Else
                                    sflist.Add(sf, game.Data.SFObj(sf).Qty, 0, 0, 0, 0, 0, True)
                                End If
                            End If
                        Next
                        For l = 0 To sflist.Counter
                            sfid = sflist.Id(l)
                            ' Adds the whole quantity. Example: two matching subformations of 3
                            ' and 5 give 8.
                            counter += game.Data.SFObj(sfid).Qty
                            ' All values are read before RemoveTroops, so AddTroops3 gets the
                            ' pre-removal values.
                            qty = game.Data.SFObj(sfid).Qty
                            pplnr = game.Data.SFObj(sfid).People
                            xp = game.Data.SFObj(sfid).Xp
                            rdn = game.Data.SFObj(sfid).Rdn
                            ap = game.Data.SFObj(sfid).Ap
                            mor = game.Data.SFObj(sfid).Mor
                            entrench = game.Data.SFObj(sfid).CurrentEntrench
                            movetype = game.Data.SFObj(sfid).MoveType
                            ' With "too" = -1 the troops are only deleted, which makes this method
                            ' a removal by area as well as a conversion.
                            If too = -1 Then
                                game.HandyFunctionsObj.RemoveTroops(unit, from, pplnr, qty, movetype)
                            Else
                                game.HandyFunctionsObj.RemoveTroops(unit, from, pplnr, qty, movetype)
                                game.HandyFunctionsObj.AddTroops3(unit, too, pplnr, qty, xp, rdn, ap, mor, -1, entrench, 0, 0, movetype, 0)
                            End If
                        Next

                        ' An SFCount of -1 means no subformations are left. Such a unit is removed
                        ' whether or not it is an HQ.
                        If game.Data.UnitObj(unit).SFCount = -1 Then
                            game.Data.MapObj(game.EditObj.EventMap).HexObj(xx, yy).RemoveUnitFromList(unit)
                            game.Data.RemoveUnit(unit, Nothing)
                        End If
                    Next
                End If
            Next
        Next
        game.Data.TempVar(999) = counter
    End Sub

    ''' <summary>
    ''' Same area scan as ExecMutateSFType, but converts or removes exactly one troop of type "from"
    ''' and then stops. The troop comes from the subformation at position 0 after the first matching
    ''' unit's list is sorted.
    ''' </summary>
    Public Sub ExecSingleMutateSFType(ByVal areaslot As Integer, ByVal areacode As Integer, ByVal from As Integer, ByVal too As Integer, ByVal datastring As String)
        Dim counter As Integer = 0
        Dim unit As Integer
        Dim sf As Integer
        Dim sfcount As Integer
        Dim xx As Integer
        Dim yy As Integer
        Dim unitcount As Integer
        Dim sflist As SimpleList
        Dim sfid As Integer
        Dim pplnr As Integer
        Dim xp As Integer
        Dim rdn As Integer
        Dim ap As Integer
        Dim mor As Integer
        Dim entrench As Integer
        Dim movetype As Integer
        For xx = 0 To game.Data.MapObj(game.EditObj.EventMap).MapWidth
            For yy = 0 To game.Data.MapObj(game.EditObj.EventMap).MapHeight
                If game.Data.MapObj(game.EditObj.EventMap).HexObj(xx, yy).AreaCode(areaslot) = areacode Then
                    For unitcount = game.Data.MapObj(game.EditObj.EventMap).HexObj(xx, yy).UnitCounter To 0 Step -1
                        unit = game.Data.MapObj(game.EditObj.EventMap).HexObj(xx, yy).UnitList(unitcount)

                        sflist = New SimpleList
                        For sfcount = game.Data.UnitObj(unit).SFCount To 0 Step -1
                            sf = game.Data.UnitObj(unit).SFList(sfcount)
                            If game.Data.SFObj(sf).Type = from Then
                                If game.Data.Turn = game.Data.UnitObj(unit).Regime Then
                                    sflist.Add(sf, -99000 + game.Data.SFObj(sf).Qty, 0, 0, 0, 0, 0, True)
                                Else
                                    sflist.Add(sf, game.Data.SFObj(sf).Qty, 0, 0, 0, 0, 0, True)
                                End If
                            End If
                        Next
                        ' Sorts by the weight given in Add and takes the first entry, so which
                        ' subformation loses the troop depends on SimpleList's sort order.
                        If sflist.Counter > -1 Then
                            sflist.Sort()
                            sfid = sflist.Id(0)
                            ' Counts troops converted, so it never exceeds 1 here.
                            counter += 1
                            pplnr = game.Data.SFObj(sfid).People
                            xp = game.Data.SFObj(sfid).Xp
                            rdn = game.Data.SFObj(sfid).Rdn
                            ap = game.Data.SFObj(sfid).Ap
                            mor = game.Data.SFObj(sfid).Mor
                            entrench = game.Data.SFObj(sfid).CurrentEntrench
                            movetype = game.Data.SFObj(sfid).MoveType
                            If too = -1 Then
                                ' Quantity 1: a subformation of 5 is left with 4, the same type
                                ' and the same other values.
                                game.HandyFunctionsObj.RemoveTroops(unit, from, pplnr, 1, movetype)
                            Else
                                game.HandyFunctionsObj.RemoveTroops(unit, from, pplnr, 1, movetype)
                                game.HandyFunctionsObj.AddTroops3(unit, too, pplnr, 1, xp, rdn, ap, mor, -1, entrench, 0, 0, movetype, 0)
                            End If
                        End If
                        If game.Data.UnitObj(unit).SFCount = -1 Then
                            game.Data.MapObj(game.EditObj.EventMap).HexObj(xx, yy).RemoveUnitFromList(unit)
                            game.Data.RemoveUnit(unit, Nothing)
                        End If
                        ' Leaves after the first unit that yielded a troop, so later hexes and
                        ' units are never touched.
                        If counter > 0 Then Exit Sub
                    Next
                End If
            Next
        Next
        ' Reached only when no troop was converted, since a conversion exits early; TempVar(999)
        ' is then 0.
        game.Data.TempVar(999) = counter
    End Sub

    ''' <summary>
    ''' Single-troop conversion like ExecSingleMutateSFType, but targets only hex (x, y) and weights
    ''' candidates by Qty alone. If (x, y) lies outside the map, the loops never match and
    ''' TempVar(999) becomes 0.
    ''' </summary>
    Public Sub ExecSingleMutateSFTypexy(ByVal x As Integer, ByVal y As Integer, ByVal from As Integer, ByVal too As Integer, ByVal datastring As String)
        Dim counter As Integer = 0
        Dim unit As Integer
        Dim sf As Integer
        Dim sfcount As Integer
        Dim xx As Integer
        Dim yy As Integer
        Dim unitcount As Integer
        Dim sflist As SimpleList
        Dim sfid As Integer
        Dim pplnr As Integer
        Dim xp As Integer
        Dim rdn As Integer
        Dim ap As Integer
        Dim mor As Integer
        Dim entrench As Integer
        Dim movetype As Integer
        For xx = 0 To game.Data.MapObj(game.EditObj.EventMap).MapWidth
            For yy = 0 To game.Data.MapObj(game.EditObj.EventMap).MapHeight
                ' The full width and height scan only serves to reach hex (x, y). Every other hex
                ' is skipped.
                If xx = x And yy = y Then
                    For unitcount = game.Data.MapObj(game.EditObj.EventMap).HexObj(xx, yy).UnitCounter To 0 Step -1
                        unit = game.Data.MapObj(game.EditObj.EventMap).HexObj(xx, yy).UnitList(unitcount)

                        sflist = New SimpleList
                        For sfcount = game.Data.UnitObj(unit).SFCount To 0 Step -1
                            sf = game.Data.UnitObj(unit).SFList(sfcount)
                            If game.Data.SFObj(sf).Type = from Then
                                sflist.Add(sf, game.Data.SFObj(sf).Qty, 0, 0, 0, 0, 0, True)
                            End If
                        Next
                        If sflist.Counter > -1 Then
                            sflist.Sort()
                            sfid = sflist.Id(0)
                            counter += 1
                            pplnr = game.Data.SFObj(sfid).People
                            xp = game.Data.SFObj(sfid).Xp
                            rdn = game.Data.SFObj(sfid).Rdn
                            ap = game.Data.SFObj(sfid).Ap
                            mor = game.Data.SFObj(sfid).Mor
                            entrench = game.Data.SFObj(sfid).CurrentEntrench
                            movetype = game.Data.SFObj(sfid).MoveType
                            If too = -1 Then
                                game.HandyFunctionsObj.RemoveTroops(unit, from, pplnr, 1, movetype)
                            Else
                                game.HandyFunctionsObj.RemoveTroops(unit, from, pplnr, 1, movetype)
                                game.HandyFunctionsObj.AddTroops3(unit, too, pplnr, 1, xp, rdn, ap, mor, -1, entrench, 0, 0, movetype, 0)
                            End If
                        End If
                        If game.Data.UnitObj(unit).SFCount = -1 Then
                            game.Data.MapObj(game.EditObj.EventMap).HexObj(xx, yy).RemoveUnitFromList(unit)
                            game.Data.RemoveUnit(unit, Nothing)
                        End If
                        If counter > 0 Then Exit Sub
                    Next
                End If
            Next
        Next
        game.Data.TempVar(999) = counter
    End Sub

    ''' <summary>
    ''' Scales the anti-supply range of every SF type with the given move type (-1 for all). The
    ''' change compounds over repeated calls. Example: range 4 at 150 gives 6, and range 3 at 50
    ''' gives CInt(1.5) = 2.
    ''' </summary>
    Public Sub ExecChangeASRange(ByVal movtyp As Integer, ByVal percent As Integer, ByVal val3 As Integer, ByVal val4 As Integer, ByVal datastring As String)
        Dim sf As Integer
        For sf = 0 To game.Data.SFTypeCounter
            If game.Data.SFTypeObj(sf).MoveType = movtyp Or movtyp = -1 Then
                game.Data.SFTypeObj(sf).AntiSupplyRange = CInt(game.Data.SFTypeObj(sf).AntiSupplyRange * (percent / 100))
            End If
        Next
    End Sub

    ''' <summary>
    ''' Sets the battle modifier of one people against one people group as a fraction. For example,
    ''' 120 becomes 1.2.
    ''' </summary>
    Public Sub ExecChangecombatModVS(ByVal pplnr As Integer, ByVal pplgroup As Integer, ByVal newpercent As Integer, ByVal data4 As Integer, ByVal datastring As String)
        game.Data.PeopleObj(pplnr).BattleVSMod(pplgroup) = CSng(newpercent / 100)
    End Sub

    ''' <summary>
    ''' Removes each troop independently with a chance of "percentage" percent. It acts on units on
    ''' hex (ix, iy) and on units carried aboard them. Only SF types whose UnitGroup matches
    ''' sftypegroup count (-1 for all). A value above 99 removes every matching troop.
    ''' </summary>
    Public Sub ExecRemoveTroops(ByVal ix As Integer, ByVal iy As Integer, ByVal sftypegroup As Integer, ByVal percentage As Integer, ByVal datastring As String)
        Dim sfcount As Integer
        Dim unitcount As Integer
        Dim i As Integer
        Dim rnd As Integer
        ' Backwards, because emptied non-HQ units are taken out of this hex's UnitList at the end
        ' of each pass.
        For unitcount = game.Data.MapObj(game.EditObj.EventMap).HexObj(ix, iy).UnitCounter To 0 Step -1
            Dim unit As Integer = game.Data.MapObj(game.EditObj.EventMap).HexObj(ix, iy).UnitList(unitcount)
            Dim sflist As New SimpleList
            ' Backwards as well, since RemoveTroops can drop subformations from the unit's list.
            For sfcount = game.Data.UnitObj(unit).SFCount To 0 Step -1
                Dim sf As Integer = game.Data.UnitObj(unit).SFList(sfcount)
                rnd += 1
                Dim typenr As Integer = game.Data.SFObj(sf).Type
                Dim pplnr As Integer = game.Data.SFObj(sf).People
                Dim xp As Integer = game.Data.SFObj(sf).Xp
                Dim rdn As Integer = game.Data.SFObj(sf).Rdn
                Dim ap As Integer = game.Data.SFObj(sf).Ap
                Dim mor As Integer = game.Data.SFObj(sf).Mor
                Dim entrench As Integer = game.Data.SFObj(sf).CurrentEntrench
                Dim created As Integer = 0
                If game.Data.SFTypeObj(typenr).UnitGroup = sftypegroup Or sftypegroup = -1 Then
                    For i = 1 To game.Data.SFObj(sf).Qty
                        ' One roll per troop. Example: Qty 10 at 30 removes each troop on a roll
                        ' of 30 or less, so the count removed varies between calls. Above 99 the
                        ' roll result does not matter.
                        If RandyNumber.Next(1, 100) <= percentage Or percentage > 99 Then
                            created += 1
                        End If
                    Next
                End If
                If created > 0 Then
                    ' The count is removed by type, people and move type, not from this exact
                    ' subformation record.
                    game.HandyFunctionsObj.RemoveTroops(unit, typenr, pplnr, created, game.Data.SFObj(sf).MoveType)
                End If
            Next
            ' Empty units are removed only if they are not HQs; an empty HQ stays on the hex.
            If game.Data.UnitObj(unit).SFCount = -1 And game.Data.UnitObj(unit).IsHQ = False Then
                game.Data.MapObj(game.EditObj.EventMap).HexObj(ix, iy).RemoveUnitFromList(unit)
                game.Data.RemoveUnit(unit, Nothing)
            End If
        Next

        ' Second pass over all units for those off the map (X = -1) whose OnBoard carrier stands
        ' on (ix, iy). Carried units are thinned the same way, but they are not removed when they
        ' end up empty.
        For unitcount = 0 To game.Data.UnitCounter
            If game.Data.UnitObj(unitcount).PreDef = -1 And game.Data.UnitObj(unitcount).X = -1 Then
                If game.Data.UnitObj(game.Data.UnitObj(unitcount).OnBoard).X = ix And game.Data.UnitObj(game.Data.UnitObj(unitcount).OnBoard).Y = iy Then
                    Dim unit As Integer = unitcount
                    Dim sflist As New SimpleList
                    For sfcount = game.Data.UnitObj(unit).SFCount To 0 Step -1
                        Dim sf As Integer = game.Data.UnitObj(unit).SFList(sfcount)
                        rnd += 1
                        Dim typenr As Integer = game.Data.SFObj(sf).Type
                        Dim pplnr As Integer = game.Data.SFObj(sf).People
                        Dim xp As Integer = game.Data.SFObj(sf).Xp
                        Dim rdn As Integer = game.Data.SFObj(sf).Rdn
                        Dim ap As Integer = game.Data.SFObj(sf).Ap
                        Dim mor As Integer = game.Data.SFObj(sf).Mor
                        Dim entrench As Integer = game.Data.SFObj(sf).CurrentEntrench
                        Dim created As Integer = 0
                        If game.Data.SFTypeObj(typenr).UnitGroup = sftypegroup Or sftypegroup = -1 Then
                            For i = 1 To game.Data.SFObj(sf).Qty
                                If RandyNumber.Next(1, 100) <= percentage Or percentage > 99 Then
                                    created += 1
                                End If
                            Next
                        End If
                        If created > 0 Then
                            game.HandyFunctionsObj.RemoveTroops(unit, typenr, pplnr, created, game.Data.SFObj(sf).MoveType)
                        End If
                    Next
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Same random per-troop removal as ExecRemoveTroops, but it filters SF types by
    ''' ReinforcementType. With ix = -1 the hex pass is skipped and iy is read as a unit number, so
    ''' that single unit is thinned directly.
    ''' </summary>
    Public Sub ExecRemoveTroopsByReinforcementType(ByVal ix As Integer, ByVal iy As Integer, ByVal rgroup As Integer, ByVal percentage As Integer, ByVal datastring As String)
        Dim sfcount As Integer
        Dim unitcount As Integer
        Dim i As Integer
        Dim room As Integer
        Dim rnd As Integer
        ' The hex pass only runs for a real hex. Emptied non-HQ units there are removed as in
        ' ExecRemoveTroops.
        If ix > -1 Then
            For unitcount = game.Data.MapObj(game.EditObj.EventMap).HexObj(ix, iy).UnitCounter To 0 Step -1
                Dim unit As Integer = game.Data.MapObj(game.EditObj.EventMap).HexObj(ix, iy).UnitList(unitcount)
                Dim sflist As New SimpleList
                For sfcount = game.Data.UnitObj(unit).SFCount To 0 Step -1
                    Dim sf As Integer = game.Data.UnitObj(unit).SFList(sfcount)
                    rnd += 1
                    Dim typenr As Integer = game.Data.SFObj(sf).Type
                    Dim pplnr As Integer = game.Data.SFObj(sf).People
                    Dim xp As Integer = game.Data.SFObj(sf).Xp
                    Dim rdn As Integer = game.Data.SFObj(sf).Rdn
                    Dim ap As Integer = game.Data.SFObj(sf).Ap
                    Dim mor As Integer = game.Data.SFObj(sf).Mor
                    Dim entrench As Integer = game.Data.SFObj(sf).CurrentEntrench
                    Dim created As Integer = 0
                    If game.Data.SFTypeObj(typenr).ReinforcementType = rgroup Or rgroup = -1 Then
                        For i = 1 To game.Data.SFObj(sf).Qty
                            If RandyNumber.Next(1, 100) <= percentage Or percentage > 99 Then
                                created += 1
                            End If
                        Next
                    End If
                    If created > 0 Then
                        game.HandyFunctionsObj.RemoveTroops(unit, typenr, pplnr, created, game.Data.SFObj(sf).MoveType)
                    End If
                Next
                If game.Data.UnitObj(unit).SFCount = -1 And game.Data.UnitObj(unit).IsHQ = False Then
                    game.Data.MapObj(game.EditObj.EventMap).HexObj(ix, iy).RemoveUnitFromList(unit)
                    game.Data.RemoveUnit(unit, Nothing)
                End If
            Next
        End If
        For unitcount = 0 To game.Data.UnitCounter
            ' And binds tighter than Or, so this reads as (PreDef -1 and off the map) or (ix = -1
            ' and this is unit iy).
            If game.Data.UnitObj(unitcount).PreDef = -1 And game.Data.UnitObj(unitcount).X = -1 Or (ix = -1 And iy = unitcount) Then
                room = 0
                ' The direct unit-number mode selects the unit whatever its position or PreDef.
                If ix = -1 And iy = unitcount Then
                    room = 1
                End If
                ' Carried units are selected when their carrier stands on (ix, iy). As in
                ' ExecRemoveTroops, they are never removed when emptied.
                If game.Data.UnitObj(unitcount).OnBoard > -1 Then
                    If game.Data.UnitObj(game.Data.UnitObj(unitcount).OnBoard).X = ix And game.Data.UnitObj(game.Data.UnitObj(unitcount).OnBoard).Y = iy Then
                        room = 1
                    End If
                End If
                If room = 1 Then
                    Dim unit As Integer = unitcount
                    Dim sflist As New SimpleList
                    For sfcount = game.Data.UnitObj(unit).SFCount To 0 Step -1
                        Dim sf As Integer = game.Data.UnitObj(unit).SFList(sfcount)
                        rnd += 1
                        Dim typenr As Integer = game.Data.SFObj(sf).Type
                        Dim pplnr As Integer = game.Data.SFObj(sf).People
                        Dim xp As Integer = game.Data.SFObj(sf).Xp
                        Dim rdn As Integer = game.Data.SFObj(sf).Rdn
                        Dim ap As Integer = game.Data.SFObj(sf).Ap
                        Dim mor As Integer = game.Data.SFObj(sf).Mor
                        Dim entrench As Integer = game.Data.SFObj(sf).CurrentEntrench
                        Dim created As Integer = 0
                        If game.Data.SFTypeObj(typenr).ReinforcementType = rgroup Or rgroup = -1 Then
                            For i = 1 To game.Data.SFObj(sf).Qty
                                If RandyNumber.Next(1, 100) <= percentage Or percentage > 99 Then
                                    created += 1
                                End If
                            Next
                        End If
                        If created > 0 Then
                            game.HandyFunctionsObj.RemoveTroops(unit, typenr, pplnr, created, game.Data.SFObj(sf).MoveType)
                        End If
                    Next
                End If
            End If
        Next
    End Sub


End Class
