Partial Public Class CustomBitmapClass

    ''' <summary>
    ''' Builds the counter in layers on g2, each painted over the last: a background tinted by
    ''' people, regime or historical colour, then the HQ stripe, cards and national icon, then the
    ''' unit symbol chosen by a weighted vote of its subformations, then designation and strength,
    ''' and last the supply, readiness and AI markers. With toG the layers go onto the caller's
    ''' surface at tx, ty. Without toG they go into tmpbmp2, and the mirror transform used in that
    ''' case ignores tx. OverruleHis, OverrulePower and OverruleRegime draw a historical unit's look
    ''' in place of the stored unit's state.
    ''' </summary>
    Public Function DrawUnit(ByVal nr As Integer, Optional ByVal forcehighlight As Boolean = False, Optional ByVal toG As Graphics = Nothing, Optional ByVal tx As Integer = 0, Optional ByVal ty As Integer = 0, Optional ByVal ShowAttacker As Boolean = False, Optional ByVal OverruleHis As Integer = -1, Optional ByVal OverrulePower As Integer = -1, Optional ByVal OverruleRegime As Integer = -1, Optional ByVal FullRecon As Boolean = False) As System.Drawing.Bitmap
        Dim i As Integer
        Dim j As Integer
        Dim HQ As Integer
        Dim CanMove As Boolean
        Dim Forced As Boolean
        Dim InTempList As Boolean
        Dim Regi As Integer
        Dim tmpbmp As System.Drawing.Bitmap
        Dim SFI As Integer
        Dim MaxTypei As Integer
        Dim BestGroup As Integer
        ' TypeiCount is indexed by symbol group in the first tally and by SF type id in the
        ' second, so it is resized below to cover whichever range is larger.
        Dim TypeiCount(99) As Integer
        Dim squadsize As Integer
        Dim Weight As Integer
        Dim rr, gg, bb As Single
        Dim k As Integer

        Dim FriendlyHQ As Integer
        Dim fxx, fyy As Integer

        Dim rc, gc, bc As Single
        Dim EnS As Integer

        ' nrHex carries a visibility level in x and a detail value in y. Level 3 is treated as
        ' fully seen, level 2 passes y into GetPower, and anything below 2 skips the HQ stripe,
        ' the symbol and the text blocks.
        Dim nrHex As New Coordinate
        Dim tmpstr As String
        Dim tmpstr2 As String
        Dim sz As New SizeF
        Dim tmp As Integer
        Dim tmp2 As Integer

        Dim HisR As Single
        Dim HisG As Single
        Dim HisB As Single

        ' OverrideText is the running left offset of text from tx, recomputed for each piece of
        ' text that gets centred.
        Dim OverrideText As Integer

        Dim MaxTypeInfantry As Integer = -1
        Dim MaxInfantryCount As Integer

        Dim InfantrySprite As Integer = -1
        Dim InfantryExtraSprite As Integer = -1
        Dim HisID As Integer
        Dim BriefRegi As Integer
        Dim XOffSet As Integer = 0
        Dim YOffSet As Integer = 0
        Dim RegiCol As Integer
        Dim UnitPeople As Integer
        Dim RR2 As Integer
        Dim GG2 As Integer
        Dim BB2 As Integer
        Dim ShowS As Integer
        Dim TmpBrokenSprite As Integer
        Dim PowerPercent As Integer
        Dim RectFOW As Rectangle


        ' At least 101 slots are kept, so symbol group numbers up to 100 fit even with few SF
        ' types; above that the array holds SFTypeCounter + 1 slots. ReDim also starts every count
        ' at zero.
        If game.data.SFTypeCounter < 101 = True Then
            ReDim TypeiCount(100)
        Else
            ReDim TypeiCount(game.data.SFTypeCounter)
        End If


        ' With rule 344 off, a HideUnit of 2 is lowered to 1 on the shared edit object. This call
        ' therefore changes that setting for all later code, and the historical-counter branches
        ' keyed on HideUnit 2 cannot run.
        If game.data.rulevar(344) = 0 Then
            If game.editObj.HideUnit = 2 Then
                game.editObj.HideUnit = 1
            End If
        End If
        ' Every later draw call in this method targets g2. Drawing into tmpbmp2 starts from a
        ' fully transparent clear, so a previously drawn counter does not show through.
        If Microsoft.VisualBasic.IsNothing(toG) = False Then
            g2 = toG
        Else
            g2 = Graphics.FromImage(tmpbmp2)
            g2.Clear(Color.FromArgb(0, 0, 0, 0))
        End If




        ' With fog of war off, every unit is drawn as fully reconnoitred, which forces nrHex to
        ' level 3 below.
        If game.Data.FOWOn = False Then
            FullRecon = True
        End If


        ' OverruleHis of -1 is the normal case of drawing the stored unit nr. Any other value
        ' skips the unit's own visibility, movement and highlight state and draws only the
        ' overrule regime's plain counter as background.
        If OverruleHis = -1 Then

            ' Own units, the setup round (Round below 1) and fog-off games are always fully
            ' visible. Other units get their level from GetReconMinusHide as seen by the side
            ' whose turn it is.
            If game.Data.UnitObj(nr).Regime = game.Data.Turn Or game.Data.Round < 1 Or game.Data.FOWOn = False Then
                nrHex.x = 3
            Else
                nrHex = game.HandyFunctionsObj.GetReconMinusHide(nr, game.Data.Turn)
            End If
            If FullRecon = True Then
                nrHex.x = 3
                nrHex.y = 0
            End If



            ' An HQ colours its own stripe. Any other unit takes the stripe from its HQ, which may
            ' be -1, and then no stripe is drawn.
            If game.Data.UnitObj(nr).IsHQ = True Then
                HQ = nr
            Else
                HQ = game.Data.UnitObj(nr).HQ
            End If

            ' Only the side to move, during play, can be greyed as unable to move. An own unit off
            ' the map (X of -1) counts as unable; every other unit counts as able, so it is never
            ' dimmed for movement.
            If game.Data.UnitObj(nr).Regime = game.Data.Turn And game.Data.Round > 0 Then
                If game.Data.UnitObj(nr).X > -1 Then
                    CanMove = game.HandyFunctionsObj.CanUnitMove2(nr)
                Else
                    CanMove = False
                End If
            Else
                CanMove = True
            End If

            ' Forced selects the highlighted background. For order types 2, 11, 12, 13, 14 and 15,
            ' being in TempUnitList only marks the unit for the attacker frame drawn with
            ' ShowAttacker and does not highlight. For types 9 and 19 both the acting unit and the
            ' target highlight; for 3 and 33 only the acting unit does.
            Forced = False
            If game.EditObj.OrderType = 2 Then
                If game.EditObj.TempUnitList.CheckIfPresent(nr) = True Then
                    Forced = False
                    InTempList = True
                End If
            End If
            If game.EditObj.OrderType = 12 Then
                If game.EditObj.TempUnitList.CheckIfPresent(nr) = True Then
                    Forced = False
                    InTempList = True
                End If
            End If
            If game.EditObj.OrderType = 11 Then
                If game.EditObj.TempUnitList.CheckIfPresent(nr) = True Then
                    Forced = False
                    InTempList = True
                End If
            End If
            If game.EditObj.OrderType = 13 Then
                If game.EditObj.TempUnitList.CheckIfPresent(nr) = True Then
                    Forced = False
                    InTempList = True
                End If
            End If
            If game.EditObj.OrderType = 14 Then
                If game.EditObj.TempUnitList.CheckIfPresent(nr) = True Then
                    Forced = False
                    InTempList = True
                End If
            End If
            If game.EditObj.OrderType = 15 Then
                If game.EditObj.TempUnitList.CheckIfPresent(nr) = True Then
                    Forced = False
                    InTempList = True
                End If
            End If
            If game.EditObj.OrderType = 9 Then
                If game.EditObj.OrderUnit = nr Then
                    Forced = True
                End If
                If game.EditObj.OrderTarget = nr Then
                    Forced = True
                End If
            End If
            If game.EditObj.OrderType = 3 Then
                If game.EditObj.OrderUnit = nr Then
                    Forced = True
                End If
            End If
            If game.EditObj.OrderType = 19 Then
                If game.EditObj.OrderUnit = nr Then
                    Forced = True
                End If
                If game.EditObj.OrderTarget = nr Then
                    Forced = True
                End If
            End If
            If game.EditObj.OrderType = 33 Then
                If game.EditObj.OrderUnit = nr Then
                    Forced = True
                End If
            End If
            ' The later checks can only switch Forced on, never off, so any single reason is
            ' enough: a caller request, the supply layer showing this unit's HQ, order 43 for its
            ' AI group, or TempUnitSelectable.
            If forcehighlight = True Then
                Forced = True
            End If
            If game.EditObj.LayerSupplyOn = True Then
                If game.EditObj.LayerSupplyHQ = game.Data.UnitObj(nr).HQ Then
                    Forced = True
                End If
            End If
            If game.EditObj.OrderType = 43 Then
                If game.Data.UnitObj(nr).AIGroup = game.EditObj.TempAIGroup Then
                    Forced = True
                End If
            End If
            If game.Data.UnitObj(nr).TempUnitSelectable = True Then
                Forced = True
            End If

            Regi = game.Data.UnitObj(nr).Regime

            ' When the people's RegCol is set, it replaces the regime as the source of counter
            ' art, national icon and symbol colour. The regime itself still decides mirroring,
            ' extra graphics and the tinted background fallback.
            UnitPeople = CInt(game.HandyFunctionsObj.GetUnitPeople(nr))
            RegiCol = Regi
            If game.Data.PeopleObj(UnitPeople).RegCol > -1 Then
                RegiCol = game.Data.PeopleObj(UnitPeople).RegCol
            End If


            ' Counter bitmaps are built lazily on first use and cached on the regime object, so
            ' only the first draw for a regime calls DoTempCounter.
            If IsNothing(game.Data.RegimeObj(RegiCol).TempCounter) = True Then
                game.Data.RegimeObj(RegiCol).DoTempCounter()
            End If
            If OverruleRegime > -1 Then
                If IsNothing(game.Data.RegimeObj(OverruleRegime).TempCounter) = True Then
                    game.Data.RegimeObj(OverruleRegime).DoTempCounter()
                End If
            End If


            ' A unit with no regime gets the untinted default counter and skips every colour
            ' branch.
            If game.Data.UnitObj(nr).Regime = -1 Then
                DrawMod.DrawSimple(g2, BitmapStore.GetBitmap(game.DEFAULTCOUNTER, 0), tx, ty)
            Else
                ' Historical colours are added on top of the people or regime colour rather than
                ' replacing it. RR2, GG2 and BB2 stay 0 when there is no historical unit or rule
                ' 344 is off.
                If game.Data.UnitObj(nr).Historical > -1 And game.Data.Rulevar(344) = 1 Then
                    RR2 = game.Data.HistoricalUnitObj(game.Data.UnitObj(nr).Historical).Red
                    GG2 = game.Data.HistoricalUnitObj(game.Data.UnitObj(nr).Historical).Green
                    BB2 = game.Data.HistoricalUnitObj(game.Data.UnitObj(nr).Historical).BLue
                End If
                ' A people colour (Red above -1) always wins over the regime colour. Each channel
                ' is divided by 256, clamped to 0..1 and passed to Draw as an offset from -1. For
                ' example, red 200 plus a historical 80 gives 280/256, clamped to 1 (offset 0),
                ' while red 64 alone gives 0.25 (offset -0.75).
                If game.Data.PeopleObj(UnitPeople).Red > -1 Then
                    If Forced = False Then
                        rr = ((game.Data.PeopleObj(UnitPeople).Red + RR2) / 256)
                        gg = ((game.Data.PeopleObj(UnitPeople).Green + GG2) / 256)
                        bb = ((game.Data.PeopleObj(UnitPeople).Blue + BB2) / 256)
                        If rr > 1 Then
                            rr = 1
                        End If
                        If gg > 1 Then
                            gg = 1
                        End If
                        If bb > 1 Then
                            bb = 1
                        End If
                        If 0 > rr Then
                            rr = 0
                        End If
                        If 0 > gg Then
                            gg = 0
                        End If
                        If 0 > bb Then
                            bb = 0
                        End If
                        DrawMod.Draw(g2, BitmapStore.GetBitmap(game.DEFAULTCOUNTER, 0), tx, ty, -1 + rr, -1 + gg, -1 + bb, 1)
                        ' The attacker frame is two nested outlines, white at 37 by 37 and black
                        ' at 35 by 35 just inside it, so it shows against both light and dark
                        ' backgrounds.
                        If InTempList = True And ShowAttacker = True Then
                            DrawMod.DrawRectangle(g2, tx, ty, 37, 37, 255, 255, 255, 255, 1)
                        End If
                        If InTempList = True And ShowAttacker = True Then
                            DrawMod.DrawRectangle(g2, tx + 1, ty + 1, 35, 35, 0, 0, 0, 255, 1)
                        End If

                    Else
                        ' The highlighted branch adds 0.4 before dividing. Red 200 therefore gives
                        ' 200.4/256, about 0.783, against 0.781 in the plain branch.
                        rr = ((0.4 + game.Data.PeopleObj(UnitPeople).Red + RR2) / 256)
                        gg = ((0.4 + game.Data.PeopleObj(UnitPeople).Green + GG2) / 256)
                        bb = ((0.4 + game.Data.PeopleObj(UnitPeople).Blue + BB2) / 256)
                        If rr > 1 Then
                            rr = 1
                        End If
                        If gg > 1 Then
                            gg = 1
                        End If
                        If bb > 1 Then
                            bb = 1
                        End If
                        If 0 > rr Then
                            rr = 0
                        End If
                        If 0 > gg Then
                            gg = 0
                        End If
                        If 0 > bb Then
                            bb = 0
                        End If
                        DrawMod.Draw(g2, BitmapStore.GetBitmap(game.DEFAULTCOUNTER, 0), tx, ty, -1 + rr, -1 + gg, -1 + bb, 1)
                        If InTempList = True And ShowAttacker = True Then
                            DrawMod.DrawRectangle(g2, tx, ty, 37, 37, 255, 255, 255, 255, 1)
                        End If
                        If InTempList = True And ShowAttacker = True Then
                            DrawMod.DrawRectangle(g2, tx + 1, ty + 1, 35, 35, 0, 0, 0, 255, 1)
                        End If
                    End If
                Else
                    ' With no people colour, a non-zero historical tint forces the default counter
                    ' tinted from the regime colour. Only when all three historical offsets are
                    ' zero are the regime's cached counters used, plain or highlighted according
                    ' to Forced.
                    If RR2 <> 0 Or GG2 <> 0 Or BB2 <> 0 Then
                        If Forced = False Then
                            rr = ((game.Data.RegimeObj(Regi).Red + RR2) / 256)
                            gg = ((game.Data.RegimeObj(Regi).Green + GG2) / 256)
                            bb = ((game.Data.RegimeObj(Regi).Blue + BB2) / 256)
                            If rr > 1 Then
                                rr = 1
                            End If
                            If gg > 1 Then
                                gg = 1
                            End If
                            If bb > 1 Then
                                bb = 1
                            End If
                            If 0 > rr Then
                                rr = 0
                            End If
                            If 0 > gg Then
                                gg = 0
                            End If
                            If 0 > bb Then
                                bb = 0
                            End If
                            DrawMod.Draw(g2, BitmapStore.GetBitmap(game.DEFAULTCOUNTER, 0), tx, ty, -1 + rr, -1 + gg, -1 + bb, 1)
                            If InTempList = True And ShowAttacker = True Then
                                DrawMod.DrawRectangle(g2, tx, ty, 37, 37, 255, 255, 255, 255, 1)
                            End If
                            If InTempList = True And ShowAttacker = True Then
                                DrawMod.DrawRectangle(g2, tx + 1, ty + 1, 35, 35, 0, 0, 0, 255, 1)
                            End If

                        Else
                            rr = ((0.4 + game.Data.RegimeObj(Regi).Red + RR2) / 256)
                            gg = ((0.4 + game.Data.RegimeObj(Regi).Green + GG2) / 256)
                            bb = ((0.4 + game.Data.RegimeObj(Regi).Blue + BB2) / 256)
                            If rr > 1 Then
                                rr = 1
                            End If
                            If gg > 1 Then
                                gg = 1
                            End If
                            If bb > 1 Then
                                bb = 1
                            End If
                            If 0 > rr Then
                                rr = 0
                            End If
                            If 0 > gg Then
                                gg = 0
                            End If
                            If 0 > bb Then
                                bb = 0
                            End If
                            DrawMod.Draw(g2, BitmapStore.GetBitmap(game.DEFAULTCOUNTER, 0), tx, ty, -1 + rr, -1 + gg, -1 + bb, 1)
                            If InTempList = True And ShowAttacker = True Then
                                DrawMod.DrawRectangle(g2, tx, ty, 37, 37, 255, 255, 255, 255, 1)
                            End If
                            If InTempList = True And ShowAttacker = True Then
                                DrawMod.DrawRectangle(g2, tx + 1, ty + 1, 35, 35, 0, 0, 0, 255, 1)
                            End If
                        End If
                    Else
                        If Forced = False Then
                            DrawMod.DrawSimple(g2, game.Data.RegimeObj(RegiCol).TempCounter, tx, ty)
                            If InTempList = True And ShowAttacker = True Then
                                DrawMod.DrawRectangle(g2, tx, ty, 37, 37, 255, 255, 255, 255, 1)
                            End If
                            If InTempList = True And ShowAttacker = True Then
                                DrawMod.DrawRectangle(g2, tx + 1, ty + 1, 35, 35, 0, 0, 0, 255, 1)
                            End If
                        Else
                            DrawMod.DrawSimple(g2, game.Data.RegimeObj(RegiCol).TempCounterHigh, tx, ty)
                            If InTempList = True And ShowAttacker = True Then
                                DrawMod.DrawRectangle(g2, tx, ty, 37, 37, 255, 255, 255, 255, 1)
                            End If
                            If InTempList = True And ShowAttacker = True Then
                                DrawMod.DrawRectangle(g2, tx + 1, ty + 1, 35, 35, 0, 0, 0, 255, 1)
                            End If
                        End If
                    End If
                End If

            End If
        Else
            ' In the overrule path, a background is drawn only when both a historical unit and a
            ' regime are given. The regime's cached counter is built on demand first.
            If OverruleHis > -1 And OverruleRegime > -1 Then
                If OverruleRegime > -1 Then
                    If IsNothing(game.Data.RegimeObj(OverruleRegime).TempCounter) = True Then
                        game.Data.RegimeObj(OverruleRegime).DoTempCounter()
                    End If
                End If
                DrawMod.DrawSimple(g2, game.Data.RegimeObj(OverruleRegime).TempCounter, tx, ty)
            End If
        End If

        If OverruleHis = -1 Then
            XOffSet = 0
            If game.Data.UnitObj(nr).HQ = -1 And game.Data.UnitObj(nr).IsHQ = False Then
                XOffSet = 0
            End If

            'draw hexpart
            If nrHex.x > 1 Then
                ' The stripe fades from the HQ colour to that colour darkened by 66 per channel
                ' and clamped at 0. An HQ colour of (200, 100, 40) ends at (134, 34, 0).
                If HQ > -1 Then
                    rr = game.Data.UnitObj(HQ).Red
                    gg = game.Data.UnitObj(HQ).Green
                    bb = game.Data.UnitObj(HQ).Blue

                    rc = rr - 66
                    gc = gg - 66
                    bc = bb - 66
                    If 0 > rc Then
                        rc = 0
                    End If
                    If 0 > gc Then
                        gc = 0
                    End If
                    If 0 > bc Then
                        bc = 0
                    End If

                    ' Under rule 847 the stripe is 8 by 35 at alpha 170 for every side. Otherwise
                    ' it is 7 by 33: opaque for HQs of the side to move or during setup, and alpha
                    ' 128 for other sides' HQs.
                    If game.Data.Round = 0 Or game.Data.Turn = game.Data.UnitObj(HQ).Regime Then
                        If game.Data.Rulevar(847) = 1 Then
                            DrawMod.DrawBlockGradient2(g2, tx + 1, ty + 1, 8, 35, Color.FromArgb(170, CInt(rr), CInt(gg), CInt(bb)), Color.FromArgb(170, CInt(rc), CInt(gc), CInt(bc)))
                        Else
                            DrawMod.DrawBlockGradient2(g2, tx + 1, ty + 1, 7, 33, Color.FromArgb(255, CInt(rr), CInt(gg), CInt(bb)), Color.FromArgb(255, CInt(rc), CInt(gc), CInt(bc)))
                        End If
                    Else
                        If game.Data.Rulevar(847) = 1 Then
                            DrawMod.DrawBlockGradient2(g2, tx + 1, ty + 1, 8, 35, Color.FromArgb(170, CInt(rr), CInt(gg), CInt(bb)), Color.FromArgb(170, CInt(rc), CInt(gc), CInt(bc)))
                        Else
                            DrawMod.DrawBlockGradient2(g2, tx + 1, ty + 1, 7, 33, Color.FromArgb(128, CInt(rr), CInt(gg), CInt(bb)), Color.FromArgb(128, CInt(rc), CInt(gc), CInt(bc)))
                        End If
                    End If

                End If

            End If

            ' Own or allied historical HQs show HandCardCounter + 1 card sprites, stacked 2 pixels
            ' apart starting at ty + 16. A counter of 2 gives three cards at ty + 16, 18 and 20; a
            ' counter of -1 gives none.
            If game.Data.UnitObj(nr).IsHQ = True Then
                If game.Data.UnitObj(nr).Historical > -1 Then
                    If game.HandyFunctionsObj.IsAlliedOrSelf(game.Data.Turn, game.Data.UnitObj(nr).Regime, False) = True Then
                        EnS = game.Data.HistoricalUnitObj(game.Data.UnitObj(nr).Historical).HandCardCounter + 1
                        If EnS > 0 Then
                            For FriendlyHQ = 1 To EnS
                                DrawMod.DrawSimple(g2, BitmapStore.GetBitmap(game.MINICARD, 0), CInt(tx), CInt(ty + 14 + (2 * FriendlyHQ)))
                            Next
                        End If
                    End If
                End If
            End If
            ' Under rule 847, an 8-pixel-wide national icon is inset by one pixel. Any other icon
            ' is drawn at the counter's corner.
            If BitmapStore.GetWidth(game.Data.RegimeObj(RegiCol).NationalIconSprite, 0) = 8 And game.Data.Rulevar(847) = 1 Then
                DrawMod.DrawSimple(g2, BitmapStore.GetBitmap(game.Data.RegimeObj(RegiCol).NationalIconSprite, 0), CInt(tx + 1), CInt(ty + 1))
            Else
                DrawMod.DrawSimple(g2, BitmapStore.GetBitmap(game.Data.RegimeObj(RegiCol).NationalIconSprite, 0), CInt(tx), CInt(ty))

            End If

            ' MaxTypeInfantry starts at -1, so the first symbol group to get any total, even 0
            ' from a zero weight, takes the lead in the first tally.
            tmp2 = -1
            MaxTypeInfantry = -1
            MaxTypei = -1


            If nrHex.x > 1 Then
                If game.Data.UnitObj(nr).IsHQ = False Then
                    ' In the first tally, each subformation adds Weight times Qty to its type's
                    ' SymbolGroup, and the group with the highest running total wins. The
                    ' comparison is strictly greater, so a tie keeps the group that got there
                    ' first. Five infantry of weight 2 give 10 and three tanks of weight 5 give
                    ' 15, so the tanks' group wins.
                    For k = 0 To game.Data.UnitObj(nr).SFCount
                        SFI = game.Data.UnitObj(nr).SFList(k)
                        i = game.Data.SFObj(SFI).Type
                        squadsize = game.Data.SFObj(SFI).Qty

                        If game.Data.UnitObj(nr).X > -1 Then
                            If i > -1 Then
                                ' On a sea hex, only types whose Theater is 1 take part; every
                                ' other type is dropped from the tally by setting i to -1. Units
                                ' off the map (X of -1) skip this check.
                                If game.Data.SFTypeObj(i).Theater <> 1 And game.Data.LandscapeTypeObj(game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.Data.UnitObj(nr).X, game.Data.UnitObj(nr).Y).LandscapeType).IsSea = True Then
                                    i = -1
                                End If
                            End If
                        End If


                        If i > -1 Then

                            EnS = game.Data.SFTypeObj(i).SymbolGroup
                            Weight = game.Data.SFTypeObj(i).SymbolWeight
                            If EnS > -1 Then
                                TypeiCount(EnS) = TypeiCount(EnS) + (Weight * squadsize)

                                If TypeiCount(EnS) > MaxTypeInfantry Then
                                    MaxTypeInfantry = TypeiCount(EnS)
                                    MaxTypei = EnS
                                End If

                            End If

                        End If

                    Next

                    ' A symbol is drawn when MaxTypei is not negative, when the unit shows its
                    ' historical counter, or when rule 344 is off. Otherwise the counter keeps
                    ' only its background, stripe and icon.
                    If MaxTypei > -1 Or (game.Data.UnitObj(nr).Historical > -1 And game.editObj.HideUnit = 2) Or game.Data.Rulevar(344) = 0 Then
                        BestGroup = MaxTypei
                        MaxInfantryCount = -1
                        MaxTypeInfantry = 0


                        ' The second tally reuses the same array, so it is cleared first. Within
                        ' the winning group, the single SF type with the largest Weight times Qty
                        ' becomes MaxInfantryCount, and ties again go to the type that got there
                        ' first.
                        For k = 0 To game.Data.SFTypeCounter
                            TypeiCount(k) = 0
                        Next


                        For k = 0 To game.Data.UnitObj(nr).SFCount
                            SFI = game.Data.UnitObj(nr).SFList(k)
                            i = game.Data.SFObj(SFI).Type
                            squadsize = game.Data.SFObj(SFI).Qty
                            EnS = game.Data.SFTypeObj(i).SymbolGroup
                            Weight = game.Data.SFTypeObj(i).SymbolWeight
                            ' Subformations from any other symbol group are ignored in this pass,
                            ' so a heavy type in a losing group cannot supply the sprite.
                            If EnS = BestGroup Then
                                TypeiCount(i) = TypeiCount(i) + (Weight * squadsize)
                                If TypeiCount(i) > MaxTypeInfantry Then
                                    MaxTypeInfantry = TypeiCount(i)
                                    MaxInfantryCount = i
                                End If
                            End If
                        Next

                        If MaxInfantryCount > -1 Or (((game.Data.UnitObj(nr).Historical > -1) And game.EditObj.HideUnit = 2) Or game.Data.Rulevar(344) = 0) Then

                            ' The winning type's SymbolSpriteID is the default. A matching
                            ' ExtraCode can replace it, checking the regime's ExtraGraphicUse
                            ' first and the people's only when the regime has none. If several
                            ' codes match, the last one in the type's list is used.
                            InfantrySprite = -1
                            If MaxInfantryCount > -1 Then
                                InfantrySprite = game.Data.SFTypeObj(MaxInfantryCount).SymbolSpriteID
                            End If
                            InfantryExtraSprite = -1
                            If Regi > -1 Then
                                If MaxInfantryCount > -1 Then
                                    If game.Data.RegimeObj(Regi).ExtraGraphicUse > -1 Then
                                        For j = 0 To game.Data.SFTypeObj(MaxInfantryCount).ExtraCounter
                                            If game.Data.SFTypeObj(MaxInfantryCount).ExtraCode(j) = game.Data.RegimeObj(Regi).ExtraGraphicUse Then
                                                InfantrySprite = game.Data.SFTypeObj(MaxInfantryCount).ExtraSymbolSpriteID(j)
                                            End If
                                        Next
                                    Else
                                        If game.Data.PeopleObj(UnitPeople).ExtraGraphicUse > -1 Then
                                            For j = 0 To game.Data.SFTypeObj(MaxInfantryCount).ExtraCounter

                                                If game.Data.SFTypeObj(MaxInfantryCount).ExtraCode(j) = game.Data.PeopleObj(UnitPeople).ExtraGraphicUse Then
                                                    InfantrySprite = game.Data.SFTypeObj(MaxInfantryCount).ExtraSymbolSpriteID(j)
                                                End If
                                            Next
                                        End If
                                    End If
                                End If
                            End If

                            ' In historical-counter mode, the symbol becomes the NATO sprite at
                            ' the historical unit's Counter index, moved down 8 pixels. Counter
                            ' must lie between 1 and the NATO table's upper bound. A designation
                            ' sprite for the unit's HistoricalSubPart is layered on top when its
                            ' entry is not -1.
                            If game.EditObj.HideUnit = 2 Then
                                If game.Data.UnitObj(nr).Historical > -1 And game.Data.Rulevar(344) = 1 Then
                                    If game.Data.HistoricalUnitObj(game.Data.UnitObj(nr).Historical).Counter > 0 And game.Data.HistoricalUnitObj(game.Data.UnitObj(nr).Historical).Counter <= game.NATO.GetUpperBound(0) Then
                                        InfantrySprite = game.NATO(game.Data.HistoricalUnitObj(game.Data.UnitObj(nr).Historical).Counter)
                                        YOffSet = 8
                                        If game.Data.UnitObj(nr).HistoricalSubPart > -1 Then
                                            If game.Data.HistoricalUnitObj(game.Data.UnitObj(nr).Historical).Designation(game.Data.UnitObj(nr).HistoricalSubPart) > -1 Then
                                                InfantryExtraSprite = game.NATO(game.Data.HistoricalUnitObj(game.Data.UnitObj(nr).Historical).Designation(game.Data.UnitObj(nr).HistoricalSubPart))
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                            tmp2 = InfantrySprite

                            BriefRegi = game.Data.UnitObj(nr).Regime

                            ' A type marked SymbolOverrule keeps the sprite's own colours (all
                            ' factors 1). Any other type is tinted with the second regime colour
                            ' divided by 255.
                            If BriefRegi > -1 And MaxInfantryCount > -1 Then
                                If game.Data.SFTypeObj(MaxInfantryCount).SymbolOverrule = True Then
                                    HisR = 1
                                    HisG = 1
                                    HisB = 1
                                Else
                                    HisR = game.Data.RegimeObj(RegiCol).Red2 / 255
                                    HisG = game.Data.RegimeObj(RegiCol).Green2 / 255
                                    HisB = game.Data.RegimeObj(RegiCol).Blue2 / 255
                                End If


                                ' Mirroring flips the symbol left to right for regimes marked
                                ' Mirror, but never for historical counters. The translate is
                                ' prepended to the scale, so when drawing onto toG a point x lands
                                ' at 2*tx + 45 - x. With tx of 100, pixel 100 lands at 145 and
                                ' pixel 138 at 107. For tmpbmp2 the mapping is 45 - x.
                                If game.Data.RegimeObj(BriefRegi).Mirror = True And Not (game.EditObj.HideUnit = 2 And game.Data.UnitObj(nr).Historical > -1) Then
                                    Dim myTranslateTransform As New System.Drawing.Drawing2D.Matrix()

                                    myTranslateTransform.Scale(-1, 1)

                                    If Microsoft.VisualBasic.IsNothing(toG) = True Then
                                        myTranslateTransform.Translate(-45, 0)
                                    Else
                                        myTranslateTransform.Translate((2 * tx) * (-1) - 45, 0)
                                    End If
                                    g2.Transform = myTranslateTransform
                                End If
                                ' Under rule 847, a historical symbol cancels its 8-pixel drop and
                                ' sits at the top like other symbols.
                                If game.Data.Rulevar(847) = 1 And game.EditObj.HideUnit = 2 And game.Data.UnitObj(nr).Historical > -1 Then
                                    YOffSet = YOffSet - 8
                                End If

                                ' Symbol brightness shows the unit's state. A unit that moved or
                                ' attacked this turn is tinted at 1/1.2 of its colour, so a factor
                                ' of 1 becomes about 0.83. A fresh unit with an untinted symbol is
                                ' drawn plainly. A unit that cannot move is drawn at half colour
                                ' and half opacity.
                                If CanMove = True Then
                                    If game.Data.Turn = game.Data.UnitObj(nr).Regime And (game.Data.UnitObj(nr).DidMove Or game.Data.UnitObj(nr).DidAttack) Then
                                        If InfantrySprite > 0 Then
                                            DrawMod.Draw(g2, BitmapStore.GetBitmap(InfantrySprite, 0), CInt(tx + XOffSet), CInt(ty + YOffSet), -1 + (HisR / 1.2), -1 + (HisG / 1.2), -1 + (HisB / 1.2), 1)
                                        End If
                                        ' The transform is reset right after the main sprite, so
                                        ' the designation sprite and every later layer draw
                                        ' unmirrored.
                                        g2.ResetTransform()
                                        If InfantryExtraSprite > -1 Then
                                            DrawMod.Draw(g2, BitmapStore.GetBitmap(InfantryExtraSprite, 0), CInt(tx + XOffSet), CInt(ty + YOffSet), -1 + (HisR / 1.2), -1 + (HisG / 1.2), -1 + (HisB / 1.2), 1)
                                        End If
                                    Else
                                        If HisR = 1 And HisG = 1 And HisB = 1 Then
                                            If InfantrySprite > 0 Then
                                                DrawMod.DrawSimple(g2, BitmapStore.GetBitmap(InfantrySprite, 0), CInt(tx + XOffSet), CInt(ty + YOffSet))
                                            End If
                                            g2.ResetTransform()
                                            If InfantryExtraSprite > -1 Then
                                                DrawMod.DrawSimple(g2, BitmapStore.GetBitmap(InfantryExtraSprite, 0), CInt(tx + XOffSet), CInt(ty + YOffSet))
                                            End If
                                        Else
                                            If InfantrySprite > 0 Then
                                                DrawMod.Draw(g2, BitmapStore.GetBitmap(InfantrySprite, 0), CInt(tx + XOffSet), CInt(ty + YOffSet), -1 + HisR, -1 + HisG, -1 + HisB, 1)
                                            End If
                                            g2.ResetTransform()
                                            If InfantryExtraSprite > -1 Then
                                                DrawMod.Draw(g2, BitmapStore.GetBitmap(InfantryExtraSprite, 0), CInt(tx + XOffSet), CInt(ty + YOffSet), -1 + HisR, -1 + HisG, -1 + HisB, 1)
                                            End If
                                        End If
                                    End If

                                Else
                                    If InfantrySprite > 0 Then
                                        DrawMod.Draw(g2, BitmapStore.GetBitmap(InfantrySprite, 0), CInt(tx + XOffSet), CInt(ty + YOffSet), -1 + (HisR / 2), -1 + (HisG / 2), -1 + (HisB / 2), 0.5)
                                    End If
                                    g2.ResetTransform()
                                    If InfantryExtraSprite > -1 Then
                                        DrawMod.Draw(g2, BitmapStore.GetBitmap(InfantryExtraSprite, 0), CInt(tx + XOffSet), CInt(ty + YOffSet), -1 + (HisR / 2), -1 + (HisG / 2), -1 + (HisB / 2), 0.5)
                                    End If
                                End If

                            Else
                                ' Units without a regime or without a chosen SF type skip tinting
                                ' and mirroring, and draw the sprite as stored. An InfantrySprite
                                ' of 0 or below means no symbol.
                                If game.Data.Rulevar(847) = 1 And game.EditObj.HideUnit = 2 And game.Data.UnitObj(nr).Historical > -1 Then
                                    YOffSet = YOffSet - 8
                                End If

                                If InfantrySprite > 0 Then
                                    DrawMod.DrawSimple(g2, BitmapStore.GetBitmap(InfantrySprite, 0), CInt(tx + XOffSet), CInt(ty + YOffSet))
                                End If
                                g2.ResetTransform()
                                If InfantryExtraSprite > -1 Then
                                    DrawMod.DrawSimple(g2, BitmapStore.GetBitmap(InfantryExtraSprite, 0), CInt(tx + XOffSet), CInt(ty + YOffSet))
                                End If

                            End If




                        End If

                    End If

                Else
                    If game.EditObj.HideUnit = 2 Then
                        If game.Data.UnitObj(nr).Historical > -1 And game.Data.Rulevar(344) = 1 Then
                            YOffSet = 8


                        End If
                    End If

                    ' This branch handles HQs only, so YOffSet always ends at 0 and the HQ symbol
                    ' never drops down, even in historical mode.
                    If game.Data.UnitObj(nr).IsHQ = True Then
                        YOffSet = 0
                    End If

                    MaxInfantryCount = -1
                    BriefRegi = game.Data.UnitObj(nr).Regime
                    If BriefRegi > -1 Then
                        ' HQs use the regime's HQSpriteNr, replaced by the historical NATO sprite
                        ' when the historical Counter is above 0. Unlike the unit symbol, the
                        ' index is not checked against the NATO table's bound here.
                        InfantrySprite = game.Data.RegimeObj(RegiCol).HQSpriteNr
                        If game.Data.UnitObj(nr).Historical > -1 Then
                            If game.Data.HistoricalUnitObj(game.Data.UnitObj(nr).Historical).Counter > 0 Then
                                InfantrySprite = game.NATO(game.Data.HistoricalUnitObj(game.Data.UnitObj(nr).Historical).Counter)
                            End If
                        End If
                        ' The HQ tint divides by 256 while the unit symbol divides by 255, so a
                        ' full channel of 255 gives 0.996 here. HQSpriteOverrule keeps the
                        ' sprite's own colours.
                        If game.Data.RegimeObj(RegiCol).HQSpriteOverrule = False Then
                            HisR = game.Data.RegimeObj(RegiCol).Red2 / 256
                            HisG = game.Data.RegimeObj(RegiCol).Green2 / 256
                            HisB = game.Data.RegimeObj(RegiCol).Blue2 / 256
                        Else
                            HisR = 1
                            HisG = 1
                            HisB = 1
                        End If
                        ' HQs follow the same dimming as unit symbols, but a stuck HQ keeps its
                        ' full tint factors and only drops to half opacity.
                        If CanMove = True Then
                            If game.Data.Turn = game.Data.UnitObj(nr).Regime And (game.Data.UnitObj(nr).DidMove Or game.Data.UnitObj(nr).DidAttack) Then
                                DrawMod.Draw(g2, BitmapStore.GetBitmap(InfantrySprite, 0), CInt(tx + XOffSet), CInt(ty + YOffSet), -1 + (HisR / 1.2), -1 + (HisG / 1.2), -1 + (HisB / 1.2), 1)
                            Else
                                DrawMod.Draw(g2, BitmapStore.GetBitmap(InfantrySprite, 0), CInt(tx + XOffSet), CInt(ty + YOffSet), -1 + HisR, -1 + HisG, -1 + HisB, 1)
                            End If
                        Else
                            DrawMod.Draw(g2, BitmapStore.GetBitmap(InfantrySprite, 0), CInt(tx + XOffSet), CInt(ty + YOffSet), -1 + HisR, -1 + HisG, -1 + HisB, 0.5)

                        End If
                    End If

                End If


            End If
        Else
            ' The overrule symbol is skipped when OverrulePower is -9999. Historical types below 5
            ' use their NATO counter sprite tinted by OverruleRegime; types 5 and above use that
            ' regime's HQ sprite at the top of the counter.
            If OverruleHis > -1 And OverrulePower <> -9999 Then
                If game.Data.Rulevar(344) = 1 Then
                    If game.Data.HistoricalUnitObj(OverruleHis).Type < 5 Then
                        If game.Data.HistoricalUnitObj(OverruleHis).Counter > -1 Then
                            InfantrySprite = game.NATO(game.Data.HistoricalUnitObj(OverruleHis).Counter)
                            InfantryExtraSprite = -1
                            YOffSet = 8
                            If game.Data.SFTypeObj(MaxInfantryCount).SymbolOverrule = True Then
                                HisR = 1
                                HisG = 1
                                HisB = 1
                            Else
                                HisR = (game.Data.RegimeObj(OverruleRegime).Red2 / 255)
                                HisG = (game.Data.RegimeObj(OverruleRegime).Green2 / 255)
                                HisB = (game.Data.RegimeObj(OverruleRegime).Blue2 / 255)
                            End If
                            ' Under rule 847 the 8-pixel drop is cancelled again, matching the
                            ' placement of live historical units.
                            If game.Data.Rulevar(847) = 1 And OverruleHis > -1 Then
                                YOffSet = YOffSet - 8
                            End If
                            If HisR = 1 And HisG = 1 And HisB = 1 Then
                                DrawMod.DrawSimple(g2, BitmapStore.GetBitmap(InfantrySprite, 0), CInt(tx + XOffSet), CInt(ty + YOffSet))
                                g2.ResetTransform()
                                If InfantryExtraSprite > -1 Then
                                    DrawMod.DrawSimple(g2, BitmapStore.GetBitmap(InfantryExtraSprite, 0), CInt(tx + XOffSet), CInt(ty + YOffSet))
                                End If
                            Else
                                DrawMod.Draw(g2, BitmapStore.GetBitmap(InfantrySprite, 0), CInt(tx + XOffSet), CInt(ty + YOffSet), -1 + HisR, -1 + HisG, -1 + HisB, 1)
                                g2.ResetTransform()
                                If InfantryExtraSprite > -1 Then
                                    DrawMod.Draw(g2, BitmapStore.GetBitmap(InfantryExtraSprite, 0), CInt(tx + XOffSet), CInt(ty + YOffSet), -1 + HisR, -1 + HisG, -1 + HisB, 1)
                                End If
                            End If

                        End If
                    Else
                        YOffSet = 0
                        InfantrySprite = game.Data.RegimeObj(OverruleRegime).HQSpriteNr
                        If game.Data.RegimeObj(OverruleRegime).HQSpriteOverrule = False Then
                            HisR = game.Data.RegimeObj(OverruleRegime).Red2 / 256
                            HisG = game.Data.RegimeObj(OverruleRegime).Green2 / 256
                            HisB = game.Data.RegimeObj(OverruleRegime).Blue2 / 256
                        Else
                            HisR = 1
                            HisG = 1
                            HisB = 1
                        End If
                        DrawMod.Draw(g2, BitmapStore.GetBitmap(InfantrySprite, 0), CInt(tx + XOffSet), CInt(ty + YOffSet), -1 + HisR, -1 + HisG, -1 + HisB, 1)
                        g2.ResetTransform()
                    End If
                End If
            End If
        End If

        ' From here on, HisR, HisG and HisB hold 0..255 channel values for text rather than 0..1
        ' tint factors. The outline colour rc, gc, bc is black unless all three channels are below
        ' 128, and then white, so the outline contrasts with the text.
        If OverruleHis = -1 Then
            'draw power
            BriefRegi = game.Data.UnitObj(nr).Regime
            HisR = game.Data.RegimeObj(RegiCol).Red2
            HisG = game.Data.RegimeObj(RegiCol).Green2
            HisB = game.Data.RegimeObj(RegiCol).Blue2
            rc = 0
            gc = 0
            bc = 0
            If HisR < 128 And HisG < 128 And HisB < 128 Then
                rc = 255
                gc = 255
                bc = 255

            End If

            ' Partial reconnaissance passes nrHex.y to GetPower; every other level passes -1
            ' together with FullRecon. The last flag follows rule 847.
            If nrHex.x = 2 Then

                If game.Data.Rulevar(847) = 1 Then
                    i = game.HandyFunctionsObj.GetPower(nr, game.Data.Turn, False, False, True, nrHex.y, False, True)
                Else
                    i = game.HandyFunctionsObj.GetPower(nr, game.Data.Turn, False, False, True, nrHex.y, False, False)
                End If
            Else
                If game.Data.Rulevar(847) = 1 Then
                    i = game.HandyFunctionsObj.GetPower(nr, game.Data.Turn, False, False, True, -1, FullRecon, True)
                Else
                    i = game.HandyFunctionsObj.GetPower(nr, game.Data.Turn, False, False, True, -1, FullRecon, False)
                End If

            End If
            ' Strength is capped at 999, so it never needs more than three digits on the counter.
            If i > 999 Then
                i = 999
            End If
        End If

        ' An OverrulePower of 0 or above replaces the computed strength. A value of -9999 is
        ' carried in i as a marker that later suppresses the designation and the overrule strength
        ' text.
        If OverrulePower > -1 Then
            i = OverrulePower
        Else
            If OverrulePower = -9999 Then
                i = -9999
            End If
        End If

        If OverruleHis > -1 Then
            HisR = game.Data.RegimeObj(OverruleRegime).Red2
            HisG = game.Data.RegimeObj(OverruleRegime).Green2
            HisB = game.Data.RegimeObj(OverruleRegime).Blue2

        End If

        ' 8 pixels is the default left inset for text, and the centring formulas below start from
        ' it.
        OverrideText = 8


        ' Text is drawn only for units seen at level 2 or above, or for any overrule. Designations
        ' appear only in historical mode (HideUnit 2 with a historical unit) or for overrules.
        If nrHex.x > 1 Or OverruleHis > -1 Then
            If OverruleHis = -1 Then
                HisID = game.Data.UnitObj(nr).Historical
            Else
                HisID = OverruleHis
            End If
            If game.editObj.HideUnit = 2 And HisID > -1 Or OverruleHis > -1 Then
                If HisID > -1 And i <> -9999 Then
                    tmpstr = game.Data.HistoricalUnitObj(HisID).CounterString
                    ' The first letter is upper-cased. A designation counts as numeric when its
                    ' trimmed text equals the trimmed Str(Val(...)) of it. "12" passes, while
                    ' "12a" does not, because Val stops at 12.
                    tmpstr = UCase(Left(tmpstr, 1)) & Mid(tmpstr, 2)
                    tmpstr2 = Str(Val(tmpstr))
                    If Trim(tmpstr) = Trim(tmpstr2) Then
                        tmpstr = Trim(tmpstr)
                        tmp = Val(tmpstr)
                        ' The ordinal suffix comes from the last digit and the last two digits. 21
                        ' gives st, 22 nd and 23 rd, while 11, 12 and 13 fall through to th, as
                        ' does 112.
                        If (((tmp + 10) Mod 10) = 1) And ((tmp + 100) Mod 100 <> 11) Then
                            tmpstr2 = "st"
                        ElseIf (((tmp + 10) Mod 10) = 2) And ((tmp + 100) Mod 100 <> 12) Then
                            tmpstr2 = "nd"
                        ElseIf (((tmp + 10) Mod 10) = 3) And ((tmp + 100) Mod 100 <> 13) Then
                            tmpstr2 = "rd"
                        Else
                            tmpstr2 = "th"
                        End If
                        ' The number in stdFont1 and the suffix in stdFont2 are measured together
                        ' and centred in 33 pixels after the 8-pixel inset. A combined width of 21
                        ' gives OverrideText = 8 + 6 = 14.
                        sz = g2.MeasureString(tmpstr2, stdFont2)
                        tmp = sz.Width
                        sz = g2.MeasureString(tmpstr, stdFont1)
                        tmp = tmp + sz.Width

                        OverrideText = 8 + ((33 - tmp) / 2)
                        ' ShowS picks where the text goes. A value of 1 puts it on the top line,
                        ' for non-HQ units or historical types below 5. A value of 0 puts it at ty
                        ' + 22 below the symbol, which is used for HQs.
                        ShowS = 0
                        If OverruleHis > -1 Then
                            If game.Data.HistoricalUnitObj(OverruleHis).Type < 5 Then
                                ShowS = 1
                            End If
                        Else
                            If game.Data.UnitObj(nr).IsHQ = False Then
                                ShowS = 1
                            End If
                        End If
                        If ShowS = 1 Then
                            If CanMove = True Or OverruleHis > -1 Then
                                If nr > -1 Then
                                    If game.Data.Turn = game.Data.UnitObj(nr).Regime And (game.Data.UnitObj(nr).DidMove Or game.Data.UnitObj(nr).DidAttack) Then
                                        DrawMod.DrawTextColouredBradatroCounter(g2, Trim(tmpstr), stdFont1, CInt(tx + OverrideText), CInt(ty), Color.FromArgb(255, HisR / 1.2, HisG / 1.2, HisB / 1.2), False)
                                    Else
                                        DrawMod.DrawTextColouredBradatroCounter(g2, Trim(tmpstr), stdFont1, CInt(tx + OverrideText), CInt(ty), Color.FromArgb(255, HisR, HisG, HisB), False)
                                    End If

                                Else
                                    DrawMod.DrawTextColouredBradatroCounter(g2, Trim(tmpstr), stdFont1, CInt(tx + OverrideText), CInt(ty), Color.FromArgb(255, HisR, HisG, HisB), False)
                                End If
                            Else
                                DrawMod.DrawTextColouredBradatroCounter(g2, Trim(tmpstr), stdFont1, CInt(tx + OverrideText), CInt(ty), Color.FromArgb(128, HisR, HisG, HisB), False)
                            End If

                            ' The suffix starts at the number's measured width minus 4. At this
                            ' point sz still holds the stdFont1 measurement of the number, and the
                            ' 4 pixels absorb the padding that MeasureString includes.
                            OverrideText = OverrideText + (sz.Width - 4)
                            If CanMove = True Or OverruleHis > -1 Then
                                If nr > -1 Then
                                    If game.Data.Turn = game.Data.UnitObj(nr).Regime And (game.Data.UnitObj(nr).DidMove Or game.Data.UnitObj(nr).DidAttack) Then
                                        DrawMod.DrawTextColouredBradatroCounter(g2, Trim(tmpstr2), stdFont2, CInt(tx + OverrideText), CInt(ty), Color.FromArgb(255, HisR / 1.2, HisG / 1.2, HisB / 1.2), False)
                                    Else
                                        DrawMod.DrawTextColouredBradatroCounter(g2, Trim(tmpstr2), stdFont2, CInt(tx + OverrideText), CInt(ty), Color.FromArgb(255, HisR, HisG, HisB), False)
                                    End If
                                Else
                                    DrawMod.DrawTextColouredBradatroCounter(g2, Trim(tmpstr2), stdFont2, CInt(tx + OverrideText), CInt(ty), Color.FromArgb(255, HisR, HisG, HisB), False)
                                End If
                            Else
                                DrawMod.DrawTextColouredBradatroCounter(g2, Trim(tmpstr2), stdFont2, CInt(tx + OverrideText), CInt(ty), Color.FromArgb(128, HisR, HisG, HisB), False)
                            End If

                        Else
                            If CanMove = True Or OverruleHis > -1 Then
                                If nr > -1 AndAlso (game.Data.Turn = game.Data.UnitObj(nr).Regime And (game.Data.UnitObj(nr).DidMove Or game.Data.UnitObj(nr).DidAttack)) Then
                                    DrawMod.DrawTextColouredBradatroCounter(g2, Trim(tmpstr), stdFont1, CInt(tx + OverrideText), CInt(ty + 22), Color.FromArgb(255, HisR, HisG, HisB), False)
                                Else
                                    DrawMod.DrawTextColouredBradatroCounter(g2, Trim(tmpstr), stdFont1, CInt(tx + OverrideText), CInt(ty + 22), Color.FromArgb(255, HisR / 1.2, HisG / 1.2, HisB / 1.2), False)
                                End If

                            Else
                                DrawMod.DrawTextColouredBradatroCounter(g2, Trim(tmpstr), stdFont1, CInt(tx + OverrideText), CInt(ty + 22), Color.FromArgb(128, HisR, HisG, HisB), False)

                            End If

                            ' The suffix position is again the number's stdFont1 width minus 4, so
                            ' the number and its suffix stay joined below the HQ symbol.
                            OverrideText = OverrideText + (sz.Width - 4)
                            If CanMove = True Or OverruleHis > -1 Then
                                If nr > -1 AndAlso (game.Data.Turn = game.Data.UnitObj(nr).Regime And (game.Data.UnitObj(nr).DidMove Or game.Data.UnitObj(nr).DidAttack)) Then
                                    DrawMod.DrawTextColouredBradatroCounter(g2, Trim(tmpstr2), stdFont2, CInt(tx + OverrideText), CInt(ty + 22), Color.FromArgb(255, HisR, HisG, HisB), False)
                                Else
                                    DrawMod.DrawTextColouredBradatroCounter(g2, Trim(tmpstr2), stdFont2, CInt(tx + OverrideText), CInt(ty + 22), Color.FromArgb(255, HisR / 1.2, HisG / 1.2, HisB / 1.2), False)
                                End If

                            Else
                                DrawMod.DrawTextColouredBradatroCounter(g2, Trim(tmpstr2), stdFont2, CInt(tx + OverrideText), CInt(ty + 22), Color.FromArgb(128, HisR, HisG, HisB), False)
                            End If
                        End If

                    Else
                        ShowS = 0
                        If OverruleHis > -1 Then
                            If game.Data.HistoricalUnitObj(OverruleHis).Type < 5 Then
                                ShowS = 1
                            End If
                        Else
                            If game.Data.UnitObj(nr).IsHQ = False Then
                                ShowS = 1
                            End If
                        End If
                        ' Non-numeric top-line names narrower than 30 pixels are centred in
                        ' stdFont1. Wider names switch to stdFont2 and are centred in 32 pixels
                        ' from an inset of 6.
                        If ShowS = 1 Then
                            sz = g2.MeasureString(tmpstr, stdFont1)
                            tmp = sz.Width
                            OverrideText = OverrideText + ((30 - tmp) / 2)
                            If tmp < 30 Then
                                If CanMove = True Or OverruleHis > -1 Then
                                    If nr > -1 Then
                                        If game.Data.Turn = game.Data.UnitObj(nr).Regime And (game.Data.UnitObj(nr).DidMove Or game.Data.UnitObj(nr).DidAttack) Then
                                            DrawMod.DrawTextColouredBradatroCounter(g2, Trim(tmpstr), stdFont1, CInt(tx + OverrideText), CInt(ty), Color.FromArgb(255, HisR / 1.2, HisG / 1.2, HisB / 1.2), False)
                                        Else
                                            DrawMod.DrawTextColouredBradatroCounter(g2, Trim(tmpstr), stdFont1, CInt(tx + OverrideText), CInt(ty), Color.FromArgb(255, HisR, HisG, HisB), False)
                                        End If
                                    Else
                                        DrawMod.DrawTextColouredBradatroCounter(g2, Trim(tmpstr), stdFont1, CInt(tx + OverrideText), CInt(ty), Color.FromArgb(255, HisR, HisG, HisB), False)
                                    End If

                                Else
                                    DrawMod.DrawTextColouredBradatroCounter(g2, Trim(tmpstr), stdFont1, CInt(tx + OverrideText), CInt(ty), Color.FromArgb(128, HisR, HisG, HisB), False)
                                End If
                            Else
                                sz = g2.MeasureString(tmpstr, stdFont2)
                                tmp = sz.Width
                                OverrideText = 6 + ((32 - tmp) / 2)
                                If CanMove = True Or OverruleHis > -1 Then
                                    If nr > -1 Then
                                        If game.Data.Turn = game.Data.UnitObj(nr).Regime And (game.Data.UnitObj(nr).DidMove Or game.Data.UnitObj(nr).DidAttack) Then
                                            DrawMod.DrawTextColouredBradatroCounter(g2, Trim(tmpstr), stdFont2, CInt(tx + OverrideText), CInt(ty), Color.FromArgb(255, HisR / 1.2, HisG / 1.2, HisB / 1.2), False)
                                        Else
                                            DrawMod.DrawTextColouredBradatroCounter(g2, Trim(tmpstr), stdFont2, CInt(tx + OverrideText), CInt(ty), Color.FromArgb(255, HisR, HisG, HisB), False)
                                        End If
                                    Else
                                        DrawMod.DrawTextColouredBradatroCounter(g2, Trim(tmpstr), stdFont2, CInt(tx + OverrideText), CInt(ty), Color.FromArgb(255, HisR, HisG, HisB), False)
                                    End If

                                Else
                                    DrawMod.DrawTextColouredBradatroCounter(g2, Trim(tmpstr), stdFont2, CInt(tx + OverrideText), CInt(ty), Color.FromArgb(128, HisR, HisG, HisB), False)
                                End If
                            End If
                        Else
                            ' HQ names lose one trailing character at a time until they measure 35
                            ' pixels or less, then are centred in 32 pixels at ty + 22.
                            tmpstr = Left(tmpstr, Len(tmpstr))
                            sz = g2.MeasureString(tmpstr, stdFont1)

                            tmp = sz.Width
                            Do While tmp > 35
                                tmpstr = Left(tmpstr, Len(tmpstr) - 1)
                                sz = g2.MeasureString(tmpstr, stdFont1)
                                tmp = sz.Width
                            Loop
                            OverrideText = OverrideText + ((32 - tmp) / 2)
                            If CanMove = True Or OverruleHis > -1 Then
                                If nr > -1 Then
                                    If game.Data.Turn = game.Data.UnitObj(nr).Regime And (game.Data.UnitObj(nr).DidMove Or game.Data.UnitObj(nr).DidAttack) = True Then
                                        DrawMod.DrawTextColouredBradatroCounter(g2, Trim(tmpstr), stdFont1, CInt(tx + OverrideText), CInt(ty + 16 + 6), Color.FromArgb(255, HisR / 1.2, HisG / 1.2, HisB / 1.2), False)
                                    Else
                                        DrawMod.DrawTextColouredBradatroCounter(g2, Trim(tmpstr), stdFont1, CInt(tx + OverrideText), CInt(ty + 16 + 6), Color.FromArgb(255, HisR, HisG, HisB), False)
                                    End If
                                Else
                                    DrawMod.DrawTextColouredBradatroCounter(g2, Trim(tmpstr), stdFont1, CInt(tx + OverrideText), CInt(ty + 16 + 6), Color.FromArgb(255, HisR, HisG, HisB), False)
                                End If

                            Else
                                DrawMod.DrawTextColouredBradatroCounter(g2, Trim(tmpstr), stdFont1, CInt(tx + OverrideText), CInt(ty + 16 + 6), Color.FromArgb(128, HisR, HisG, HisB), False)

                            End If
                        End If
                    End If
                End If

                ' A non-HQ unit in historical mode shows strength as a bar under rule 847.
                ' Otherwise it shows a number in stdFont2, centred about 21 pixels right of tx at
                ' ty + 26.
                If OverruleHis = -1 Then
                    If game.Data.UnitObj(nr).IsHQ = False Then
                        sz = g2.MeasureString(Trim(Str(i)), stdFont2)
                        OverrideText = 6 + (15 - (sz.Width / 2))
                        If game.Data.Rulevar(847) = 1 Then
                            fyy = i
                            fxx = game.HandyFunctionsObj.GetBreakPercent(nr)
                            TmpBrokenSprite = game.Data.Rulevar(307)

                            ' The bar compares current strength with StartPower. A zero start
                            ' falls back to the current strength, and then to 1, so the division
                            ' cannot be by zero. With a start of 200 and a current strength of
                            ' 100, PowerPercent is 50 and tmp is 14 - 7 = 7, so the fill starts 7
                            ' pixels down and is 8 pixels tall. Strength above the start makes tmp
                            ' negative, and it is clamped to 0 for a full bar.
                            tmp = game.Data.UnitObj(nr).StartPower
                            If tmp = 0 Then
                                tmp = fyy
                            End If
                            If tmp = 0 Then
                                tmp = 1
                            End If
                            PowerPercent = CInt(Int((fyy / tmp) * 100))
                            tmp = CInt(14 - Int((fyy / tmp) * 14))
                            If tmp < 0 Then
                                tmp = 0
                            End If
                            ' A strength of zero or below, including the -9999 marker, draws no
                            ' bar at all.
                            If fyy > 0 Then
                                g2.SmoothingMode = Drawing2D.SmoothingMode.None
                                RectFOW.X = tx + 2
                                RectFOW.Y = ty + 15
                                RectFOW.Width = 5
                                RectFOW.Height = 16
                                DrawMod.DrawBlock(g2, RectFOW.X, RectFOW.Y, RectFOW.Width, RectFOW.Height, 0, 0, 0, 128)

                                RectFOW.X = tx + 3
                                RectFOW.Y = ty + 16
                                RectFOW.Width = 4
                                RectFOW.Height = 15

                                ' The colour bands are green at 100 percent or more, yellow at the
                                ' break percentage plus 20 or more, orange at the break percentage
                                ' or more, and red below it. With a break of 30, 50 percent is
                                ' yellow and 40 percent is orange.
                                If PowerPercent >= 100 Then
                                    DrawMod.DrawBlock(g2, RectFOW.X, RectFOW.Y + tmp, RectFOW.Width, RectFOW.Height - tmp, 0, 255, 0, 205)
                                ElseIf PowerPercent >= fxx + 20 Then
                                    DrawMod.DrawBlock(g2, RectFOW.X, RectFOW.Y + tmp, RectFOW.Width, RectFOW.Height - tmp, 235, 235, 0, 205)
                                ElseIf PowerPercent >= fxx Then
                                    DrawMod.DrawBlock(g2, RectFOW.X, RectFOW.Y + tmp, RectFOW.Width, RectFOW.Height - tmp, 255, 155, 0, 205)
                                Else
                                    DrawMod.DrawBlock(g2, RectFOW.X, RectFOW.Y + tmp, RectFOW.Width, RectFOW.Height - tmp, 235, 0, 0, 205)
                                End If
                                ' The dark border is drawn again after the fill, so the coloured
                                ' part never covers the bar's edge.
                                RectFOW.X = tx + 2
                                RectFOW.Y = ty + 15
                                RectFOW.Width = 5
                                RectFOW.Height = 16
                                DrawMod.DrawRectangle(g2, RectFOW.X, RectFOW.Y, RectFOW.Width, RectFOW.Height, 0, 0, 0, 205, 1)


                            End If
                        Else
                            ' The plain number is dimmed like the symbol: 1/1.2 of the colour
                            ' after moving or attacking, and alpha 128 when the unit cannot move.
                            If CanMove = True Then
                                If game.Data.Turn = game.Data.UnitObj(nr).Regime And (game.Data.UnitObj(nr).DidMove Or game.Data.UnitObj(nr).DidAttack) Then
                                    DrawMod.DrawTextColoured(g2, Trim(Str(i)), stdFont2, CInt(tx + OverrideText), CInt(ty + 16 + 10), Color.FromArgb(255, HisR / 1.2, HisG / 1.2, HisB / 1.2))
                                Else
                                    DrawMod.DrawTextColoured(g2, Trim(Str(i)), stdFont2, CInt(tx + OverrideText), CInt(ty + 16 + 10), Color.FromArgb(255, HisR, HisG, HisB))
                                End If

                            Else
                                DrawMod.DrawTextColoured(g2, Trim(Str(i)), stdFont2, CInt(tx + OverrideText), CInt(ty + 16 + 10), Color.FromArgb(128, HisR, HisG, HisB))
                            End If
                        End If
                    End If
                Else
                    ' Overrule strength is written vertically along the left edge, centred on ty +
                    ' 26. It appears only for historical types below 5 and only when the power is
                    ' not -9999.
                    If (game.Data.HistoricalUnitObj(HisID).Type < 5 Or i = -9999) AndAlso i <> -9999 Then
                        tmpstr = Trim(Str(i))
                        sz = g2.MeasureString(tmpstr, stdFont2)
                        DrawMod.DrawTextVert(g2, Trim(Str(i)), stdFont2, CInt(tx + 1), CInt(ty + 26 - (sz.Width / 2)))

                    End If
                End If


            Else
                ' This block shows strength for units outside historical mode. With rule 331 on, a
                ' unit with no subformations, or whose first subformation's type is Unique, shows
                ' no number.
                ShowS = 1
                If game.data.rulevar(331) = 1 Then
                    If game.Data.UnitObj(nr).SFCount > -1 Then
                        If game.Data.SFTypeObj(game.Data.SFObj(game.Data.UnitObj(nr).SFList(0)).Type).Unique = True Then
                            ShowS = 0
                        End If
                    Else
                        ShowS = 0
                    End If
                End If
                If ShowS = 1 Then


                    ' The number is outlined by drawing it four times, offset one pixel left,
                    ' right, up and down in the outline colour, then once on top in the regime
                    ' colour. Under rule 847 it is centred about 23 pixels right of tx.
                    sz = g2.MeasureString(Trim(Str(i)), stdFont1)
                    If game.Data.Rulevar(847) = 1 Then
                        OverrideText = 8 + (15 - (sz.Width / 2))
                    End If
                    DrawMod.DrawTextColoured(g2, Trim(Str(i)), stdFont1, CInt(tx - 1 + OverrideText), CInt(ty + 16 + 7), Color.FromArgb(255, rc, gc, bc))
                    DrawMod.DrawTextColoured(g2, Trim(Str(i)), stdFont1, CInt(tx + 1 + OverrideText), CInt(ty + 16 + 7), Color.FromArgb(255, rc, gc, bc))
                    DrawMod.DrawTextColoured(g2, Trim(Str(i)), stdFont1, CInt(tx + OverrideText), CInt(ty + 16 + 7 - 1), Color.FromArgb(255, rc, gc, bc))
                    DrawMod.DrawTextColoured(g2, Trim(Str(i)), stdFont1, CInt(tx + OverrideText), CInt(ty + 16 + 7 + 1), Color.FromArgb(255, rc, gc, bc))
                    If CanMove = True Then
                        If game.Data.Turn = game.Data.UnitObj(nr).Regime And (game.Data.UnitObj(nr).DidMove Or game.Data.UnitObj(nr).DidAttack) Then
                            DrawMod.DrawTextColoured(g2, Trim(Str(i)), stdFont1, CInt(tx + OverrideText), CInt(ty + 16 + 7), Color.FromArgb(255, HisR / 1.2, HisG / 1.2, HisB / 1.2))
                        Else
                            DrawMod.DrawTextColoured(g2, Trim(Str(i)), stdFont1, CInt(tx + OverrideText), CInt(ty + 16 + 7), Color.FromArgb(255, HisR, HisG, HisB))
                        End If
                    Else
                        DrawMod.DrawTextColoured(g2, Trim(Str(i)), stdFont1, CInt(tx + OverrideText), CInt(ty + 16 + 7), Color.FromArgb(128, HisR, HisG, HisB))
                    End If

                End If
            End If
        Else
            ShowS = 1
            If game.data.rulevar(331) = 1 Then
                If game.Data.UnitObj(nr).SFCount > -1 Then
                    If game.Data.SFTypeObj(game.Data.SFObj(game.Data.UnitObj(nr).SFList(0)).Type).Unique = True Then
                        ShowS = 0
                    End If
                Else
                    ShowS = 0
                End If
            End If
        End If


        ' Supply and readiness markers appear only for units of the side to move, and only while
        ' rule 334 is 0, so other sides' counters never show them.
        If OverruleHis = -1 And game.Data.Rulevar(334) = 0 Then
            If game.Data.Turn = game.Data.UnitObj(nr).Regime Then
                InfantrySprite = 0


                ' Units with no supply use get no supply dot. The supply percentage is SupplyIn
                ' times 100 over SupplyInReq: 45 of 100 gives 45, which is yellow. Above 60 is
                ' green, and 30 or below is red.
                If game.HandyFunctionsObj.UnitSupplyUse(nr, False, -1) > 0 Then

                    If game.Data.UnitObj(nr).SupplyInReq > 0 Then
                        i = CInt(Int(((game.Data.UnitObj(nr).SupplyIn * 100) / game.Data.UnitObj(nr).SupplyInReq)))
                        If i > 60 Then
                            HisR = 0
                            HisG = 255
                            HisB = 0
                            'supply ok
                        ElseIf i > 30 Then
                            HisR = 255
                            HisG = 255
                            HisB = 0
                            'supply low
                        Else
                            HisR = 255
                            HisG = 0
                            HisB = 0
                            'supply bad
                        End If
                    Else
                        ' With no positive requirement, the dot is green when the unit has no HQ
                        ' or the requirement is exactly 0. It is black only when the requirement
                        ' is negative and the unit has an HQ.
                        If game.Data.UnitObj(nr).HQ = -1 Or game.Data.UnitObj(nr).SupplyInReq = 0 Then
                            HisR = 0
                            HisG = 255
                            HisB = 0
                        Else
                            HisR = 0
                            HisG = 0
                            HisB = 0
                        End If
                    End If

                    ' Rule 847 puts a 3 by 3 dot near the top left at ty + 10. Otherwise the dot
                    ' is 4 by 4 near the bottom left at ty + 26.
                    If game.Data.Rulevar(847) = 1 Then
                        DrawMod.DrawBlock(g2, CInt(tx + 3), CInt(ty + 10), 3, 3, CInt(HisR), CInt(HisG), CInt(HisB), CInt(255))
                        DrawMod.DrawRectangle(g2, CInt(tx + 3), CInt(ty + 10), 3, 3, 0, 0, 0, 200, 1)
                    Else
                        DrawMod.DrawBlock(g2, CInt(tx + 2), CInt(ty + 26), 4, 4, CInt(HisR), CInt(HisG), CInt(HisB), CInt(255))
                        DrawMod.DrawRectangle(g2, CInt(tx + 2), CInt(ty + 26), 4, 4, 0, 0, 0, 200, 1)
                    End If
                End If


                ' The readiness bar is hidden in historical mode. Its bands are above 50 green,
                ' above 25 yellow, above 10 violet, above 0 red, and black otherwise. The coloured
                ' part is Int(33 * i / 100) pixels wide over a dark 33-pixel base, so readiness 60
                ' fills 19 pixels.
                If game.editObj.HideUnit <> 2 Then
                    i = game.HandyFunctionsObj.GetAverageRdn(nr)

                    If i > 50 Then
                        HisR = 0
                        HisG = 255
                        HisB = 0
                    ElseIf i > 25 Then
                        HisR = 255
                        HisG = 255
                        HisB = 0
                    ElseIf i > 10 Then
                        HisR = 100
                        HisG = 0
                        HisB = 255
                    ElseIf i > 0 Then
                        HisR = 255
                        HisG = 0
                        HisB = 0
                    Else
                        HisR = 0
                        HisG = 0
                        HisB = 0
                    End If
                    If game.Data.Rulevar(847) = 1 Then
                        DrawMod.DrawBlock(g2, CInt(2 + tx), CInt(ty + 28 + 7), 33, 1, CInt(0), CInt(0), CInt(0), CInt(200))
                        DrawMod.DrawBlock(g2, CInt(2 + tx), CInt(ty + 28 + 7), CInt(Int(33 * (i / 100))), 1, CInt(HisR), CInt(HisG), CInt(HisB), CInt(200))
                    Else
                        DrawMod.DrawBlock(g2, CInt(2 + tx), CInt(ty + 28 + 6), 33, 2, CInt(0), CInt(0), CInt(0), CInt(255))
                        DrawMod.DrawBlock(g2, CInt(2 + tx), CInt(ty + 28 + 6), CInt(Int(33 * (i / 100))), 2, CInt(HisR), CInt(HisG), CInt(HisB), CInt(255))
                    End If

                End If
            End If
        End If


        ' When the AI move data is initialised and the unit belongs to the selected TempAIGroup,
        ' the whole MoveMatrix is scanned. Each entry for this unit with a marker above -1 paints
        ' the readiness row solid white.
        If game.EditObj.TempAIInitialized = True Then
            If nr > -1 Then
                If game.Data.UnitObj(nr).AIGroup = game.EditObj.TempAIGroup Then
                    For SFI = 0 To game.NewAIObj.MoveMatrixCounter
                        If game.NewAIObj.MoveMatrixUnit(SFI) = nr Then
                            If game.newAIObj.MoveMatrixUnitMarker(SFI) > -1 Then
                                DrawMod.DrawBlock(g2, CInt(2 + tx), CInt(ty + 28 + 6), 33, 2, CInt(0), CInt(0), CInt(0), CInt(255))
                                DrawMod.DrawBlock(g2, CInt(2 + tx), CInt(ty + 28 + 6), CInt(Int(33)), 2, CInt(255), CInt(255), CInt(255), CInt(255))
                            End If
                        End If
                    Next

                    ' The square uses whatever HisR, HisG and HisB hold at this point. That is the
                    ' readiness colour when the readiness bar was just computed; otherwise it is a
                    ' colour left by an earlier step.
                    DrawMod.DrawBlock(g2, CInt(tx + 2), CInt(ty + 12), 4, 4, CInt(HisR), CInt(HisG), CInt(HisB), CInt(255))
                    DrawMod.DrawRectangle(g2, CInt(tx + 2), CInt(ty + 12), 4, 4, 0, 0, 0, 200, 1)
                End If
            End If
        End If

        ' Without toG, the finished picture is in tmpbmp2, and that bitmap is returned. With toG,
        ' the picture is already on the caller's surface at tx, ty.
        If Microsoft.VisualBasic.IsNothing(toG) = True Then
            g2.Dispose()
            Return tmpbmp2
        Else
            Return tmpbmp
        End If

    End Function


End Class
