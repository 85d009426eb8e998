Option Strict Off
Option Explicit On

Imports VB = Microsoft.VisualBasic

Partial Public Class CustomBitmapClass

    ''' <summary>
    ''' Draws the large counter for unit nr as a sequence of layers. The layers are the background
    ''' and attacker outline, the HQ colour band and hand cards, the national icon, the unit or HQ
    ''' symbol, the designation, the power or a "?", the averages column, the supply square and
    ''' readiness bar, and the AI-group markers. With toG given, everything is painted into the
    ''' caller's Graphics at (tx, ty). Without it, everything goes into tmpbmp2b through the shared
    ''' g2. Passing OverruleHis &gt; -1 with OverruleRegime draws a generic counter in that regime's
    ''' colours. In that mode the designation comes from historical unit OverruleHis and the power
    ''' from OverrulePower.
    ''' </summary>
    Public Function DrawUnitBig(ByVal nr As Integer, Optional ByVal forcehighlight As Boolean = False, Optional ByVal toG As Graphics = Nothing, Optional ByVal tx As Integer = 0, Optional ByVal ty As Integer = 0, Optional ByVal ShowAttacker As Boolean = False, Optional ByVal OverruleHis As Integer = -1, Optional ByVal OverrulePower As Integer = -1, Optional ByVal OverruleRegime As Integer = -1) As Bitmap
        ' Set only for order types that collect units in TempUnitList; the white and black outline
        ' is drawn only when ShowAttacker is also True.
        Dim attackerMarked As Boolean
        Dim x As Integer
        Dim CanMove As Boolean
        Dim nationrgb As Integer
        Dim Bm As Bitmap
        Dim sfType As Integer
        Dim highlight As Boolean
        Dim ha As Integer
        Dim hq As Integer
        Dim temppower As Integer
        Dim i As Integer
        Dim j As Integer
        Dim counter As Integer
        Dim valueHold As Integer
        ' Sprite id of an optional second overlay (the historical sub-part designation); -1 means
        ' nothing is drawn over the main symbol.
        Dim height As Integer
        Dim small As Integer
        Dim HQMove As Integer
        Dim s As Integer
        Dim people As Integer
        Dim allowedCount As Integer
        Dim regime As Integer
        Dim numbers As String
        Dim sr As String
        Dim c1 As Integer
        Dim lh As Integer
        Dim n As Integer
        Dim pw As Integer
        Dim red2 As Single
        Dim green2 As Single
        Dim blue2 As Single
        Dim red3 As Single
        Dim green3 As Single
        Dim blue3 As Single
        Dim hisRed As Integer
        Dim hisGreen As Integer
        Dim hisBlue As Integer
        Dim bestGroup As Integer
        ' Running maximum of weighted strength during the two symbol-selection passes.
        Dim Alpha1 As Integer
        ' Holds the winning symbol group after the first pass, then the winning SF type after the
        ' second pass.
        Dim move As Integer
        Dim counter1 As Integer
        ' Vertical offset of the symbol sprite inside the counter, shifted by the historical
        ' presentation and by RuleVar(847).
        Dim mx1 As Integer
        Dim dummy As Integer
        Dim scale As Single

        Dim reconCoords As Coordinate
        reconCoords = New Coordinate()

        Dim TEXTSIZE As System.Drawing.SizeF

        ' Sized to at least 101 slots, or SFTypeCounter + 1 when that is larger. The first pass
        ' indexes it by SymbolGroup and the second by SF type, so both kinds of index must stay
        ' within this bound.
        Dim totalSize(0) As Integer
        If game.Data.SFTypeCounter < 101 Then
            ReDim totalSize(100)
        Else
            ReDim totalSize(game.Data.SFTypeCounter)
        End If

        ' Under RuleVar(344) = 0, HideUnit mode 2 is lowered to 1 in the shared EditObj. The
        ' change outlives this call, so the historical presentation stays off for every later
        ' drawing as well.
        If game.Data.RuleVar(344) = 0 Then
            If game.EditObj.HideUnit = 2 Then
                game.EditObj.HideUnit = 1
            End If
        End If

        ' g2 is not declared in this method, so it is state shared with the rest of the class. It
        ' keeps pointing at whichever surface was used last.
        If Not IsNothing(toG) Then
            g2 = toG
        Else
            ' The off-screen surface is cleared to fully transparent so nothing from a previously
            ' drawn counter shows through the new one.
            g2 = Graphics.FromImage(tmpbmp2b)
            g2.Clear(Color.FromArgb(0, 0, 0, 0))
        End If

        ' OverruleHis = -1 is the normal mode, where every colour, symbol and number is taken from
        ' the unit's own data.
        If OverruleHis = -1 Then

            ' reconCoords.x is the detail level used below. Above 1 it shows the band, symbol and
            ' designation; exactly 2 passes reconCoords.y into GetPower; 3 or more adds the
            ' averages column. Own units, the setup round (Round < 1) and games without fog of war
            ' always get level 3.
            If game.Data.UnitObj(nr).Regime = game.Data.Turn Or game.Data.Round < 1 Or Not game.Data.FOWOn Then
                reconCoords.x = 3
            Else
                reconCoords = game.HandyFunctionsObj.GetReconMinusHide(nr, game.Data.Turn)
            End If

            ' hq names the unit whose colours paint the left band: the unit itself when it is an
            ' HQ, otherwise its commanding HQ. A value of -1 skips the band.
            If game.Data.UnitObj(nr).IsHQ Then
                hq = nr
            Else
                hq = game.Data.UnitObj(nr).HQ
            End If

            ' Only the side to move, during play and on the map (X > -1), asks whether the unit
            ' can still move. Own off-map units count as unable to move and are dimmed. Every
            ' other regime's unit is treated as able to move, so it is drawn at full opacity.
            If game.Data.UnitObj(nr).Regime = game.Data.Turn And game.Data.Round > 0 Then
                If game.Data.UnitObj(nr).X > -1 Then
                    CanMove = game.HandyFunctionsObj.CanUnitMove2(nr)
                Else
                    CanMove = False
                End If
            Else
                CanMove = True
            End If

            highlight = False
            ' The blocks for order types 2, 12, 11, 13, 14 and 15 only mark attackers. Setting
            ' highlight to False here does not stop a later check, such as the supply layer, from
            ' turning the highlight back on.
            If game.EditObj.OrderType = 2 Then
                If game.EditObj.TempUnitList.CheckIfPresent(nr) Then
                    highlight = False
                    attackerMarked = True
                End If
            End If
            If game.EditObj.OrderType = 12 Then
                If game.EditObj.TempUnitList.CheckIfPresent(nr) Then
                    highlight = False
                    attackerMarked = True
                End If
            End If

            If game.EditObj.OrderType = 11 Then
                If game.EditObj.TempUnitList.CheckIfPresent(nr) Then
                    highlight = False
                    attackerMarked = True
                End If
            End If
            If game.EditObj.OrderType = 13 Then
                If game.EditObj.TempUnitList.CheckIfPresent(nr) Then
                    highlight = False
                    attackerMarked = True
                End If
            End If

            If game.EditObj.OrderType = 14 Then
                If game.EditObj.TempUnitList.CheckIfPresent(nr) Then
                    highlight = False
                    attackerMarked = True
                End If
            End If
            If game.EditObj.OrderType = 15 Then
                If game.EditObj.TempUnitList.CheckIfPresent(nr) Then
                    highlight = False
                    attackerMarked = True
                End If
            End If

            ' Order types 9 and 19 highlight both the ordering unit and its target; types 3 and 33
            ' highlight only the ordering unit.
            If game.EditObj.OrderType = 9 Then
                If game.EditObj.OrderUnit = nr Then
                    highlight = True
                End If
                If game.EditObj.OrderTarget = nr Then
                    highlight = True
                End If
            End If

            If game.EditObj.OrderType = 3 Then
                If game.EditObj.OrderUnit = nr Then
                    highlight = True
                End If
            End If

            If game.EditObj.OrderType = 19 Then
                If game.EditObj.OrderUnit = nr Then
                    highlight = True
                End If
                If game.EditObj.OrderTarget = nr Then
                    highlight = True
                End If
            End If

            If game.EditObj.OrderType = 33 Then
                If game.EditObj.OrderUnit = nr Then
                    highlight = True
                End If
            End If

            ' forcehighlight on its own is not enough; the unit must also be the one currently
            ' selected.
            If forcehighlight = True Then
                If game.EditObj.UnitSelected = nr Then
                    highlight = True
                End If
            End If

            ' With the supply layer on, every unit whose HQ field equals the displayed HQ is lit.
            ' The test is on the unit's HQ field, not on nr itself.
            If game.EditObj.LayerSupplyOn Then
                If game.EditObj.LayerSupplyHQ = game.Data.UnitObj(nr).HQ Then
                    highlight = True
                End If
            End If

            ' Order type 43 lights every unit belonging to the AI group currently being edited.
            If game.EditObj.OrderType = 43 Then
                If game.Data.UnitObj(nr).AIGroup = game.EditObj.TempAIGroup Then
                    highlight = True
                End If
            End If

            ' nationrgb is the regime whose colours and sprites the counter borrows. It is the
            ' unit's own regime unless the unit's people define RegCol. It indexes RegimeObj for
            ' the cached backgrounds, the icon, the HQ sprite and all text colours below.
            regime = game.Data.UnitObj(nr).Regime
            people = CInt(game.HandyFunctionsObj.GetUnitPeople(nr))
            nationrgb = regime
            If game.Data.PeopleObj(people).RegCol > -1 Then
                nationrgb = game.Data.PeopleObj(people).RegCol
            End If

            ' The cached background bitmaps are built lazily on first use for the colour regime,
            ' and for OverruleRegime when one is given.
            If IsNothing(game.Data.RegimeObj(nationrgb).TempCounterBig) Then
                game.Data.RegimeObj(nationrgb).DoTempCounterBig()
            End If
            If OverruleRegime > -1 Then
                If IsNothing(game.Data.RegimeObj(OverruleRegime).TempCounterBig) Then
                    game.Data.RegimeObj(OverruleRegime).DoTempCounterBig()
                End If
            End If

            ' Units without a regime get the plain default counter with no tint and no attacker
            ' outline.
            If game.Data.UnitObj(nr).Regime = -1 Then
                DrawMod.DrawSimple(g2, BitmapStore.GetBitmap(game.DEFAULTCOUNTER, 0), tx, ty)
            Else

                ' The historical colour offsets are loaded only under RuleVar(344) = 1; otherwise
                ' they stay 0 and add nothing to the sums below.
                If game.Data.UnitObj(nr).Historical > -1 And game.Data.RuleVar(344) = 1 Then
                    hisRed = game.Data.HistoricalUnitObj(game.Data.UnitObj(nr).Historical).Red
                    hisGreen = game.Data.HistoricalUnitObj(game.Data.UnitObj(nr).Historical).Green
                    hisBlue = game.Data.HistoricalUnitObj(game.Data.UnitObj(nr).Historical).Blue
                End If

                ' A people colour (Red > -1) tints the blank counter. Each channel is (people
                ' value + historical offset) / 256, clamped to 0..1, and passed as value - 1. For
                ' example, Red 128 with offset -20 gives 108/256 ≈ 0.42, passed as -0.58. The
                ' highlighted branch adds 0.4 to the sum before dividing.
                If game.Data.PeopleObj(people).Red > -1 Then
                    If highlight = False Then
                        red2 = CSng((game.Data.PeopleObj(people).Red + hisRed) / 256)
                        green2 = CSng((game.Data.PeopleObj(people).Green + hisGreen) / 256)
                        blue2 = CSng((game.Data.PeopleObj(people).Blue + hisBlue) / 256)

                        If red2 > 1 Then red2 = 1
                        If green2 > 1 Then green2 = 1
                        If blue2 > 1 Then blue2 = 1
                        If red2 < 0 Then red2 = 0
                        If green2 < 0 Then green2 = 0
                        If blue2 < 0 Then blue2 = 0

                        DrawMod.Draw(g2, BitmapStore.GetBitmap(game.DEFAULTCOUNTERBIG, 0), tx, ty, -1 + red2, -1 + green2, -1 + blue2, 1)

                        ' The attacker outline is a white 74×74 frame with a black 72×72 frame one
                        ' pixel inside it, giving a two-tone border.
                        If attackerMarked = True And ShowAttacker = True Then DrawMod.DrawRectangle(g2, tx, ty, 74, 74, 255, 255, 255, 255, 1)
                        If attackerMarked = True And ShowAttacker = True Then DrawMod.DrawRectangle(g2, tx + 1, ty + 1, 72, 72, 0, 0, 0, 255, 1)
                    Else
                        red2 = CSng((0.4 + game.Data.PeopleObj(people).Red + hisRed) / 256)
                        green2 = CSng((0.4 + game.Data.PeopleObj(people).Green + hisGreen) / 256)
                        blue2 = CSng((0.4 + game.Data.PeopleObj(people).Blue + hisBlue) / 256)

                        If red2 > 1 Then red2 = 1
                        If green2 > 1 Then green2 = 1
                        If blue2 > 1 Then blue2 = 1
                        If red2 < 0 Then red2 = 0
                        If green2 < 0 Then green2 = 0
                        If blue2 < 0 Then blue2 = 0

                        DrawMod.Draw(g2, BitmapStore.GetBitmap(game.DEFAULTCOUNTERBIG, 0), tx, ty, -1 + red2, -1 + green2, -1 + blue2, 1)

                        If attackerMarked = True And ShowAttacker = True Then DrawMod.DrawRectangle(g2, tx, ty, 74, 74, 255, 255, 255, 255, 1)
                        If attackerMarked = True And ShowAttacker = True Then DrawMod.DrawRectangle(g2, tx + 1, ty + 1, 72, 72, 0, 0, 0, 255, 1)

                    End If
                Else
                    ' Without a people colour, a non-zero historical offset still forces a
                    ' per-call tint, this time built from the unit's regime colour rather than
                    ' from the cached bitmap.
                    If hisRed <> 0 Or hisGreen <> 0 Or hisBlue <> 0 Then 'has historical colour overrule
                        If highlight = False Then
                            red2 = CSng((game.Data.RegimeObj(regime).Red + hisRed) / 256)
                            green2 = CSng((game.Data.RegimeObj(regime).Green + hisGreen) / 256)
                            blue2 = CSng((game.Data.RegimeObj(regime).Blue + hisBlue) / 256)

                            If red2 > 1 Then red2 = 1
                            If green2 > 1 Then green2 = 1
                            If blue2 > 1 Then blue2 = 1
                            If red2 < 0 Then red2 = 0
                            If green2 < 0 Then green2 = 0
                            If blue2 < 0 Then blue2 = 0

                            DrawMod.Draw(g2, BitmapStore.GetBitmap(game.DEFAULTCOUNTERBIG, 0), tx, ty, -1 + red2, -1 + green2, -1 + blue2, 1)

                            If attackerMarked = True And ShowAttacker = True Then DrawMod.DrawRectangle(g2, tx, ty, 74, 74, 255, 255, 255, 255, 1)
                            If attackerMarked = True And ShowAttacker = True Then DrawMod.DrawRectangle(g2, tx + 1, ty + 1, 72, 72, 0, 0, 0, 255, 1)
                        Else
                            red2 = CSng((0.4 + game.Data.RegimeObj(regime).Red + hisRed) / 256)
                            green2 = CSng((0.4 + game.Data.RegimeObj(regime).Green + hisGreen) / 256)
                            blue2 = CSng((0.4 + game.Data.RegimeObj(regime).Blue + hisBlue) / 256)

                            If red2 > 1 Then red2 = 1
                            If green2 > 1 Then green2 = 1
                            If blue2 > 1 Then blue2 = 1
                            If red2 < 0 Then red2 = 0
                            If green2 < 0 Then green2 = 0
                            If blue2 < 0 Then blue2 = 0
                            DrawMod.Draw(g2, BitmapStore.GetBitmap(game.DEFAULTCOUNTERBIG, 0), tx, ty, -1 + red2, -1 + green2, -1 + blue2, 1)

                            If attackerMarked = True And ShowAttacker = True Then DrawMod.DrawRectangle(g2, tx, ty, 74, 74, 255, 255, 255, 255, 1)
                            If attackerMarked = True And ShowAttacker = True Then DrawMod.DrawRectangle(g2, tx + 1, ty + 1, 72, 72, 0, 0, 0, 255, 1)
                        End If
                    Else
                        ' With no colour offsets at all, the pre-rendered normal or highlighted
                        ' background of the colour regime is copied as is.
                        If highlight = False Then
                            DrawMod.DrawSimple(g2, game.Data.RegimeObj(nationrgb).TempCounterBig, tx, ty)

                            If attackerMarked = True And ShowAttacker = True Then DrawMod.DrawRectangle(g2, tx, ty, 74, 74, 255, 255, 255, 255, 1)
                            If attackerMarked = True And ShowAttacker = True Then DrawMod.DrawRectangle(g2, tx + 1, ty + 1, 72, 72, 0, 0, 0, 255, 1)
                        Else
                            DrawMod.DrawSimple(g2, game.Data.RegimeObj(nationrgb).TempCounterBigHigh, tx, ty)

                            If attackerMarked = True And ShowAttacker = True Then DrawMod.DrawRectangle(g2, tx, ty, 74, 74, 255, 255, 255, 255, 1)
                            If attackerMarked = True And ShowAttacker = True Then DrawMod.DrawRectangle(g2, tx + 1, ty + 1, 72, 72, 0, 0, 0, 255, 1)
                        End If
                    End If
                End If
            End If

        ElseIf OverruleHis > -1 And OverruleRegime > -1 Then
            ' Overrule mode draws only OverruleRegime's cached background. With OverruleHis > -1
            ' but OverruleRegime = -1, neither branch runs, so the counter has no background.
            If OverruleRegime > -1 Then
                If IsNothing(game.Data.RegimeObj(OverruleRegime).TempCounterBig) Then
                    game.Data.RegimeObj(OverruleRegime).DoTempCounterBig()
                End If
            End If

            DrawMod.DrawSimple(g2, game.Data.RegimeObj(OverruleRegime).TempCounterBig, tx, ty)


        End If


        If OverruleHis = -1 Then

            ' HQMove is the horizontal offset added to every symbol position; it stays 0
            ' throughout this method.
            HQMove = 0
            If game.Data.UnitObj(nr).HQ = -1 And game.Data.UnitObj(nr).IsHQ = False Then HQMove = 0

            ' The band colour comes from the HQ unit's own Red/Green/Blue and fades to a darker
            ' copy lowered by 66 per channel, floored at 0. For example, (200,100,50) fades to
            ' (134,34,0). Under RuleVar(847) the band is 18 px wide at alpha 170. Otherwise it is
            ' 14 px wide, opaque for the side to move or in the setup round, and alpha 128 for
            ' other sides.
            If reconCoords.x > 1 Then
                If hq > -1 Then
                    red2 = game.Data.UnitObj(hq).Red
                    green2 = game.Data.UnitObj(hq).Green
                    blue2 = game.Data.UnitObj(hq).Blue

                    red3 = red2 - (255 - 189)
                    green3 = green2 - (255 - 189)
                    blue3 = blue2 - (255 - 189)

                    If red3 < 0 Then red3 = 0
                    If green3 < 0 Then green3 = 0
                    If blue3 < 0 Then blue3 = 0

                    If game.Data.Round = 0 Or game.Data.Turn = game.Data.UnitObj(hq).Regime Then
                        If game.Data.RuleVar(847) = 1 Then
                            DrawMod.DrawBlockGradient2(g2, tx + 1, ty + 1, 18, 72, Color.FromArgb(170, red2, green2, blue2), Color.FromArgb(170, red3, green3, blue3))
                        Else
                            DrawMod.DrawBlockGradient2(g2, tx + 1, ty + 1, 14, 72, Color.FromArgb(255, red2, green2, blue2), Color.FromArgb(255, red3, green3, blue3))
                        End If
                    Else
                        If game.Data.RuleVar(847) = 1 Then
                            DrawMod.DrawBlockGradient2(g2, tx + 1, ty + 1, 18, 72, Color.FromArgb(170, red2, green2, blue2), Color.FromArgb(170, red3, green3, blue3))
                        Else
                            DrawMod.DrawBlockGradient2(g2, tx + 1, ty + 1, 14, 72, Color.FromArgb(128, red2, green2, blue2), Color.FromArgb(128, red3, green3, blue3))
                        End If
                    End If
                End If
            End If
            ' An HQ tied to a historical unit shows HandCardCounter + 1 mini cards, stacked 6 px
            ' apart from ty + 19, but only to its own or allied regimes. For example,
            ' HandCardCounter 2 draws three cards at ty + 19, 25 and 31; a value of -1 draws none.
            If game.Data.UnitObj(nr).IsHQ And game.Data.UnitObj(nr).Historical > -1 Then
                If game.HandyFunctionsObj.IsAlliedOrSelf(game.Data.Turn, game.Data.UnitObj(nr).Regime, False) Then
                    lh = game.Data.HistoricalUnitObj(game.Data.UnitObj(nr).Historical).HandCardCounter + 1

                    If lh > 0 Then
                        For counter1 = 1 To lh
                            DrawMod.DrawSimple(g2, BitmapStore.GetBitmap(game.MINICARDBIG, 0), tx + 2, ty + 13 + (6 * counter1))
                        Next
                    End If
                End If
            End If

            ' The national icon uses sprite variant 1 at x + 2 under RuleVar(847), otherwise
            ' variant 0 at x + 4.
            If game.Data.RuleVar(847) = 1 Then
                DrawMod.DrawSimple(g2, BitmapStore.GetBitmap(game.Data.RegimeObj(nationrgb).NationalIconSprite, 1), tx + 2, ty + 1)
            Else
                DrawMod.DrawSimple(g2, BitmapStore.GetBitmap(game.Data.RegimeObj(nationrgb).NationalIconSprite, 0), tx + 4, ty + 1)
            End If

            ' Alpha1 starts at -1 so that a symbol group whose weighted total is 0 can still win
            ' the comparison 0 > -1.
            small = -1
            Alpha1 = -1
            move = -1
            If reconCoords.x > 1 Then

                If game.Data.UnitObj(nr).IsHQ = False Then

                    ' First pass: for each SF (indices 0..SFCount inclusive), SymbolWeight × Qty
                    ' is added to the total of its SymbolGroup, and the group whose running total
                    ' first rises above every earlier maximum is kept. Ties keep the earlier
                    ' group, because the test is strictly greater. For example, 10 infantry of
                    ' weight 1 give 10, and 4 tanks of weight 3 give 12, so the tank group wins.
                    For i = 0 To game.Data.UnitObj(nr).SFCount
                        valueHold = game.Data.UnitObj(nr).SFList(i)
                        sfType = game.Data.SFObj(valueHold).Type
                        allowedCount = game.Data.SFObj(valueHold).Qty
                        ' The sea test needs map coordinates, so it runs only for units placed on
                        ' the map (X > -1).
                        If game.Data.UnitObj(nr).X > -1 Then
                            If sfType > -1 Then
                                ' On a sea hex, every SF type whose Theater is not 1 is dropped
                                ' from the count, so the symbol reflects only what can be shown at
                                ' sea.
                                If game.Data.SFTypeObj(sfType).Theater <> 1 And game.Data.LandscapeTypeObj(game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.Data.UnitObj(nr).X, game.Data.UnitObj(nr).Y).LandscapeType).IsSea Then sfType = -1
                            End If
                        End If
                        If sfType > -1 Then
                            Dim symbolType = game.Data.SFTypeObj(sfType).SymbolGroup
                            Dim symbolWeight = game.Data.SFTypeObj(sfType).SymbolWeight
                            If symbolType > -1 Then
                                totalSize(symbolType) = totalSize(symbolType) + (symbolWeight * allowedCount)
                                If totalSize(symbolType) > Alpha1 Then
                                    Alpha1 = totalSize(symbolType)
                                    move = symbolType
                                End If
                            End If
                        End If
                    Next

                    ' VB's And binds tighter than Or, so this reads: a group was found, OR
                    ' (historical unit AND HideUnit = 2), OR RuleVar(344) = 0.
                    If move > -1 Or (game.Data.UnitObj(nr).Historical > -1 And game.EditObj.HideUnit = 2 Or game.Data.RuleVar(344) = 0) Then 'counter does have at least one showable SF

                        ' The winning group is saved, then the totals are zeroed up to
                        ' SFTypeCounter so that the array can be reused, indexed by SF type, in
                        ' the second pass.
                        bestGroup = move
                        move = -1
                        Alpha1 = 0

                        For i = 0 To game.Data.SFTypeCounter
                            totalSize(i) = 0
                        Next

                        ' Second pass: only SFs in the winning group count, and the single SF type
                        ' with the largest SymbolWeight × Qty supplies the symbol. Ties again go
                        ' to the first type to reach the maximum.
                        For i = 0 To game.Data.UnitObj(nr).SFCount
                            valueHold = game.Data.UnitObj(nr).SFList(i)
                            sfType = game.Data.SFObj(valueHold).Type
                            allowedCount = game.Data.SFObj(valueHold).Qty
                            Dim symbolType = game.Data.SFTypeObj(sfType).SymbolGroup
                            Dim symbolWeight = game.Data.SFTypeObj(sfType).SymbolWeight
                            If symbolType = bestGroup Then
                                totalSize(sfType) = totalSize(sfType) + (symbolWeight * allowedCount)
                                If totalSize(sfType) > Alpha1 Then
                                    Alpha1 = totalSize(sfType)
                                    move = sfType
                                End If
                            End If
                        Next

                        If move > -1 Or (game.Data.UnitObj(nr).Historical > -1 And game.EditObj.HideUnit = 2 Or game.Data.RuleVar(344) = 0) Then 'Type shown

                            If move > -1 Then valueHold = game.Data.SFTypeObj(move).SymbolSpriteID

                            'extra
                            height = -1

                            ' A regime ExtraGraphicUse code takes precedence over the people's
                            ' code. When several ExtraCode entries match, the last one in the list
                            ' supplies the replacement sprite.
                            If regime > -1 And move > -1 Then
                                If game.Data.RegimeObj(regime).ExtraGraphicUse > -1 Then
                                    For j = 0 To game.Data.SFTypeObj(move).ExtraCounter
                                        If game.Data.SFTypeObj(move).ExtraCode(j) = game.Data.RegimeObj(regime).ExtraGraphicUse Then
                                            valueHold = game.Data.SFTypeObj(move).ExtraSymbolSpriteID(j)
                                        End If
                                    Next
                                Else
                                    If game.Data.PeopleObj(people).ExtraGraphicUse > -1 Then
                                        For j = 0 To game.Data.SFTypeObj(move).ExtraCounter
                                            If game.Data.SFTypeObj(move).ExtraCode(j) = game.Data.PeopleObj(people).ExtraGraphicUse Then
                                                valueHold = game.Data.SFTypeObj(move).ExtraSymbolSpriteID(j)
                                            End If
                                        Next
                                    End If
                                End If
                            End If

                            c1 = valueHold
                            ' In HideUnit mode 2, for a historical unit under RuleVar(344) = 1,
                            ' the symbol is swapped for the game.NATO sprite indexed by Counter.
                            ' This happens only when Counter is within 1..upper bound of that
                            ' array, and the symbol then moves down 12 px. A valid sub-part
                            ' designation adds a second game.NATO sprite as the overlay.
                            If game.EditObj.HideUnit = 2 Then
                                If game.Data.UnitObj(nr).Historical > -1 And game.Data.RuleVar(344) = 1 Then
                                    If game.Data.HistoricalUnitObj(game.Data.UnitObj(nr).Historical).Counter > 0 And game.Data.HistoricalUnitObj(game.Data.UnitObj(nr).Historical).Counter <= game.NATO.GetUpperBound(0) Then
                                        valueHold = game.NATO(game.Data.HistoricalUnitObj(game.Data.UnitObj(nr).Historical).Counter)
                                        mx1 = 12
                                        If game.Data.UnitObj(nr).HistoricalSubPart > -1 Then
                                            If game.Data.HistoricalUnitObj(game.Data.UnitObj(nr).Historical).Designation(game.Data.UnitObj(nr).HistoricalSubPart) > -1 Then
                                                height = game.NATO(game.Data.HistoricalUnitObj(game.Data.UnitObj(nr).Historical).Designation(game.Data.UnitObj(nr).HistoricalSubPart))
                                            End If
                                        End If
                                    End If
                                End If
                            End If

                            small = valueHold
                            regime = game.Data.UnitObj(nr).Regime

                            ' A type with SymbolOverrule keeps its own colours (all channels 1
                            ' means no tint). Otherwise the symbol is tinted with the colour
                            ' regime's Red2/Green2/Blue2, scaled by 1/255.
                            If regime > -1 And move > -1 Then
                                If game.Data.SFTypeObj(move).SymbolOverrule = True Then
                                    red2 = 1
                                    green2 = 1
                                    blue2 = 1
                                Else
                                    red2 = CSng(game.Data.RegimeObj(nationrgb).Red2 / 255)
                                    green2 = CSng(game.Data.RegimeObj(nationrgb).Green2 / 255)
                                    blue2 = CSng(game.Data.RegimeObj(nationrgb).Blue2 / 255)
                                End If

                                'mirror when needed
                                If game.Data.RegimeObj(regime).Mirror = True And Not (game.EditObj.HideUnit = 2 And game.Data.UnitObj(nr).Historical > -1) Then
                                    ' Scale then Translate, both prepended, map x to -(x + t).
                                    ' With t = -(2·tx + 90) a point at x becomes 2·tx + 90 - x,
                                    ' which mirrors the symbol about tx + 45. For example, with tx
                                    ' = 100, x = 100 maps to 190. The untargeted case uses t =
                                    ' -90, which mirrors about x = 45 and so lines up when tx is
                                    ' 0.
                                    Dim NewMatrix As New System.Drawing.Drawing2D.Matrix
                                    NewMatrix.Scale(-1, 1)
                                    If IsNothing(toG) Then
                                        NewMatrix.Translate(-90, 0)
                                    Else
                                        NewMatrix.Translate(-((2 * tx) + 90), 0)
                                    End If
                                    g2.Transform = NewMatrix
                                End If

                                ' Under RuleVar(847) the symbol moves 6 px up in the historical
                                ' mode (12 becomes 6) and 5 px down in mode 1 (0 becomes 5).
                                If game.Data.RuleVar(847) = 1 And game.EditObj.HideUnit = 2 Then mx1 = mx1 - 6
                                If game.Data.RuleVar(847) = 1 And game.EditObj.HideUnit = 1 Then mx1 = mx1 + (6 - 1)

                                ' Own units that already moved or attacked have each tint channel
                                ' divided by 1.2, so they look darker. Units that cannot move get
                                ' half the tint at alpha 0.5. For example, Red2 = 204 gives 0.8,
                                ' passed as -0.2 normally, -0.33 after moving, and -0.6 when
                                ' immobile.
                                If CanMove = True Then
                                    If game.Data.Turn = game.Data.UnitObj(nr).Regime And (game.Data.UnitObj(nr).DidMove = True Or game.Data.UnitObj(nr).DidAttack = True) Then
                                        If valueHold > 0 Then
                                            DrawMod.Draw(g2, BitmapStore.GetBitmap(valueHold, 1), HQMove + tx, ty + mx1, -1 + (red2 / 1.2), -1 + (green2 / 1.2), -1 + (blue2 / 1.2), 1)
                                        End If
                                        ' ResetTransform clears the whole transform of g2,
                                        ' including any transform set by a caller on toG. That
                                        ' clearing is also why the overlay drawn next is never
                                        ' mirrored.
                                        g2.ResetTransform()
                                        If height > -1 Then
                                            DrawMod.Draw(g2, BitmapStore.GetBitmap(height, 1), HQMove + tx, ty + mx1, -1 + (red2 / 1.2), -1 + (green2 / 1.2), -1 + (blue2 / 1.2), 1)
                                        End If
                                    Else
                                        ' An untinted symbol (all channels 1) is drawn with
                                        ' DrawSimple instead of a zero tint through Draw.
                                        If red2 = 1 And green2 = 1 And blue2 = 1 Then
                                            If valueHold > 0 Then
                                                DrawMod.DrawSimple(g2, BitmapStore.GetBitmap(valueHold, 1), HQMove + tx, ty + mx1)
                                            End If
                                            g2.ResetTransform()
                                            If height > -1 Then
                                                DrawMod.DrawSimple(g2, BitmapStore.GetBitmap(height, 1), HQMove + tx, ty + mx1)
                                            End If
                                        Else
                                            If valueHold > 0 Then
                                                DrawMod.Draw(g2, BitmapStore.GetBitmap(valueHold, 1), HQMove + tx, ty + mx1, -1 + red2, -1 + green2, -1 + blue2, 1)
                                            End If
                                            g2.ResetTransform()
                                            If height > -1 Then
                                                DrawMod.Draw(g2, BitmapStore.GetBitmap(height, 1), HQMove + tx, ty + mx1, -1 + red2, -1 + green2, -1 + blue2, 1)
                                            End If
                                        End If
                                    End If
                                Else
                                    If valueHold > 0 Then
                                        DrawMod.Draw(g2, BitmapStore.GetBitmap(valueHold, 1), HQMove + tx, ty + mx1, -1 + (red2 / 2), -1 + (green2 / 2), -1 + (blue2 / 2), 0.5!)
                                    End If
                                    g2.ResetTransform()
                                    If height > -1 Then
                                        DrawMod.Draw(g2, BitmapStore.GetBitmap(height, 1), HQMove + tx, ty + mx1, -1 + (red2 / 2), -1 + (green2 / 2), -1 + (blue2 / 2), 0.5!)
                                    End If
                                End If
                            Else
                                ' Without a regime or a chosen SF type, the symbol is drawn
                                ' untinted and the transform is still reset.
                                If valueHold > 0 Then
                                    DrawMod.DrawSimple(g2, BitmapStore.GetBitmap(valueHold, 1), HQMove + tx, ty + mx1)
                                End If
                                g2.ResetTransform()
                                If height > -1 Then
                                    DrawMod.DrawSimple(g2, BitmapStore.GetBitmap(height, 1), HQMove + tx, ty + mx1)
                                End If
                            End If
                        End If
                    End If

                Else 'HQ Big

                    If game.EditObj.HideUnit = 2 And game.Data.UnitObj(nr).Historical > -1 And game.Data.RuleVar(344) = 1 Then
                        mx1 = 8
                    End If
                    ' In this branch the unit is always an HQ, so its symbol sits at vertical
                    ' offset 0 whatever the line above set.
                    If game.Data.UnitObj(nr).IsHQ Then mx1 = 0


                    move = -1

                    regime = game.Data.UnitObj(nr).Regime
                    If regime > -1 Then
                        ' The HQ symbol is the colour regime's HQSpriteNr. A historical unit with
                        ' Counter > 0 uses game.NATO(Counter) instead. Here the tint divides by
                        ' 256, and HQSpriteOverrule selects no tint.
                        valueHold = game.Data.RegimeObj(nationrgb).HQSpriteNr
                        If game.Data.UnitObj(nr).Historical > -1 Then
                            If game.Data.HistoricalUnitObj(game.Data.UnitObj(nr).Historical).Counter > 0 Then
                                valueHold = game.NATO(game.Data.HistoricalUnitObj(game.Data.UnitObj(nr).Historical).Counter)
                            End If
                        End If

                        If game.Data.RegimeObj(nationrgb).HQSpriteOverrule = False Then
                            red2 = CSng(game.Data.RegimeObj(nationrgb).Red2 / 256)
                            green2 = CSng(game.Data.RegimeObj(nationrgb).Green2 / 256)
                            blue2 = CSng(game.Data.RegimeObj(nationrgb).Blue2 / 256)
                        Else
                            red2 = 1
                            green2 = 1
                            blue2 = 1
                        End If

                        ' The same shading rule as for unit symbols applies: darker after moving
                        ' or attacking, and half opacity when the unit cannot move.
                        If CanMove = True Then
                            If game.Data.Turn = game.Data.UnitObj(nr).Regime And (game.Data.UnitObj(nr).DidMove = True Or game.Data.UnitObj(nr).DidAttack = True) Then
                                DrawMod.Draw(g2, BitmapStore.GetBitmap(valueHold, 1), HQMove + tx, ty + mx1, -1 + (red2 / 1.2), -1 + (green2 / 1.2), -1 + (blue2 / 1.2), 1)
                            Else
                                DrawMod.Draw(g2, BitmapStore.GetBitmap(valueHold, 1), HQMove + tx, ty + mx1, -1 + red2, -1 + green2, -1 + blue2, 1)
                            End If
                        Else
                            DrawMod.Draw(g2, BitmapStore.GetBitmap(valueHold, 1), HQMove + tx, ty + mx1, -1 + red2, -1 + green2, -1 + blue2, 0.5!)
                        End If
                    End If
                End If
            End If
        Else
            If OverruleHis > -1 And OverrulePower <> -9999 And game.Data.RuleVar(344) = 1 Then
            End If
        End If

        'Power
        If OverruleHis = -1 Then
            ' The text colour is the colour regime's Red2/Green2/Blue2. The outline colour is
            ' black, except that when all three text channels are below 128 it becomes white so
            ' dark text keeps a visible edge. For example, text (40,40,100) gets a white outline.
            regime = game.Data.UnitObj(nr).Regime
            red2 = game.Data.RegimeObj(nationrgb).Red2
            green2 = game.Data.RegimeObj(nationrgb).Green2
            blue2 = game.Data.RegimeObj(nationrgb).Blue2
            red3 = 0
            blue3 = 0
            green3 = 0

            If red2 < 128 And green2 < 128 And blue2 < 128 Then
                red3 = 255
                blue3 = 255
                green3 = 255
            End If

            ' At recon level 2, reconCoords.y is handed to GetPower; every other level passes -1
            ' in that position.
            If reconCoords.x = 2 Then
                temppower = game.HandyFunctionsObj.GetPower(nr, game.Data.Turn, False, False, True, reconCoords.y, False, False)
            Else
                temppower = game.HandyFunctionsObj.GetPower(nr, game.Data.Turn, False, False, True, -1, False, False)
            End If

        End If
        ' The power is capped at 999 so it never exceeds three digits. After the cap,
        ' OverrulePower > -1 replaces the value outright, and the sentinel -9999 is carried on so
        ' that it suppresses the historical designation below.
        If temppower > 999 Then
            temppower = 999
        End If
        If OverrulePower > -1 Then
            temppower = OverrulePower
        ElseIf OverrulePower = -9999 Then
            temppower = -9999
        End If

        ' In overrule mode the text colours come from OverruleRegime, and the outline colour is
        ' left at its default.
        If OverruleHis > -1 Then
            red2 = game.Data.RegimeObj(OverruleRegime).Red2
            green2 = game.Data.RegimeObj(OverruleRegime).Green2
            blue2 = game.Data.RegimeObj(OverruleRegime).Blue2
        End If

        ' x starts at 16, which is the left margin just past the HQ band.
        x = 16
        If reconCoords.x > 1 Or OverruleHis > -1 Then

            If OverruleHis = -1 Then
                ha = game.Data.UnitObj(nr).Historical
            Else
                ha = OverruleHis
            End If

            ' The designation and power are shown either in HideUnit mode 2 for a historical unit,
            ' or always under RuleVar(847). Under RuleVar(847) without a historical unit, ha is
            ' -1, so only the power is drawn.
            If (game.EditObj.HideUnit = 2 And ha > -1) Or (game.Data.RuleVar(847) = 1) Then

                If ha > -1 And temppower <> -9999 Then
                    ' The first letter is upper-cased. The name counts as a plain number only if
                    ' it equals Str(Val(name)) after trimming. For example, "12" passes; "12th
                    ' Panzer" (Val 12) and "007" (Val 7) do not, and take the text path instead.
                    numbers = game.Data.HistoricalUnitObj(ha).CounterString
                    numbers = UCase(Microsoft.VisualBasic.Left(numbers, 1)) & (Mid(numbers, 2))
                    sr = Str(VB.Val(numbers))
                    If VB.Trim(numbers) = VB.Trim(sr) Then 'we have a number

                        numbers = VB.Trim(numbers)
                        n = CInt(Microsoft.VisualBasic.Val(numbers))
                        sr = ""

                        ' Adding 10 or 100 before Mod keeps the remainders non-negative for small
                        ' negative values. For example, 21 gives remainders 1 and 21, so "st"; 11
                        ' gives 1 and 11, so "th"; 112 gives 2 and 12, so "th"; 3 gives "rd".
                        If (n + 10) Mod 10 = 1 And (n + 100) Mod 100 <> 11 Then
                            sr = sr & "st"
                        ElseIf (n + 10) Mod 10 = 2 And (n + 100) Mod 100 <> 12 Then
                            sr = sr & "nd"
                        ElseIf (n + 10) Mod 10 = 3 And (n + 100) Mod 100 <> 13 Then
                            sr = sr & "rd"
                        Else
                            sr = sr & "th"
                        End If

                        ' The widths of the suffix (stdFont2) and the number (stdFont1) are summed
                        ' and centred in a 58 px field starting at x = 16. For example, a width of
                        ' 30 gives x = 16 + 14 = 30. TEXTSIZE is left holding the number's size,
                        ' which is used to step past the number before the suffix.
                        TEXTSIZE = g2.MeasureString(sr, stdFont2)
                        pw = CInt(TEXTSIZE.Width)

                        TEXTSIZE = g2.MeasureString(numbers, stdFont1)
                        pw = CInt(pw + TEXTSIZE.Width)

                        x = x + CInt((32 + 26 - pw) / 2)

                        ' In normal mode, non-HQ units put the designation along the top edge (ty
                        ' + 2). HQs and overrule counters put it in the middle (ty + 22), with a
                        ' tighter step before the suffix.
                        s = 0
                        If OverruleHis <= -1 Then
                            If game.Data.UnitObj(nr).IsHQ = False Then s = 1
                        End If
                        If s = 1 Then
                            If CanMove = True Or OverruleHis > -1 Then
                                If game.Data.Turn = game.Data.UnitObj(nr).Regime And (game.Data.UnitObj(nr).DidMove = True Or game.Data.UnitObj(nr).DidAttack = True) Then
                                    DrawMod.DrawTextColouredBradatroCounter(g2, VB.Trim(numbers), stdFont1, tx + x, ty + 2, Color.FromArgb(255, CInt(red2 / 1.2), CInt(green2 / 1.2), CInt(blue2 / 1.2)), False)
                                Else
                                    DrawMod.DrawTextColouredBradatroCounter(g2, VB.Trim(numbers), stdFont1, tx + x, ty + 2, Color.FromArgb(255, CInt(red2), CInt(green2), CInt(blue2)), False)
                                End If
                            Else
                                DrawMod.DrawTextColouredBradatroCounter(g2, VB.Trim(numbers), stdFont1, tx + x, ty + 2, Color.FromArgb(128, CInt(red2), CInt(green2), CInt(blue2)), False)
                            End If
                            x = CInt(x + (TEXTSIZE.Width - 2))
                            If CanMove = True Or OverruleHis > -1 Then
                                If game.Data.Turn = game.Data.UnitObj(nr).Regime And (game.Data.UnitObj(nr).DidMove = True Or game.Data.UnitObj(nr).DidAttack = True) Then
                                    DrawMod.DrawTextColouredBradatroCounter(g2, VB.Trim(sr), stdFont2, tx + x, ty + 2, Color.FromArgb(255, CInt(red2 / 1.2), CInt(green2 / 1.2), CInt(blue2 / 1.2)), False)
                                Else
                                    DrawMod.DrawTextColouredBradatroCounter(g2, VB.Trim(sr), stdFont2, tx + x, ty + 2, Color.FromArgb(255, CInt(red2), CInt(green2), CInt(blue2)), False)
                                End If
                            Else
                                DrawMod.DrawTextColouredBradatroCounter(g2, VB.Trim(sr), stdFont2, tx + x, ty + 2, Color.FromArgb(128, CInt(red2), CInt(green2), CInt(blue2)), False)
                            End If
                        Else
                            If CanMove = True Or OverruleHis > -1 Then
                                If game.Data.Turn = game.Data.UnitObj(nr).Regime And (game.Data.UnitObj(nr).DidMove = True Or game.Data.UnitObj(nr).DidAttack = True) Then
                                    DrawMod.DrawTextColouredBradatroCounter(g2, VB.Trim(numbers), stdFont1, tx + x, ty + 22, Color.FromArgb(255, CInt(red2 / 1.2), CInt(green2 / 1.2), CInt(blue2 / 1.2)), False)
                                Else
                                    DrawMod.DrawTextColouredBradatroCounter(g2, VB.Trim(numbers), stdFont1, tx + x, ty + 22, Color.FromArgb(255, CInt(red2), CInt(green2), CInt(blue2)), False)
                                End If
                            Else
                                DrawMod.DrawTextColoured(g2, VB.Trim(numbers), stdFont1, tx + x, ty + 22, Color.FromArgb(128, CInt(red2), CInt(green2), CInt(blue2)))
                            End If
                            x = CInt(x + (TEXTSIZE.Width - 6))
                            If CanMove = True Or OverruleHis > -1 Then
                                If game.Data.Turn = game.Data.UnitObj(nr).Regime And (game.Data.UnitObj(nr).DidMove = True Or game.Data.UnitObj(nr).DidAttack = True) Then
                                    DrawMod.DrawTextColouredBradatroCounter(g2, VB.Trim(sr), stdFont2, tx + x, ty + 22, Color.FromArgb(255, CInt(red2 / 1.2), CInt(green2 / 1.2), CInt(blue2 / 1.2)), False)
                                Else
                                    DrawMod.DrawTextColouredBradatroCounter(g2, VB.Trim(sr), stdFont2, tx + x, ty + 22, Color.FromArgb(255, CInt(red2), CInt(green2), CInt(blue2)), False)
                                End If
                            Else
                                DrawMod.DrawTextColouredBradatroCounter(g2, VB.Trim(sr), stdFont2, tx + x, ty + 22, Color.FromArgb(128, CInt(red2), CInt(green2), CInt(blue2)), False)
                            End If
                        End If

                    Else

                        ' A text name for a non-HQ unit is centred in 56 px from x = 16 while
                        ' narrower than 60 px. Wider names are recentred in 64 px from x = 12. For
                        ' example, a width of 40 gives x = 24, and a width of 62 gives x = 13.
                        s = 0
                        If OverruleHis <= -1 Then
                            If game.Data.UnitObj(nr).IsHQ = False Then s = 1
                        End If
                        If s = 1 Then
                            TEXTSIZE = g2.MeasureString(numbers, stdFont1)
                            pw = CInt(TEXTSIZE.Width)
                            x = 16 + CInt(((56 - pw) / 2))
                            If pw < 60 Then
                                If CanMove = True Or OverruleHis > -1 Then
                                    If game.Data.Turn = game.Data.UnitObj(nr).Regime And (game.Data.UnitObj(nr).DidMove = True Or game.Data.UnitObj(nr).DidAttack = True) Then
                                        DrawMod.DrawTextColouredBradatroCounter(g2, VB.Trim(numbers), stdFont1, tx + x, ty + 2, Color.FromArgb(255, CInt(red2 / 1.2), CInt(green2 / 1.2), CInt(blue2 / 1.2)), False)
                                    Else
                                        DrawMod.DrawTextColouredBradatroCounter(g2, VB.Trim(numbers), stdFont1, tx + x, ty + 2, Color.FromArgb(255, CInt(red2), CInt(green2), CInt(blue2)), False)
                                    End If
                                Else
                                    DrawMod.DrawTextColouredBradatroCounter(g2, VB.Trim(numbers), stdFont1, tx + x, ty + 2, Color.FromArgb(128, CInt(red2), CInt(green2), CInt(blue2)), False)
                                End If
                            Else
                                TEXTSIZE = g2.MeasureString(numbers, stdFont1)
                                pw = CInt(TEXTSIZE.Width)
                                x = 12 + CInt(((64 - pw) / 2))
                                If CanMove = True Or OverruleHis > -1 Then
                                    If game.Data.Turn = game.Data.UnitObj(nr).Regime And (game.Data.UnitObj(nr).DidMove = True Or game.Data.UnitObj(nr).DidAttack = True) Then
                                        DrawMod.DrawTextColouredBradatroCounter(g2, VB.Trim(numbers), stdFont1, tx + x, ty + 2, Color.FromArgb(255, CInt(red2 / 1.2), CInt(green2 / 1.2), CInt(blue2 / 1.2)), False)
                                    Else
                                        DrawMod.DrawTextColouredBradatroCounter(g2, VB.Trim(numbers), stdFont1, tx + x, ty + 2, Color.FromArgb(255, CInt(red2), CInt(green2), CInt(blue2)), False)
                                    End If
                                Else
                                    DrawMod.DrawTextColouredBradatroCounter(g2, VB.Trim(numbers), stdFont1, tx + x, ty + 2, Color.FromArgb(128, CInt(red2), CInt(green2), CInt(blue2)), False)
                                End If
                            End If
                        Else
                            ' HQ and overrule names are shortened one character at a time until
                            ' they measure at most 99 px, then centred. Under RuleVar(847) this
                            ' uses BradatroFont3 in 64 px at ty + 44; otherwise BradatroFont4 in 56 px at
                            ' ty + 48. Wide names start left of tx. For example, a width of 99
                            ' gives 16 + CInt(-17.5) = 16 - 18 = -2.
                            If game.Data.RuleVar(847) = 1 Then
                                numbers = Microsoft.VisualBasic.Left(numbers, Len(numbers))

                                TEXTSIZE = g2.MeasureString(numbers, game.BradatroFont3)
                                pw = CInt(TEXTSIZE.Width)

                                While pw > 99
                                    numbers = Microsoft.VisualBasic.Left(numbers, Len(numbers) - 1)
                                    TEXTSIZE = g2.MeasureString(numbers, game.BradatroFont3)
                                    pw = CInt(TEXTSIZE.Width)
                                End While

                                x = x + CInt((64 - pw) / 2)
                                If CanMove = True Or OverruleHis > -1 Then
                                    If game.Data.Turn = game.Data.UnitObj(nr).Regime And (game.Data.UnitObj(nr).DidMove = True Or game.Data.UnitObj(nr).DidAttack = True) Then
                                        DrawMod.DrawTextColouredBradatro(g2, VB.Trim(numbers), game.BradatroFont3, tx + x, ty + 48 - 4, Color.FromArgb(255, CInt(red2 / 1.2), CInt(green2 / 1.2), CInt(blue2 / 1.2)), False)
                                    Else
                                        DrawMod.DrawTextColouredBradatro(g2, VB.Trim(numbers), game.BradatroFont3, tx + x, ty + 48 - 4, Color.FromArgb(255, CInt(red2), CInt(green2), CInt(blue2)), False)
                                    End If
                                Else
                                    DrawMod.DrawTextColouredBradatro(g2, VB.Trim(numbers), game.BradatroFont3, tx + x, ty + 48 - 4, Color.FromArgb(128, CInt(red2), CInt(green2), CInt(blue2)), False)
                                End If

                            Else
                                numbers = Microsoft.VisualBasic.Left(numbers, Len(numbers))
                                TEXTSIZE = g2.MeasureString(numbers, game.BradatroFont4)
                                pw = CInt(TEXTSIZE.Width)

                                While pw > 99
                                    numbers = Microsoft.VisualBasic.Left(numbers, Len(numbers) - 1)
                                    TEXTSIZE = g2.MeasureString(numbers, game.BradatroFont4)
                                    pw = CInt(TEXTSIZE.Width)
                                End While

                                x = x + CInt(((48 + 8) - pw) / 2)
                                If CanMove = True Or OverruleHis > -1 Then
                                    If game.Data.Turn = game.Data.UnitObj(nr).Regime And (game.Data.UnitObj(nr).DidMove = True Or game.Data.UnitObj(nr).DidAttack = True) Then
                                        DrawMod.DrawTextColouredBradatroCounter(g2, VB.Trim(numbers), game.BradatroFont4, tx + x, ty + 48, Color.FromArgb(255, CInt(red2 / 1.2), CInt(green2 / 1.2), CInt(blue2 / 1.2)), False)
                                    Else
                                        DrawMod.DrawTextColouredBradatroCounter(g2, VB.Trim(numbers), game.BradatroFont4, tx + x, ty + 48, Color.FromArgb(255, CInt(red2), CInt(green2), CInt(blue2)), False)
                                    End If
                                Else
                                    DrawMod.DrawTextColouredBradatroCounter(g2, VB.Trim(numbers), game.BradatroFont4, tx + x, ty + 48, Color.FromArgb(128, CInt(red2), CInt(green2), CInt(blue2)), False)
                                End If

                            End If

                        End If
                    End If
                End If
                ' Only non-HQ units in normal mode show a power number, centred on x = 44. For
                ' example, text 20 px wide starts at 34. The font and height depend on
                ' RuleVar(847): BradatroFont1 at ty + 42, or Stdfont4 at ty + 52.
                If OverruleHis = -1 Then
                    If game.Data.UnitObj(nr).IsHQ = False Then
                        If game.Data.RuleVar(847) = 1 Then
                            TEXTSIZE = g2.MeasureString(VB.Trim(Str(temppower)), game.BradatroFont1)
                            x = CInt(14 + (30 - (TEXTSIZE.Width / 2)))
                            If CanMove = True Then
                                If game.Data.Turn = game.Data.UnitObj(nr).Regime And (game.Data.UnitObj(nr).DidMove = True Or game.Data.UnitObj(nr).DidAttack = True) Then
                                    DrawMod.DrawTextColouredBradatro(g2, VB.Trim(Str(temppower)), game.BradatroFont1, tx + x, ty + 42, Color.FromArgb(255, CInt(red2 / 1.2), CInt(green2 / 1.2), CInt(blue2 / 1.2)), False)
                                Else
                                    DrawMod.DrawTextColouredBradatro(g2, VB.Trim(Str(temppower)), game.BradatroFont1, tx + x, ty + 42, Color.FromArgb(255, CInt(red2), CInt(green2), CInt(blue2)), False)
                                End If
                            Else
                                DrawMod.DrawTextColouredBradatro(g2, VB.Trim(Str(temppower)), game.BradatroFont1, tx + x, ty + 42, Color.FromArgb(128, CInt(red2), CInt(green2), CInt(blue2)), False)
                            End If
                        Else
                            TEXTSIZE = g2.MeasureString(VB.Trim(Str(temppower)), Stdfont4)
                            x = CInt(14 + (30 - (TEXTSIZE.Width / 2)))
                            If CanMove = True Then
                                If game.Data.Turn = game.Data.UnitObj(nr).Regime And (game.Data.UnitObj(nr).DidMove = True Or game.Data.UnitObj(nr).DidAttack = True) Then
                                    DrawMod.DrawTextColouredBradatro(g2, VB.Trim(Str(temppower)), Stdfont4, tx + x, ty + 52, Color.FromArgb(255, CInt(red2 / 1.2), CInt(green2 / 1.2), CInt(blue2 / 1.2)), False)
                                Else
                                    DrawMod.DrawTextColouredBradatro(g2, VB.Trim(Str(temppower)), Stdfont4, tx + x, ty + 52, Color.FromArgb(255, CInt(red2), CInt(green2), CInt(blue2)), False)
                                End If
                            Else
                                DrawMod.DrawTextColouredBradatro(g2, VB.Trim(Str(temppower)), Stdfont4, tx + x, ty + 52, Color.FromArgb(128, CInt(red2), CInt(green2), CInt(blue2)), False)
                            End If
                        End If
                    End If
                End If
            Else
                'no historical
                s = 1
                ' Under RuleVar(331) the power is hidden for units whose first SF (SFList(0)) has
                ' a Unique type, and for units with no SFs at all (SFCount = -1). Only the first
                ' SF is checked.
                If game.Data.RuleVar(331) = 1 Then
                    If game.Data.UnitObj(nr).SFCount > -1 Then
                        If game.Data.SFTypeObj(game.Data.SFObj(game.Data.UnitObj(nr).SFList(0)).Type).Unique = True Then
                            s = 0
                        End If
                    Else
                        s = 0
                    End If
                End If
                If s = 1 Then
                    ' The number is printed four times, shifted by one pixel left, right, up and
                    ' down, in the outline colour. The fill colour is then printed on top, which
                    ' gives a one-pixel halo.
                    TEXTSIZE = g2.MeasureString(VB.Trim(Str(temppower)), Stdfont3)
                    x = CInt(12 + (30 - (TEXTSIZE.Width / 2)))

                    DrawMod.DrawTextColoured(g2, VB.Trim(Str(temppower)), Stdfont3, tx + x - 1, ty + 32 + 16, Color.FromArgb(255, CInt(red3), CInt(green3), CInt(blue3)))
                    DrawMod.DrawTextColoured(g2, VB.Trim(Str(temppower)), Stdfont3, tx + x + 1, ty + 32 + 16, Color.FromArgb(255, CInt(red3), CInt(green3), CInt(blue3)))
                    DrawMod.DrawTextColoured(g2, VB.Trim(Str(temppower)), Stdfont3, tx + x, ty + 32 + 16 - 1, Color.FromArgb(255, CInt(red3), CInt(green3), CInt(blue3)))
                    DrawMod.DrawTextColoured(g2, VB.Trim(Str(temppower)), Stdfont3, tx + x, ty + 32 + 16 + 1, Color.FromArgb(255, CInt(red3), CInt(green3), CInt(blue3)))

                    If CanMove = True Then
                        If game.Data.Turn = game.Data.UnitObj(nr).Regime And (game.Data.UnitObj(nr).DidMove = True Or game.Data.UnitObj(nr).DidAttack = True) Then
                            DrawMod.DrawTextColoured(g2, VB.Trim(Str(temppower)), Stdfont3, tx + x, ty + 32 + 16, Color.FromArgb(255, CInt(red2 / 1.2), CInt(green2 / 1.2), CInt(blue2 / 1.2)))
                        Else
                            DrawMod.DrawTextColoured(g2, VB.Trim(Str(temppower)), Stdfont3, tx + x, ty + 32 + 16, Color.FromArgb(255, CInt(red2), CInt(green2), CInt(blue2)))
                        End If
                    Else
                        DrawMod.DrawTextColoured(g2, VB.Trim(Str(temppower)), Stdfont3, tx + x, ty + 32 + 16, Color.FromArgb(128, CInt(red2), CInt(green2), CInt(blue2)))
                    End If

                End If
            End If
        Else
            ' Reached only in normal mode without enough recon. A "?" replaces the power, placed
            ' and outlined the same way and under the same Unique rule, at half opacity when the
            ' unit cannot move.
            s = 1

            If game.Data.RuleVar(331) = 1 Then
                If game.Data.UnitObj(nr).SFCount > -1 Then
                    If game.Data.SFTypeObj(game.Data.SFObj(game.Data.UnitObj(nr).SFList(0)).Type).Unique = True Then
                        s = 0
                    End If
                Else
                    s = 0
                End If
            End If
            If s = 1 Then
                TEXTSIZE = g2.MeasureString("?", Stdfont3)
                x = CInt(12 + (30 - (TEXTSIZE.Width / 2)))
                DrawMod.DrawTextColoured(g2, "?", Stdfont3, tx + x, ty + 44 - 1, Color.FromArgb(255, CInt(red3), CInt(green3), CInt(blue3)))
                DrawMod.DrawTextColoured(g2, "?", Stdfont3, tx + x, ty + 44 + 1, Color.FromArgb(255, CInt(red3), CInt(green3), CInt(blue3)))
                DrawMod.DrawTextColoured(g2, "?", Stdfont3, tx + x - 1, ty + 44, Color.FromArgb(255, CInt(red3), CInt(green3), CInt(blue3)))
                DrawMod.DrawTextColoured(g2, "?", Stdfont3, tx + x + 1, ty + 44, Color.FromArgb(255, CInt(red3), CInt(green3), CInt(blue3)))
                If CanMove = True Then
                    DrawMod.DrawTextColoured(g2, "?", Stdfont3, tx + x, ty + 44, Color.FromArgb(255, CInt(red2), CInt(green2), CInt(blue2)))
                Else
                    DrawMod.DrawTextColoured(g2, "?", Stdfont3, tx + x, ty + 44, Color.FromArgb(128, CInt(red2), CInt(green2), CInt(blue2)))
                End If
            End If
        End If

        ' With full recon under RuleVar(847), non-HQ units get a left column of icons at y 16, 30,
        ' 44 and 57. Each icon is followed by its value printed 6 px lower and right-aligned to x
        ' = 20; for example, a width of 14 starts at 6. VB's And evaluates every operand, so
        ' UnitObj(nr) is read here in every mode.
        If reconCoords.x >= 3 And game.Data.UnitObj(nr).IsHQ = False And game.Data.RuleVar(847) = 1 Then
            numbers = VB.Trim(Str(game.HandyFunctionsObj.GetAverageRdn(nr)))
            TEXTSIZE = g2.MeasureString(numbers, game.BradatroFont15)
            x = CInt(20 - TEXTSIZE.Width)

            DrawMod.DrawSimple(g2, BitmapStore.GetBitmap(game.ICONRD2, 0), tx + 0, ty + 16)
            DrawMod.DrawTextColouredBradatro(g2, numbers, game.BradatroFont15, tx + x, ty + 22, Color.FromArgb(255, CInt(red2), CInt(green2), CInt(blue2)), True)
            numbers = VB.Trim(Str(game.HandyFunctionsObj.GetAverageMor(nr)))
            TEXTSIZE = g2.MeasureString(numbers, game.BradatroFont15)
            x = CInt(20 - TEXTSIZE.Width)

            DrawMod.DrawSimple(g2, BitmapStore.GetBitmap(game.ICONMO2, 0), tx + 0, ty + 30)
            DrawMod.DrawTextColouredBradatro(g2, numbers, game.BradatroFont15, tx + x, ty + 36, Color.FromArgb(255, CInt(red2), CInt(green2), CInt(blue2)), True)

            numbers = VB.Trim(Str(game.HandyFunctionsObj.GetAverageXp(nr)))
            TEXTSIZE = g2.MeasureString(numbers, game.BradatroFont15)
            x = CInt(20 - TEXTSIZE.Width)

            DrawMod.DrawSimple(g2, BitmapStore.GetBitmap(game.ICONEX2, 0), tx + 0, ty + 44)
            DrawMod.DrawTextColouredBradatro(g2, numbers, game.BradatroFont15, tx + x, ty + 50, Color.FromArgb(255, CInt(red2), CInt(green2), CInt(blue2)), True)

            numbers = VB.Trim(Str(game.HandyFunctionsObj.GetAverageEntrench(nr)))
            TEXTSIZE = g2.MeasureString(numbers, game.BradatroFont15)
            x = CInt(20 - TEXTSIZE.Width)

            DrawMod.DrawSimple(g2, BitmapStore.GetBitmap(game.ICONEN2, 0), tx + 0, ty + 57)
            DrawMod.DrawTextColouredBradatro(g2, numbers, game.BradatroFont15, tx + x, ty + 63, Color.FromArgb(255, CInt(red2), CInt(green2), CInt(blue2)), True)

        End If

        'Supplies
        If OverruleHis = -1 And game.Data.RuleVar(334) = 0 Then
            ' The supply square is drawn only for the side to move, and only when UnitSupplyUse
            ' reports a positive use.
            If game.Data.Turn = game.Data.UnitObj(nr).Regime Then
                valueHold = 0
                If game.HandyFunctionsObj.UnitSupplyUse(nr, False, -1) > 0 Then
                    If game.Data.UnitObj(nr).SupplyInReq > 0 Then
                        ' The square's colour follows the percentage of required supply received:
                        ' above 60 green, above 30 yellow, otherwise red. For example, 45 of 100
                        ' gives 45%, which is yellow. No requirement, or no HQ, shows green. Black
                        ' appears only when SupplyInReq is negative and the unit has an HQ.
                        ' temppower is overwritten here; the power value is no longer needed.
                        temppower = Int(game.Data.UnitObj(nr).SupplyIn * 100 / game.Data.UnitObj(nr).SupplyInReq)
                        If temppower > 60 Then
                            red2 = 0
                            green2 = 255
                            blue2 = 0
                        ElseIf temppower > 30 Then
                            red2 = 255
                            green2 = 255
                            blue2 = 0
                        Else
                            red2 = 255
                            green2 = 0
                            blue2 = 0
                        End If
                    ElseIf game.Data.UnitObj(nr).HQ = -1 Or game.Data.UnitObj(nr).SupplyInReq = 0 Then
                        red2 = 0
                        green2 = 255
                        blue2 = 0
                    Else
                        red2 = 0
                        green2 = 0
                        blue2 = 0
                    End If

                    ' The 6×6 square sits at the bottom right (x + 66) under RuleVar(847),
                    ' otherwise at the bottom left (x + 5), and has a black frame at alpha 200.
                    If game.Data.RuleVar(847) = 1 Then
                        DrawMod.DrawBlock(g2, tx + 66, ty + 63, 6, 6, CInt(red2), CInt(green2), CInt(blue2), 255)
                        DrawMod.DrawRectangle(g2, tx + 66, ty + 63, 6, 6, 0, 0, 0, 200, 1)
                    Else
                        DrawMod.DrawBlock(g2, tx + 5, ty + 63, 6, 6, CInt(red2), CInt(green2), CInt(blue2), 255)
                        DrawMod.DrawRectangle(g2, tx + 5, ty + 63, 6, 6, 0, 0, 0, 200, 1)
                    End If

                    ' Outside historical mode and without RuleVar(847), a 48 px readiness bar is
                    ' drawn at the bottom. Its colour steps are above 50 green, above 25 yellow,
                    ' above 10 violet, above 0 red, otherwise black. The filled length is Int(48 ×
                    ' readiness / 100); for example, 75 fills 36 px in green over the black track.
                    If game.EditObj.HideUnit <> 2 And game.Data.RuleVar(847) < 1 Then
                        temppower = game.HandyFunctionsObj.GetAverageRdn(nr)
                        If temppower > 50 Then
                            red2 = 0
                            green2 = 255
                            blue2 = 0
                        ElseIf temppower > 25 Then
                            red2 = 255
                            green2 = 255
                            blue2 = 0
                        ElseIf temppower > 10 Then
                            red2 = 100
                            green2 = 0
                            blue2 = 255
                        ElseIf temppower > 0 Then
                            red2 = 255
                            green2 = 0
                            blue2 = 0
                        Else
                            red2 = 0
                            green2 = 0
                            blue2 = 0
                        End If
                        DrawMod.DrawBlock(g2, 22 + tx, ty + 66, 48, 3, 0, 0, 0, 255)
                        DrawMod.DrawBlock(g2, 22 + tx, ty + 66, Int(48 * (temppower / 100)), 3, CInt(red2), CInt(green2), CInt(blue2), 255)
                    End If
                End If

                If game.Data.UnitObj(nr).IsHQ = False And False Then
                    Dim pu As Integer = nr
                    HQMove = game.HandyFunctionsObj.GetBreakPercent(pu)
                    ha = game.HandyFunctionsObj.GetPowerPtsAbsolute(pu, True, True)
                    dummy = CInt(game.Data.RuleVar(307))
                    temppower = game.Data.UnitObj(pu).StartPower
                    counter = CInt(temppower * (HQMove / 100))

                    If temppower > 0 And ha > 0 Then
                        If temppower >= ha Then
                            scale = CSng(66 / temppower)
                        Else
                            scale = CSng(66 / ha)
                        End If

                        counter = CInt(counter * scale)
                        temppower = CInt(temppower * scale)
                        ha = CInt(ha * scale)
                        dummy = CInt(dummy * scale)

                        If temppower >= ha Then
                            DrawMod.DrawBlockGradient(g2, CInt(3 + tx + counter - 5), CInt(ty + 68), temppower - counter + 5, 4, Color.Yellow, Color.Green)
                            DrawMod.DrawBlockGradient(g2, CInt(3 + tx), CInt(ty + 68), counter, 4, Color.Red, Color.Yellow)
                            DrawMod.DrawBlockGradient(g2, CInt(3 + tx), CInt(ty + 68), dummy, 4, Color.Red, Color.Red)
                            DrawMod.DrawBlock(g2, 69 + tx - (66 - ha), CInt(ty + 68), 66 - ha, 10, 0, 0, 0, 255)

                        Else
                            DrawMod.DrawBlockGradient(g2, CInt(3 + tx), CInt(ty + 68), 66, 4, Color.Yellow, Color.Green)
                            DrawMod.DrawBlockGradient(g2, CInt(3 + tx), CInt(ty + 68), counter, 4, Color.Red, Color.Yellow)
                            DrawMod.DrawBlockGradient(g2, CInt(3 + tx), CInt(ty + 68), dummy, 4, Color.Red, Color.Red)
                        End If
                        DrawMod.DrawRectangle(g2, CInt(3 + tx), CInt(ty + 68), 66, 4, 0, 0, 0, 255, 1)
                    End If
                End If
            End If
        End If

        'AI Group
        If game.EditObj.TempAIInitialized Then
            ' Only members of the AI group being edited get markers. Each MoveMatrix entry for
            ' this unit with a marker draws a 33 px white bar over an equally long black bar at ty
            ' + 34, since Int(6 × 5.5) = 33.
            If nr > -1 Then
                If game.Data.UnitObj(nr).AIGroup = game.EditObj.TempAIGroup Then

                    For counter = 0 To game.NewAIObj.MoveMatrixCounter
                        If game.NewAIObj.MoveMatrixUnit(counter) = nr And game.NewAIObj.MoveMatrixUnitMarker(counter) > -1 Then
                            DrawMod.DrawBlock(g2, 2 + tx, ty + 28 + 6, 33, 2, 0, 0, 0, 255)
                            DrawMod.DrawBlock(g2, 2 + tx, ty + 28 + 6, Int(6 * 5.5), 2, 255, 255, 255, 255)
                        End If
                    Next

                    ' The group square uses whatever red2/green2/blue2 last held. That is the
                    ' readiness colour if the bar was drawn, otherwise the supply colour,
                    ' otherwise the text colour.
                    DrawMod.DrawBlock(g2, tx + 2, ty + 12, 4, 4, CInt(red2), CInt(green2), CInt(blue2), 255)
                    DrawMod.DrawRectangle(g2, tx + 2, ty + 12, 4, 4, 0, 0, 0, 200, 1)

                End If
            End If

        End If

        ' Without toG the finished counter is returned through the class-level bitmap tmpbmp2b, so
        ' callers must read or copy it before the next call draws over it.
        If IsNothing(toG) Then
            g2.Dispose()
            Return tmpbmp2b
        Else
            Return Bm
        End If

    End Function

End Class
