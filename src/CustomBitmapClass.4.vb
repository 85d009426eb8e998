Option Strict Off
Option Explicit On

Imports System.Drawing.Drawing2D

Partial Public Class CustomBitmapClass

    ''' <summary>
    ''' Draws one small counter in layers, in this order: the background (default, cached regime
    ''' counter, or people or regime colour plus historical tint), an optional frame, the HQ colour
    ''' bar, the optional national icon, then the icon of the dominant SF type, an HQ sprite, or a
    ''' NATO sprite. It draws onto toG at tx,ty if toG is given, otherwise onto the scratch bitmap.
    ''' It returns tmpbmp2b only in the scratch case and Nothing otherwise. Any OverruleHis other
    ''' than -1 skips all drawing. OverruleRegime only pre-builds that regime's cached counter.
    ''' </summary>
    Public Function DrawUnitSmall(ByVal nr As Integer, Optional ByVal forcehighlight As Boolean = False, Optional ByVal toG As Graphics = Nothing, Optional ByVal tx As Integer = 0, Optional ByVal ty As Integer = 0, Optional ByVal ShowAttacker As Boolean = False, Optional ByVal OverruleHis As Integer = -1, Optional ByVal OverrulePower As Integer = -1, Optional ByVal OverruleRegime As Integer = -1) As Bitmap
        ' Highlight flag. When it is True, the background is drawn from TempCountersmallHigh or
        ' with the +0.4 colour variant instead of the plain counter.
        Dim dr As Boolean
        ' When False, the icon is drawn with halved tint and alpha 0.5. It stays True for units
        ' that do not belong to the side whose turn it is, and before round 1, so those units are
        ' never dimmed.
        Dim CanMove As Boolean
        ' Unit whose Red/Green/Blue colour the bar uses: the unit itself if it is an HQ, otherwise
        ' its HQ. A value of -1 means no bar is drawn.
        Dim HQ As Integer
        Dim regime As Integer
        ' Set when the unit is in TempUnitList under certain order types. Together with
        ' ShowAttacker, it adds a white 17x17 frame with a black 15x15 frame inside it.
        Dim HasObscuringEffect As Boolean

        ' Only XA.x is read. A value above 1 is needed before the HQ colour bar and the unit icon
        ' are drawn at all.
        Dim XA As Coordinate = New Coordinate

        ' Regime index used for the cached counter, the icon tint and the HQ sprite. It can differ
        ' from the owning regime when the unit's people has a RegCol.
        Dim r As Integer

        ' Historical tint per channel, added to the base colour before scaling. All three stay 0
        ' unless the historical rule applies. Any non-zero value sends units without a people
        ' colour down the recoloured-counter path instead of the cached counter.
        Dim r2 As Integer
        Dim g2B As Integer
        Dim b2B As Integer

        Dim sourcex As Integer

        Dim HighestSFCounter As Integer
        ' In the first pass this holds the winning symbol group code. In the second pass it holds
        ' the winning SF type id, whose sprite becomes the icon.
        Dim HighestSFOverAll As Integer
        Dim CurrentSFGroupCode As Integer
        Dim CurrentSFGroupWeight As Integer
        Dim DominantGroup As Integer
        Dim PeopleID As Integer
        ' Vertical offset added to every icon's y position.
        Dim sourceanchor As Integer

        Dim SFID As Integer
        Dim SFNr As Integer
        Dim SFTypeID As Integer
        ' Holds an index into SFObj during the scoring loops, and later the sprite number to draw.
        Dim SFImageNr As Integer
        Dim SFImageNr2 As Integer
        Dim Value As Integer

        'NATO Overrule
        'If unit has historical identity, use NATO sign instead of default
        Dim NATOSymbol As Integer

        Dim ExtraCounter As Integer
        ' Horizontal offset added to every icon's x position.
        Dim CustomMove1 As Integer

        Dim CanCon As System.Drawing.SizeF = New SizeF
        Dim CanConRound As System.Drawing.SizeF = New SizeF
        ' Score accumulator. The first pass indexes it by symbol group code and the second pass by
        ' SF type id, so it needs room for both.
        Dim CurrentSFTypeID(0) As Integer

        ' At least 101 slots (0 to 100) are allocated, so group codes up to 100 fit even when few
        ' SF types exist. Above that, one slot is allocated per SF type id up to SFTypeCounter.
        If game.Data.SFTypeCounter < 101 Then
            ReDim CurrentSFTypeID(100)
        Else
            ReDim CurrentSFTypeID(game.Data.SFTypeCounter)
        End If
        '### only show icon
        If game.Data.RuleVar(344) = 0 Then
            ' With RuleVar(344) at 0, HideUnit 2 is lowered to 1 before any check below, so the
            ' NATO branches that test HideUnit = 2 are not taken. The change is written to shared
            ' EditObj state and stays after this call returns.
            If game.EditObj.HideUnit = 2 Then game.EditObj.HideUnit = 1
        End If

        ' The caller's surface is drawn at the offsets it passes. The scratch bitmap is cleared to
        ' ARGB(0,0,0,0) so earlier counters don't show through.
        If IsNothing(toG) = False Then
            g2 = toG
        Else
            g2 = Graphics.FromImage(tmpbmp2b)
            g2.Clear(Color.FromArgb(0, 0, 0, 0))
        End If

        ' These variables are reused three times: first as 0–1 multipliers for the background
        ' tint, then as 0–255 channel values for the HQ bar, then as 0–1 multipliers for the icon
        ' tint. The T variants hold the darker end of the bar gradient.
        Dim MyColor As Single
        Dim MyColorG As Single
        Dim MyColorB As Single
        Dim MyColorT As Single
        Dim MyColorGT As Single
        Dim MyColorBT As Single
        Dim transform As System.Drawing.Drawing2D.Matrix

        ' -1 is the normal path. Every other value skips the background, the bar and the icon,
        ' because the matching Else branch draws nothing.
        If OverruleHis = -1 Then
            ' The unit's own side, setup (Round below 1) and games without fog of war get full
            ' visibility (3). Other units take the recon value of the side whose turn it is, from
            ' GetReconMinusHide.
            If (game.Data.UnitObj(nr).Regime = game.Data.Turn Or game.Data.Round < 1) Or (game.Data.FOWOn = False) Then
                XA.x = 3
            Else
                XA = game.HandyFunctionsObj.GetReconMinusHide(nr, game.Data.Turn)
            End If

            If game.Data.UnitObj(nr).IsHQ = True Then
                HQ = nr
            Else
                HQ = game.Data.UnitObj(nr).HQ
            End If

            ' Movement is only queried for the current side's units during play. Units off the map
            ' (X of -1) count as unable to move, and every other unit counts as able.
            If game.Data.UnitObj(nr).Regime = game.Data.Turn And game.Data.Round > 0 Then
                If game.Data.UnitObj(nr).X > -1 Then
                    CanMove = game.HandyFunctionsObj.CanUnitMove2(nr)
                Else
                    CanMove = False
                End If
            Else
                CanMove = True
            End If

            ' The flags below are checked one after another, so any matching condition can set dr
            ' to True and later checks never set it back.
            dr = False

            'DRAW BOX AROUND IT
            If game.EditObj.OrderType = 2 Then
                ' Under order types 2, 11, 12, 13, 14 and 15, a unit in TempUnitList is flagged as
                ' obscuring while dr stays False. Those units get the frame, not the highlighted
                ' background.
                If game.EditObj.TempUnitList.CheckIfPresent(nr) = True Then
                    dr = False
                    HasObscuringEffect = True
                End If
            End If
            If game.EditObj.OrderType = 12 Then
                If game.EditObj.TempUnitList.CheckIfPresent(nr) = True Then
                    dr = False
                    HasObscuringEffect = True
                End If
            End If
            If game.EditObj.OrderType = 11 Then
                If game.EditObj.TempUnitList.CheckIfPresent(nr) = True Then
                    dr = False
                    HasObscuringEffect = True
                End If
            End If
            If game.EditObj.OrderType = 13 Then
                If game.EditObj.TempUnitList.CheckIfPresent(nr) = True Then
                    dr = False
                    HasObscuringEffect = True
                End If
            End If
            If game.EditObj.OrderType = 14 Then
                If game.EditObj.TempUnitList.CheckIfPresent(nr) = True Then
                    dr = False
                    HasObscuringEffect = True
                End If
            End If
            If game.EditObj.OrderType = 15 Then
                If game.EditObj.TempUnitList.CheckIfPresent(nr) = True Then
                    dr = False
                    HasObscuringEffect = True
                End If
            End If
            ' Under order types 9 and 19, both the acting unit and its target are highlighted.
            ' Types 3 and 33 only check the acting unit.
            If game.EditObj.OrderType = 9 Then
                If game.EditObj.OrderUnit = nr Then
                    dr = True
                End If
                If game.EditObj.OrderTarget = nr Then
                    dr = True
                End If
            End If
            If game.EditObj.OrderType = 3 Then
                If game.EditObj.OrderUnit = nr Then
                    dr = True
                End If
            End If
            If game.EditObj.OrderType = 19 Then
                If game.EditObj.OrderUnit = nr Then
                    dr = True
                End If
                If game.EditObj.OrderTarget = nr Then
                    dr = True
                End If
            End If
            If game.EditObj.OrderType = 33 Then
                If game.EditObj.OrderUnit = nr Then
                    dr = True
                End If
            End If
            ' forcehighlight alone is not enough: the unit must also be the currently selected
            ' unit.
            If forcehighlight = True Then
                If game.EditObj.UnitSelected = nr Then
                    dr = True
                End If
            End If
            ' With the supply layer on, every unit whose HQ field equals LayerSupplyHQ is
            ' highlighted. An HQ is compared through its own HQ field, not through its index.
            If game.EditObj.LayerSupplyOn = True Then
                If game.EditObj.LayerSupplyHQ = game.Data.UnitObj(nr).HQ Then
                    dr = True
                End If
            End If
            ''network
            If game.EditObj.OrderType = 43 Then
                ' Under order type 43, every unit in the AI group being edited is highlighted.
                If game.Data.UnitObj(nr).AIGroup = game.EditObj.TempAIGroup Then dr = True
            End If

            '==== GET REGIME COLOUR ======================================================
            regime = game.Data.UnitObj(nr).Regime
            PeopleID = CInt(game.HandyFunctionsObj.GetUnitPeople(nr))

            ' The people's RegCol, when it is above -1, redirects cached-counter and icon colours
            ' to another regime. For example, a unit of regime 2 whose people has RegCol 5 uses
            ' regime 5's TempCountersmall, Red2/Green2/Blue2 and HQ sprite.
            r = regime
            If game.Data.PeopleObj(PeopleID).RegCol > -1 Then
                r = game.Data.PeopleObj(PeopleID).RegCol
            End If


            ' The regime's small counter is built on first use and reused on later calls.
            If IsNothing(game.Data.RegimeObj(r).TempCountersmall) Then
                game.Data.RegimeObj(r).DoTempCounterSmall()
            End If
            If OverruleRegime > -1 Then
                If IsNothing(game.Data.RegimeObj(OverruleRegime).TempCountersmall) Then
                    game.Data.RegimeObj(OverruleRegime).DoTempCounterSmall()
                End If
            End If


            ' Units without an owning regime get the plain default counter, with no tint, frame or
            ' highlight.
            If game.Data.UnitObj(nr).Regime = -1 Then
                DrawMod.DrawSimple(g2, BitmapStore.GetBitmap(game.DEFAULTCOUNTER, 0), tx, ty)
            Else
                '**** his
                If game.Data.UnitObj(nr).Historical > -1 And game.Data.RuleVar(344) = 1 Then
                    ' The tint comes from the historical record only when the unit has one and
                    ' RuleVar(344) is 1.
                    r2 = game.Data.HistoricalUnitObj(game.Data.UnitObj(nr).Historical).Red
                    g2B = game.Data.HistoricalUnitObj(game.Data.UnitObj(nr).Historical).Green
                    b2B = game.Data.HistoricalUnitObj(game.Data.UnitObj(nr).Historical).Blue
                End If

                ' A people colour (Red above -1) takes precedence over the regime colour.
                If game.Data.PeopleObj(PeopleID).Red > -1 Then
                    If dr = False Then
                        ' Each channel is (base + tint) / 256. For example, a people red of 200
                        ' plus a tint of 40 gives 240/256 ≈ 0.94, clamped to 0–1, and Draw then
                        ' receives -1 + 0.94 = -0.06.
                        MyColor = CSng((game.Data.PeopleObj(PeopleID).Red + r2) / 256)
                        MyColorG = CSng((game.Data.PeopleObj(PeopleID).Green + g2B) / 256)
                        MyColorB = CSng((game.Data.PeopleObj(PeopleID).Blue + b2B) / 256)
                        If MyColor > 1 Then MyColor = 1
                        If MyColorG > 1 Then MyColorG = 1
                        If MyColorB > 1 Then MyColorB = 1
                        If 0 > MyColor Then MyColor = 0
                        If 0 > MyColorG Then MyColorG = 0
                        If 0 > MyColorB Then MyColorB = 0
                        DrawMod.Draw(g2, BitmapStore.GetBitmap(game.DEFAULTCOUNTERSMALL, 0), tx, ty, CSng(-1 + MyColor), CSng(-1 + MyColorG), CSng(-1 + MyColorB), CSng(1))
                        ' The frame is drawn in two parts: a white 17x17 outline at tx,ty and a
                        ' black 15x15 outline one pixel inside it.
                        If HasObscuringEffect = True And ShowAttacker = True Then
                            DrawMod.DrawRectangle(g2, tx, ty, 17, 17, 255, 255, 255, 255, 1)
                        End If
                        If HasObscuringEffect = True And ShowAttacker = True Then
                            DrawMod.DrawRectangle(g2, tx + 1, ty + 1, 15, 15, 0, 0, 0, 255, 1)
                        End If
                    Else
                        ' The highlighted variant adds 0.4 before dividing by 256. That shifts
                        ' each channel by about 0.0016, so with red 200 and no tint the value goes
                        ' from 0.78125 to about 0.78281.
                        MyColor = CSng((0.4 + game.Data.PeopleObj(PeopleID).Red + r2) / 256)
                        MyColorG = CSng((0.4 + game.Data.PeopleObj(PeopleID).Green + g2B) / 256)
                        MyColorB = CSng((0.4 + game.Data.PeopleObj(PeopleID).Blue + b2B) / 256)
                        If MyColor > 1 Then MyColor = 1
                        If MyColorG > 1 Then MyColorG = 1
                        If MyColorB > 1 Then MyColorB = 1
                        If 0 > MyColor Then MyColor = 0
                        If 0 > MyColorG Then MyColorG = 0
                        If 0 > MyColorB Then MyColorB = 0
                        DrawMod.Draw(g2, BitmapStore.GetBitmap(game.DEFAULTCOUNTERSMALL, 0), tx, ty, CSng(-1 + MyColor), CSng(-1 + MyColorG), CSng(-1 + MyColorB), CSng(1))
                        If HasObscuringEffect = True And ShowAttacker = True Then
                            DrawMod.DrawRectangle(g2, tx, ty, 17, 17, 255, 255, 255, 255, 1)
                        End If
                        If HasObscuringEffect = True And ShowAttacker = True Then
                            DrawMod.DrawRectangle(g2, tx + 1, ty + 1, 15, 15, 0, 0, 0, 255, 1)
                        End If
                    End If
                Else
                    ' Without a people colour, a non-zero tint recolours the default counter. The
                    ' base is the owning regime's Red/Green/Blue, not that of regime r.
                    If r2 <> 0 Or g2B <> 0 Or b2B <> 0 Then
                        If dr = False Then
                            MyColor = CSng((game.Data.RegimeObj(regime).Red + r2) / 256)
                            MyColorG = CSng((game.Data.RegimeObj(regime).Green + g2B) / 256)
                            MyColorB = CSng((game.Data.RegimeObj(regime).Blue + b2B) / 256)
                            If MyColor > 1 Then MyColor = 1
                            If MyColorG > 1 Then MyColorG = 1
                            If MyColorB > 1 Then MyColorB = 1
                            If 0 > MyColor Then MyColor = 0
                            If 0 > MyColorG Then MyColorG = 0
                            If 0 > MyColorB Then MyColorB = 0
                            DrawMod.Draw(g2, BitmapStore.GetBitmap(game.DEFAULTCOUNTERSMALL, 0), tx, ty, CSng(-1 + MyColor), CSng(-1 + MyColorG), CSng(-1 + MyColorB), CSng(1))
                            If HasObscuringEffect = True And ShowAttacker = True Then
                                DrawMod.DrawRectangle(g2, tx, ty, 17, 17, 255, 255, 255, 255, 1)
                            End If
                            If HasObscuringEffect = True And ShowAttacker = True Then
                                DrawMod.DrawRectangle(g2, tx + 1, ty + 1, 15, 15, 0, 0, 0, 255, 1)
                            End If
                        Else
                            MyColor = CSng((0.4 + game.Data.RegimeObj(regime).Red + r2) / 256)
                            MyColorG = CSng((0.4 + game.Data.RegimeObj(regime).Green + g2B) / 256)
                            MyColorB = CSng((0.4 + game.Data.RegimeObj(regime).Blue + b2B) / 256)
                            If MyColor > 1 Then MyColor = 1
                            If MyColorG > 1 Then MyColorG = 1
                            If MyColorB > 1 Then MyColorB = 1
                            If 0 > MyColor Then MyColor = 0
                            If 0 > MyColorG Then MyColorG = 0
                            If 0 > MyColorB Then MyColorB = 0
                            DrawMod.Draw(g2, BitmapStore.GetBitmap(game.DEFAULTCOUNTERSMALL, 0), tx, ty, CSng(-1 + MyColor), CSng(-1 + MyColorG), CSng(-1 + MyColorB), CSng(1))
                            If HasObscuringEffect = True And ShowAttacker = True Then
                                DrawMod.DrawRectangle(g2, tx, ty, 17, 17, 255, 255, 255, 255, 1)
                            End If
                            If HasObscuringEffect = True And ShowAttacker = True Then
                                DrawMod.DrawRectangle(g2, tx + 1, ty + 1, 15, 15, 0, 0, 0, 255, 1)
                            End If
                        End If
                    Else
                        ' Without a people colour or tint, the cached counter of regime r is drawn
                        ' as is. The highlighted case uses TempCountersmallHigh.
                        If dr = False Then
                            DrawMod.DrawSimple(g2, game.Data.RegimeObj(r).TempCountersmall, tx, ty)
                            If HasObscuringEffect = True And ShowAttacker = True Then
                                DrawMod.DrawRectangle(g2, tx, ty, 17, 17, 255, 255, 255, 255, 1)
                            End If
                            If HasObscuringEffect = True And ShowAttacker = True Then
                                DrawMod.DrawRectangle(g2, tx + 1, ty + 1, 15, 15, 0, 0, 0, 255, 1)
                            End If
                        Else
                            DrawMod.DrawSimple(g2, game.Data.RegimeObj(r).TempCountersmallHigh, tx, ty)
                            If HasObscuringEffect = True And ShowAttacker = True Then
                                DrawMod.DrawRectangle(g2, tx, ty, 17, 17, 255, 255, 255, 255, 1)
                            End If
                            If HasObscuringEffect = True And ShowAttacker = True Then
                                DrawMod.DrawRectangle(g2, tx + 1, ty + 1, 15, 15, 0, 0, 0, 255, 1)
                            End If
                        End If
                    End If
                End If
            End If


        Else

        End If


        ''########################################### GET ICON SPRITE NUMBER
        If OverruleHis = -1 Then

            CustomMove1 = 0
            If game.Data.UnitObj(nr).HQ = -1 And game.Data.UnitObj(nr).IsHQ = False Then
                CustomMove1 = 0
            End If

            ''###### COUNTER OUTLINE
            If XA.x > 1 Then
                If HQ > -1 Then
                    MyColor = game.Data.UnitObj(HQ).Red
                    MyColorG = game.Data.UnitObj(HQ).Green
                    MyColorB = game.Data.UnitObj(HQ).Blue

                    ' The dark end of the gradient is 66 lower per channel, clamped at 0. For
                    ' example, an HQ colour of 100,50,30 gives 34,0,0.
                    MyColorT = MyColor - 66
                    MyColorGT = MyColorG - 66
                    MyColorBT = MyColorB - 66
                    If 0 > MyColorT Then MyColorT = 0
                    If 0 > MyColorGT Then MyColorGT = 0
                    If 0 > MyColorBT Then MyColorBT = 0
                    ' The bar is more opaque when the HQ belongs to the side whose turn it is, or
                    ' in round 0. With RuleVar(847) at 1, an HQ unit gets a full 16x16 fill and
                    ' other units a 2-pixel strip. Otherwise a 3x17 strip is drawn at alpha 255 or
                    ' 128.
                    If game.Data.Round = 0 Or game.Data.Turn = game.Data.UnitObj(HQ).Regime Then

                        If game.Data.RuleVar(847) = 1 Then 'in most cases
                            If game.Data.UnitObj(nr).IsHQ Then
                                DrawMod.DrawBlockGradient2(g2, tx + 1, ty + 1, 16, 16, System.Drawing.Color.FromArgb(130, CInt(MyColor), CInt(MyColorG), CInt(MyColorB)), System.Drawing.Color.FromArgb(130, CInt(MyColorT), CInt(MyColorGT), CInt(MyColorBT)))

                            Else
                                DrawMod.DrawBlockGradient2(g2, tx + 1, ty + 1, 2, 16, System.Drawing.Color.FromArgb(170, CInt(MyColor), CInt(MyColorG), CInt(MyColorB)), System.Drawing.Color.FromArgb(170, CInt(MyColorT), CInt(MyColorGT), CInt(MyColorBT)))
                            End If
                        Else
                            DrawMod.DrawBlockGradient2(g2, tx + 1, ty + 1, 3, 17, System.Drawing.Color.FromArgb(255, CInt(MyColor), CInt(MyColorG), CInt(MyColorB)), System.Drawing.Color.FromArgb(255, CInt(MyColorT), CInt(MyColorGT), CInt(MyColorBT)))
                        End If
                    Else
                        If game.Data.RuleVar(847) = 1 Then 'in most cases
                            If game.Data.UnitObj(nr).IsHQ Then
                                DrawMod.DrawBlockGradient2(g2, tx + 1, ty + 1, 16, 16, System.Drawing.Color.FromArgb(170, CInt(MyColor), CInt(MyColorG), CInt(MyColorB)), System.Drawing.Color.FromArgb(170, CInt(MyColorT), CInt(MyColorGT), CInt(MyColorBT)))
                            Else
                                DrawMod.DrawBlockGradient2(g2, tx + 1, ty + 1, 2, 16, System.Drawing.Color.FromArgb(170, CInt(MyColor), CInt(MyColorG), CInt(MyColorB)), System.Drawing.Color.FromArgb(170, CInt(MyColorT), CInt(MyColorGT), CInt(MyColorBT)))
                            End If
                        Else
                            DrawMod.DrawBlockGradient2(g2, tx + 1, ty + 1, 3, 17, System.Drawing.Color.FromArgb(128, CInt(MyColor), CInt(MyColorG), CInt(MyColorB)), System.Drawing.Color.FromArgb(128, CInt(MyColorT), CInt(MyColorGT), CInt(MyColorBT)))
                        End If
                    End If
                End If
            End If


            ' With RuleVar(847) at 1, regime r's national icon is drawn with DrawScaled at tx,ty
            ' using the arguments 4,4, before the unit icon.
            If game.Data.RuleVar(847) = 1 Then
                DrawMod.DrawScaled(g2, BitmapStore.GetBitmap(game.Data.RegimeObj(r).NationalIconSprite, 0), tx, ty, 4, 4, False)
            End If

            'check if there is a counter
            sourcex = -1
            HighestSFCounter = -1
            HighestSFOverAll = -1
            'suppress icon when seen on recon
            If XA.x > 1 Then
                ' Non-HQ units pick an icon from their SFs. HQ units use the regime's HQ sprite in
                ' the Else branch.
                If game.Data.UnitObj(nr).IsHQ = False Then
                    ' First pass: each SF from 0 to SFCount inclusive adds SymbolWeight × Qty to
                    ' its symbol group's score, and the group scores accumulate across SFs. The
                    ' comparison is strict, so on equal scores the group that reached the top
                    ' first stays. For example, group 1 at weight 2 × qty 10 = 20 beats group 3 at
                    ' weight 5 × qty 3 = 15.
                    For SFID = 0 To game.Data.UnitObj(nr).SFCount
                        SFImageNr = game.Data.UnitObj(nr).SFList(SFID) 'SFID unit SFID
                        SFTypeID = game.Data.SFObj(SFImageNr).Type 'SFID type of current SF
                        Value = game.Data.SFObj(SFImageNr).Qty
                        'take movement, is sea, unless sf is port..
                        If game.Data.UnitObj(nr).X > -1 Then
                            If SFTypeID > -1 Then

                                ' On the map, an SF whose type has a Theater other than 1 is left
                                ' out of the first pass when the unit's hex on the selected map
                                ' has a sea landscape.
                                If game.Data.SFTypeObj(SFTypeID).Theater <> 1 And game.Data.LandscapeTypeObj(game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.Data.UnitObj(nr).X, game.Data.UnitObj(nr).Y).LandscapeType).IsSea Then
                                    SFTypeID = -1
                                End If
                            End If
                        End If

                        If SFTypeID > -1 Then
                            CurrentSFGroupCode = game.Data.SFTypeObj(SFTypeID).SymbolGroup 'SFID symbol group of current SF
                            CurrentSFGroupWeight = game.Data.SFTypeObj(SFTypeID).SymbolWeight
                            If CurrentSFGroupCode > -1 Then
                                CurrentSFTypeID(CurrentSFGroupCode) = CurrentSFTypeID(CurrentSFGroupCode) + CurrentSFGroupWeight * Value
                                If CurrentSFTypeID(CurrentSFGroupCode) > HighestSFCounter Then
                                    HighestSFCounter = CurrentSFTypeID(CurrentSFGroupCode)
                                    HighestSFOverAll = CurrentSFGroupCode
                                End If
                            End If
                        End If
                    Next

                    If HighestSFOverAll > -1 Or ((game.Data.UnitObj(nr).Historical > -1 And game.EditObj.HideUnit = 2) Or (game.Data.RuleVar(344) = 0)) Then 'HighestSFOverAll contains code for highest category
                        DominantGroup = HighestSFOverAll


                        'redo loop
                        HighestSFOverAll = -1
                        HighestSFCounter = 0
                        For SFNr = 0 To game.Data.SFTypeCounter
                            CurrentSFTypeID(SFNr) = 0
                        Next
                        For SFNr = 0 To game.Data.UnitObj(nr).SFCount
                            SFImageNr = game.Data.UnitObj(nr).SFList(SFNr) 'SFID unit SFID
                            SFTypeID = game.Data.SFObj(SFImageNr).Type 'SFID type of current SF
                            Value = game.Data.SFObj(SFImageNr).Qty
                            CurrentSFGroupCode = game.Data.SFTypeObj(SFTypeID).SymbolGroup 'SFID symbol group of current SF
                            CurrentSFGroupWeight = game.Data.SFTypeObj(SFTypeID).SymbolWeight
                            ' The type with the highest weighted total inside the dominant group
                            ' wins. Two SFs of the same type add together.
                            If CurrentSFGroupCode = DominantGroup Then
                                CurrentSFTypeID(SFTypeID) = CurrentSFTypeID(SFTypeID) + CurrentSFGroupWeight * Value 'add this sf's value to the category count
                                If CurrentSFTypeID(SFTypeID) > HighestSFCounter Then
                                    HighestSFCounter = CurrentSFTypeID(SFTypeID)
                                    HighestSFOverAll = SFTypeID
                                End If
                            End If
                        Next

                        'get image of dominating sf
                        If HighestSFOverAll > -1 Or ((game.Data.UnitObj(nr).Historical > -1 And game.EditObj.HideUnit = 2) Or (game.Data.RuleVar(344) = 0)) Then
                            If HighestSFOverAll > -1 Then
                                ' SFImageNr becomes the winning type's sprite here. If no type
                                ' won, it keeps the last SF index from the loop.
                                SFImageNr = game.Data.SFTypeObj(HighestSFOverAll).SymbolSpriteID
                            End If

                            'overrule
                            NATOSymbol = -1
                            ' A regime's ExtraGraphicUse takes precedence. The people's
                            ' ExtraGraphicUse is only consulted when the regime's is -1. Every
                            ' ExtraCode entry that matches replaces the sprite, so the last match
                            ' in the list wins.
                            If regime > -1 And HighestSFOverAll > -1 Then
                                If game.Data.RegimeObj(regime).ExtraGraphicUse > -1 Then
                                    For ExtraCounter = 0 To game.Data.SFTypeObj(HighestSFOverAll).ExtraCounter
                                        If game.Data.SFTypeObj(HighestSFOverAll).ExtraCode(ExtraCounter) = game.Data.RegimeObj(regime).ExtraGraphicUse Then
                                            SFImageNr = game.Data.SFTypeObj(HighestSFOverAll).ExtraSymbolSpriteID(ExtraCounter)
                                        End If
                                    Next
                                ElseIf game.Data.PeopleObj(PeopleID).ExtraGraphicUse > -1 Then
                                    For ExtraCounter = 0 To game.Data.SFTypeObj(HighestSFOverAll).ExtraCounter
                                        If game.Data.SFTypeObj(HighestSFOverAll).ExtraCode(ExtraCounter) = game.Data.PeopleObj(PeopleID).ExtraGraphicUse Then
                                            SFImageNr = game.Data.SFTypeObj(HighestSFOverAll).ExtraSymbolSpriteID(ExtraCounter)
                                        End If
                                    Next
                                End If
                            End If
                            SFImageNr2 = SFImageNr





                            ''############ OVERRULE
                            If game.EditObj.HideUnit = 2 Then
                                If game.Data.UnitObj(nr).Historical > -1 And game.Data.RuleVar(344) = 1 Then
                                    ' The historical Counter replaces the icon only when it lies
                                    ' between 1 and the upper bound of game.NATO. A valid
                                    ' Designation for HistoricalSubPart adds a second NATO sprite
                                    ' as an overlay.
                                    If game.Data.HistoricalUnitObj(game.Data.UnitObj(nr).Historical).Counter > 0 And game.Data.HistoricalUnitObj(game.Data.UnitObj(nr).Historical).Counter <= game.NATO.GetUpperBound(0) Then
                                        SFImageNr = game.NATO(game.Data.HistoricalUnitObj(game.Data.UnitObj(nr).Historical).Counter)
                                        If game.Data.UnitObj(nr).HistoricalSubPart > -1 Then
                                            If game.Data.HistoricalUnitObj(game.Data.UnitObj(nr).Historical).Designation(game.Data.UnitObj(nr).HistoricalSubPart) > -1 Then
                                                NATOSymbol = game.NATO(game.Data.HistoricalUnitObj(game.Data.UnitObj(nr).Historical).Designation(game.Data.UnitObj(nr).HistoricalSubPart))
                                            End If
                                        End If

                                    End If
                                End If
                            End If

                            sourcex = SFImageNr


                            'set colour
                            regime = game.Data.UnitObj(nr).Regime
                            ' Owning regime and winning type are both needed for the tinted path.
                            ' Otherwise the sprite is drawn untinted in the final Else branch.
                            If regime > -1 And HighestSFOverAll > -1 Then
                                ' Types with SymbolOverrule are drawn in their own colours, with a
                                ' multiplier of 1. Others take regime r's Red2/Green2/Blue2
                                ' divided by 255.
                                If game.Data.SFTypeObj(HighestSFOverAll).SymbolOverrule = True Then
                                    MyColor = 1
                                    MyColorG = 1
                                    MyColorB = 1
                                Else
                                    MyColor = CSng(game.Data.RegimeObj(r).Red2 / 255)
                                    MyColorG = CSng(game.Data.RegimeObj(r).Green2 / 255)
                                    MyColorB = CSng(game.Data.RegimeObj(r).Blue2 / 255)
                                End If
                                ' Mirroring is skipped when a historical NATO counter can be shown
                                ' (HideUnit 2 and a historical record), so NATO symbols are never
                                ' flipped.
                                If game.Data.RegimeObj(regime).Mirror = True And (game.EditObj.HideUnit = 2 And game.Data.UnitObj(nr).Historical > -1) = False Then
                                    transform = New Drawing2D.Matrix
                                    ' Scale and Translate use the default prepend order, so points
                                    ' are shifted first and then negated. For a caller surface, x
                                    ' maps to 2tx + 22 − x. With tx = 100, x = 100 maps to 122 and
                                    ' x = 122 maps to 100, which reflects the 22-pixel span about
                                    ' tx + 11.
                                    transform.Scale(-1, 1)
                                    If IsNothing(toG) = True Then
                                        ' On the scratch bitmap, x maps to 22 − x, which reflects
                                        ' about x = 11.
                                        transform.Translate(-22, 0)
                                    Else
                                        transform.Translate(-(2 * tx + 22), 0)
                                    End If
                                    g2.Transform = transform
                                End If
                                ' There are three tint states. Own units that moved or attacked
                                ' this turn get the colour divided by 1.2. Others get the full
                                ' colour. Units that cannot move get half the colour and alpha
                                ' 0.5.
                                If CanMove = True Then
                                    If game.Data.Turn = game.Data.UnitObj(nr).Regime And (game.Data.UnitObj(nr).DidMove Or game.Data.UnitObj(nr).DidAttack) Then


                                        ' With RuleVar(847) at 1 the icon sits 2 pixels lower,
                                        ' below the national icon. A sprite number of 0 or less is
                                        ' not drawn.
                                        If game.Data.RuleVar(847) = 0 Then
                                            If SFImageNr > 0 Then
                                                DrawMod.Draw(g2, BitmapStore.GetBitmap(SFImageNr, -1), CustomMove1 + tx, ty + sourceanchor, CSng(-1 + MyColor / 1.2), CSng(-1 + MyColorG / 1.2), CSng(-1 + MyColorB / 1.2), CSng(1))
                                            End If
                                        Else
                                            If SFImageNr > 0 Then
                                                DrawMod.Draw(g2, BitmapStore.GetBitmap(SFImageNr, -1), CustomMove1 + tx, 2 + ty + sourceanchor, CSng(-1 + MyColor / 1.2), CSng(-1 + MyColorG / 1.2), CSng(-1 + MyColorB / 1.2), CSng(1))
                                            End If
                                        End If

                                        ' The mirror is cleared before the NATO overlay and before
                                        ' returning, so neither the overlay nor later drawing on
                                        ' the shared g2 is flipped.
                                        g2.ResetTransform()
                                        ' The NATO overlay is drawn only when RuleVar(847) is not
                                        ' 1, and always at the unshifted y.
                                        If NATOSymbol > -1 And game.Data.RuleVar(847) <> 1 Then
                                            DrawMod.Draw(g2, BitmapStore.GetBitmap(NATOSymbol, -1), CustomMove1 + tx, ty + sourceanchor, CSng(-1 + MyColor / 1.2), CSng(-1 + MyColorG / 1.2), CSng(-1 + MyColorB / 1.2), CSng(1))
                                        End If


                                    Else
                                        ' A pure white multiplier, from SymbolOverrule or regime
                                        ' colours of 255, is drawn with DrawSimple and no colour
                                        ' change.
                                        If MyColor = 1 And MyColorG = 1 And MyColorB = 1 Then


                                            If game.Data.RuleVar(847) = 0 Then
                                                If SFImageNr > 0 Then
                                                    DrawMod.DrawSimple(g2, BitmapStore.GetBitmap(SFImageNr, -1), CustomMove1 + tx, ty + sourceanchor)
                                                End If
                                            Else
                                                If SFImageNr > 0 Then
                                                    DrawMod.DrawSimple(g2, BitmapStore.GetBitmap(SFImageNr, -1), CustomMove1 + tx, ty + 2 + sourceanchor)
                                                End If
                                            End If


                                            g2.ResetTransform()
                                            If NATOSymbol > -1 And game.Data.RuleVar(847) <> 1 Then
                                                DrawMod.DrawSimple(g2, BitmapStore.GetBitmap(NATOSymbol, -1), CustomMove1 + tx, ty + sourceanchor)
                                            End If
                                        Else


                                            If game.Data.RuleVar(847) = 0 Then
                                                If SFImageNr > 0 Then
                                                    DrawMod.Draw(g2, BitmapStore.GetBitmap(SFImageNr, -1), CustomMove1 + tx, ty + sourceanchor, CSng(-1 + MyColor), CSng(-1 + MyColorG), CSng(-1 + MyColorB), CSng(1))
                                                End If
                                            Else
                                                If SFImageNr > 0 Then
                                                    DrawMod.Draw(g2, BitmapStore.GetBitmap(SFImageNr, -1), CustomMove1 + tx, ty + 2 + sourceanchor, CSng(-1 + MyColor), CSng(-1 + MyColorG), CSng(-1 + MyColorB), CSng(1))
                                                End If
                                            End If


                                            g2.ResetTransform()
                                            If NATOSymbol > -1 And game.Data.RuleVar(847) <> 1 Then
                                                DrawMod.Draw(g2, BitmapStore.GetBitmap(NATOSymbol, -1), CustomMove1 + tx, ty + sourceanchor, CSng(-1 + MyColor), CSng(-1 + MyColorG), CSng(-1 + MyColorB), CSng(1))
                                            End If
                                        End If
                                    End If
                                Else

                                    ' Units that cannot move are drawn at half tint and alpha 0.5,
                                    ' in both the RuleVar(847) layouts.
                                    If game.Data.RuleVar(847) = 0 Then
                                        If SFImageNr > 0 Then
                                            DrawMod.Draw(g2, BitmapStore.GetBitmap(SFImageNr, -1), CustomMove1 + tx, ty + sourceanchor, CSng(-1 + MyColor / 2), CSng(-1 + MyColorG / 2), CSng(-1 + MyColorB / 2), CSng(0.5))
                                        End If
                                    Else
                                        If SFImageNr > 0 Then
                                            DrawMod.Draw(g2, BitmapStore.GetBitmap(SFImageNr, -1), CustomMove1 + tx, ty + sourceanchor + 2, CSng(-1 + MyColor / 2), CSng(-1 + MyColorG / 2), CSng(-1 + MyColorB / 2), CSng(0.5))
                                        End If
                                    End If

                                    g2.ResetTransform()
                                    If NATOSymbol > -1 And game.Data.RuleVar(847) <> 1 Then
                                        DrawMod.Draw(g2, BitmapStore.GetBitmap(NATOSymbol, -1), CustomMove1 + tx, ty + sourceanchor, CSng(-1 + MyColor / 2), CSng(-1 + MyColorG / 2), CSng(-1 + MyColorB / 2), CSng(0.5))
                                    End If
                                End If
                            Else


                                ' With no owning regime or no winning type, the sprite is drawn
                                ' untinted.
                                If game.Data.RuleVar(847) = 0 Then
                                    If SFImageNr > 0 Then
                                        DrawMod.DrawSimple(g2, BitmapStore.GetBitmap(SFImageNr, -1), CustomMove1 + tx, ty + sourceanchor)
                                    End If
                                Else
                                    If SFImageNr > 0 Then
                                        DrawMod.DrawSimple(g2, BitmapStore.GetBitmap(SFImageNr, -1), CustomMove1 + tx, ty + 2 + sourceanchor)
                                    End If
                                End If


                                g2.ResetTransform()
                                If NATOSymbol > -1 And game.Data.RuleVar(847) <> 1 Then
                                    DrawMod.DrawSimple(g2, BitmapStore.GetBitmap(NATOSymbol, -1), CustomMove1 + tx, ty + sourceanchor)
                                End If
                            End If

                        End If
                    End If

                Else


                    ''##################################### ICON FOR HQ
                    If game.EditObj.HideUnit = 2 Then
                        If game.Data.UnitObj(nr).Historical > -1 And game.Data.RuleVar(344) = 1 Then
                            ' For HQ units this offset is reset to 0 just below, so their sprite
                            ' always starts at ty.
                            sourceanchor = 8
                        End If
                    End If
                    If game.Data.UnitObj(nr).IsHQ = True Then
                        sourceanchor = 0
                    End If

                    ' HQ units skip type scoring, so the SymbolOverrule and alternate-sprite
                    ' checks above do not apply to them.
                    HighestSFOverAll = -1


                    regime = game.Data.UnitObj(nr).Regime
                    If regime > -1 Then
                        ' Regime r's HQ sprite is used, replaced by the NATO entry for the
                        ' historical Counter when that is above 0. This branch does not check
                        ' HideUnit.
                        SFImageNr = game.Data.RegimeObj(r).HQSpriteNr

                        If game.Data.UnitObj(nr).Historical > -1 Then
                            If game.Data.HistoricalUnitObj(game.Data.UnitObj(nr).Historical).Counter > 0 Then
                                SFImageNr = game.NATO(game.Data.HistoricalUnitObj(game.Data.UnitObj(nr).Historical).Counter)
                            End If
                        End If

                        ' Unlike unit icons, the HQ tint divides by 256. HQSpriteOverrule draws
                        ' the sprite in its own colours.
                        If game.Data.RegimeObj(r).HQSpriteOverrule = False Then
                            MyColor = CSng(game.Data.RegimeObj(r).Red2 / 256)
                            MyColorG = CSng(game.Data.RegimeObj(r).Green2 / 256)
                            MyColorB = CSng(game.Data.RegimeObj(r).Blue2 / 256)
                        Else
                            MyColor = 1
                            MyColorG = 1
                            MyColorB = 1
                        End If

                        ' HQ units use the same three tint states as unit icons. With RuleVar(847)
                        ' at 1, the HQ sprite is moved 2 pixels left and 2 pixels down.
                        If CanMove = True Then
                            If game.Data.Turn = game.Data.UnitObj(nr).Regime And (game.Data.UnitObj(nr).DidMove Or game.Data.UnitObj(nr).DidAttack) Then
                                If game.Data.RuleVar(847) = 1 Then
                                    DrawMod.Draw(g2, BitmapStore.GetBitmap(SFImageNr, -1), CustomMove1 + tx - 2, 2 + ty + sourceanchor, CSng(-1 + MyColor / 1.2), CSng(-1 + MyColorG / 1.2), CSng(-1 + MyColorB / 1.2), CSng(1))
                                Else

                                    DrawMod.Draw(g2, BitmapStore.GetBitmap(SFImageNr, -1), CustomMove1 + tx, ty + sourceanchor, CSng(-1 + MyColor / 1.2), CSng(-1 + MyColorG / 1.2), CSng(-1 + MyColorB / 1.2), CSng(1))
                                End If

                            Else
                                If game.Data.RuleVar(847) = 1 Then
                                    DrawMod.Draw(g2, BitmapStore.GetBitmap(SFImageNr, -1), CustomMove1 + tx - 2, 2 + ty + sourceanchor, CSng(-1 + MyColor), CSng(-1 + MyColorG), CSng(-1 + MyColorB), CSng(1))
                                Else
                                    DrawMod.Draw(g2, BitmapStore.GetBitmap(SFImageNr, -1), CustomMove1 + tx, ty + sourceanchor, CSng(-1 + MyColor), CSng(-1 + MyColorG), CSng(-1 + MyColorB), CSng(1))
                                End If
                            End If
                        Else
                            If game.Data.RuleVar(847) = 1 Then
                                DrawMod.Draw(g2, BitmapStore.GetBitmap(SFImageNr, -1), CustomMove1 + tx - 2, 2 + ty + sourceanchor, CSng(-1 + MyColor), CSng(-1 + MyColorG), CSng(-1 + MyColorB), CSng(0.5))
                            Else
                                DrawMod.Draw(g2, BitmapStore.GetBitmap(SFImageNr, -1), CustomMove1 + tx, ty + sourceanchor, CSng(-1 + MyColor), CSng(-1 + MyColorG), CSng(-1 + MyColorB), CSng(0.5))
                            End If
                        End If


                    End If

                End If
            End If

        Else
            If OverruleHis > -1 And OverrulePower <> -9999 And game.Data.RuleVar(344) = 1 Then 'option N/A when hiding stats

            End If
        End If

        ' The bitmap is only returned when drawing went to the scratch surface. Callers that pass
        ' toG receive Nothing.
        If IsNothing(toG) = True Then
            g2.Dispose()
            Return tmpbmp2b
        End If

    End Function


End Class
