Partial Public Class CustomBitmapClass

    ''' <summary>
    ''' Paints every hex of the selected map into tempBmp, scaled to fit bwidth by bheight, in four
    ''' passes. The first pass draws fill colour, rivers, borders and roads. The second draws unit
    ''' markers. The third draws location markers on flat maps only. The fourth draws place labels.
    ''' realhex switches from flat blocks to scaled hex art, and alsoshading then tints that art.
    ''' predrawn means the bitmap already holds hex art, so clearing and line drawing are skipped.
    ''' humanplayer selects whose fog view is shown, and showflag adds an owner sprite to VP hexes.
    ''' </summary>
    Sub MakeMiniMap(ByVal tempBmp As Bitmap, ByVal bwidth As Integer, ByVal bheight As Integer, Optional ByVal alsounits As Boolean = False, Optional ByVal realhex As Boolean = False, Optional ByVal alsoshading As Boolean = True, Optional ByVal predrawn As Boolean = False, Optional ByVal humanplayer As Integer = -1, Optional showflag As Boolean = False)


        Dim tempcolour As Color
        Dim usew As Single
        Dim usew2 As Single
        Dim useh As Single
        Dim useh2 As Single
        Dim usex As Integer
        Dim usey As Integer
        Dim tempg As Graphics
        Dim k As Integer
        Dim shrouded As Boolean
        Dim i As Integer
        Dim jj As Integer
        Dim kk As Integer
        Dim jj2 As Integer
        Dim tempi As Integer
        Dim tempregime As Integer
        Dim tempstring As String
        Dim obscured As Boolean
        Dim actualplayer As Integer
        Dim tempx As Integer
        Dim tempy As Integer
        Dim tempw As Integer
        Dim temph As Integer
        Dim tempr As Integer
        Dim tempgreen As Integer
        Dim tempb As Integer
        Dim temphex As Coordinate
        Dim temphexgraph As Bitmap
        Dim temprectangle1 As Rectangle
        Dim temprectangle2 As Rectangle
        Dim tempsize As SizeF


        tempsize = New SizeF
        tempg = Graphics.FromImage(tempBmp)
        ' The bitmap is cleared to opaque black only when nothing is predrawn; with predrawn set,
        ' the hex art already in tempBmp is kept and drawn over.
        If predrawn = False Then
            DrawMod.Clear(tempg, 0, 0, 0, 255)
        End If
        ' A width or height of -1 means there is no map. The method exits here, after the clear,
        ' so the caller gets a plain black bitmap.
        If game.Data.MapObj(game.EditObj.MapSelected).MapWidth = -1 Or game.Data.MapObj(game.EditObj.MapSelected).MapHeight = -1 Then
            tempg.Dispose()
            Exit Sub
        End If
        ' MapWidth and MapHeight are last indices, so adding 1 gives the hex count. Example:
        ' bwidth 200 and MapWidth 99 give usew 2; bheight 150 and MapHeight 49 give useh 3.
        usew = bwidth / (game.Data.MapObj(game.EditObj.MapSelected).MapWidth + 1)
        useh = bheight / (game.Data.MapObj(game.EditObj.MapSelected).MapHeight + 1)

        ' Both axes take the smaller cell size so cells stay square, and the map is centred on the
        ' looser axis. Example: usew 4, useh 3 and bwidth 400 give usex = 200 - 0.75*200 = 50, and
        ' usew becomes 3. At most one of these two blocks runs, because afterwards both sizes are
        ' equal.
        If usew > useh Then
            usex = bwidth / 2 - ((useh / usew) * (bwidth / 2))
            usew = useh
        End If
        If useh > usew Then
            usey = bheight / 2 - ((usew / useh) * (bheight / 2))
            useh = usew
        End If
        ' Every cell position in all passes is computed from these copies together with usex and
        ' usey.
        usew2 = usew
        useh2 = useh

        ' Fog arrays such as SeeNow, LastLT and LastReg are indexed by this player. It is the
        ' player whose turn it is, unless humanplayer names another one.
        actualplayer = game.Data.Turn
        If humanplayer > -1 Then
            actualplayer = humanplayer
        End If

        ' First pass, column by column, inclusive of the last index on both axes.
        For jj = 0 To game.Data.MapObj(game.EditObj.MapSelected).MapWidth
            For kk = 0 To game.Data.MapObj(game.EditObj.MapSelected).MapHeight

                ' Hexes with LandscapeType -1 are skipped in every pass that checks it, so they
                ' stay as background.
                If game.Data.MapObj(game.EditObj.MapSelected).HexObj(jj, kk).LandscapeType > -1 Then

                    ' Every cell is moved up by half a cell, and odd columns are moved back down,
                    ' so even and odd columns are staggered like a hex grid. (jj + 10) Mod 2 has
                    ' the same parity as jj.
                    tempx = Int(usew2 * jj) + usex
                    tempy = Int(useh2 * kk) - useh / 2 + usey

                    If (jj + 10) Mod 2 > 0 Then
                        tempy = tempy + useh / 2
                    End If

                    ' One extra pixel makes neighbouring blocks overlap, so rounding the cell
                    ' positions leaves no gaps between them.
                    tempw = usew2 + 1
                    temph = useh2 + 1

                    ' obscured marks a hex drawn as unknown (opaque black). The shading step uses
                    ' it to black out hex art instead of tinting it.
                    obscured = False

                    ' Without fog the colour comes from the landscape type. A Red value of -1
                    ' means the type has no colour of its own, so the hex is shown politically:
                    ' sea is blue, unowned land is green, and owned land takes its regime's
                    ' colour.
                    If game.Data.ShrowdOn = False Then
                        If game.Data.LandscapeTypeObj(game.Data.MapObj(game.EditObj.MapSelected).HexObj(jj, kk).LandscapeType).Red = -1 Then
                            If game.Data.LandscapeTypeObj(game.Data.MapObj(game.EditObj.MapSelected).HexObj(jj, kk).LandscapeType).IsSea = True Then
                                tempcolour = Color.FromArgb(255, 0, 0, 150)
                            Else
                                tempregime = game.Data.MapObj(game.EditObj.MapSelected).HexObj(jj, kk).Regime
                                If tempregime = -1 Then
                                    tempcolour = Color.FromArgb(255, 40, 200, 60)
                                Else
                                    tempcolour = Color.FromArgb(255, game.Data.RegimeObj(tempregime).Red, game.Data.RegimeObj(tempregime).Green, game.Data.RegimeObj(tempregime).Blue)
                                End If


                                ' Productive locations (MaxProd > 0) and VP hexes are painted
                                ' black as dots, but only when cells are at least 4 pixels on each
                                ' side.
                                If game.Data.MapObj(game.EditObj.MapSelected).HexObj(jj, kk).Location > -1 And tempw >= 4 And temph >= 4 Then
                                    If game.Data.LocTypeObj(game.Data.LocObj(game.Data.MapObj(game.EditObj.MapSelected).HexObj(jj, kk).Location).Type).MaxProd > 0 Then
                                        tempcolour = Color.FromArgb(255, 0, 0, 0)
                                    End If
                                End If
                                If game.Data.MapObj(game.EditObj.MapSelected).HexObj(jj, kk).VP > 0 And tempw >= 4 And temph >= 4 Then
                                    tempcolour = Color.FromArgb(255, 0, 0, 0)
                                End If

                            End If
                        Else
                            ' The landscape has its own colour. An owner, when present, is blended
                            ' in at half weight unless the bitmap is predrawn. Example: landscape
                            ' (100,200,100) with regime (200,0,0) gives (150,100,50).
                            tempcolour = Color.FromArgb(255, game.Data.LandscapeTypeObj(game.Data.MapObj(game.EditObj.MapSelected).HexObj(jj, kk).LandscapeType).Red, game.Data.LandscapeTypeObj(game.Data.MapObj(game.EditObj.MapSelected).HexObj(jj, kk).LandscapeType).Green, game.Data.LandscapeTypeObj(game.Data.MapObj(game.EditObj.MapSelected).HexObj(jj, kk).LandscapeType).Blue)

                            tempregime = game.Data.MapObj(game.EditObj.MapSelected).HexObj(jj, kk).Regime
                            If tempregime > -1 And predrawn = False Then
                                tempcolour = Color.FromArgb(255, tempcolour.R * 0.5 + 0.5 * game.Data.RegimeObj(tempregime).Red, tempcolour.G * 0.5 + 0.5 * game.Data.RegimeObj(tempregime).Green, tempcolour.B * 0.5 + 0.5 * game.Data.RegimeObj(tempregime).Blue)
                            End If

                        End If
                    End If

                    ' Under fog every hex starts shrouded, and only hexes seen now are cleared
                    ' below.
                    If game.Data.ShrowdOn = True Then
                        shrouded = True
                    End If

                    ' Fog colouring applies only after round 0. A hex seen now but with no
                    ' last-known landscape (LastLT -1) is shown as unknown black. Otherwise land
                    ' takes the owner this player last saw (LastReg), not the true owner.
                    If game.Data.ShrowdOn = True And game.Data.Round <> 0 Then
                        If game.Data.MapObj(game.EditObj.MapSelected).HexObj(jj, kk).SeeNow(actualplayer) > 0 Then
                            shrouded = False
                            If game.Data.MapObj(game.EditObj.MapSelected).HexObj(jj, kk).LastLT(actualplayer) = -1 Then
                                tempcolour = Color.FromArgb(255, 0, 0, 0)
                                obscured = True
                                shrouded = True
                            Else
                                If game.Data.LandscapeTypeObj(game.Data.MapObj(game.EditObj.MapSelected).HexObj(jj, kk).LandscapeType).IsSea = False Then
                                    If game.Data.MapObj(game.EditObj.MapSelected).HexObj(jj, kk).LastReg(actualplayer) > -1 Then
                                        tempregime = game.Data.MapObj(game.EditObj.MapSelected).HexObj(jj, kk).LastReg(actualplayer)
                                        tempcolour = Color.FromArgb(255, game.Data.RegimeObj(tempregime).Red, game.Data.RegimeObj(tempregime).Green, game.Data.RegimeObj(tempregime).Blue)
                                    Else
                                        tempcolour = Color.FromArgb(255, 40, 200, 60)
                                    End If

                                    If game.Data.MapObj(game.EditObj.MapSelected).HexObj(jj, kk).Location > -1 AndAlso game.Data.LocTypeObj(game.Data.LocObj(game.Data.MapObj(game.EditObj.MapSelected).HexObj(jj, kk).Location).Type).MaxProd > 0 Then
                                        ' Productive locations and VP hexes become black dots here
                                        ' too, with no minimum cell size, unlike the unfogged
                                        ' branch.
                                        tempcolour = Color.FromArgb(255, 0, 0, 0)
                                    End If
                                    If game.Data.MapObj(game.EditObj.MapSelected).HexObj(jj, kk).VP > 0 Then
                                        tempcolour = Color.FromArgb(255, 0, 0, 0)
                                    End If
                                Else
                                    ' Sea that is seen now is a darker blue than the unfogged sea
                                    ' colour.
                                    tempcolour = Color.FromArgb(255, 0, 0, 80)
                                End If
                            End If
                        Else
                            ' Hexes not seen now but remembered are drawn from memory with alpha
                            ' 200, so the black background shows through slightly. Hexes never
                            ' seen are opaque black and marked obscured.
                            If game.Data.MapObj(game.EditObj.MapSelected).HexObj(jj, kk).LastLT(actualplayer) > -1 Then
                                If game.Data.LandscapeTypeObj(game.Data.MapObj(game.EditObj.MapSelected).HexObj(jj, kk).LandscapeType).IsSea = False Then
                                    If game.Data.MapObj(game.EditObj.MapSelected).HexObj(jj, kk).LastReg(actualplayer) > -1 Then
                                        tempregime = game.Data.MapObj(game.EditObj.MapSelected).HexObj(jj, kk).LastReg(actualplayer)
                                        tempcolour = Color.FromArgb(200, game.Data.RegimeObj(tempregime).Red, game.Data.RegimeObj(tempregime).Green, game.Data.RegimeObj(tempregime).Blue)
                                    Else
                                        tempcolour = Color.FromArgb(200, 40, 200, 60)
                                    End If
                                Else
                                    tempcolour = Color.FromArgb(200, 0, 0, 80)
                                End If

                            Else
                                tempcolour = Color.FromArgb(255, 0, 0, 0)
                                obscured = True
                            End If
                        End If
                    End If

                    ' Flat mode draws one solid block. Hex mode stretches rendered hex art into
                    ' the cell unless the art is already predrawn.
                    If realhex = False Then
                        DrawMod.DrawBlock(tempg, tempx, tempy, tempw, temph, tempcolour.R, tempcolour.G, tempcolour.B, tempcolour.A)
                    Else
                        If predrawn = False Then
                            ' DrawHex renders this hex. The 20 by 24 region starting at x = 6 of
                            ' that image is copied and scaled into the cell rectangle.
                            temphexgraph = DrawHex(jj, kk, game.EditObj.MapSelected, True, True, True, Nothing, 0, 0, 255, -1)
                            temprectangle1 = New Rectangle(6, 0, 20, 24)
                            temprectangle2 = New Rectangle(tempx, tempy, tempw, temph)
                            DrawMod.DrawSimplePart2(tempg, temphexgraph, temprectangle1, temprectangle2)
                        End If

                        ' Taken together, both halves of this condition reduce to alsoshading
                        ' being True, whatever predrawn is.
                        If (alsoshading = True And predrawn = True) Or (predrawn = False And alsoshading = True) Then
                            ' Unknown hexes get an opaque black block over the art. The other
                            ' hexes get a half-alpha tint made from the fog colour blended with
                            ' the true current owner (Regime, not LastReg).
                            If obscured = True Then
                                DrawMod.DrawBlock(tempg, tempx, tempy, tempw, temph, tempcolour.R, tempcolour.G, tempcolour.B, tempcolour.A)
                            Else
                                tempregime = game.Data.MapObj(game.EditObj.MapSelected).HexObj(jj, kk).Regime
                                If tempregime > -1 Then
                                    tempcolour = Color.FromArgb(255, tempcolour.R * 0.5 + 0.5 * game.Data.RegimeObj(tempregime).Red, tempcolour.G * 0.5 + 0.5 * game.Data.RegimeObj(tempregime).Green, tempcolour.B * 0.5 + 0.5 * game.Data.RegimeObj(tempregime).Blue)
                                    ' A regime whose colour is pure black gets an alpha-0 block,
                                    ' so its hexes show the art without any tint.
                                    If game.Data.RegimeObj(tempregime).Red = 0 And game.Data.RegimeObj(tempregime).Blue = 0 And game.Data.RegimeObj(tempregime).Green = 0 Then
                                        DrawMod.DrawBlock(tempg, tempx, tempy, tempw, temph, 0, 0, 0, 0)
                                    Else
                                        ' Alpha was reset to 255 two lines up, so this tint is
                                        ' drawn at about half opacity.
                                        DrawMod.DrawBlock(tempg, tempx, tempy, tempw, temph, tempcolour.R, tempcolour.G, tempcolour.B, tempcolour.A * 0.5)
                                    End If
                                Else
                                    ' Unowned hexes keep the fog colour's alpha, so remembered
                                    ' hexes at 200 are tinted at about 100 and hexes seen now at
                                    ' about 128.
                                    DrawMod.DrawBlock(tempg, tempx, tempy, tempw, temph, tempcolour.R, tempcolour.G, tempcolour.B, tempcolour.A * 0.5)
                                End If
                            End If

                            ' With showflag, visible VP hexes on map 0 get the owner's HQ sprite.
                            ' Its 12 by 12 region at x = 4 is stretched over the cell.
                            If obscured = False And tempregime > -1 And showflag = True And game.Data.MapObj(0).HexObj(jj, kk).VP > 0 And game.Data.MapObj(0).HexObj(jj, kk).Regime > -1 Then
                                temphexgraph = BitmapStore.GetBitmap(game.Data.RegimeObj(game.Data.MapObj(0).HexObj(jj, kk).Regime).HQSpriteNr, -1)
                                temprectangle2 = New Rectangle(4, 0, 12, 12)
                                temprectangle1 = New Rectangle(tempx, tempy, tempw, temph)
                                DrawMod.DrawSimplePart2(tempg, temphexgraph, temprectangle2, temprectangle1)
                            End If
                        End If
                    End If

                    ' tempi becomes 1 after round 0 for any hex this player has a record of. This
                    ' lets rivers and borders show on remembered hexes, while roads below need the
                    ' hex to be unshrouded.
                    tempi = 0
                    If game.Data.Round > 0 Then
                        If game.Data.MapObj(game.EditObj.MapSelected).HexObj(jj, kk).LastLT(actualplayer) > -1 Then
                            tempi = 1
                        End If
                    End If

                    ' Each river side index 0 to 5 maps to one edge of the cell rectangle: top,
                    ' upper right, lower right, bottom, lower left, upper left. Rivers are drawn
                    ' only when cells are at least 3 pixels.
                    If (shrouded = False Or tempi = 1) AndAlso tempw >= 3 And temph >= 3 And predrawn = False Then
                        For i = 0 To 5
                            If game.Data.MapObj(game.EditObj.MapSelected).HexObj(jj, kk).RiverType(i) > -1 Then
                                If i = 0 Then DrawMod.drawLine(tempg, tempx, tempy, tempx + tempw, tempy, 0, 0, 150, 255, 1)
                                If i = 1 Then DrawMod.drawLine(tempg, tempx + tempw, tempy, tempx + tempw, tempy + temph / 2, 0, 0, 150, 255, 1)
                                If i = 2 Then DrawMod.drawLine(tempg, tempx + tempw, tempy + temph / 2, tempx + tempw, tempy + temph, 0, 0, 150, 255, 1)
                                If i = 3 Then DrawMod.drawLine(tempg, tempx, tempy + temph, tempx + tempw, tempy + temph, 0, 0, 150, 255, 1)
                                If i = 4 Then DrawMod.drawLine(tempg, tempx, tempy + temph / 2, tempx, tempy + temph, 0, 0, 150, 255, 1)
                                If i = 5 Then DrawMod.drawLine(tempg, tempx, tempy, tempx, tempy + temph / 2, 0, 0, 150, 255, 1)
                            End If
                        Next i
                    End If

                    ' Borders are drawn in red, 2 pixels wide, wherever this hex and a neighbour
                    ' on the map are owned by different regimes. Unowned hexes never form borders.
                    ' Neighbour direction i uses the same edge as river side i - 1. Ownership is
                    ' read from map 0.
                    If (shrouded = False Or tempi = 1) AndAlso tempw >= 2 And temph >= 2 And predrawn = False Then
                        For i = 1 To 6

                            temphex = game.HandyFunctionsObj.HexNeighbour(jj, kk, 0, i)
                            If temphex.onmap = True Then
                                If game.Data.MapObj(0).HexObj(jj, kk).Regime <> -1 And game.Data.MapObj(0).HexObj(temphex.x, temphex.y).Regime <> -1 Then
                                    If game.Data.MapObj(0).HexObj(jj, kk).Regime <> game.Data.MapObj(0).HexObj(temphex.x, temphex.y).Regime Then
                                        If i = 1 Then DrawMod.drawLine(tempg, tempx, tempy, tempx + tempw, tempy, 200, 0, 0, 255, 2)
                                        If i = 2 Then DrawMod.drawLine(tempg, tempx + tempw, tempy, tempx + tempw, tempy + temph / 2, 200, 0, 0, 255, 2)
                                        If i = 3 Then DrawMod.drawLine(tempg, tempx + tempw, tempy + temph / 2, tempx + tempw, tempy + temph, 200, 0, 0, 255, 2)
                                        If i = 4 Then DrawMod.drawLine(tempg, tempx, tempy + temph, tempx + tempw, tempy + temph, 200, 0, 0, 255, 2)
                                        If i = 5 Then DrawMod.drawLine(tempg, tempx, tempy + temph / 2, tempx, tempy + temph, 200, 0, 0, 255, 2)
                                        If i = 6 Then DrawMod.drawLine(tempg, tempx, tempy, tempx, tempy + temph / 2, 200, 0, 0, 255, 2)
                                    End If
                                End If
                            End If
                        Next i
                    End If

                    ' Roads need an unshrouded hex and cells of at least 8 pixels. Each road side
                    ' draws a black spoke from the cell centre to that side's edge point, using
                    ' the road type's Thickness as line width.
                    If shrouded = False AndAlso tempw >= 8 And temph >= 8 And predrawn = False Then
                        For i = 0 To 5
                            If game.Data.MapObj(game.EditObj.MapSelected).HexObj(jj, kk).RoadType(i) > -1 Then
                                jj2 = game.Data.RoadTypeObj(game.Data.MapObj(game.EditObj.MapSelected).HexObj(jj, kk).RoadType(i)).Thickness

                                If i = 0 Then DrawMod.drawLine(tempg, tempx + tempw / 2, tempy + temph / 2, tempx + tempw / 2, tempy, 0, 0, 0, 255, jj2)
                                If i = 1 Then DrawMod.drawLine(tempg, tempx + tempw / 2, tempy + temph / 2, tempx + tempw, tempy + temph * 0.25, 0, 0, 0, 255, jj2)
                                If i = 2 Then DrawMod.drawLine(tempg, tempx + tempw / 2, tempy + temph / 2, tempx + tempw, tempy + temph * 0.75, 0, 0, 0, 255, jj2)
                                If i = 3 Then DrawMod.drawLine(tempg, tempx + tempw / 2, tempy + temph / 2, tempx + tempw / 2, tempy + temph, 0, 0, 0, 255, jj2)
                                If i = 4 Then DrawMod.drawLine(tempg, tempx + tempw / 2, tempy + temph / 2, tempx, tempy + temph * 0.75, 0, 0, 0, 255, jj2)
                                If i = 5 Then DrawMod.drawLine(tempg, tempx + tempw / 2, tempy + temph / 2, tempx, tempy + temph * 0.25, 0, 0, 0, 255, jj2)
                            End If
                        Next i
                    End If


                End If
            Next kk
        Next jj

        ' Second pass: unit markers are drawn after all terrain, so no later block can paint over
        ' them.
        For jj = 0 To game.Data.MapObj(game.EditObj.MapSelected).MapWidth
            For kk = 0 To game.Data.MapObj(game.EditObj.MapSelected).MapHeight

                If game.Data.MapObj(game.EditObj.MapSelected).HexObj(jj, kk).LandscapeType > -1 Then

                    tempx = Int(usew2 * jj) + usex
                    tempy = Int(useh2 * kk) - useh / 2 + usey

                    If (jj + 10) Mod 2 > 0 Then
                        tempy = tempy + useh / 2
                    End If

                    ' The cell is enlarged by 2 pixels and moved 1 pixel up and left, so the
                    ' marker is centred on the overlapping block.
                    tempw = usew2 + 2
                    temph = useh2 + 2

                    tempx = tempx - 1
                    tempy = tempy - 1

                    obscured = False


                    ' Unit markers are drawn only when fog is off and alsounits is set.
                    If game.Data.ShrowdOn = False AndAlso shrouded = False Then
                        If alsounits = True Then
                            tempi = 0

                            ' UnitCounter is the last index in UnitList. The loop stops at the
                            ' first unit the player can see, so i is left pointing at it. If no
                            ' unit is visible, tempi stays 0 and no marker is drawn.
                            For i = 0 To game.Data.MapObj(game.EditObj.MapSelected).HexObj(jj, kk).UnitCounter

                                If game.HandyFunctionsObj.CanWeSeeUnit(game.Data.MapObj(game.EditObj.MapSelected).HexObj(jj, kk).UnitList(i), actualplayer) > 0 Then
                                    tempi = 1
                                    Exit For
                                End If
                            Next i

                            If tempi = 1 Then
                                ' The marker colour comes from the unit's regime. It is replaced
                                ' by the people's RegCol when that is not -1.
                                tempregime = game.Data.UnitObj(game.Data.MapObj(game.EditObj.MapSelected).HexObj(jj, kk).UnitList(i)).Regime

                                If game.HandyFunctionsObj.GetUnitPeople(game.Data.MapObj(game.EditObj.MapSelected).HexObj(jj, kk).UnitList(i)) > -1 Then

                                    If game.Data.PeopleObj(game.HandyFunctionsObj.GetUnitPeople(game.Data.MapObj(game.EditObj.MapSelected).HexObj(jj, kk).UnitList(i))).RegCol > -1 Then
                                        tempregime = game.Data.PeopleObj(game.HandyFunctionsObj.GetUnitPeople(game.Data.MapObj(game.EditObj.MapSelected).HexObj(jj, kk).UnitList(i))).RegCol

                                    End If
                                End If


                                ' The fill is the regime colour darkened by 50 and clamped at 0,
                                ' and the outline doubles each channel. Example: regime
                                ' (100,60,20) gives fill (50,10,0) and outline (200,120,40).
                                tempr = game.Data.RegimeObj(tempregime).Red - 50
                                tempgreen = game.Data.RegimeObj(tempregime).Green - 50
                                tempb = game.Data.RegimeObj(tempregime).Blue - 50
                                If tempr < 0 Then tempr = 0
                                If tempgreen < 0 Then tempgreen = 0
                                If tempb < 0 Then tempb = 0

                                ' The marker is a square half the cell size, centred in the cell.
                                DrawMod.DrawBlock(tempg, tempx + tempw * 0.25, tempy + temph * 0.25, tempw * 0.5, temph * 0.5, tempr, tempgreen, tempb, 255)
                                DrawMod.DrawRectangle(tempg, tempx + tempw * 0.25, tempy + temph * 0.25, tempw * 0.5, temph * 0.5, game.Data.RegimeObj(tempregime).Red * 2, game.Data.RegimeObj(tempregime).Green * 2, game.Data.RegimeObj(tempregime).Blue * 2, 255, 1)
                            End If
                        End If
                    End If
                End If
            Next kk
        Next jj

        ' Third pass, flat maps only: location markers. Under fog without peek, only hexes seen
        ' now after round 0 get a marker.
        If realhex = False Then
            For jj = 0 To game.Data.MapObj(game.EditObj.MapSelected).MapWidth
                For kk = 0 To game.Data.MapObj(game.EditObj.MapSelected).MapHeight


                    k = 1
                    If game.Data.ShrowdOn = True And game.Data.ShrowdPeek = False Then
                        k = 0


                        If game.Data.Round > 0 Then
                            If game.Data.MapObj(game.EditObj.MapSelected).HexObj(jj, kk).SeeNow(actualplayer) > 0 Then
                                k = 1
                            End If
                        End If

                    End If
                    If k = 1 Then


                        ' Hexes with VP at or above RuleVar(148) get a black, white-outlined
                        ' square twice the cell size, centred on the cell. A rule value of 0
                        ' disables this tier. This tier is tested first, so a hex meeting both
                        ' thresholds gets only this marker. Example: a 3-pixel cell becomes 4, is
                        ' shifted back by 2, and grows to 8.
                        If game.Data.MapObj(game.EditObj.MapSelected).HexObj(jj, kk).VP >= game.Data.RuleVar(148) And game.Data.RuleVar(148) <> 0 Then
                            tempx = Int(usew2 * jj) + usex
                            tempy = Int(useh2 * kk) - useh / 2 + usey

                            If (jj + 10) Mod 2 > 0 Then
                                tempy = tempy + useh / 2
                            End If

                            tempw = usew2 + 1
                            temph = useh2 + 1

                            tempx = tempx - tempw / 2
                            tempy = tempy - temph / 2

                            tempw = tempw * 2
                            temph = temph * 2

                            DrawMod.DrawBlock(tempg, tempx, tempy, tempw, temph, 0, 0, 0, 255)

                            DrawMod.DrawRectangle(tempg, tempx, tempy, tempw, temph, 255, 255, 255, 255, 1)
                        Else
                            ' The RuleVar(149) tier draws a one-cell black square with a light
                            ' grey outline.
                            If game.Data.MapObj(game.EditObj.MapSelected).HexObj(jj, kk).VP >= game.Data.RuleVar(149) And game.Data.RuleVar(149) <> 0 Then
                                tempx = Int(usew2 * jj) + usex
                                tempy = Int(useh2 * kk) - useh / 2 + usey

                                If (jj + 10) Mod 2 > 0 Then
                                    tempy = tempy + useh / 2
                                End If

                                tempw = usew2 + 1
                                temph = useh2 + 1

                                DrawMod.DrawBlock(tempg, tempx, tempy, tempw, temph, 0, 0, 0, 255)

                                DrawMod.DrawRectangle(tempg, tempx, tempy, tempw, temph, 220, 220, 220, 255, 1)

                            End If
                        End If

                    End If
                Next kk
            Next jj
        End If

        ' Fourth pass: labels. They are drawn only if either threshold is positive, and only when
        ' alsounits is set or when realhex and predrawn are both set.
        If game.Data.RuleVar(148) > 0 Or game.Data.RuleVar(149) > 0 Then

            If (realhex = True Or alsounits = True) AndAlso (predrawn = True Or alsounits = True) Then

                For jj = 0 To game.Data.MapObj(game.EditObj.MapSelected).MapWidth
                    For kk = 0 To game.Data.MapObj(game.EditObj.MapSelected).MapHeight
                        k = 1
                        If game.Data.ShrowdOn = True And game.Data.ShrowdPeek = False Then
                            k = 0

                            If game.Data.Round > 0 Then
                                If game.Data.MapObj(game.EditObj.MapSelected).HexObj(jj, kk).SeeNow(actualplayer) > 0 Then
                                    k = 1
                                End If
                            End If

                        End If
                        ' On a flat map with alsounits, this loop is switched off. Labels for the
                        ' lower tier are therefore drawn only in hex mode, while the next loop
                        ' runs in both modes.
                        If realhex = False And alsounits = True Then
                            k = 0
                        End If
                        If k = 1 Then


                            ' Upper-tier hexes are skipped here. The next loop labels them, so
                            ' their labels are drawn on top of lower-tier ones.
                            If game.Data.MapObj(game.EditObj.MapSelected).HexObj(jj, kk).VP >= game.Data.RuleVar(148) And game.Data.RuleVar(148) <> 0 Then
                            Else
                                If game.Data.MapObj(game.EditObj.MapSelected).HexObj(jj, kk).VP >= game.Data.RuleVar(149) And game.Data.RuleVar(149) <> 0 Then
                                    tempx = Int(usew2 * jj) + usex
                                    tempy = Int(useh2 * kk) - useh / 2 + usey

                                    If (jj + 10) Mod 2 > 0 Then
                                        tempy = tempy + useh / 2
                                    End If

                                    tempw = usew2 + 1
                                    temph = useh2 + 1

                                    ' The anchor is the cell's horizontal centre, half a cell
                                    ' above its top. After the height doubles, the label is drawn
                                    ' at anchor + temph/2, which is half a cell below the cell
                                    ' top.
                                    tempx = tempx + tempw / 2
                                    tempy = tempy - temph / 2

                                    tempw = tempw * 2
                                    temph = temph * 2

                                    ' The hex name is uppercased. It is measured with
                                    ' BradatroFont10, or with PridaniaFont3 when that font is not
                                    ' loaded.
                                    tempstring = game.HandyFunctionsObj.GetHexName(jj, kk, game.EditObj.MapSelected)
                                    tempstring = UCase(tempstring)

                                    If IsNothing(game.BradatroFont10) Then
                                        tempsize = tempg.MeasureString(tempstring, game.PridaniaFont3)
                                    Else
                                        tempsize = tempg.MeasureString(tempstring, game.BradatroFont10)
                                    End If
                                    ' Raises the anchor to at least 1 before the half-height
                                    ' offset is added.
                                    If tempy < 1 Then
                                        tempy = 1
                                    End If
                                    If tempx - tempsize.Width / 2 < 2 Then
                                        tempx = tempx + tempsize.Width / 2
                                    End If
                                    If tempx + tempsize.Width / 2 > bwidth Then
                                        tempx = tempx - tempsize.Width / 2
                                    End If
                                    ' The label is centred on the anchor, then shifted left so its
                                    ' right edge fits the bitmap, then set to 0 if it starts left
                                    ' of the edge. Example: bitmap width 300, anchor 290 and label
                                    ' width 40 give 270; 310 is over 300, so the label moves to
                                    ' 260.
                                    tempx = tempx - tempsize.Width / 2
                                    If tempx + tempsize.Width > tempBmp.Width Then
                                        tempx = tempx - ((tempx + tempsize.Width) - tempBmp.Width)
                                    End If
                                    If tempx < 0 Then tempx = tempx + (0 - tempx)

                                    ' A half-transparent black box the size of the measured text
                                    ' sits behind the label so it stays readable.
                                    DrawMod.DrawBlock(tempg, tempx, tempy + temph / 2, tempsize.Width, tempsize.Height, 0, 0, 0, 128)

                                    If Not IsNothing(game.BradatroFont10) Then
                                        DrawMod.DrawTextColouredBradatro(tempg, tempstring, game.BradatroFont10, tempx, tempy + temph / 2, Color.White, False)
                                    Else
                                        DrawMod.DrawTextColouredBradatro(tempg, tempstring, game.PridaniaFont3, tempx, tempy + temph / 2, Color.White, False)
                                    End If

                                End If
                            End If
                        End If
                    Next kk
                Next jj

                ' Upper-tier labels, drawn last so they sit above every other mark.
                For jj = 0 To game.Data.MapObj(game.EditObj.MapSelected).MapWidth
                    For kk = 0 To game.Data.MapObj(game.EditObj.MapSelected).MapHeight

                        k = 1
                        If game.Data.ShrowdOn = True And game.Data.ShrowdPeek = False Then
                            k = 0

                            If game.Data.Round > 0 Then
                                If game.Data.MapObj(game.EditObj.MapSelected).HexObj(jj, kk).SeeNow(actualplayer) > 0 Then
                                    k = 1
                                End If
                            End If

                        End If
                        If k = 1 Then
                            If game.Data.MapObj(game.EditObj.MapSelected).HexObj(jj, kk).VP >= game.Data.RuleVar(148) And game.Data.RuleVar(148) <> 0 Then
                                tempx = Int(usew2 * jj) + usex
                                tempy = Int(useh2 * kk) - useh / 2 + usey

                                If (jj + 10) Mod 2 > 0 Then
                                    tempy = tempy + useh / 2
                                End If

                                tempw = usew2 + 1
                                temph = useh2 + 1

                                ' When RuleVar(839) is 1, the hex's VP on map 0 is written centred
                                ' just above the cell. Values above 9 are shown as "X".
                                If game.Data.RuleVar(839) = 1 Then
                                    i = game.Data.MapObj(0).HexObj(jj, kk).VP

                                    If i > 9 Then
                                        tempstring = "X"
                                    Else
                                        tempstring = Trim(Str(Math.Min(9, i)))
                                    End If
                                    tempsize = tempg.MeasureString(tempstring, If(game.BradatroFont10, game.PridaniaFont3))
                                    DrawMod.DrawTextColouredBradatro(tempg, tempstring, If(game.BradatroFont10, game.PridaniaFont3), tempx + tempw / 2 - tempsize.Width / 2, tempy - 3, Color.White, False)

                                End If

                                ' From here the placement, measuring, clamping and backing box
                                ' follow the lower-tier steps above.
                                tempx = tempx + tempw / 2
                                tempy = tempy - temph / 2

                                tempw = tempw * 2
                                temph = temph * 2

                                tempstring = game.HandyFunctionsObj.GetHexName(jj, kk, game.EditObj.MapSelected)
                                tempstring = UCase(tempstring)
                                If IsNothing(game.BradatroFont10) Then
                                    tempsize = tempg.MeasureString(tempstring, game.PridaniaFont3)
                                Else
                                    tempsize = tempg.MeasureString(tempstring, game.BradatroFont10)
                                End If
                                If tempy < 1 Then
                                    tempy = 1
                                End If
                                If tempx - tempsize.Width / 2 < 2 Then
                                    tempx = tempx + tempsize.Width / 2
                                End If
                                If tempx + tempsize.Width / 2 > bwidth Then
                                    tempx = tempx - tempsize.Width / 2
                                End If
                                tempx = tempx - tempsize.Width / 2
                                ' Shifts the label left so its right edge fits the bitmap width,
                                ' then sets it to 0 if it starts left of the edge.
                                If tempx + tempsize.Width > tempBmp.Width Then
                                    tempx = tempx - ((tempx + tempsize.Width) - tempBmp.Width)
                                End If
                                If tempx < 0 Then tempx = tempx + (0 - tempx)

                                ' A half-transparent black backing box is drawn first so the white
                                ' text stays readable over any hex colour.
                                DrawMod.DrawBlock(tempg, tempx, tempy + temph / 2, tempsize.Width, tempsize.Height, 0, 0, 0, 128)


                                If IsNothing(game.BradatroFont10) Then
                                    DrawMod.DrawTextColouredBradatro(tempg, tempstring, game.PridaniaFont3, tempx, tempy + temph / 2, Color.White, False)
                                Else
                                    DrawMod.DrawTextColouredBradatro(tempg, tempstring, game.BradatroFont10, tempx, tempy + temph / 2, Color.White, False)
                                End If

                            End If
                        End If
                    Next kk
                Next jj
            End If
        End If

        tempg.Dispose()
    End Sub



End Class
