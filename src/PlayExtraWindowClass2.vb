''' <summary>
''' Bottom bar window, as wide as the screen and 222 pixels tall. dostuff redraws it entirely from
''' shared game state. It clears the bitmap and all mouse regions and recreates the sub-part
''' buttons, so each tab method only adds to a blank panel. Clicks are routed by the integer
''' attached to each mouse region: 1–5 for standing orders and HQ actions, 50 for the officer popup,
''' 500 and up for action cards, 1000 plus a unit number to select a unit, and 99000 plus an index
''' for troop details.
''' </summary>
Public Class PlayExtraWindowClass2
    Inherits WindowClass

    ''' <summary>
    ''' Tab shown: 0 troops, 1 supply and movement details, 2 combat target and attackers, 3 officer
    ''' and cards. dostuff reloads it from EditObj.SetViewMode on every pass, so the shared value,
    ''' not this field, carries the view between redraws.
    ''' </summary>
    Private CurrentView As Integer

    ''' <summary>
    ''' Panel size. w follows the screen width, and every tab centres its 1024-pixel layout with an
    ''' offset of (w - 1024) / 2, for example 128 pixels on a 1280-wide screen.
    ''' </summary>
    Private w, h As Integer

    ''' <summary>
    ''' Card shown enlarged in the officer tab: 500 plus a hand index, 700 plus a deck index, or -1
    ''' for none. While it is -1, OfficerTab takes the first card it draws, so a newly selected HQ
    ''' always shows one card enlarged.
    ''' </summary>
    Private cardsel As Integer
    Private cardsel2 As Integer

    ''' <summary>
    ''' Unit drawn by the last dostuff pass. DoRefresh compares it with the current selection to
    ''' tell whether cardsel still refers to the same officer's cards.
    ''' </summary>
    Private lastunit As Integer

    ''' <summary>
    ''' IDs of the buttons OfficerTab adds: the live play button, the greyed button for deck cards,
    ''' and the greyed button shown when production points are short. Zero means none exists.
    ''' dostuff removes any that exist before redrawing, and HandleMouseClick matches button hits
    ''' against playcardid.
    ''' </summary>
    Private playcardid As Integer
    Private playcard2id As Integer
    Private fakeid As Integer

    ''' <summary>
    ''' Selection and camera captured on each dostuff pass. Playing an action card can move them, so
    ''' the play-card branch of HandleMouseClick writes them back afterwards.
    ''' </summary>
    Private tSelectX As Integer
    Private tSelectY As Integer

    Private tSelectMap As Integer
    Private tCornerX As Integer
    Private tCornerY As Integer


    Sub New(ByRef tGame As GameClass, Optional ByVal screenbitmap As Bitmap = Nothing, Optional ByVal sx As Integer = -1, Optional ByVal sy As Integer = -1)
        ' The base window is sized to the screen width and 222 pixels high on the bottom-bar
        ' background.
        MyBase.New(tGame, tGame.ScreenWidth, 222, -1, tGame.MARCBOTBAR, False, 0, True, "", True, Nothing, -1, -1, False)

        w = tGame.ScreenWidth
        h = 222

        BlockBlit = True
        ' A pending view request is read here and cleared in the shared state so it is not applied
        ' again.
        If game.EditObj.SetViewMode > 0 Then
            CurrentView = game.EditObj.SetViewMode
            game.EditObj.SetViewMode = 0
        End If
        ' When a hex is selected but no unit is, the unit at the last index of that hex's unit
        ' list becomes selected, so the panel has something to show. Example: a hex holding three
        ' units (UnitCounter 2) selects UnitList(2).
        If game.SelectX > -1 And game.SelectY > -1 And game.EditObj.UnitSelected = -1 Then
            If game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).UnitCounter > -1 Then
                game.EditObj.UnitSelected = game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).UnitList(game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).UnitCounter)
            End If

        End If

        cardsel = -1

        ' The view is reset after the request was read. dostuff reloads CurrentView from
        ' SetViewMode, which is now 0, so the first draw starts on the troop tab unless the HQ
        ' rule in dostuff switches to the officer tab.
        CurrentView = 0

        ' Clearing the latch lets dostuff move an HQ straight to the officer tab on this first
        ' draw.
        game.EditObj.SetViewMode3 = False

        dostuff()

    End Sub

    Public Overrides Sub DoRefresh()
        ' cardsel indexes the previous unit's officer cards, so a changed selection drops it and
        ' OfficerTab picks a new default.
        If lastunit <> game.EditObj.UnitSelected Then
            cardsel = -1
        End If
        dostuff()
    End Sub

    ''' <summary>
    ''' Full redraw. It removes the old buttons, clears the bitmap and mouse regions, and settles
    ''' which tab may be shown. It then draws the unit header, standing orders and hex stack, and
    ''' finally the tab body. Any change to shared state needs a call here before the panel shows
    ''' it.
    ''' </summary>
    Public Sub dostuff()
        Dim i As Integer
        Dim i2 As Integer


        ' Snapshot that the play-card branch of HandleMouseClick restores after the card has run.
        tSelectX = game.SelectX
        tSelectY = game.SelectY
        tSelectMap = game.EditObj.MapSelected
        tCornerX = game.CornerX
        tCornerY = game.CornerY

        ' Buttons from the previous pass are removed by ID and their IDs zeroed. OfficerTab can
        ' then add fresh ones, and a stale ID never matches a click.
        If playcardid > 0 Then
            RemoveSubPart(playcardid)
            playcardid = 0
        End If
        If playcard2id > 0 Then
            RemoveSubPart(playcard2id)
            playcard2id = 0

        End If

        If fakeid > 0 Then
            RemoveSubPart(fakeid)
            fakeid = 0
        End If

        CurrentView = game.EditObj.SetViewMode

        lastunit = game.EditObj.UnitSelected

        ' Every image and mouse region on the panel comes from this pass; the tab methods only add
        ' to the cleared bitmap.
        NewBackGroundAndClearAll(w, h, game.MARCBOTBAR)
        ClearMouse()

        Dim g As Graphics = Graphics.FromImage(OwnBitmap)
        Dim canview3 As Boolean

        ' The combat tab (view 2) is allowed only while the current order type is 14, 15, 2, 12,
        ' 11 or 13. Any other order type forces view 0 just below.
        If game.EditObj.OrderType = 14 Then
            canview3 = True
        End If
        If game.EditObj.OrderType = 15 Then
            canview3 = True
        End If
        If game.EditObj.OrderType = 2 Then
            canview3 = True
        End If
        If game.EditObj.OrderType = 12 Then
            canview3 = True
        End If
        If game.EditObj.OrderType = 11 Then
            canview3 = True
        End If
        If game.EditObj.OrderType = 13 Then
            canview3 = True
        End If

        If CurrentView = 2 And canview3 = False Then
            CurrentView = 0
            game.EditObj.SetViewMode = 0
        End If

        If game.EditObj.UnitSelected > -1 Then
            ' The officer tab needs an HQ. A non-HQ unit in view 3 falls back to the troop tab,
            ' and the auto-switch latch is cleared.
            If CurrentView = 3 And Not game.Data.UnitObj(game.EditObj.UnitSelected).IsHQ Then
                CurrentView = 0
                game.EditObj.SetViewMode = 0
                game.EditObj.SetViewMode3 = False
            End If
            ' An HQ on the troop tab jumps to the officer tab once, and SetViewMode3 latches that.
            ' A player who switches an HQ back to view 0 stays there until the latch is cleared,
            ' by the constructor or by a non-HQ unit in view 3.
            If CurrentView = 0 And game.Data.UnitObj(game.EditObj.UnitSelected).IsHQ Then
                If Not game.EditObj.SetViewMode3 Then
                    CurrentView = 3
                    game.EditObj.SetViewMode = 3
                    game.EditObj.SetViewMode3 = True

                End If
            End If
        End If

        ' With a unit selected, the header, the standing-order boxes and the visible units of its
        ' hex are drawn whatever the tab; the tab body follows.
        If game.EditObj.UnitSelected > -1 Then
            DrawUnitInfo(g, game.EditObj.UnitSelected)
            StandingOrders(g)
            OtherUnits(g)
        End If


        If CurrentView = 0 And game.EditObj.UnitSelected > -1 Then

            TroopTab(g)

        End If
        If CurrentView = 1 And game.EditObj.UnitSelected > -1 Then
            ' Supply and movement details are shown only for own or allied units; any other unit
            ' gets the troop view in this tab.
            If game.HandyFunctionsObj.IsAlliedOrSelf(game.Data.UnitObj(game.EditObj.UnitSelected).Regime, game.Data.Turn, False) Then
                DetailTab(g)
            Else
                TroopTab(g)
            End If

        End If
        ' The combat tab does not need a selected unit. It reads the target hex and the attacker
        ' list of the current order from EditObj.
        If CurrentView = 2 Then
            CombatTab(g)

        End If

        If CurrentView = 3 And game.EditObj.UnitSelected > -1 Then
            OfficerTab(g)
        End If
        g.Dispose()
    End Sub

    ''' <summary>
    ''' Draws the selected HQ's officer: staff combat bonus, two staff ratios, portrait, name and
    ''' description. Below these come up to 16 card slots, the hand followed by the unplayed deck,
    ''' with the card in cardsel enlarged beside a play button. Nothing is drawn unless recon is
    ''' above level 1 and the unit has a historical record with a commander sprite. The cards also
    ''' need an own or allied unit, no fog of war, or round 0.
    ''' </summary>
    Public Sub OfficerTab(ByVal g As Graphics)
        Dim a, a2, i, i2 As Integer
        Dim r As Rectangle
        Dim r2 As Rectangle
        Dim s As String
        Dim sz As SizeF
        Dim unr As Integer
        Dim tsum, tsum2, tsum3, tsum4 As Integer

        sz = New SizeF

        Dim x, x2 As Integer
        Dim y, un As Integer
        Dim smod As Integer
        Dim past As Integer

        Dim ShowUnitID As Integer
        Dim tunit As Integer

        Dim tvalue, tvalue2, tvaluer As Integer
        Dim tempreal As Integer


        ' Left edge of the tab area: 440 pixels in on a 1024 layout, shifted by half the extra
        ' width, for example 568 on a 1280-wide screen.
        x = CInt(440 + (w - 1024) / 2)

        unr = game.EditObj.UnitSelected

        past = game.Data.UnitObj(unr).Historical


        If unr > -1 Then
            ' Full information (level 3) applies to own units, before play starts, or without fog
            ' of war. Otherwise the x part of GetReconMinusHide gives the level.
            If game.Data.UnitObj(unr).Regime = game.Data.Turn Or game.Data.Round = 0 Or Not game.Data.FOWOn Then
                tempreal = 3
            Else
                tempreal = game.HandyFunctionsObj.GetReconMinusHide(unr, game.Data.Turn).x 'new style recon
            End If
        Else
            tempreal = 3
        End If


        Dim tempstaffprogression As Integer
        Dim tempmaxstaffprogression As Integer
        Dim tempwidth As Integer

        'officer tab : picture of officer, officer name and text descript, officer staff and share
        'staffpts needed, staff points got, staffratio, staff unit ratio


        If tempreal > 1 Then
            If past > -1 Then
                If game.Data.HistoricalUnitObj(past).CommanderSpriteID > -1 Then
                    tempstaffprogression = game.HandyFunctionsObj.GetStaffPoints(unr)
                    tempmaxstaffprogression = game.HandyFunctionsObj.GetStaffNeeded(unr)
                    ' Forcing the staff needed to at least 1 keeps every ratio below from dividing
                    ' by zero when an HQ needs no staff.
                    If tempmaxstaffprogression = 0 Then
                        tempmaxstaffprogression = 1
                    End If

                    tempwidth = CInt(40 * (tempstaffprogression / tempmaxstaffprogression))
                    If tempwidth > 80 Then
                        tempwidth = 80

                    End If

                    Dim tempstaff As Integer = game.Data.HistoricalUnitObj(past).StaffSize
                    tempwidth = CInt(40 * (tempstaff / tempmaxstaffprogression))
                    If tempwidth > 80 Then
                        tempwidth = 80

                    End If

                    Dim staffmod As Integer
                    Dim srdn As Integer
                    ' staffmod is the officer's CombatMod, scaled down when the HQ needs more
                    ' staff than the officer can command. Example: CombatMod 20, StaffSize 50 and
                    ' 100 staff points needed give 20 × 0.5 = 10; with StaffSize 120 it stays 20.
                    ' It stays 0 when StaffSize is 0.
                    If game.Data.UnitObj(unr).Historical > -1 Then
                        If game.Data.HistoricalUnitObj(past).StaffSize > 0 Then
                            If tempmaxstaffprogression > game.Data.HistoricalUnitObj(past).StaffSize Then
                                staffmod = CInt(game.Data.HistoricalUnitObj(past).CombatMod * Math.Min(1, game.Data.HistoricalUnitObj(past).StaffSize / tempmaxstaffprogression))
                            Else
                                staffmod = (game.Data.HistoricalUnitObj(past).CombatMod)
                            End If

                        End If
                    End If

                    ' tsum adds staff points times quantity over all subformations. srdn weights
                    ' the same product by experience (Xp / 100), the type's StaffCombatMod and the
                    ' staffing ratio capped at 1. srdn is an Integer, so each entry is rounded as
                    ' it is added. Example: one entry with 2 staff points, quantity 10, Xp 50,
                    ' StaffCombatMod 1 and full staffing gives tsum 20 and srdn 10.
                    If game.Data.UnitObj(unr).SFCount > -1 Then
                        For i = 0 To game.Data.UnitObj(unr).SFCount
                            tsum += game.Data.SFTypeObj(game.Data.SFObj(game.Data.UnitObj(unr).SFList(i)).Type).StaffPts * game.Data.SFObj(game.Data.UnitObj(unr).SFList(i)).Qty
                            srdn += game.Data.SFTypeObj(game.Data.SFObj(game.Data.UnitObj(unr).SFList(i)).Type).StaffPts * game.Data.SFObj(game.Data.UnitObj(unr).SFList(i)).Qty * (game.Data.SFObj(game.Data.UnitObj(unr).SFList(i)).Xp / 100) * game.Data.SFTypeObj(game.Data.SFObj(game.Data.UnitObj(unr).SFList(i)).Type).StaffCombatMod * Math.Min(1, tempstaffprogression / tempmaxstaffprogression)
                        Next

                    End If

                    ' tvalue is the experience-weighted staff share as a percentage, and 0 without
                    ' staff. With the example above it is 100 × 10 / 20 = 50.
                    If tsum > 0 Then
                        tvalue = CInt(100 * (srdn / tsum))
                    Else
                        tvalue = 0
                    End If
                    ' tvalue2 applies the officer skill: 50 with staffmod 10 gives CInt(50 × 1.1)
                    ' = 55. The base bonus is then added to both tvalue and tvalue2. It is 100 ×
                    ' RuleVar(140), scaled by the staffing ratio capped at 1. tvalue2 is the
                    ' figure drawn.
                    tvalue2 = CInt((tvalue * ((100 + staffmod) / 100)))
                    tvalue += CInt(100 * game.Data.RuleVar(140) * Math.Min(1, (tempstaffprogression / tempmaxstaffprogression)))


                    tvaluer = CInt(game.HandyFunctionsObj.GetStaffCombatMod(unr))

                    tvalue2 += CInt(100 * game.Data.RuleVar(140) * Math.Min(1, (tempstaffprogression / tempmaxstaffprogression)))

                    ' Positive totals get an explicit plus sign; zero and negative totals are
                    ' shown as Str formats them.
                    If tvalue2 > 0 Then
                        DrawMod.DrawTextColouredBradatro(g, "+" & Trim(Str(tvalue2)) & "%", game.BradatroFont12, x + 5, 110, Color.White, False)
                    Else
                        DrawMod.DrawTextColouredBradatro(g, "" & Trim(Str(tvalue2)) & "%", game.BradatroFont12, x + 5, 110, Color.White, False)
                    End If
                    ' For the tooltip, the base bonus is taken back out of tvalue, leaving the
                    ' plain staff bonus in tvaluer. tvalue2 is recomputed from that value with the
                    ' officer skill but without the base. The tooltip's last line, base plus
                    ' tvalue2, therefore matches the figure drawn above up to rounding.
                    tvaluer = CInt(tvalue - CInt(100 * game.Data.RuleVar(140) * Math.Min(1, (tempstaffprogression / tempmaxstaffprogression))))
                    tvalue2 = CInt(((100 + staffmod) / 100) * (tvalue - CInt(100 * game.Data.RuleVar(140) * Math.Min(1, (tempstaffprogression / tempmaxstaffprogression)))))
                    AddMouse(New Rectangle(x + 5, 110, 80, 30), "", "Total combat bonus for units" & vbCrLf & "under direct command of this officer." & vbCrLf & "Base bonus for full staff complement: " & Trim(Str(CInt(100 * game.Data.RuleVar(140) * Math.Min(1, (tempstaffprogression / tempmaxstaffprogression))))) & "%." & vbCrLf & "Staff bonus (based on staff XP) is: " & Trim(Str(tvaluer)) & "%. " & vbCrLf & "Staff bonus is increased with " & Trim(Str(staffmod)) & "% for officer skill." & vbCrLf & "Resulting in a modified staff bonus of " & Trim(Str(tvalue2)) & "%." & vbCrLf & "Base bonus and modified staff bonus are added up. " & vbCrLf & "And results in " & Trim(Str(CInt(100 * game.Data.RuleVar(140) * Math.Min(1, (tempstaffprogression / tempmaxstaffprogression))) + tvalue2)) & "% total bonus.", -1)


                    DrawMod.DrawBlockGradient2(g, x + 5, 165, 79, 20, game.BradatroCol1, game.BradatroCol2)

                    DrawMod.DrawFrame(OwnBitmap, BackBitmap, g, x + 5, 166, 80, 19, -1, -1)
                    ' Officer-to-staff ratio: the officer's StaffSize over the staff points
                    ' present, rounded to two places. For example, 60 over 40 reads 1.5.
                    s = Trim(Str(Math.Round(game.Data.HistoricalUnitObj(past).StaffSize / tempstaffprogression, 2)))
                    DrawMod.DrawTextColouredBradatro(g, "O:S = " & s, game.BradatroFont5, x + 10, 170, Color.White, False)
                    AddMouse(New Rectangle(x + 10, 166, 80, 20), "OFFICER : STAFF RATIO", "If above 1 the officer can command more staff without penalty." & vbCrLf & "If below 1 the officer has to much staff for his ability." & vbCrLf & "Maximum staff points officer can command = " & Trim(Str(game.Data.HistoricalUnitObj(past).StaffSize)) & "." & vbCrLf & "Current staff points under command = " & Trim(Str(tempstaffprogression)), -1)

                    DrawMod.DrawBlockGradient2(g, x + 5, 190, 79, 20, game.BradatroCol1, game.BradatroCol2)

                    DrawMod.DrawFrame(OwnBitmap, BackBitmap, g, x + 5, 191, 80, 19, -1, -1)


                    ' Staff-to-troops ratio: staff points present over staff needed (never below
                    ' 1). For example, 40 over 50 reads 0.8.
                    s = Trim(Str(Math.Round(tempstaffprogression / tempmaxstaffprogression, 2)))

                    DrawMod.DrawTextColouredBradatro(g, "S:T = " & s, game.BradatroFont5, x + 10, 195, Color.White, False)
                    AddMouse(New Rectangle(x + 10, 191, 80, 20), "STAFF : TROOPS RATIO", "If above 1 there is a full staff complement." & vbCrLf & "If below 1 there is not enough staff" & vbCrLf & "to command all troops. see details tab.", -1)


                    DrawMod.DrawOfficer(g, past, x, 5, 95, 105)
                    ' Mouse data 50, on both the portrait and the description area, opens the
                    ' officer popup in HandleMouseClick.
                    AddMouse(New Rectangle(x, 5, 95, 105), "OFFICER PORTRAIT", "Click to get full stats and biography", 50)


                    s = vbCrLf & vbCrLf
                    s = s & game.Data.HistoricalUnitObj(past).Descript

                    ' Two leading line breaks push the description below the commander name, which
                    ' is drawn over it at y 15.
                    Dim ta As New TextAreaClass2(game, 340, 5, game.BradatroFont13, s, 12, BackBitmap, x + 110, -7, True, False, 0, False)
                    DrawMod.DrawSimple(g, ta.Paint, x + 110, -7)
                    AddMouse(New Rectangle(x + 105, 5, 280, 100), "OFFICER INFO", "Click to get full stats and biography", 50)


                    DrawMod.DrawTextColouredBradatro(g, game.Data.HistoricalUnitObj(past).CommanderName, game.BradatroFont6, x + 125, 15, Color.White, False)


                    ta = Nothing
                    ' i2 becomes 1 when the cards may be shown: no fog of war, an own or allied
                    ' unit, or round 0.
                    i2 = 0
                    If Not game.Data.FOWOn Then
                        i2 = 1
                    End If
                    If unr > -1 Then
                        If game.Data.Turn = game.Data.UnitObj(unr).Regime Then
                            i2 = 1
                        End If
                        If game.HandyFunctionsObj.IsAlliedOrSelf(game.Data.Turn, game.Data.UnitObj(unr).Regime, False) Then
                            i2 = 1
                        End If
                    End If
                    If unr = -1 Then
                        i2 = 1
                    End If
                    If game.Data.Round = 0 Then
                        i2 = 1 'allow in edit mode


                    End If
                    If i2 = 1 Then

                        tvalue = 0

                        Dim tempcardcounter As Integer = 0
                        ' Hand cards fill slots 0 to 15. HandCardCounter is the last hand index,
                        ' so -1 means an empty hand and the loop does not run.
                        tempcardcounter = Math.Min(15, game.Data.HistoricalUnitObj(past).HandCardCounter)

                        For a2 = 0 To tempcardcounter
                            Dim tempcardslot As Integer

                            ' Slots 0–7 form the top row at y 110 and slots 8–15 a second row at y
                            ' 160, 37 pixels apart starting at x + 110. Example: slot 3 sits at x
                            ' + 221, y 110; slot 9 at x + 147, y 160.
                            If a2 <= 7 Then
                                tempcardslot = a2 * 37 + x + 110
                                tvalue2 = 110
                            End If
                            If a2 > 7 And a2 <= 15 Then
                                tempcardslot = (a2 - 8) * 37 + x + 110
                                tvalue2 = 160
                            End If

                            DrawMod.DrawSimple(g, game.CustomBitmapObj.DrawActionCardBradatro(game.Data.HistoricalUnitObj(past).HandCard(a2), -1, 3, False, 0), tempcardslot, tvalue2)
                            ' Mouse data 500 plus the hand index selects the card for enlarging.
                            AddMouse(New Rectangle(tempcardslot, tvalue2, 30 + 3, 45 + 1), "HAND CARD", game.Data.ActionCardObj(game.Data.HistoricalUnitObj(past).HandCard(a2)).Title & vbCrLf & "Click it to select it.", 500 + a2)
                            ' With nothing selected, the first hand card becomes the enlarged one.
                            If cardsel = -1 Then
                                cardsel = 500 + a2
                            End If

                        Next


                        ' Deck cards already in the hand are skipped, and the rest continue the
                        ' slot count after the hand. With three hand cards (counter 2), the first
                        ' new deck card lands in slot 3; with an empty hand (counter -1), it lands
                        ' in slot 0. Cards past slot 15 are counted but not drawn.
                        For a = 0 To game.Data.HistoricalUnitObj(past).DeckCardCounter

                            tvalue = 0
                            For i = 0 To game.Data.HistoricalUnitObj(past).HandCardCounter
                                If game.Data.HistoricalUnitObj(past).DeckCard(a) = game.Data.HistoricalUnitObj(past).HandCard(i) Then
                                    tvalue = 1
                                End If
                            Next


                            If tvalue = 0 Then

                                tempcardcounter = tempcardcounter + 1

                                'deck cards are placed after the hand cards
                                If tempcardcounter <= 15 Then
                                    Dim tempcardslot As Integer
                                    If tempcardcounter <= 7 Then
                                        tempcardslot = tempcardcounter * 37 + x + 110
                                        tvalue2 = 110
                                    End If
                                    If tempcardcounter > 7 And tempcardcounter <= 15 Then
                                        tempcardslot = (tempcardcounter - 8) * 37 + x + 110
                                        tvalue2 = 160
                                    End If

                                    ' Deck cards are drawn with their DeckChance and carry mouse
                                    ' data 700 plus the deck index. If the hand was empty, the
                                    ' first deck card drawn becomes the default selection.
                                    DrawMod.DrawSimple(g, game.CustomBitmapObj.DrawActionCardBradatro(game.Data.HistoricalUnitObj(past).DeckCard(a), -1, 3, True, game.Data.HistoricalUnitObj(past).DeckChance(a)), tempcardslot, tvalue2)
                                    AddMouse(New Rectangle(tempcardslot, tvalue2, 30 + 3, 45 + 1), "DECK CARD", game.Data.ActionCardObj(game.Data.HistoricalUnitObj(past).DeckCard(a)).Title & vbCrLf & Trim(Str(game.Data.HistoricalUnitObj(past).DeckChance(a))) & "% chance to get it as handcard.", 700 + a)
                                    If cardsel = -1 Then
                                        cardsel = 700 + a
                                    End If
                                End If


                            End If

                        Next

                        'cardsel is zoomed in
                        If cardsel >= 500 Then
                            ' The enlarged card sits at x + 457, y 10, 105 by 147 pixels, with its
                            ' button 5 pixels below at y 162.
                            x2 = x + 397 + 60
                            y = 10
                            If cardsel < 700 Then
                                ' For a hand card, the enlarged image carries cardsel + 400, that
                                ' is 900–915, which HandleMouseClick turns into the card popup.
                                tunit = game.Data.HistoricalUnitObj(past).HandCard(cardsel - 500)
                                If game.Data.ActionCardObj(tunit).MouseOver.Length > 0 Then
                                    AddMouse(New Rectangle(x2, y, 105, 147), "DECK CARD", game.Data.ActionCardObj(tunit).MouseOver & vbCrLf & "Click to zoom into card", cardsel + 400)
                                Else
                                    AddMouse(New Rectangle(x2, y, 105, 147), "DECK CARD", "Click to zoom into card", cardsel + 400)
                                End If


                                DrawMod.DrawSimple(g, game.CustomBitmapObj.DrawActionCardBradatro(tunit, -1, 2, False, 0), x2, y)
                                ' The live play button needs enough production points in the
                                ' current regime, or a card cost of zero. Otherwise a disabled
                                ' button with the shortage text is added under fakeid, and no
                                ' click case acts on it.
                                If game.Data.RegimeObj(game.Data.Turn).ResPts >= game.Data.ActionCardObj(tunit).PPCost Or game.Data.ActionCardObj(tunit).PPCost = 0 Then
                                    playcardid = AddSubPart(New TextButtonPartClass("PLAY CARD", 105, "Click to play this actioncard", OwnBitmap, x2, y + 152, False, False, 40, 13, game.BradatroFont4, True, True), x2, y + 152, 105, 40, 1)
                                Else

                                    fakeid = AddSubPart(New TextButtonPartClass("PLAY CARD", 105, "You do not have the PP to play card.", OwnBitmap, x2, y + 152, True, False, 40, 13, game.BradatroFont4, True, True), x2, y + 152, 105, 40, 1)

                                End If

                            Else
                                ' Deck cards can only be viewed: the enlarged card has mouse data
                                ' -1 and the button is drawn disabled.
                                tunit = game.Data.HistoricalUnitObj(past).DeckCard(cardsel - 700)
                                AddMouse(New Rectangle(x2, y, 105, 147), "DECK CARD", "This is a deck card. You cannot play it.", -1)
                                DrawMod.DrawSimple(g, game.CustomBitmapObj.DrawActionCardBradatro(tunit, -1, 2, True, 0), x2, y)
                                playcard2id = AddSubPart(New TextButtonPartClass("PLAY CARD", 105, "", OwnBitmap, x2, y + 152, True, False, 40, 13, game.BradatroFont4, True, True), x2, y + 152, 105, 40, 1)
                                AddMouse(New Rectangle(x2, y + 152, 105, 40), "", "This is a deck card. You cannot play it.", -1)

                            End If


                        End If

                    End If


                End If

            End If
        End If

    End Sub


    ''' <summary>
    ''' Shows the target hex's visible units in the upper box and the attacking units from
    ''' EditObj.TempUnitList in the lower box. Each unit can be clicked to select it.
    ''' </summary>
    Public Sub CombatTab(ByVal g As Graphics)
        Dim x, y, un, i, past, past2, x2, p As Integer
        Dim r As Rectangle
        Dim r2 As Rectangle
        Dim t As Integer
        Dim sz As SizeF
        Dim unr As Integer
        Dim hiddenpart As Integer = 1
        Dim tsum, tsum2, tsum3, tsum4 As Integer
        Dim landscape, lpic, tunit As Integer
        Dim rdn, off, def As Single
        Dim tile As Integer

        x = CInt(580 + (w - 1024) / 2)

        tsum = 0


        DrawMod.DrawTextColouredBradatro(g, "TARGET", game.BradatroFont4, x - 90, 35, Color.White, False)
        DrawMod.DrawTextColouredBradatro(g, "HEX", game.BradatroFont4, x - 80, 55, Color.White, False)

        DrawMod.DrawTextColouredBradatro(g, "ATTACKING", game.BradatroFont4, x - 105, 140, Color.White, False)
        DrawMod.DrawTextColouredBradatro(g, "UNITS", game.BradatroFont4, x - 85, 160, Color.White, False)

        landscape = game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.EditObj.TargetX, game.EditObj.TargetY).LandscapeType
        tile = game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.EditObj.TargetX, game.EditObj.TargetY).SpriteNr

        Dim p2, c2 As Integer
        past = -1
        ' The first pass only counts units that CanWeSeeUnit reports as visible. It leaves past at
        ' the last visible index, or -1 when none are visible, which decides whether units are
        ' drawn.
        c2 = game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.EditObj.TargetX, game.EditObj.TargetY).UnitCounter
        For p2 = 0 To c2
            p = game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.EditObj.TargetX, game.EditObj.TargetY).UnitList(p2)
            If game.HandyFunctionsObj.CanWeSeeUnit(p, game.Data.Turn) > 0 Then
                past += 1
            End If
        Next


        ' Units are laid out 48 pixels apart, eight per row, with the second row 45 pixels lower.
        ' The unit being viewed gets mouse data 0, so it only shows a tooltip; others get 1000
        ' plus the unit number.
        If landscape > -1 And tile > -1 And past > -1 Then
            lpic = game.Data.LandscapeTypeObj(landscape).BasicPicID(tile)

            DrawMod.DrawLeather(g, x + 20, 5, 410, 110)
            DrawMod.DrawBlockGradient2(g, x + 20, 5, 399, 99, game.BradatroCol1, game.BradatroCol2)
            DrawMod.DrawFrame(OwnBitmap, BackBitmap, g, x + 20, 5, 400, 100, -1, -1)
            past2 = past

            past = -1
            c2 = game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.EditObj.TargetX, game.EditObj.TargetY).UnitCounter
            For p2 = 0 To c2
                p = game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.EditObj.TargetX, game.EditObj.TargetY).UnitList(p2)
                If game.HandyFunctionsObj.CanWeSeeUnit(p, game.Data.Turn) > 0 Then
                    past += 1
                    If past <= 7 Then
                        x2 = x + 30 + past * 48
                        y = 10
                    Else
                        x2 = x + 30 + (past - 8) * 48
                        y = 55
                    End If

                    Dim hel2 As Boolean = False
                    If game.EditObj.UnitSelected = p Then
                        hel2 = True
                    End If

                    game.CustomBitmapObj.DrawUnit(p, hel2, g, x2, y, True, -1, -1, -1, False)
                    If game.EditObj.UnitSelected = p Then
                        AddMouse(New Rectangle(x2, y, 37, 37), "TARGET UNIT", "You are currently viewing this unit.", 0)
                    Else
                        AddMouse(New Rectangle(x2, y, 37, 37), "TARGET UNIT", "Click for details.", 1000 + p)
                    End If
                End If


            Next
        Else

            ' Without visible units, only the empty frame is drawn.
            lpic = game.Data.LandscapeTypeObj(landscape).BasicPicID(tile)

            DrawMod.DrawLeather(g, x + 20, 5, 410, 110)
            DrawMod.DrawBlockGradient2(g, x + 20, 5, 399, 99, game.BradatroCol1, game.BradatroCol2)
            DrawMod.DrawFrame(OwnBitmap, BackBitmap, g, x + 20, 5, 400, 100, -1, -1)

        End If


        x = CInt(580 + (w - 1024) / 2)
        tsum = 0

        past = -1
        ' The attacker list is not filtered by visibility. Counting leaves past equal to
        ' TempUnitList.counter, which is -1 for an empty list.
        past2 = game.EditObj.TempUnitList.counter

        For t = 0 To past2
            i = game.EditObj.TempUnitList.unr(t)

            past += 1
        Next

        DrawMod.DrawLeather(g, x + 20, 110, 410, 110)
        DrawMod.DrawBlockGradient2(g, x + 20, 110, 399, 99, game.BradatroCol1, game.BradatroCol2)
        DrawMod.DrawFrame(OwnBitmap, BackBitmap, g, x + 20, 110, 400, 100, -1, -1)

        If past > -1 Then
            past2 = past
            past = -1

            ' Attackers use the same eight-per-row grid in the lower box, at y 115 and y 160.
            For t = 0 To game.EditObj.TempUnitList.counter
                i = game.EditObj.TempUnitList.unr(t)
                past += 1
                If past <= 7 Then
                    x2 = x + 30 + past * 48
                    y = 115
                Else
                    x2 = x + 30 + (past - 8) * 48
                    y = 160
                End If

                Dim hel2 As Boolean = False
                If game.EditObj.UnitSelected = i Then
                    hel2 = True
                End If

                game.CustomBitmapObj.DrawUnit(i, hel2, g, x2, y, True, -1, -1, -1, False)
                If game.EditObj.UnitSelected = i Then
                    AddMouse(New Rectangle(x2, y, 37, 37), "ATTACKING UNIT", "You are currently viewing this unit.", 0)
                Else
                    AddMouse(New Rectangle(x2, y, 37, 37), "ATTACKING UNIT", "Click for details.", 1000 + i)
                End If
            Next

        End If
    End Sub

    ''' <summary>
    ''' Draws up to eight subformation cards for the selected unit. Each shows a sideways picture,
    ''' the name, a national icon and a count, plus experience points and offence and defence
    ''' modifiers at full recon. Nothing is drawn below recon level 2; at level 2 the counts are
    ''' randomly distorted.
    ''' </summary>
    Public Sub TroopTab(ByVal g As Graphics)
        Dim i, x, x2, t, ty, past As Integer
        Dim tx As String
        Dim r As Rectangle
        Dim r2 As Rectangle
        Dim s As String

        Dim sz As SizeF
        Dim un As Integer
        Dim hiddenpart As Integer = 4
        Dim total As Integer
        Dim tsup As Integer
        Dim ftot As Single
        Dim tempex As Integer

        Dim unr As Integer
        Dim p As Integer
        Dim temppeople As Integer
        Dim tvalue2, tvalue As Integer
        Dim tempreal As Integer
        Dim tempcoord As Coordinate
        Dim tempdragger, tempdragmaxer, tempdrag As Single
        Dim tempstotal As Integer
        Dim tile As Integer


        unr = game.EditObj.UnitSelected
        ' Recon coordinate: x is the information level (3 means fully known), and y feeds the
        ' distortion used at level 2.
        If game.Data.UnitObj(unr).Regime = game.Data.Turn Or Not game.Data.FOWOn Or game.Data.Round = 0 Then
            tempcoord.x = 3
        Else
            tempcoord = game.HandyFunctionsObj.GetReconMinusHide(unr, game.Data.Turn) 'new style recon
        End If
        tempreal = tempcoord.x
        tempex = tempcoord.y

        If tempreal >= 2 Then
            For i = 0 To game.Data.UnitObj(unr).SFCount


                x = CInt((w - 1024) / 2)

                x += 440

                ' Cards are 145 pixels apart, four per row. Example: index 5 lands at x + 145 on
                ' the second row at y 110.
                If i <= 3 Then
                    x += (i * (132 + 13))
                    ty = 5
                Else
                    x += ((i - 4) * (132 + 13))
                    ty = 110
                End If
                un = game.Data.UnitObj(unr).SFList(i)

                'need people graphics
                p = game.Data.SFObj(un).Type
                temppeople = game.Data.SFObj(un).People

                tvalue = game.Data.SFTypeObj(p).PicSpriteID
                Dim tcx As Integer


                ' A regime-wide graphic code overrides the people's code. Among matching ExtraCode
                ' entries the last one wins; with no match the type's PicSpriteID stays.
                If game.Data.RegimeObj(game.Data.UnitObj(unr).Regime).ExtraGraphicUse > -1 Then
                    For tcx = 0 To game.Data.SFTypeObj(p).ExtraCounter

                        If game.Data.SFTypeObj(p).ExtraCode(tcx) = game.Data.RegimeObj(game.Data.UnitObj(unr).Regime).ExtraGraphicUse Then
                            tvalue = game.Data.SFTypeObj(p).ExtraPicSpriteID(tcx)
                        End If
                    Next
                Else

                    If game.Data.PeopleObj(temppeople).ExtraGraphicUse > -1 Then
                        For tcx = 0 To game.Data.SFTypeObj(p).ExtraCounter

                            If game.Data.SFTypeObj(p).ExtraCode(tcx) = game.Data.PeopleObj(temppeople).ExtraGraphicUse Then
                                tvalue = game.Data.SFTypeObj(p).ExtraPicSpriteID(tcx)
                            End If
                        Next
                    End If
                End If

                total = game.Data.SFObj(un).Qty

                ' At level 2 the quantity is scaled by a random factor from d up to 2 - d. Here d
                ' is the recon y value divided by RuleVar(56) - RuleVar(55). With d = 0.6, a
                ' quantity of 10 shows between 6 and 13, and never below 1. Randomize then reseeds
                ' from the system timer.
                If tempreal < 3 Then
                    If game.Data.FOWOn And (game.Data.UnitObj(unr).Regime <> game.Data.Turn) Then
                        game.HandyFunctionsObj.RandomizeForUnit(unr, i)
                        If tempreal = 2 Then
                            game.HandyFunctionsObj.RandomizeForUnit(unr, i)
                            tempdragger = tempex / (game.Data.RuleVar(56) - game.Data.RuleVar(55))
                            tempdragmaxer = (1 - tempdragger) * 2
                            tempdrag = (Rnd() * tempdragmaxer) + tempdragger
                            total = Int(total * tempdrag)
                            If total < 1 Then total = 1
                            Randomize()
                        End If

                    End If
                End If

                ' Ratio turns the subformation quantity into the displayed count: quantity 12 with
                ' Ratio 10 shows x 120.
                If game.Data.SFTypeObj(p).Ratio > 0 Then
                    total *= game.Data.SFTypeObj(p).Ratio
                End If

                tx = game.Data.SFTypeObj(p).Name

                ' Alternative names use the same regime or people graphic code, but only for types
                ' without a model (ModelID 0 or less).
                If game.Data.SFTypeObj(p).ModelID <= 0 Then
                    If game.Data.RegimeObj(game.Data.UnitObj(unr).Regime).ExtraGraphicUse > -1 Then
                        For tcx = 0 To game.Data.SFTypeObj(p).ExtraCounter

                            If game.Data.SFTypeObj(p).ExtraCode(tcx) = game.Data.RegimeObj(game.Data.UnitObj(unr).Regime).ExtraGraphicUse Then
                                tx = game.Data.SFTypeObj(p).ExtraName(tcx)
                            End If
                        Next
                    Else
                        If game.Data.PeopleObj(game.Data.SFObj(un).People).ExtraGraphicUse > -1 Then
                            For tcx = 0 To game.Data.SFTypeObj(p).ExtraCounter

                                If game.Data.SFTypeObj(p).ExtraCode(tcx) = game.Data.PeopleObj(game.Data.SFObj(un).People).ExtraGraphicUse Then
                                    tx = game.Data.SFTypeObj(p).ExtraName(tcx)
                                End If
                            Next
                        End If
                    End If
                End If
                Dim tsrec As Rectangle
                Dim tdrec As Rectangle

                ' With RuleVar(845) set, each card is a layered scene: a landscape background,
                ' then model and people sprites in an order set by UsePeopleGraphics. Otherwise
                ' the single PicSpriteID is stretched into the 140 by 80 area.
                If game.Data.RuleVar(845) > 0 Then

                    ' Types of theater 2 use the landscape type given by RuleVar(848) as
                    ' background. All others use the selected hex's landscape, with its first and
                    ' second sideways sprites both stretched over the area.
                    If game.Data.SFTypeObj(p).Theater = 2 And game.Data.RuleVar(848) > 0 Then
                        tvalue = game.Data.LandscapeTypeObj(game.Data.RuleVar(848)).SidewaysSPriteID1
                        tsrec = New Rectangle(0, 0, BitmapStore.GetWidth(tvalue, 0), BitmapStore.Getheight(tvalue, 0))

                        DrawMod.DrawSimplePart2(g, BitmapStore.GetBitmap(tvalue, 0), tsrec, New Rectangle(x, ty + 20, 140, 80))

                    Else
                        tile = game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).LandscapeType
                        tvalue = game.Data.LandscapeTypeObj(tile).SidewaysSPriteID1
                        tsrec = New Rectangle(0, 0, BitmapStore.GetWidth(tvalue, 0), BitmapStore.Getheight(tvalue, 0))
                        tdrec = New Rectangle(x, ty + 20, 140, 80)

                        DrawMod.DrawSimplePart2(g, BitmapStore.GetBitmap(tvalue, 0), tsrec, tdrec)

                        tvalue = game.Data.LandscapeTypeObj(tile).SidewaysSPriteID2
                        tsrec = New Rectangle(0, 0, BitmapStore.GetWidth(tvalue, 0), BitmapStore.Getheight(tvalue, 0))
                        tdrec = New Rectangle(x, ty + 20, 140, 80)

                        DrawMod.DrawSimplePart2(g, BitmapStore.GetBitmap(tvalue, 0), tsrec, tdrec)

                    End If

                    ' UsePeopleGraphics 2 draws three layers in order. First the foreground
                    ' landscape (sprite 3), unless the theater-2 background applies. Then the
                    ' people sprite, cropped by RuleVar(846) pixels on the left. Last the model,
                    ' with its top RuleVar(849) pixels cut off and moved down by the same amount.
                    If game.Data.SFTypeObj(p).UsePeopleGraphics = 2 Then

                        If Not (game.Data.SFTypeObj(p).Theater = 2 And game.Data.RuleVar(848) >= 1) Then
                            tvalue = game.Data.LandscapeTypeObj(tile).SidewaysSPriteID3
                            tsrec = New Rectangle(0, 0, BitmapStore.GetWidth(tvalue, 0), BitmapStore.Getheight(tvalue, 0))
                            tdrec = New Rectangle(x, ty + 20, 140, 80)
                            DrawMod.DrawSimplePart2(g, BitmapStore.GetBitmap(tvalue, 0), tsrec, tdrec)
                        End If
                        'draw people graphices for sfqt points
                        tvalue = game.Data.PeopleObj(temppeople).SidewaysSpriteID
                        tsrec = New Rectangle(0, 0, 140, 80)
                        If game.Data.RuleVar(846) > 0 Then
                            tsrec.X += game.Data.RuleVar(846)
                            tsrec.Width -= game.Data.RuleVar(846)
                        End If
                        DrawMod.DrawSimplePart2(g, BitmapStore.GetBitmap(tvalue, 0), tsrec, New Rectangle(x, ty + 20, tsrec.Width, tsrec.Height))
                        'draw model last
                        'draw model with people


                        tvalue = game.Data.SFTypeObj(p).SidewaysSpriteID
                        tdrec = New Rectangle(0, 0, BitmapStore.GetWidth(tvalue, 0), BitmapStore.Getheight(tvalue, 0) - game.Data.RuleVar(849))
                        DrawMod.DrawSimplePart2(g, BitmapStore.GetBitmap(tvalue, 0), tdrec, New Rectangle(x, ty + 20 + game.Data.RuleVar(849), 140, 80 - game.Data.RuleVar(849)))

                    End If
                    ' UsePeopleGraphics 1 draws the model first, then the foreground landscape and
                    ' the people on top. UsePeopleGraphics 0 draws only the model and the
                    ' foreground.
                    If game.Data.SFTypeObj(p).UsePeopleGraphics = 1 Then
                        'model first

                        tvalue = game.Data.SFTypeObj(p).SidewaysSpriteID
                        tsrec = New Rectangle(0, 0, BitmapStore.GetWidth(tvalue, 0), BitmapStore.Getheight(tvalue, 0))
                        DrawMod.DrawSimplePart2(g, BitmapStore.GetBitmap(tvalue, 0), tsrec, New Rectangle(x, ty + 20, 140, 80))

                        If Not (game.Data.SFTypeObj(p).Theater = 2 And game.Data.RuleVar(848) >= 1) Then
                            tvalue = game.Data.LandscapeTypeObj(tile).SidewaysSPriteID3
                            tsrec = New Rectangle(0, 0, BitmapStore.GetWidth(tvalue, 0), BitmapStore.Getheight(tvalue, 0))
                            tdrec = New Rectangle(x, ty + 20, 140, 80)
                            DrawMod.DrawSimplePart2(g, BitmapStore.GetBitmap(tvalue, 0), tsrec, tdrec)
                        End If
                        'draw people graphices for sfqt points
                        tvalue = game.Data.PeopleObj(temppeople).SidewaysSpriteID
                        tsrec = New Rectangle(0, 0, 140, 80)
                        If game.Data.RuleVar(846) > 0 Then
                            tsrec.X += game.Data.RuleVar(846)
                            tsrec.Width -= game.Data.RuleVar(846)
                        End If
                        DrawMod.DrawSimplePart2(g, BitmapStore.GetBitmap(tvalue, 0), tsrec, New Rectangle(x, ty + 20, tsrec.Width, tsrec.Height))


                    End If
                    If game.Data.SFTypeObj(p).UsePeopleGraphics = 0 Then
                        'model first

                        tvalue = game.Data.SFTypeObj(p).SidewaysSpriteID
                        tsrec = New Rectangle(0, 0, BitmapStore.GetWidth(tvalue, 0), BitmapStore.Getheight(tvalue, 0))
                        DrawMod.DrawSimplePart2(g, BitmapStore.GetBitmap(tvalue, 0), tsrec, New Rectangle(x, ty + 20, 140, 80))

                        If Not (game.Data.SFTypeObj(p).Theater = 2 And game.Data.RuleVar(848) >= 1) Then
                            tvalue = game.Data.LandscapeTypeObj(tile).SidewaysSPriteID3
                            tsrec = New Rectangle(0, 0, BitmapStore.GetWidth(tvalue, 0), BitmapStore.Getheight(tvalue, 0))
                            tdrec = New Rectangle(x, ty + 20, 140, 80)
                            DrawMod.DrawSimplePart2(g, BitmapStore.GetBitmap(tvalue, 0), tsrec, tdrec)
                        End If
                    End If

                Else

                    tsrec = New Rectangle(0, 0, BitmapStore.GetWidth(tvalue, 0), BitmapStore.Getheight(tvalue, 0))
                    DrawMod.DrawSimplePart2(g, BitmapStore.GetBitmap(tvalue, 0), tsrec, New Rectangle(x, ty + 20, 140, 80))


                End If


                DrawMod.DrawBlockGradient2(g, x, ty, 140, 20, game.BradatroCol3, game.BradatroCol2)
                ' Strip fading from transparent to solid behind the count at the card's lower
                ' right.
                DrawMod.DrawBlockGradient2(g, x + 88, ty + 84, 52, 16, Color.FromArgb(0, CInt(game.BradatroCol3.R), CInt(game.BradatroCol3.G), CInt(game.BradatroCol3.B)), game.BradatroCol3)

                DrawMod.DrawFrame(OwnBitmap, BackBitmap, g, x, ty, 141, 101, -1, -1)

                ' The count is right-aligned against the card edge by measuring its width.
                s = "x " & Trim(Str(total))

                sz = g.MeasureString(s, game.BradatroFont16)

                DrawMod.DrawTextColouredBradatro(g, s, game.BradatroFont16, x + 140 - sz.Width, ty + 82, Color.White, False)

                ' The EP figure is GetUnitEP for the whole unit, drawn on each subformation whose
                ' type has EP above 0. Nonzero offence and defence modifiers get a red box on the
                ' left and a blue box on the right, with a plus sign when positive.
                If tempreal = 3 Then
                    tvalue = game.HandyFunctionsObj.GetUnitEP(unr)
                    If game.Data.SFTypeObj(game.Data.SFObj(un).Type).EP > 0 Then

                        DrawMod.DrawBlockGradient2(g, x, ty + 84, 52, 16, Color.FromArgb(0, CInt(game.BradatroCol3.R), CInt(game.BradatroCol3.G), CInt(game.BradatroCol3.B)), game.BradatroCol3)
                        DrawMod.DrawTextColouredBradatro(g, "" & Trim(Str(tvalue)) & " EP", game.BradatroFont16, x + 0, ty + 82, Color.White, False)


                    End If

                    If game.Data.SFObj(un).OffMod > 0 Then
                        s = "+" & Trim(Str(game.Data.SFObj(un).OffMod)) & "%"

                        DrawMod.DrawBlockGradient2(g, x + 5, ty + 22, 40, 16, Color.Red, Color.DarkRed)
                        DrawMod.DrawTextColouredBradatro(g, s, game.BradatroFont4, x + 5, ty + 20, Color.White, False)

                    Else
                        If game.Data.SFObj(un).OffMod < 0 Then
                            s = "" & Trim(Str(game.Data.SFObj(un).OffMod)) & "%"

                            DrawMod.DrawBlockGradient2(g, x + 5, ty + 22, 40, 16, Color.Red, Color.DarkRed)
                            DrawMod.DrawTextColouredBradatro(g, s, game.BradatroFont4, x + 5, ty + 20, Color.White, False)

                        End If
                    End If

                    If game.Data.SFObj(un).DefMod > 0 Then
                        s = "+" & Trim(Str(game.Data.SFObj(un).DefMod)) & "%"

                        DrawMod.DrawBlockGradient2(g, x + 95, ty + 22, 40, 16, Color.Blue, Color.DarkBlue)
                        DrawMod.DrawTextColouredBradatro(g, s, game.BradatroFont4, x + 95, ty + 20, Color.White, False)

                    Else
                        If game.Data.SFObj(un).DefMod < 0 Then
                            s = "" & Trim(Str(game.Data.SFObj(un).DefMod)) & "%"

                            DrawMod.DrawBlockGradient2(g, x + 95, ty + 22, 40, 16, Color.Blue, Color.DarkBlue)
                            DrawMod.DrawTextColouredBradatro(g, s, game.BradatroFont4, x + 95, ty + 20, Color.White, False)

                        End If
                    End If
                End If

                tx = UCase(tx)
                sz = g.MeasureString(tx, game.BradatroFont5)
                DrawMod.DrawTextColouredBradatro(g, tx, game.BradatroFont5, x + 122 - sz.Width, ty + 5, Color.White, False)

                ' When the people's national file name equals this path, the regime's national
                ' icon is drawn instead of the people's sprite.
                If (game.Data.PeopleObj(game.Data.SFObj(un).People).NationalFileName = "systemgraphics/trans.bmp") Then
                    t = game.Data.RegimeObj(game.Data.UnitObj(unr).Regime).NationalIconSprite
                Else
                    t = game.Data.PeopleObj(game.Data.SFObj(un).People).NationalSpriteID
                End If

                DrawMod.DrawSimple(g, BitmapStore.GetBitmap(t, 1), x + 124, ty + 3)

                'add mouseover sf stats
                tsrec = New Rectangle(x, ty, 140, 100)
                ' Mouse data 99000 plus the subformation index opens the troop detail popup with
                ' SFSelected set.
                AddMouse(tsrec, "TROOPS", "Click for detailed info on selected troops", 99000 + i)


            Next
        End If


    End Sub

    ''' <summary>
    ''' Builds four ListClass tables and paints them side by side: supply, unit stats, regime and
    ''' people, and weight and carrying capacity per move type. The body runs only for own or allied
    ''' units.
    ''' </summary>
    Public Sub DetailTab(ByVal g As Graphics)
        Dim i, x, x2, t, tx, ty, past As Integer
        Dim r As Rectangle
        Dim r2 As Rectangle
        Dim s As String

        Dim sz As SizeF
        Dim un As Integer
        Dim hiddenpart As Integer = 4
        Dim total As Integer
        Dim tsup As Integer
        Dim ftot As Single
        Dim tempex As Integer

        Dim unr As Integer
        Dim cla(3) As Coordinate
        Dim ap As Integer
        Dim mp As Integer
        Dim wp As Integer
        Dim tempexr As Single
        Dim tempreal As Integer
        Dim tempdragger, tempdragmaxer, tempdrag As Single
        Dim tempstotal As Integer


        Dim k As Integer
        Dim bb As Integer
        Dim bc As Integer
        Dim diffmt As Integer
        Dim difnr As Integer
        Dim difc As Integer


        sz = New SizeF
        x = CInt((w - 1024) / 2)
        x += 440

        unr = game.EditObj.UnitSelected
        If game.Data.UnitObj(unr).Regime = game.Data.Turn Or game.Data.Round = 0 Or Not game.Data.FOWOn Then
            tempreal = 3
        Else
            tempreal = game.HandyFunctionsObj.GetReconMinusHide(unr, game.Data.Turn).x 'new style recon
        End If


        If game.HandyFunctionsObj.IsAlliedOrSelf(game.Data.UnitObj(unr).Regime, game.Data.Turn, False) Then
            Dim hel As New ListClass
            ' HQs report supply from GetRealHQSupplyPts; other units report their own Supply
            ' field.
            If game.Data.UnitObj(unr).IsHQ Then
                s = Trim(Str(game.HandyFunctionsObj.GetRealHQSupplyPts(unr)))

            Else
                s = Trim(Str(game.Data.UnitObj(unr).Supply))

            End If
            hel.add("Supply Stock", -1, s, "", "", "", -1)
            If Not game.Data.UnitObj(unr).IsHQ Then

                ' Rounds of stock is supply divided by supply used per round, rounded to one
                ' decimal and capped at 99. For example, 100 supply at 30 per round gives 3.3.
                ' With zero use it shows >99.
                If game.HandyFunctionsObj.UnitSupplyUse(unr, False, -1) > 0 Then
                    ftot = CSng(game.Data.UnitObj(unr).Supply / game.HandyFunctionsObj.UnitSupplyUse(unr, False, -1))
                    ftot = CSng(Math.Round(CDbl(ftot), 1))

                    If ftot > 99 Then
                        ftot = 99
                    End If
                    s = (Trim(Str(ftot)))
                Else
                    s = ">99"
                End If
                hel.add("Rounds of Stock", -1, s, "", "", "", -1)
            End If


            s = (Trim(Str(game.Data.UnitObj(unr).SupplyInReq)))

            hel.add("Supply In Req", -1, s, "", "", "", -1)

            s = (Trim(Str(game.Data.UnitObj(unr).SupplyIn)))

            hel.add("Supply In", -1, s, "", "", "", -1)

            s = (Trim(Str(game.Data.UnitObj(unr).SupplyLost)))

            hel.add("Supply Lost", -1, s, "", "", "", -1)

            ' Only HQs get the outgoing supply request and delivery rows.
            If game.Data.UnitObj(unr).IsHQ Then
                s = (Trim(Str(game.Data.UnitObj(unr).SupplyReq)))
                hel.add("Supply Out Req", -1, s, "", "", "", -1)
                s = (Trim(Str(game.Data.UnitObj(unr).SupplyOut)))
                hel.add("Supply Out", -1, s, "", "", "", -1)
            End If

            Dim help As New ListSubPartClass(hel, 6, 150, -1, game, False, "", False, False, 0, True, 60, False, OwnBitmap, x, 35, True)

            DrawMod.DrawTextColouredBradatro(g, "SUPPLY STATS", game.BradatroFont3, x + 7, 10, Color.White, False)
            DrawMod.DrawSimple(g, help.Paint(), x, 35)


            hel = New ListClass
            s = Trim(Str(game.HandyFunctionsObj.GetUnitNonSeaWeight(unr, True) + game.HandyFunctionsObj.GetUnitExcessWeight(unr)))
            hel.add("Weight", -1, s, "", "", "", -1)
            s = Trim(Str(game.HandyFunctionsObj.GetUnitStackPts(unr)))
            hel.add("Stack points", -1, s, "", "", "", -1)

            ' HQ power is listed only for units that are not HQs, and its tooltip text is built
            ' from RuleVar(73).
            If Not game.Data.UnitObj(unr).IsHQ Then
                s = Trim(Str(game.HandyFunctionsObj.Gethqpow(unr, False))) & "%"
                hel.add("HQ Power", -1, s, "", "", "", -1)
                s = "HQ power stays 100% within " & Trim(Str(CInt(game.Data.RuleVar(73))))
                s += " hexes." & vbCrLf & "Beyong that range every extra hex causes -" & Trim(Str(CInt(game.Data.RuleVar(73)))) & "% HQ power."
                AddMouse(New Rectangle(x + 175, 67, 150, 16), "HQ POWER", s, -1)
            End If
            If game.Data.UnitObj(unr).Historical > -1 Then
                s = Trim(Str(game.Data.HistoricalUnitObj(game.Data.UnitObj(unr).Historical).StartSize))
                hel.add("Div Subunits", -1, s, "", "", "", -1)
            End If
            If game.Data.UnitObj(unr).IsHQ Then
                s = Trim(Str(game.HandyFunctionsObj.GetStaffNeeded(unr)))

                hel.add("Staff pts needed", -1, s, "", "", "", -1)
                s = Trim(Str(game.HandyFunctionsObj.GetStaffPoints(unr)))

                hel.add("Staff points", -1, s, "", "", "", -1)
            End If

            help = New ListSubPartClass(hel, 6, 150, -1, game, False, "", False, False, 0, True, 60, False, OwnBitmap, x + 175, 35, True)

            DrawMod.DrawTextColouredBradatro(g, "   STATS", game.BradatroFont3, x + 7 + 175, 10, Color.White, False)
            DrawMod.DrawSimple(g, help.Paint(), x + 175, 35)


            hel = New ListClass
            s = game.Data.RegimeObj(game.Data.UnitObj(unr).Regime).Name


            hel.add("Regime", -1, s, "", "", "", -1)

            s = game.Data.PeopleObj(game.HandyFunctionsObj.GetUnitPeople(unr)).Name

            hel.add("People", -1, s, "", "", "", -1)



            help = New ListSubPartClass(hel, 2, 230, -1, game, False, "", False, False, 0, True, 160, False, OwnBitmap, x + 350, 35, True)

            DrawMod.DrawTextColouredBradatro(g, "REGIME & PEOPLE", game.BradatroFont3, x + 7 + 350, 10, Color.White, False)
            DrawMod.DrawSimple(g, help.Paint(), x + 350, 35)

            Dim tarw(99) As Integer
            Dim tarcap(99) As Integer
            Dim counter As Integer

            hel = New ListClass
            hel.add("MOVETYPE", -1, "WEIGHT", "CARRY PTS", "", "", -1)


            ' Weight and carrying capacity are summed per move type index, each subformation
            ' adding its quantity times its type's value. Example: 10 of weight 3 and 5 of weight
            ' 4 on the same move type total 50. The arrays cover move types 0–99.
            For i = 0 To game.Data.UnitObj(unr).SFCount
                total = game.Data.UnitObj(unr).SFList(i)

                t = game.Data.SFObj(total).Type

                tarw(game.Data.SFTypeObj(t).MoveType) = tarw(game.Data.SFTypeObj(t).MoveType) + (game.Data.SFObj(total).Qty * game.Data.SFTypeObj(t).Weight)
                tarcap(game.Data.SFTypeObj(t).MoveType) = tarcap(game.Data.SFTypeObj(t).MoveType) + (game.Data.SFObj(total).Qty * game.Data.SFTypeObj(t).CarryCap)

            Next
            ' Only move types that carry weight are listed, named from TempString. The table shows
            ' at most four of them below the header row.
            For i = 0 To 99

                If tarw(i) > 0 Then
                    counter = counter + 1
                    hel.add(game.Data.TempString(i), -1, Trim(Str(tarw(i))), Trim(Str(tarcap(i))), "", "", -1)
                End If

            Next
            If counter > 0 Then

                If counter > 4 Then
                    counter = 4
                End If
                help = New ListSubPartClass(hel, counter + 1, 230, -1, game, False, "", False, False, 0, True, 160, False, OwnBitmap, x + 350, 115, True)

                DrawMod.DrawTextColouredBradatro(g, "MOVEMENT DETAILS", game.BradatroFont3, x + 7 + 350, 90, Color.White, False)
                DrawMod.DrawSimple(g, help.Paint(), x + 350, 115)
            End If

        End If


    End Sub

    ''' <summary>
    ''' Draws the retreat and supply-request settings, plus the intercept setting for units with air
    ''' subformations. Own units get click codes 2, 3 and 4. Allied units see the same boxes with
    ''' code 0, so they only show tooltips, and other units get nothing.
    ''' </summary>
    Public Sub StandingOrders(ByVal g As Graphics)
        Dim i As Integer
        Dim x, x2, y, t As Integer
        Dim r As Rectangle
        Dim r2 As Rectangle
        Dim s As String
        Dim sz As SizeF
        Dim un As Integer
        Dim hiddenpart As Integer = 2
        Dim i2 As Integer
        Dim temp2 As Integer

        x = CInt((w - 1024) / 2)

        i = 0
        Dim tempmyreal As Integer
        If game.EditObj.UnitSelected > -1 Then

            ' The own-regime test runs second, so it overrides the allied result.
            If game.HandyFunctionsObj.IsAlliedOrSelf(game.Data.UnitObj(game.EditObj.UnitSelected).Regime, game.Data.Turn, False) Then
                i = 2


            End If
            If game.Data.UnitObj(game.EditObj.UnitSelected).Regime = game.Data.Turn Then
                i = 1
            End If

            If i > 0 Then
                DrawMod.DrawBlockGradient2(g, x + 325, 5, 94, 21, game.BradatroCol1, game.BradatroCol2)
                DrawMod.DrawFrame(OwnBitmap, BackBitmap, g, x + 325, 5, 95, 22, -1, -1)

                ' SODefendPercent is stored as the loss level to hold, so the box shows 100 minus
                ' it: a stored 25 reads RETR = 75%.
                s = "RETR = " & Trim(Str(100 - (game.Data.UnitObj(game.EditObj.UnitSelected).SODefendPercent))) & "%"

                DrawMod.DrawTextColouredBradatro(g, s, game.BradatroFont5, x + 340, 10, Color.White, False)

                If i = 2 Then
                    temp2 = 0
                Else
                    temp2 = 2
                End If

                AddMouse(New Rectangle(x + 325, 5, 95, 22), "RETREAT PERCENTAGE", "If 50% unit is ordered to retreat if its losses reach 50%." & vbCrLf & "If 100% unit is ordered to fight to last man." & vbCrLf & "If 25% then unit retreats if losses reach 25%", temp2)

                DrawMod.DrawBlockGradient2(g, x + 325, 30, 94, 21, game.BradatroCol1, game.BradatroCol2)
                DrawMod.DrawFrame(OwnBitmap, BackBitmap, g, x + 325, 30, 95, 22, -1, -1)

                s = "SUPL = " & Trim(Str(game.Data.UnitObj(game.EditObj.UnitSelected).SOSupReqPercent)) & "%"

                DrawMod.DrawTextColouredBradatro(g, s, game.BradatroFont5, x + 340, 35, Color.White, False)

                If i = 2 Then
                    temp2 = 0
                Else
                    temp2 = 3

                End If

                AddMouse(New Rectangle(x + 325, 30, 95, 22), "SUPPLY REQUEST PERCENTAGE", "If 100% unit will ask all that it optimally needs." & vbCrLf & "If 50% only half of that." & vbCrLf & "At 50% the unit will not recover readiness.", temp2)

                If game.HandyFunctionsObj.HasUnitAirSF(game.EditObj.UnitSelected, False, False, False) Then

                    DrawMod.DrawBlockGradient2(g, x + 325, 55, 94, 21, game.BradatroCol1, game.BradatroCol2)
                    DrawMod.DrawFrame(OwnBitmap, BackBitmap, g, x + 325, 55, 95, 22, -1, -1)

                    s = "INTC = " & Trim(Str(game.Data.UnitObj(game.EditObj.UnitSelected).SOInterceptRdnStop)) & "%"
                    ' A stop value of 100 is shown as DONT INTC.
                    If game.Data.UnitObj(game.EditObj.UnitSelected).SOInterceptRdnStop = 100 Then
                        s = "DONT INTC"
                    End If

                    DrawMod.DrawTextColouredBradatro(g, s, game.BradatroFont5, x + 340, 60, Color.White, False)
                    If i = 2 Then
                        temp2 = 0
                    Else
                        temp2 = 4
                    End If

                    AddMouse(New Rectangle(x + 325, 55, 95, 22), "INTERCEPT PERCENTAGE", "If 75% unit will only intercept if at >75 readiness pts." & vbCrLf & "If 50% it will intercept if >50 readiness pts.", temp2)

                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Shows the units on the selected hex that the current regime can see, in the lower-left box,
    ''' eight per row.
    ''' </summary>
    Public Sub OtherUnits(ByVal g As Graphics)
        Dim i, i2, x, y, t, c, x2, p As Integer
        Dim lpic, ligne As Integer
        Dim r As Rectangle
        Dim r2 As Rectangle
        Dim s As String
        Dim sz As SizeF
        Dim un As Integer
        Dim hiddenpart As Integer = 2
        Dim tstring As String
        Dim c2 As Integer

        x = CInt((w - 1024) / 2)

        t = 0

        Dim tempmyreal As Integer
        If game.EditObj.UnitSelected > -1 Then
            y = game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).LandscapeType
            lpic = game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).SpriteNr
            ligne = -1
            c = game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).UnitCounter
            ' Only list entries 0–15 are examined, both when counting and when drawing.
            If c > 15 Then c = 15
            For i2 = 0 To c
                p = game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).UnitList(i2)
                If game.HandyFunctionsObj.CanWeSeeUnit(p, game.Data.Turn) > 0 Then
                    ligne += 1
                End If

            Next

            If y > -1 And lpic > -1 And ligne > -1 Then

                DrawMod.DrawLeather(g, x + 20, 110, 410, 110)
                DrawMod.DrawBlockGradient2(g, x + 20, 110, 399, 99, game.BradatroCol1, game.BradatroCol2)
                DrawMod.DrawFrame(OwnBitmap, BackBitmap, g, x + 20, 110, 400, 100, -1, -1)
                c2 = ligne
                ligne = -1
                c = game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).UnitCounter
                If c > 15 Then c = 15
                For i2 = 0 To c
                    p = game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).UnitList(i2)
                    If game.HandyFunctionsObj.CanWeSeeUnit(p, game.Data.Turn) > 0 Then
                        ligne += 1

                        If ligne <= 7 Then
                            x2 = x + 30 + ligne * 48
                            y = 115
                        Else
                            x2 = x + 30 + (ligne - 8) * 48
                            y = 160
                        End If

                        Dim hel3 As Boolean = False
                        If game.EditObj.UnitSelected = p Then
                            hel3 = True
                        End If

                        game.CustomBitmapObj.DrawUnit(p, hel3, g, x2, y, True, -1, -1, -1, False)
                        If game.EditObj.UnitSelected = p Then
                            ' Unlike the combat tab, the viewed unit keeps mouse data 1000 plus
                            ' its number, so clicking it centres the map on it again.
                            AddMouse(New Rectangle(x2, y, 37, 37), "SELECTED UNIT", "You are currently viewing this unit.", 1000 + p)
                        Else
                            AddMouse(New Rectangle(x2, y, 37, 37), "OTHER UNIT", "Click for details.", 1000 + p)
                        End If
                    End If


                Next

            End If
        End If

    End Sub

    ''' <summary>
    ''' Draws the header box: move-type logo, unit name, HQ name, the unit counter, and a row of
    ''' seven stats. The stats are action points, supply use, integrity, readiness, experience,
    ''' morale and entrenchment. Below recon level 2 the values become ?. At level 2 the first three
    ''' are ? and the last four are randomly distorted like troop counts.
    ''' </summary>
    Public Sub DrawUnitInfo(ByVal g As Graphics, ByVal unr As Integer)
        Dim past As Integer
        Dim r As Coordinate
        Dim r2 As Rectangle
        Dim s As String

        Dim sz As SizeF
        Dim hiddenpart As Integer = 1
        Dim tsum As Integer
        Dim x As Integer
        Dim y As Integer
        Dim v, v2, v3 As Integer
        Dim x2 As Integer
        Dim tempex As Integer
        Dim tempap As Integer
        Dim tempsup As Integer
        Dim tempxp As Integer
        Dim templl As Integer
        Dim tempmo As Integer
        Dim tempen As Integer
        Dim tempstr As Integer


        Dim tempdragger, tempdragmaxer, tempdrag As Single
        Dim mo2, max As Integer
        Dim ap2, ap3, deplopered As Integer
        Dim airse As Integer
        Dim tempreal As Integer
        Dim tempcoord As Coordinate

        'Unit tab : move type, unit image, unit name, unit hq,  if hq allow move to it
        'allow color change


        sz = New SizeF

        x = CInt((w - 1024) / 2)

        If game.Data.UnitObj(unr).Regime = game.Data.Turn Or game.Data.Round = 0 Or Not game.Data.FOWOn Then
            tempcoord.x = 3
        Else
            tempcoord = game.HandyFunctionsObj.GetReconMinusHide(unr, game.Data.Turn) 'new style recon
        End If

        DrawMod.DrawBlockGradient2(g, x + 20 * 1, 5, 299, 99, game.BradatroCol1, game.BradatroCol2)

        DrawMod.DrawFrame(OwnBitmap, BackBitmap, g, x + 20, 5, 300, 100, -1, -1)
        'add tool tip move type with explanation
        r = game.HandyFunctionsObj.GetMoveTypeLogo(unr, tempcoord, True)
        tempreal = tempcoord.x
        tempex = tempcoord.y
        ' r.X is the logo sprite and r.Y the subformation that sets the move type; that
        ' subformation's own MoveType wins over its type's. A sprite without a subformation is the
        ' supply-dump case, and no sprite means the move type is unknown.
        If r.X > -1 And r.Y > -1 Then
            DrawMod.DrawSimple(g, BitmapStore.GetBitmap(r.X, 0), x + 25, 18)
            If game.Data.SFObj(r.Y).MoveType > -1 Then
                s = game.Data.TempString(game.Data.SFObj(r.Y).MoveType)
            Else
                s = game.Data.TempString(game.Data.SFTypeObj(game.Data.SFObj(r.Y).Type).MoveType)
            End If

            AddMouse(New Rectangle(x + 25, 10, 37, 37), "MOVE TYPE", "This unit normally moves as movetype:" & vbCrLf & s, 0)
        Else
            If r.X > -1 Then
                DrawMod.DrawSimple(g, BitmapStore.GetBitmap(r.X, 0), x + 25, 18)
                'sup dump move type
                AddMouse(New Rectangle(x + 25, 10, 37, 37), "SUPPLY DUMP MOVE TYPE", "This unit is overstacked with supply." & vbCrLf & "It moves with supplydump speed.", 0)
            Else
                DrawMod.DrawTextColouredBradatro(g, "?", game.BradatroFont8, x + 42, 23, Color.White, False)

                AddMouse(New Rectangle(x + 25, 10, 37, 37), "MOVE TYPE UNKNOWN", "We got not enough recon on this unit" & vbCrLf & "and thus cannot determine its move type.", 0)

            End If
        End If


        s = game.Data.UnitObj(unr).Name
        If tempreal < 2 Then
            s = "?"
        End If
        s = UCase(s)
        Dim sx As Integer
        sz = g.MeasureString(s, game.BradatroFont8b)

        sx = 0
        ' The name loses one character at a time until it fits in 230 pixels, then gets an
        ' ellipsis.
        Do While sz.Width > 230
            sx = 1
            s = Left(s, Len(s) - 1)

            sz = g.MeasureString(s, game.BradatroFont8b)
        Loop
        If sx = 1 Then
            s = s & "..."
        End If
        DrawMod.DrawTextColouredBradatro(g, s, game.BradatroFont8b, x + 70, 10, Color.White, False)

        If game.Data.UnitObj(unr).HQ > -1 Then
            s = "HQ: " & game.Data.UnitObj(game.Data.UnitObj(unr).HQ).Name
            If tempreal < 2 Then
                s = "HQ: ?"
            End If

        Else
            s = "(has no HQ)"
            If tempreal < 2 Then
                s = "HQ: ?"
            End If

        End If
        s = UCase(s)
        DrawMod.DrawTextColouredBradatro(g, s, game.BradatroFont13, x + 70, 30, Color.White, False)

        sz = g.MeasureString(s, game.BradatroFont13)
        ' VB evaluates And before Or. The HQ link is therefore added for an own or allied unit
        ' that has an HQ, or for any unit in round 0. Mouse data 1 jumps to the HQ.
        If game.Data.UnitObj(unr).HQ > -1 And game.HandyFunctionsObj.IsAlliedOrSelf(game.Data.UnitObj(game.EditObj.UnitSelected).Regime, game.Data.Turn, False) Or game.Data.Round = 0 Then
            AddMouse(New Rectangle(x + 70, 30, sz.Width, 15), "HQ", "Click to jump to its map location.", 1)

        End If

        game.CustomBitmapObj.DrawUnit(unr, True, g, x + 25, 57, True, -1, -1, -1, False)
        ' Only an own HQ gets mouse data 5, which opens the colour picker; other counters get
        ' tooltips only.
        If game.Data.UnitObj(unr).IsHQ Then
            If game.Data.UnitObj(unr).IsHQ And game.Data.UnitObj(unr).Regime = game.Data.Turn Then
                'add color change
                AddMouse(New Rectangle(x + 25, 57, 38, 38), "HQ COLOR", "Click to change color of HQ", 5)
            Else
                AddMouse(New Rectangle(x + 25, 57, 38, 38), "HQ COLOR", "You can only change the color of your own HQ units.", -1)
            End If
        Else
            AddMouse(New Rectangle(x + 25, 57, 38, 38), "", "You can only change the color of HQs.", -1)

        End If

        'draw extra thin line to show width
        v = 72
        v2 = x + 72 - 35 + 4

        'solid line on top
        DrawMod.DrawBlock(g, x + v, 50, 247, 2, game.BradatroCol3.R, game.BradatroCol3.G, game.BradatroCol3.B, 255)

        ' Vertical dividers every 35 pixels, from x + 72 to x + 282, mark seven columns. Each
        ' value is centred at x + 72 + 35k + 18, and each icon starts 4 pixels into its column.
        Do While v < 300
            DrawMod.DrawBlockGradient2(g, x + v, 51, 2, 51, game.BradatroCol3, game.BradatroCol2)
            v += 35
        Loop

        s = Trim(Str(game.HandyFunctionsObj.GetLowestAp(unr, False)))
        If tempreal = 2 Then
            s = "?"
        End If
        If tempreal < 2 Then
            s = "?"
        End If

        sz = g.MeasureString(s, game.BradatroFont8b)
        v = x + 72 + 0 + 18 - sz.Width / 2
        DrawMod.DrawTextColouredBradatro(g, s, game.BradatroFont8b, v, 78, Color.White, False)

        v2 += 35
        DrawMod.DrawSimple(g, BitmapStore.GetBitmap(game.ICONAP1, 0), v2, 54)

        AddMouse(New Rectangle(v2 - 4, 50, 35, 50), "ACTION POINTS", "Neccessary for movement and combat.", 0)


        s = Trim(Str(game.Data.UnitObj(unr).SupplyConsume))
        If tempreal = 2 Then
            s = "?"
        End If
        If tempreal < 2 Then
            s = "?"
        End If

        sz = g.MeasureString(s, game.BradatroFont8b)
        v = x + 72 + 35 + 18 - sz.Width / 2
        DrawMod.DrawTextColouredBradatro(g, s, game.BradatroFont8b, v, 78, Color.White, False)

        v2 += 35
        DrawMod.DrawSimple(g, BitmapStore.GetBitmap(game.ICONSU1, 0), v2, 54)
        AddMouse(New Rectangle(v2 - 4, 50, 35, 50), "SUPPLY CONSUMPTION", "Percentage of supply consumed for optimal functioning.", 0)

        v3 = game.HandyFunctionsObj.GetBreakPercent(unr)


        mo2 = game.HandyFunctionsObj.GetPowerPtsAbsolute(unr, True, True)

        x2 = CInt(game.Data.RuleVar(307))
        max = game.Data.UnitObj(unr).StartPower
        deplopered = CInt(max * (v3 / 100))

        ' Integrity is current power over starting power as a percentage, capped at 100. For
        ' example, 450 of 600 shows 75, and no starting power shows 100. GetBreakPercent gives the
        ' break threshold quoted in the tooltip.
        If max = 0 Then
            s = "100"
        Else
            s = Math.Min(100, CInt((mo2 / max) * 100))
        End If

        If tempreal = 2 Then
            s = "?"
        End If
        If tempreal < 2 Then
            s = "?"
        End If
        sz = g.MeasureString(s, game.BradatroFont8b)
        v = x + 72 + 70 + 18 - sz.Width / 2
        DrawMod.DrawTextColouredBradatro(g, s, game.BradatroFont8b, v, 78, Color.White, False)


        v2 += 35
        DrawMod.DrawSimple(g, BitmapStore.GetBitmap(game.ICONIN1, 0), v2, 54)
        AddMouse(New Rectangle(v2 - 4, 50, 35, 50), "INTEGRITY", "If unit drops below " & Trim(Str(v3)) & "%" & vbCrLf & "it can break.", 0)


        ' Readiness, experience and morale use the same random factor as the troop counts and are
        ' clamped to 0–100; entrenchment is clamped to 0–999. These values use Str without Trim,
        ' so a non-negative value keeps its leading space in the measured width.
        v = game.HandyFunctionsObj.GetAverageRdn(unr)
        If tempreal = 2 Then
            game.HandyFunctionsObj.RandomizeForUnit(unr, v)
            tempdragger = tempex / (game.Data.RuleVar(56) - game.Data.RuleVar(55))
            tempdragmaxer = (1 - tempdragger) * 2
            tempdrag = (Rnd() * tempdragmaxer) + tempdragger
            v = Int(v * tempdrag)
            If v < 0 Then v = 0
            If v > 100 Then v = 100
        End If
        s = Str(v)
        If tempreal < 2 Then
            s = "?"
        End If
        sz = g.MeasureString(s, game.BradatroFont8b)
        v = x + 72 + 105 + 18 - sz.Width / 2
        DrawMod.DrawTextColouredBradatro(g, s, game.BradatroFont8b, v, 78, Color.White, False)


        v2 += 35
        DrawMod.DrawSimple(g, BitmapStore.GetBitmap(game.ICONRD1, 0), v2, 54)
        AddMouse(New Rectangle(v2 - 4, 50, 35, 50), "READINESS", "Vital for offensive combat.", 0)


        v = game.HandyFunctionsObj.GetAverageXp(unr)
        If tempreal = 2 Then
            game.HandyFunctionsObj.RandomizeForUnit(unr, v)
            tempdragger = tempex / (game.Data.RuleVar(56) - game.Data.RuleVar(55))
            tempdragmaxer = (1 - tempdragger) * 2
            tempdrag = (Rnd() * tempdragmaxer) + tempdragger
            v = Int(v * tempdrag)
            If v < 0 Then v = 0
            If v > 100 Then v = 100
        End If
        s = Str(v)
        If tempreal < 2 Then
            s = "?"
        End If
        sz = g.MeasureString(s, game.BradatroFont8b)
        v = x + 72 + 140 + 18 - sz.Width / 2
        DrawMod.DrawTextColouredBradatro(g, s, game.BradatroFont8b, v, 78, Color.White, False)

        v2 += 35
        DrawMod.DrawSimple(g, BitmapStore.GetBitmap(game.ICONEX1, 0), v2, 54)
        AddMouse(New Rectangle(v2 - 4, 50, 35, 50), "EXPERIENCE", "Improves combat stats.", 0)


        v = game.HandyFunctionsObj.GetAverageMor(unr)
        If tempreal = 2 Then
            game.HandyFunctionsObj.RandomizeForUnit(unr, v)
            tempdragger = tempex / (game.Data.RuleVar(56) - game.Data.RuleVar(55))
            tempdragmaxer = (1 - tempdragger) * 2
            tempdrag = (Rnd() * tempdragmaxer) + tempdragger
            v = Int(v * tempdrag)
            If v < 0 Then v = 0
            If v > 100 Then v = 100
        End If
        s = Str(v)
        If tempreal < 2 Then
            s = "?"
        End If
        sz = g.MeasureString(s, game.BradatroFont8b)
        v = x + 72 + 175 + 18 - sz.Width / 2
        DrawMod.DrawTextColouredBradatro(g, s, game.BradatroFont8b, v, 78, Color.White, False)

        v2 += 35
        DrawMod.DrawSimple(g, BitmapStore.GetBitmap(game.ICONMO1, 0), v2, 54)
        AddMouse(New Rectangle(v2 - 4, 50, 35, 50), "MORALE", "High morale reduces chance on" & vbCrLf & "unit panicking.", 0)


        v = game.HandyFunctionsObj.GetAverageEntrench(unr)
        If tempreal = 2 Then
            game.HandyFunctionsObj.RandomizeForUnit(unr, v)
            tempdragger = tempex / (game.Data.RuleVar(56) - game.Data.RuleVar(55))
            tempdragmaxer = (1 - tempdragger) * 2
            tempdrag = (Rnd() * tempdragmaxer) + tempdragger
            v = Int(v * tempdrag)
            If v < 0 Then v = 0
            If v > 999 Then v = 999
        End If
        s = Str(v)
        If tempreal < 2 Then
            s = "?"
        End If
        sz = g.MeasureString(s, game.BradatroFont8b)
        v = x + 72 + 210 + 18 - sz.Width / 2
        DrawMod.DrawTextColouredBradatro(g, s, game.BradatroFont8b, v, 78, Color.White, False)

        v2 += 35
        DrawMod.DrawSimple(g, BitmapStore.GetBitmap(game.ICONEN1, 0), v2, 54)
        AddMouse(New Rectangle(v2 - 4, 50, 35, 50), "ENTRENCHMENT", "Improves defensive combat stats.", 0)


    End Sub

    ''' <summary>
    ''' Called through EditObj.MyDelegate when a popup closes. It clears the pending hand card and
    ''' drops a hand-card selection whose index is now past the end of the hand, then redraws.
    ''' Example: cardsel 504 is dropped once the hand has shrunk to counter 3.
    ''' </summary>
    Public Sub PopUpRefresh()
        game.EditObj.HandCard = -1
        If game.EditObj.UnitSelected > -1 AndAlso cardsel >= 500 And cardsel < 700 Then
            If game.Data.HistoricalUnitObj(game.Data.UnitObj(game.EditObj.UnitSelected).Historical).HandCardCounter < cardsel - 500 Then
                cardsel = -1
            End If
        End If

        DoRefresh()
    End Sub

    ''' <summary>
    ''' Sub-part buttons with a description take priority. Otherwise the first mouse region
    ''' containing the point sets the tip title and text. TipButton is set only for regions with
    ''' positive data, the clickable ones. Edges are excluded because the tests use strict
    ''' comparisons.
    ''' </summary>
    Public Overrides Sub HandleToolTip(ByVal x As Integer, ByVal y As Integer)

        Dim t, t2 As Integer

        If SubPartCounter > -1 Then
            For t = 0 To SubPartCounter
                If x > SubPartX(t) And x < SubPartX(t) + SubPartW(t) Then
                    If y > SubPartY(t) And y < SubPartY(t) + SubPartH(t) Then
                        If SubPartList(t).Descript > "" Then
                            game.EditObj.TipButton = True
                            game.EditObj.TipTitle = ""
                            game.EditObj.TipText = SubPartList(t).Descript

                            Return
                        End If
                    End If
                End If
            Next
        End If

        For t = 0 To MouseCounter
            If x > MouseRect(t).X And x < MouseRect(t).X + MouseRect(t).Width Then
                If y > MouseRect(t).Y And y < MouseRect(t).Y + MouseRect(t).Height Then
                    If MouseData(t) > 0 Then
                        game.EditObj.TipButton = True
                    End If
                    game.EditObj.TipTitle = MouseTitle(t)
                    game.EditObj.TipText = MouseText(t)


                    Return
                End If
            End If
        Next

    End Sub

    ''' <summary>
    ''' Checks the mouse regions in order and acts on the first clickable one hit, then the sub-part
    ''' buttons. A handled click returns a WindowReturnClass with the flag set and any commands for
    ''' the caller. An unhandled click returns with the flag false.
    ''' </summary>
    Public Overrides Function HandleMouseClick(ByVal x As Integer, ByVal y As Integer, ByVal b As Integer) As WindowReturnClass

        Dim t, i As Integer
        Dim unr As Integer
        Dim tempreturn As New WindowReturnClass
        Dim past As Integer
        Dim locselect As Integer

        ' Clicks are ignored while a battle timer is running.
        If game.EditObj.BattleTimerActive Then
            Return tempreturn
        End If

        For i = 0 To MouseCounter
            If MouseData(i) > 0 Then
                If x > MouseRect(i).X And x < MouseRect(i).X + MouseRect(i).Width Then
                    If y > MouseRect(i).Y And y < MouseRect(i).Y + MouseRect(i).Height Then

                        ' Ranges are tested from the top down. Troop details come first, because
                        ' the unit-selection test (1000 and above) would also catch 99000 codes.
                        If MouseData(i) >= 99000 Then
                            game.EditObj.SFSelected = MouseData(i) - 99000
                            DrawMod.TGame.EditObj.PopupValue = 6
                            tempreturn.AddCommand(5, 10)

                            ' The delegate makes the popup call PopUpRefresh when it closes, so
                            ' this panel redraws with current data.
                            game.EditObj.MyDelegate = New EditClass.AfterPopUpRefresh(AddressOf PopUpRefresh)
                            tempreturn.SetFlag(True)

                            Return tempreturn


                        End If
                        ' Selecting a unit resets the temporary coordinate list, centres the map
                        ' on the unit and redraws.
                        If MouseData(i) >= 1000 Then
                            unr = MouseData(i) - 1000
                            If unr > -1 Then
                                game.EditObj.UnitSelected = unr
                                game.EditObj.TempCoordList = New CoordList
                                game.HandyFunctionsObj.CenterOnXY(game.Data.UnitObj(game.EditObj.UnitSelected).X, game.Data.UnitObj(game.EditObj.UnitSelected).Y)
                                tempreturn.AddCommand(4, 12)
                                tempreturn.AddCommand(4, 67)
                                tempreturn.AddCommand(4, 68)
                                tempreturn.AddCommand(4, 9)
                                DoRefresh()
                                tempreturn.SetFlag(True)
                                Return tempreturn
                            End If
                        Else
                            ' An enlarged hand card sends 900 plus its hand index, which opens
                            ' popup 2 for that card.
                            If MouseData(i) >= 900 And MouseData(i) < 999 Then
                                game.EditObj.PopupValue = 2
                                past = game.Data.UnitObj(game.EditObj.UnitSelected).Historical

                                game.EditObj.HandCard = game.Data.HistoricalUnitObj(past).HandCard(MouseData(i) - 900)
                                tempreturn.AddCommand(5, 10)

                                game.EditObj.MyDelegate = New EditClass.AfterPopUpRefresh(AddressOf PopUpRefresh)
                                tempreturn.SetFlag(True)

                                Return tempreturn

                            Else
                                ' 700–899 selects a deck card and 500–699 a hand card for
                                ' enlarging; only cardsel changes before the redraw.
                                If MouseData(i) >= 700 And MouseData(i) < 900 Then

                                    cardsel = MouseData(i)
                                    dostuff()
                                    tempreturn.SetFlag(True)
                                    Return tempreturn

                                Else
                                    If MouseData(i) >= 500 And MouseData(i) < 700 Then

                                        'make zoomed and active
                                        cardsel = MouseData(i)

                                        dostuff()
                                        tempreturn.SetFlag(True)
                                        Return tempreturn
                                    Else
                                        ' Portrait or description: popup 4 opens with HandCard set
                                        ' to 0.
                                        If MouseData(i) = 50 Then
                                            game.EditObj.PopupValue = 4
                                            game.EditObj.HandCard = 0

                                            tempreturn.AddCommand(5, 10)
                                            game.EditObj.MyDelegate = New EditClass.AfterPopUpRefresh(AddressOf PopUpRefresh)
                                            tempreturn.SetFlag(True)

                                            Return tempreturn


                                        End If
                                    End If
                                End If
                            End If
                        End If


                        ' Codes 1–5 are reached only when none of the range tests above returned.
                        Select Case MouseData(i)
                            Case 1 'jump to HQ
                                If game.HandyFunctionsObj.IsAlliedOrSelf(game.Data.UnitObj(game.EditObj.UnitSelected).Regime, game.Data.Turn, False) Or game.Data.Round = 0 Then
                                    unr = game.Data.UnitObj(game.EditObj.UnitSelected).HQ
                                    ' Acts only when no order is in progress (OrderType 0). An HQ
                                    ' whose X is -1 is located through the unit in its OnBoard
                                    ' field.
                                    If unr > -1 And game.EditObj.OrderType = 0 Then
                                        If game.Data.UnitObj(unr).X > -1 Then
                                            game.SelectX = game.Data.UnitObj(unr).X
                                            game.SelectY = game.Data.UnitObj(unr).Y
                                        Else
                                            game.SelectX = game.Data.UnitObj(game.Data.UnitObj(unr).OnBoard).X
                                            game.SelectY = game.Data.UnitObj(game.Data.UnitObj(unr).OnBoard).Y

                                        End If
                                        game.EditObj.UnitSelected = unr

                                        game.HandyFunctionsObj.SetcornerXY2()
                                        game.EditObj.TempCoordList = New CoordList
                                        tempreturn.AddCommand(4, 12)
                                        tempreturn.AddCommand(4, 67)
                                        tempreturn.AddCommand(4, 68)
                                        tempreturn.AddCommand(4, 9)
                                        DoRefresh()
                                        tempreturn.SetFlag(True)
                                        Return tempreturn

                                    End If
                                End If

                            ' The retreat level cycles 0, 25, 50, 75 and back to 0, and any other
                            ' value resets to 0; the box shows 100, 75, 50, 25. The new value goes
                            ' to every unit of the current regime that shares the selected unit's
                            ' Historical value, or to the selected unit alone when it has none.
                            Case 2 'set retreat status
                                For t = 0 To game.Data.UnitCounter
                                    If (t = game.EditObj.UnitSelected Or (game.Data.UnitObj(t).Historical > -1 And game.Data.UnitObj(t).Historical = game.Data.UnitObj(game.EditObj.UnitSelected).Historical)) And game.Data.UnitObj(t).Regime = game.Data.Turn Then

                                        If game.Data.UnitObj(t).SODefendPercent = 0 Then
                                            game.Data.UnitObj(t).SODefendPercent = 25

                                        Else

                                            If game.Data.UnitObj(t).SODefendPercent = 25 Then
                                                game.Data.UnitObj(t).SODefendPercent = 50
                                            Else
                                                If game.Data.UnitObj(t).SODefendPercent = 50 Then
                                                    game.Data.UnitObj(t).SODefendPercent = 75
                                                Else
                                                    game.Data.UnitObj(t).SODefendPercent = 0
                                                End If
                                            End If
                                        End If
                                    End If
                                Next

                                dostuff()
                                tempreturn.SetFlag(True)
                                Return tempreturn

                            ' The supply request cycles 50, 75, 100 and back to 50, and other
                            ' values go to 50. An HQ changes alone. Any other unit changes
                            ' together with every own unit sharing its Historical value, or
                            ' alone when it has none.
                            Case 3 'supply request percent
                                If game.Data.UnitObj(game.EditObj.UnitSelected).IsHQ Then
                                    If game.Data.UnitObj(game.EditObj.UnitSelected).SOSupReqPercent = 50 Then
                                        game.Data.UnitObj(game.EditObj.UnitSelected).SOSupReqPercent = 75

                                    Else

                                        If game.Data.UnitObj(game.EditObj.UnitSelected).SOSupReqPercent = 75 Then
                                            game.Data.UnitObj(game.EditObj.UnitSelected).SOSupReqPercent = 100
                                        Else
                                            game.Data.UnitObj(game.EditObj.UnitSelected).SOSupReqPercent = 50

                                        End If
                                    End If
                                Else

                                    For t = 0 To game.Data.UnitCounter
                                        If (t = game.EditObj.UnitSelected Or (game.Data.UnitObj(t).Historical > -1 And game.Data.UnitObj(t).Historical = game.Data.UnitObj(game.EditObj.UnitSelected).Historical)) And game.Data.UnitObj(t).Regime = game.Data.Turn Then

                                            If game.Data.UnitObj(t).SOSupReqPercent = 50 Then
                                                game.Data.UnitObj(t).SOSupReqPercent = 75
                                            Else

                                                If game.Data.UnitObj(t).SOSupReqPercent = 75 Then
                                                    game.Data.UnitObj(t).SOSupReqPercent = 100
                                                Else
                                                    game.Data.UnitObj(t).SOSupReqPercent = 50
                                                End If
                                            End If
                                        End If
                                    Next
                                End If
                                dostuff()
                                tempreturn.SetFlag(True)
                                Return tempreturn

                            ' The intercept stop cycles 75, 50, 25, 100 (shown as DONT INTC) and
                            ' back to 75; any other value becomes 75. This applies only to own
                            ' units or in round 0, and only to units with air subformations.
                            Case 4 'intercept status
                                If game.Data.Round = 0 Or game.Data.Turn = game.Data.UnitObj(game.EditObj.UnitSelected).Regime Then
                                    If game.HandyFunctionsObj.HasUnitAirSF(game.EditObj.UnitSelected, False, False, False) Then
                                        If game.Data.UnitObj(game.EditObj.UnitSelected).SOInterceptRdnStop = 25 Then
                                            game.Data.UnitObj(game.EditObj.UnitSelected).SOInterceptRdnStop = 100

                                        Else
                                            If game.Data.UnitObj(game.EditObj.UnitSelected).SOInterceptRdnStop = 50 Then
                                                game.Data.UnitObj(game.EditObj.UnitSelected).SOInterceptRdnStop = 25
                                            Else
                                                If game.Data.UnitObj(game.EditObj.UnitSelected).SOInterceptRdnStop = 75 Then
                                                    game.Data.UnitObj(game.EditObj.UnitSelected).SOInterceptRdnStop = 50
                                                Else
                                                    game.Data.UnitObj(game.EditObj.UnitSelected).SOInterceptRdnStop = 75
                                                End If
                                            End If
                                        End If
                                        dostuff()
                                        tempreturn.SetFlag(True)
                                        Return tempreturn

                                    End If
                                End If
                            ' A standard colour dialog edits the HQ's RGB values. The redraw and
                            ' command 4,12 follow whether or not the dialog was accepted.
                            Case 5
                                If game.Data.UnitObj(game.EditObj.UnitSelected).IsHQ Then
                                    Dim colorDlg As New ColorDialog

                                    colorDlg.Color = Color.FromArgb(255, game.Data.UnitObj(game.EditObj.UnitSelected).Red, game.Data.UnitObj(game.EditObj.UnitSelected).Green, game.Data.UnitObj(game.EditObj.UnitSelected).Blue)   ' Show color picker.
                                    If colorDlg.ShowDialog() = DialogResult.OK Then
                                        game.Data.UnitObj(game.EditObj.UnitSelected).Blue = colorDlg.Color.B
                                        game.Data.UnitObj(game.EditObj.UnitSelected).Green = colorDlg.Color.G
                                        game.Data.UnitObj(game.EditObj.UnitSelected).Red = colorDlg.Color.R

                                    End If
                                    dostuff()
                                    tempreturn.AddCommand(4, 12)
                                    tempreturn.SetFlag(True)
                                    Return tempreturn
                                End If

                        End Select

                    End If


                End If

            End If
        Next
        ' Among sub-part hits, only the live play button acts. A hit on any other button returns
        ' at once without setting the flag.
        If SubPartCounter > -1 Then
            For t = 0 To SubPartCounter
                If x > SubPartX(t) And x < SubPartX(t) + SubPartW(t) Then
                    If y > SubPartY(t) And y < SubPartY(t) + SubPartH(t) Then


                        Select Case SubPartID(t)
                            Case playcardid

                                ' The card played is the hand card at cardsel - 500; the live
                                ' button is only created for a hand card.
                                past = game.Data.UnitObj(game.EditObj.UnitSelected).Historical

                                game.EditObj.HandCard = game.Data.HistoricalUnitObj(past).HandCard(cardsel - 500)
                                Dim tempact As Integer = game.Data.HistoricalUnitObj(game.Data.UnitObj(game.EditObj.UnitSelected).Historical).HandCard(cardsel - 500)
                                ' A card with an AreaSlot needs a target area. Its pre-event runs,
                                ' the card and its area settings go into EditObj, and popup 1
                                ' takes over. A card that needs a unit selection goes to popup 3
                                ' the same way. Only cards needing neither are played directly
                                ' here.
                                If game.Data.ActionCardObj(tempact).AreaSlot > -1 Then
                                    game.ProcessingObj.PlayCardPreEvent(tempact)
                                    game.EditObj.DoCardSlot = tempact

                                    game.EditObj.AreaSlot = game.Data.ActionCardObj(tempact).AreaSlot
                                    game.EditObj.AreaValue = game.Data.ActionCardObj(tempact).AreaValue

                                    game.EditObj.PopupValue = 1
                                    game.EditObj.MyDelegate = New EditClass.AfterPopUpRefresh(AddressOf PopUpRefresh)

                                    tempreturn.AddCommand(5, 10)
                                    tempreturn.SetFlag(True)
                                    Return tempreturn
                                Else

                                    If game.Data.ActionCardObj(tempact).UnitSelect Then
                                        game.ProcessingObj.PlayCardPreEvent(tempact)

                                        game.EditObj.PopupValue = 3

                                        game.EditObj.MyDelegate = New EditClass.AfterPopUpRefresh(AddressOf PopUpRefresh)

                                        tempreturn.AddCommand(5, 10)
                                        tempreturn.SetFlag(True)
                                        Return tempreturn

                                    End If

                                End If

                                ' The message count taken before playing shows afterwards whether
                                ' the card produced messages.
                                past = game.Data.RegimeObj(game.Data.Turn).MessCounter
                                game.ProcessingObj.PlayCardByUnit(game.EditObj.UnitSelected, tempact)

                                game.EditObj.AreaX = -1
                                game.EditObj.AreaSlot = -1
                                game.EditObj.HandCard = -1
                                ' If playing the card set LoadGame, the game is loaded now under a
                                ' wait cursor. FormRef is kept across the load and put back.
                                ' Command 3,4 is returned without a redraw.
                                If Len(game.Data.LoadGame) > 0 Then 'card in card caused gameload

                                    game.FormRef.Cursor = Cursors.WaitCursor

                                    Dim tempform As Form = game.FormRef

                                    game.HandyFunctionsObj.LoadGameNow()

                                    game.FormRef = tempform
                                    game.FormRef.Cursor = Cursors.Default

                                    tempreturn.AddCommand(3, 4)
                                    Return tempreturn

                                End If

                                Dim h, p As Integer
                                Dim tworker As Integer

                                ' After a card is played, all four production slots of every
                                ' location on an own hex are checked again with CanProduceItem.
                                ' Lines that can no longer be produced are cleared along with
                                ' their remainder and percent, and their total is reported in a
                                ' message box.
                                For locselect = 0 To game.Data.LocCounter 'protect against destroying improvements due to playcard
                                    If game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.Data.LocObj(locselect).X, game.Data.LocObj(locselect).Y).Regime = game.Data.Turn Then
                                        For p = 0 To 3
                                            If game.Data.LocObj(locselect).Production(p) > -1 Then

                                                If game.HandyFunctionsObj.CanProduceItem(locselect, game.Data.Turn, game.Data.LocObj(locselect).Production(p), -1, False, True).result = False Then
                                                    tworker += 1
                                                    game.Data.LocObj(locselect).Production(p) = -1
                                                    game.Data.LocObj(locselect).ProdPointRemainder(p) = 0
                                                    game.Data.LocObj(locselect).ProdPercent(p) = 0

                                                End If
                                            End If
                                        Next
                                    End If
                                Next


                                If tworker > 0 Then
                                    MsgBox(Str(tworker) & " production lines have been cancelled due to this action card being played.", MsgBoxStyle.OkOnly, "Decisive Campaigns: The Blitzkrieg From Warsaw To Paris")

                                End If

                                'reseting some variables

                                game.CornerX = tCornerX
                                ' Camera and selection return to the snapshot from the last
                                ' dostuff pass, and the temporary coordinate list and temporary
                                ' values left by the card are reset.
                                game.CornerY = tCornerY
                                game.SelectX = tSelectX
                                game.SelectY = tSelectY
                                game.EditObj.MapSelected = tSelectMap
                                game.EditObj.TempCoordList = New CoordList  'clear out any list made by action card
                                game.HandyFunctionsObj.RedimTempValue(9999)

                                ' If the card produced messages, the message popup opens with
                                ' FromMessage set to the current message count.
                                If game.Data.RegimeObj(game.Data.Turn).MessCounter > past Then
                                    game.EditObj.PopupValue = 0
                                    game.EditObj.FromMessage = game.Data.RegimeObj(game.Data.Turn).MessCounter
                                    game.EditObj.MyDelegate = New EditClass.AfterPopUpRefresh(AddressOf PopUpRefresh)
                                    tempreturn.AddCommand(5, 10)
                                    tempreturn.SetFlag(True)
                                    Return tempreturn
                                End If
                                ' Without new messages, the panel redraws and the pending card
                                ' slot is cleared.
                                dostuff()
                                tempreturn.SetFlag(True)
                                game.EditObj.DoCardSlot = -1
                                Return tempreturn

                            Case Else
                                Return tempreturn
                        End Select
                    End If
                End If
            Next
            tempreturn.SetFlag(False)
            Return tempreturn
        End If


        tempreturn.SetFlag(False)
        Return tempreturn

    End Function

End Class
