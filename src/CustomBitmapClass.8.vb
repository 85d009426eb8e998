Partial Public Class CustomBitmapClass


    ''' <summary>
    ''' DrawHex paints one hex of map cmap at column cx, row cy, one layer after another from
    ''' back to front: base terrain, edges blended in from neighbouring terrain, the hex's own
    ''' sprite, overlay layers, rivers and roads, bridges, the upper sprite layer, regime
    ''' borders, markers and tints, fog and shroud, labels, units, battle counters and editor
    ''' aids. With tempg Nothing it draws into the shared tmpbmp3 and returns it. With a
    ''' caller's Graphics it paints at (tx, ty) on that surface and returns Nothing. Zoom 0
    ''' means 64x48 hexes, -1 means 32x24, and any other value means 128x96.
    ''' </summary>
    Public Function DrawHex(ByVal cx As Int32, ByVal cy As Int32, ByVal cmap As Int32, Optional ByVal InfoMode As Boolean = False, Optional ByVal NoShader As Boolean = False, Optional ByVal ispredrawing As Boolean = False, Optional ByVal tempg As System.Drawing.Graphics = Nothing, Optional ByVal tx As Int32 = 0, Optional ByVal ty As Int32 = 0, Optional ByVal counteralpha As Int32 = 255, Optional ByVal Zoom As Int32 = 0) As System.Drawing.Bitmap
        ' tempplot is the regime whose view is drawn. It indexes every per-regime hex array
        ' below: SeeNow, LastLT, LastSpr, LastReg, ReconPts and the supply and battle
        ' counters.
        Dim tempplot As Int32

        Dim wost As Int32
        Dim hisst As Int32

        ' NoColour marks a hex that the current order or the selected area picks out. In the
        ' visible branch a marked land hex later gets the tinted WHITEHEX overlay and a marked
        ' sea hex gets the ROUNDBALL marker.
        Dim NoColour As Boolean
        ' showcounter starts at 0, as every numeric local does. It becomes 1 once WHITEHEX has
        ' been laid over a marked land hex, so the two places in the visible branch that can
        ' lay it do not both draw it.
        Dim showcounter As Int32
        ' stackpos counts the units actually drawn, starting from 0. It shifts each later
        ' unit, so the last unit drawn ends up in front.
        Dim stackpos As Int32

        Dim tempflag As Boolean
        Dim tempstring As String

        ' j, k, i, u and v are reused as loop counters throughout. j often means a hex side
        ' from 0 to 5, and i a neighbour direction from 1 to 6.
        Dim j As Int32
        Dim k As Int32
        Dim target As Int32 = 0
        ' Weight and StandardCoord are indexed 1 to 6 by neighbour direction, the number
        ' passed to HexNeighbourSameMap; element 0 is never used. While a pass decides what to
        ' blend, Weight holds a neighbour's landscape or border type, or -1 when nothing comes
        ' from that side.
        Dim Weight(6) As Int32
        Dim StandardCoord(6) As Coordinate

        ' SPRITE holds the 0/1 mask for sides 0 to 5 that picks the FOG edge sprite through
        ' SPRITE64.
        Dim SPRITE(6) As Int32

        Dim ix As Int32
        Dim v As Int32
        Dim u As Int32
        Dim temps As Int32
        Dim tempint As Int32
        Dim tempint2 As Int32

        ' teamind flags directions whose landscape type already produced a special layer
        ' entry. A type met on several sides therefore yields one combined entry, not one per
        ' side.
        Dim teamind(6) As Boolean
        ' hvertkind is the highest TempValue3 that still gets the ATTACKAIR marker. Its
        ' default of -9999 marks only values at or below -9999; order type 33 raises it to 100
        ' times RuleVar(147).
        Dim hvertkind As Int32
        Dim counter As Int32

        Dim i As Int32
        ' shownative is the sprite number stored with the hex's remembered landscape type. It
        ' is used instead of SpriteNr when the hex is drawn from memory.
        Dim shownative As Int32

        ' CanSee = 1 sends the hex through the full visible drawing. When it is 0, the shroud
        ' branch near the end decides between the remembered picture, NOHEX, or nothing.
        Dim CanSee As Int32
        ' randomvalue seeds every frame choice for this hex. The same hex therefore picks the
        ' same variant of multi-frame artwork on every redraw, while different hexes usually
        ' differ.
        Dim randomvalue As Double
        Dim rr As System.Random

        ' SpecialLayerPicID has two uses. It is a 0/1 direction mask read at indexes 1 to 6,
        ' and during sorting it is scratch space for one SpecialHexPic row at indexes 0 to 5.
        Dim SpecialLayerPicID(6) As Int32
        ' BorderDir and iGridLayout2 run in parallel from index 1. They hold the direction and
        ' the OverridesZ of each queued border blend.
        Dim iGridLayout2() As Int32
        Dim BorderDir() As Int32
        ' SpecialHexPic, SpecialLayerPic, Sealevel, ExternalLayerPicID and SpecialWeight are
        ' parallel arrays, one row per special layer entry from 0 to SpecialCounter. Each pass
        ' adds at most one row per direction, so six rows at most of the hundred are used.
        Dim SpecialHexPic(99, 5) As Int32

        ' Sealevel holds an entry's OverridesZ and fixes its draw order. ExternalLayerPicID is
        ' 1 for sea entries, which are held back until after the rivers. SpecialWeight True
        ' means the row keeps six single-side sprites in SpecialHexPic instead of one combined
        ' sprite in SpecialLayerPic.
        Dim Sealevel(99) As Int32
        Dim ExternalLayerPicID(99) As Int32
        Dim SpecialLayerPic(99) As Int32
        Dim ExternalWeights(6) As Int32
        Dim SpecialWeight(99) As Boolean
        ' SpecialCounter is the index of the last entry. A value of -1 means no entries and 0
        ' means one.
        Dim SpecialCounter As Int32
        Dim tempcoord As Coordinate

        Dim textsize As SizeF

        ' AtStart is 1 when the viewing regime sees the hex during play. In the shroud branch
        ' it is reused to mean that the hex has a remembered landscape to draw.
        Dim AtStart As Int32

        ' tempv is True while order type 26 is active or the AI is moving. Ownership, borders
        ' and units then come from the EditObj His* per-hex arrays instead of live hex data,
        ' and most live-play overlays are skipped.
        Dim tempv As Boolean

        Dim tempcoord1 As Coordinate
        Dim tempcoord2 As Coordinate
        Dim tempcolor As System.Drawing.Color
        Dim r As Int32
        Dim g As Int32
        Dim b As Int32
        Dim tempcoord3 As Coordinate

        Dim tmp As Int32
        Dim tmp2 As Int32
        Dim picid As Int32
        Dim g4 As System.Drawing.Graphics
        Dim ShieldVar As Int32
        ' SHIELDE marks sides 0 to 5 already covered by a combined river sprite. Shieldi is
        ' the 0/1 side mask handed to SPRITE64 for the sprite being built.
        Dim SHIELDE(6) As Int32
        Dim Shieldi(6) As Int32
        ' Division rescales the supply band thresholds into the range used by transfer values.
        Dim Division As Single
        ' pathflag is 1 only when this hex lies on the highlighted supply path.
        Dim pathflag As Int32
        ' SpriteCount counts the border blends queued in the first pass. It starts at 0, so
        ' entries fill BorderDir and iGridLayout2 from index 1.
        Dim SpriteCount As Int32

        ' Example: cx=3 and cy=2 on a map 10 wide give (20+3) * 100.423 * (3/2) = 3464.59,
        ' which CInt turns into the seed 3465. Math.Max keeps row 0 from dividing by zero.
        randomvalue = ((cy * game.Data.MapObj(cmap).MapWidth) + cx) * 100.423 * (cx / Math.Max(1, cy))

        ' wost and hisst are the cell size at this zoom. They are also the frame width and
        ' height used to cut every sprite strip below.
        If Zoom = 0 Then
            wost = 64 : hisst = 48
            ' The shared tmpbmp3 is rebuilt only when the zoom size changes. Every landscape
            ' type's TempHexBitmap is dropped at the same moment, because those cached
            ' pictures were made at the old height and would no longer fit the cell.
            If tmpbmp3.Width <> 64 Then
                tmpbmp3 = New Bitmap(64, 48, System.Drawing.Imaging.PixelFormat.Format32bppPArgb)
                tmpbmp3.SetResolution(DPIx, DPIy)
                tmpbmp3.MakeTransparent(Color.FromArgb(255, 255, 0, 255))
                ' LandscapeTypeCounter is the last valid type index, so the loop clears every
                ' type.
                For k = 0 To game.Data.LandscapeTypeCounter
                    game.Data.LandscapeTypeObj(k).TempHexBitmap = Nothing
                Next
            End If
        ElseIf Zoom = -1 Then
            wost = 32 : hisst = 24
            If tmpbmp3.Width <> 32 Then
                tmpbmp3 = New Bitmap(32, 24, System.Drawing.Imaging.PixelFormat.Format32bppPArgb)
                tmpbmp3.SetResolution(DPIx, DPIy)
                tmpbmp3.MakeTransparent(Color.FromArgb(255, 255, 0, 255))
                For k = 0 To game.Data.LandscapeTypeCounter
                    game.Data.LandscapeTypeObj(k).TempHexBitmap = Nothing
                Next
            End If


        Else
            wost = 128 : hisst = 96
            If tmpbmp3.Width <> 128 Then
                tmpbmp3 = New Bitmap(128, 96, System.Drawing.Imaging.PixelFormat.Format32bppPArgb)
                tmpbmp3.SetResolution(DPIx, DPIy)
                tmpbmp3.MakeTransparent(Color.FromArgb(255, 255, 0, 255))
                For k = 0 To game.Data.LandscapeTypeCounter
                    game.Data.LandscapeTypeObj(k).TempHexBitmap = Nothing
                Next
            End If
        End If

        ' If the caller passes no surface, or none exists yet, a new Graphics over tmpbmp3 is
        ' made and cleared to full transparency. Otherwise g3 becomes the caller's surface and
        ' nothing is cleared, so the hex is painted over whatever already lies at (tx, ty).
        If IsNothing(tempg) Or IsNothing(g3) Then g3 = Graphics.FromImage(tmpbmp3) : g3.Clear(System.Drawing.Color.FromArgb(0, 0, 0, 0)) Else g3 = tempg


        CanSee = 0
        ' tempplot starts as the regime whose turn it is.
        tempplot = game.Data.Turn


        ' Order type 26 forces visibility and switches to the His* data. An AI move does the
        ' same and draws from the human player's point of view when HumanPlayer is set.
        If game.EditObj.OrderType = 26 Then CanSee = 1 : tempv = True
        If game.EditObj.AIMoving = True Then
            tempv = True
            CanSee = 1
            If game.EditObj.HumanPlayer > -1 Then tempplot = game.EditObj.HumanPlayer
        End If

        ' In round 0 every hex is visible. From round 1 only a SeeNow of exactly 1 counts at
        ' this point.
        If game.Data.Round = 0 Then
            CanSee = 1
        Else
            If game.Data.MapObj(cmap).HexObj(cx, cy).SeeNow(tempplot) = 1 Then CanSee = 1
        End If

        ' Order type 38 forces the hex to be visible whatever the round or sight.
        If game.EditObj.OrderType = 38 Then CanSee = 1

        AtStart = 0
        ' Any positive SeeNow during play sets AtStart, so values above 1 also end up visible
        ' below.
        If game.Data.Round > 0 Then
            If game.Data.MapObj(cmap).HexObj(cx, cy).SeeNow(tempplot) > 0 Then
                AtStart = 1
            End If
        End If

        ' With the shroud off every hex is drawn in full, whatever it sees.
        If game.Data.ShrowdOn = False Or AtStart = 1 Then CanSee = 1

        NoColour = False
        tempint = 0
        ' At -9999, hvertkind only matches TempValue3 entries at or below -9999 unless order
        ' type 33 replaces it.
        hvertkind = -9999

        'If true we see all hexes, mark disabled hexes with the color white
        If game.EditObj.OrderType = 1 Then tempint = 1
        ' Together with order type 1 just above, these order types let the hex's TempValue
        ' decide NoColour. tempint only flags that one of them is active and is reused for
        ' other values later.
        If game.EditObj.OrderType = 48 Then tempint = 1
        If game.EditObj.OrderType = 19 And game.EditObj.OrderTarget > -1 Then tempint = 1
        If game.EditObj.OrderType = 42 And game.EditObj.OrderTarget > -1 Then tempint = 1
        ' Order type 33 also lifts the ATTACKAIR threshold, so hexes with low TempValue3 get
        ' the aircraft marker.
        If game.EditObj.OrderType = 33 Then tempint = 1 : hvertkind = 100 * game.Data.RuleVar(147)
        If game.EditObj.OrderType = 40 Then tempint = 1
        If game.EditObj.OrderType = 35 Then tempint = 1
        If game.EditObj.OrderType = 36 Then tempint = 1
        If game.EditObj.OrderType = 18 And game.EditObj.OrderTarget > -1 Then tempint = 1
        If game.EditObj.OrderType = 49 Then tempint = 1
        If game.EditObj.OrderType = 39 Then tempint = 1
        If game.EditObj.OrderType = 21 Then tempint = 1
        If game.EditObj.OrderType = 20 Then tempint = 1
        If game.EditObj.OrderType = 43 Then tempint = 1

        ' For every flagged order, a TempValue under 9999 marks the hex. Order types 49 and 18
        ' accept anything under 99990, so a value of 50000 marks the hex for those two orders
        ' only.
        If tempint = 1 Then
            If game.EditObj.TempValue(cmap).Value(cx, cy) < 9999 Then
                NoColour = True
            End If
            If game.EditObj.OrderType = 49 And game.EditObj.TempValue(cmap).Value(cx, cy) < 99990 Then
                NoColour = True
            End If
            If game.EditObj.OrderType = 18 And game.EditObj.TempValue(cmap).Value(cx, cy) < 99990 Then
                NoColour = True
            End If
        End If

        ' While an area slot is selected, hexes whose AreaCode in that slot equals AreaValue
        ' are marked as well, whatever the order.
        If game.EditObj.AreaSlot > -1 Then
            If game.Data.MapObj(cmap).HexObj(cx, cy).AreaCode(game.EditObj.AreaSlot) = game.EditObj.AreaValue Then NoColour = True
        End If

        ' In the His* view, a HisOwner of -2 draws the hex only from the viewing regime's
        ' memory. CanSee is then cleared, so the full drawing is skipped, and the shroud
        ' branch at the end is skipped too because it requires tempv False. HisOwner values
        ' below -2 other than -2 fall through to normal drawing.
        If CanSee = 1 Then
            If tempv = True Then
                If game.EditObj.HisOwner(cmap).Value(cx, cy) < -1 Then
                    If game.EditObj.HisOwner(cmap).Value(cx, cy) = -2 Then
                        'DONT DRAW WHITE HEX

                        If game.Data.MapObj(cmap).HexObj(cx, cy).LastLT(tempplot) = -1 Then
                            ' A hex that was never seen shows only the NOHEX picture.
                            DrawMod.DrawSimple(g3, BitmapStore.GetBitmap(game.NOHEX, Zoom), tx, ty)
                        Else
                            tmp = game.Data.MapObj(cmap).HexObj(cx, cy).LastLT(tempplot)
                            ' Both the landscape and the sprite number come from the regime's
                            ' memory, not from the current hex.
                            shownative = game.Data.MapObj(cmap).HexObj(cx, cy).LastSpr(tempplot)
                            If tmp > -1 Then
                                picid = game.Data.LandscapeTypeObj(tmp).PreHexPicID
                            End If

                            ' A landscape type's tinted base picture is built once and cached
                            ' on the type in TempHexBitmap. Later hexes of that type copy a
                            ' frame from the cache until a zoom change clears it.
                            If IsNothing(game.Data.LandscapeTypeObj(tmp).TempHexBitmap) = True Then
                                ' The cache is as wide as the type's whole strip at this zoom
                                ' and one hex high, so every variant stays available.
                                game.Data.LandscapeTypeObj(tmp).TempHexBitmap = New System.Drawing.Bitmap(BitmapStore.GetWidth(picid, Zoom), hisst, System.Drawing.Imaging.PixelFormat.Format32bppPArgb)
                                game.Data.LandscapeTypeObj(tmp).TempHexBitmap.SetResolution(DPIx, DPIy)
                                game.Data.LandscapeTypeObj(tmp).TempHexBitmap.MakeTransparent(Color.FromArgb(255, 255, 0, 255))

                                ' Land pictures are rebuilt pixel by pixel from the picture at
                                ' this zoom when any weather channel is non-zero. Sea types, and
                                ' an all-zero weather colour, get a plain copy through
                                ' DrawSimple instead.
                                If (game.Data.WheaterColor(0) <> 0 Or game.Data.WheaterColor(1) <> 0 Or game.Data.WheaterColor(2) <> 0) And game.Data.LandscapeTypeObj(tmp).IsSea = False Then
                                    For v = 0 To game.Data.LandscapeTypeObj(tmp).TempHexBitmap.Height - 1
                                        For u = 0 To game.Data.LandscapeTypeObj(tmp).TempHexBitmap.Width - 1
                                            tempcolor = BitmapStore.GetBitmap(picid, Zoom).GetPixel(u, v)
                                            temps = 0
                                            tempint = tempcolor.A
                                            ' Pixels with red and blue both at 255 get alpha 0,
                                            ' so the magenta key stays transparent after
                                            ' tinting.
                                            If tempcolor.R = 255 And tempcolor.B = 255 Then tempint = 0
                                            If tempcolor.R > temps Then temps = tempcolor.R
                                            If tempcolor.B > temps Then temps = tempcolor.B
                                            If tempcolor.G > temps Then temps = tempcolor.G

                                            ' Here each channel is scaled by its weather channel
                                            ' over 255. A pixel (200, 100, 50) under weather
                                            ' (255, 128, 0) becomes (200, 50, 0), since
                                            ' 100*128/255 = 50.2 rounds to 50.
                                            r = tempcolor.R * (game.Data.WheaterColor(0) / 255)
                                            g = tempcolor.G * (game.Data.WheaterColor(1) / 255)
                                            b = tempcolor.B * (game.Data.WheaterColor(2) / 255)

                                            game.Data.LandscapeTypeObj(tmp).TempHexBitmap.SetPixel(u, v, Color.FromArgb(tempint, r, g, b))
                                        Next
                                    Next

                                Else
                                    g4 = Graphics.FromImage(game.Data.LandscapeTypeObj(tmp).TempHexBitmap)
                                    DrawMod.DrawSimple(g4, BitmapStore.GetBitmap(picid, Zoom), 0, 0)
                                    g4.Dispose()
                                    g4 = Nothing

                                End If
                            End If

                            If IsNothing(game.Data.LandscapeTypeObj(tmp).TempHexBitmap) = False Then
                                ' The cached picture is a horizontal strip of frames, each
                                ' wost wide, so a 192-pixel strip at zoom 0 holds 3 frames.
                                ' With more than one frame, a Random seeded from randomvalue
                                ' chooses the frame; the same seed gives the same choice on
                                ' every redraw.
                                temps = CInt(game.Data.LandscapeTypeObj(tmp).TempHexBitmap.Width / wost)
                                tempint = 0
                                If temps > 1 Then
                                    rr = New System.Random(CInt(randomvalue))
                                    tempint = rr.Next(0, temps - 1)
                                End If

                                ' Only the chosen frame is cut from the strip and placed at
                                ' (tx, ty), at the size of one cell.
                                DrawMod.DrawSimplePart2(g3, game.Data.LandscapeTypeObj(tmp).TempHexBitmap, New Rectangle(tempint * wost, 0, wost, hisst), New Rectangle(tx, ty, wost, hisst))

                            End If

                            ' On top of the remembered base goes the remembered sprite. If
                            ' that sprite is marked PlotLast and has an upper sprite above 0,
                            ' the upper sprite follows.
                            DrawMod.DrawSimple(g3, BitmapStore.GetBitmap(game.Data.LandscapeTypeObj(tmp).BasicSpriteID(shownative), Zoom), tx, ty)
                            If game.Data.LandscapeTypeObj(tmp).BasicSpriteID2(shownative) > 0 And game.Data.LandscapeTypeObj(tmp).PlotLast(shownative) = True Then
                                DrawMod.DrawSimple(g3, BitmapStore.GetBitmap(game.Data.LandscapeTypeObj(tmp).BasicSpriteID2(shownative), Zoom), tx, ty)
                            End If

                            ' SHADEDHEX goes over the whole remembered picture to set it apart
                            ' from current terrain.
                            DrawMod.DrawSimple(g3, BitmapStore.GetBitmap(game.SHADEDHEX, Zoom), tx, ty) 'Shadedhex

                        End If
                        ' Clearing CanSee keeps the full drawing below from painting over the
                        ' remembered picture.
                        CanSee = 0
                    End If
                End If
            End If
        End If


        If CanSee = 1 Then

            ' A hex with no landscape type stops drawing here. In own-bitmap mode the bitmap
            ' is returned as it stands; for a caller's surface the jump to skip makes the
            ' function return Nothing, so no overlays, labels or units are drawn.
            tmp = game.Data.MapObj(cmap).HexObj(cx, cy).LandscapeType
            If tmp > -1 Then
                picid = game.Data.LandscapeTypeObj(tmp).PreHexPicID
            Else
                If IsNothing(tempg) = True Then
                    Return tmpbmp3
                Else
                    GoTo skip
                End If

            End If

            ' This builds the same per-type cache as above, and whichever branch builds it
            ' first decides its tint for all later hexes of that type.
            If IsNothing(game.Data.LandscapeTypeObj(tmp).TempHexBitmap) = True Then
                game.Data.LandscapeTypeObj(tmp).TempHexBitmap = New System.Drawing.Bitmap(BitmapStore.GetWidth(picid, Zoom), hisst, System.Drawing.Imaging.PixelFormat.Format32bppPArgb)
                game.Data.LandscapeTypeObj(tmp).TempHexBitmap.SetResolution(DPIx, DPIy)
                game.Data.LandscapeTypeObj(tmp).TempHexBitmap.MakeTransparent(Color.FromArgb(255, 255, 0, 255))

                ' In this build each output channel is the pixel's brightest channel times the
                ' weather channel over 255, so the pixel's own hue is replaced by the weather
                ' colour. For example, (200, 100, 50) under weather (255, 128, 0) gives (200,
                ' 100, 0).
                If (game.Data.WheaterColor(0) <> 0 Or game.Data.WheaterColor(1) <> 0 Or game.Data.WheaterColor(2) <> 0) And game.Data.LandscapeTypeObj(tmp).IsSea = False Then


                    For v = 0 To game.Data.LandscapeTypeObj(tmp).TempHexBitmap.Height - 1
                        For u = 0 To game.Data.LandscapeTypeObj(tmp).TempHexBitmap.Width - 1
                            tempcolor = BitmapStore.GetBitmap(picid, Zoom).GetPixel(u, v)
                            temps = 0
                            tempint = tempcolor.A
                            If tempcolor.R = 255 And tempcolor.B = 255 Then tempint = 0
                            If tempcolor.R > temps Then temps = tempcolor.R
                            If tempcolor.B > temps Then temps = tempcolor.B
                            If tempcolor.G > temps Then temps = tempcolor.G

                            r = temps * (game.Data.WheaterColor(0) / 255)
                            g = temps * (game.Data.WheaterColor(1) / 255)
                            b = temps * (game.Data.WheaterColor(2) / 255)

                            ' Alpha keeps the source alpha, except for key-coloured pixels,
                            ' which were set to 0 above.
                            game.Data.LandscapeTypeObj(tmp).TempHexBitmap.SetPixel(u, v, Color.FromArgb(tempint, r, g, b))
                        Next
                    Next
                Else

                    g4 = Graphics.FromImage(game.Data.LandscapeTypeObj(tmp).TempHexBitmap)
                    DrawMod.DrawSimple(g4, BitmapStore.GetBitmap(picid, Zoom), 0, 0)
                    g4.Dispose()
                    g4 = Nothing

                End If
            End If

            ' The frame is chosen and drawn as for remembered hexes. The tinted strip is cut
            ' at the current zoom's cell size.
            If IsNothing(game.Data.LandscapeTypeObj(tmp).TempHexBitmap) = False Then
                temps = CInt(game.Data.LandscapeTypeObj(tmp).TempHexBitmap.Width / wost)
                tempint = 0
                If temps > 1 Then
                    rr = New System.Random(CInt(randomvalue))
                    tempint = rr.Next(0, temps - 1)
                End If

                DrawMod.DrawSimplePart2(g3, game.Data.LandscapeTypeObj(tmp).TempHexBitmap, New Rectangle(tempint * wost, 0, wost, hisst), New Rectangle(tx, ty, wost, hisst))
            End If


            ' First blending pass. It queues the border picture of each neighbour whose
            ' PreHexBorder type differs from this hex's, when that type's OverridesZ is higher
            ' than this hex's border type, or higher than this hex's own type when it has
            ' none. For example, a neighbour border at z 40 next to this hex's 30 is queued,
            ' while one at z 20 is not.
            ReDim BorderDir(6)
            ReDim iGridLayout2(6)

            For i = 1 To 6
                ' The neighbour lookup stays on map cmap. Off-map sides leave Weight at -1 and
                ' add nothing.
                StandardCoord(i) = game.HandyFunctionsObj.HexNeighbourSameMap(cx, cy, cmap, i)
                Weight(i) = -1
                If StandardCoord(i).onmap Then
                    temps = game.Data.MapObj(cmap).HexObj(StandardCoord(i).x, StandardCoord(i).y).LandscapeType
                    ' A neighbour's PreHexBorder is itself an index into LandscapeTypeObj, so
                    ' border types carry their own OverridesZ and layer sprites.
                    tempint = game.Data.LandscapeTypeObj(temps).PreHexBorder

                    If tempint > -1 And tempint <> game.Data.LandscapeTypeObj(tmp).PreHexBorder Then

                        If game.Data.LandscapeTypeObj(tmp).PreHexBorder > -1 Then
                            If game.Data.LandscapeTypeObj(tempint).OverridesZ > game.Data.LandscapeTypeObj(game.Data.LandscapeTypeObj(tmp).PreHexBorder).OverridesZ Then

                                ' Weight remembers which border type came from this direction.
                                ' The queue entry keeps the direction and the z value used for
                                ' sorting.
                                Weight(i) = tempint
                                SpriteCount = SpriteCount + 1
                                BorderDir(SpriteCount) = i
                                iGridLayout2(SpriteCount) = game.Data.LandscapeTypeObj(tempint).OverridesZ
                            End If
                        Else
                            If game.Data.LandscapeTypeObj(tempint).OverridesZ > game.Data.LandscapeTypeObj(tmp).OverridesZ Then

                                Weight(i) = tempint
                                SpriteCount = SpriteCount + 1
                                BorderDir(SpriteCount) = i
                                iGridLayout2(SpriteCount) = game.Data.LandscapeTypeObj(tempint).OverridesZ
                            End If
                        End If

                    End If
                End If
            Next i


            ' A bubble sort puts the queue in ascending z order, carrying each direction
            ' along, and repeats passes until one makes no swap. Lower z is drawn first, so
            ' the neighbour with the highest OverridesZ ends up on top. With fewer than two
            ' entries the inner loop never runs.
            tempint = 1

            Do Until tempint = 0
                tempint = 0
                For i = 1 To SpriteCount - 1
                    If iGridLayout2(i) > iGridLayout2(i + 1) Then
                        temps = iGridLayout2(i) : tempint2 = BorderDir(i)
                        iGridLayout2(i) = iGridLayout2(i + 1) : BorderDir(i) = BorderDir(i + 1)
                        iGridLayout2(i + 1) = temps : BorderDir(i + 1) = tempint2
                        tempint = 1
                    End If
                Next
            Loop


            'Draw layers
            For u = 1 To SpriteCount
                ' Directions are taken in sorted z order, not in compass order.
                i = BorderDir(u)

                'redefine the weight because of the external stuff
                If Weight(i) > -1 Then
                    temps = Weight(i)
                    ShieldVar = -1


                    ' The mask is reset for each border type, so directions never leak from
                    ' one type into the next.
                    ReDim ExternalWeights(6)

                    For j = 1 To 6
                        If Weight(j) = temps And Weight(j) > -1 Then
                            ExternalWeights(j) = 1
                            Weight(j) = -1

                        End If
                        ' The lookup runs on every pass of the loop, but the value that counts
                        ' is the one left after side 6, when the mask is complete.
                        ShieldVar = game.Data.LandscapeTypeObj(temps).LayerSpriteID(game.SPRITE64(ExternalWeights(1), ExternalWeights(2), ExternalWeights(3), ExternalWeights(4), ExternalWeights(5), ExternalWeights(6)))

                    Next j


                    ' A sprite id of -1 means the type has no picture for this mask, and
                    ' nothing is drawn.
                    If ShieldVar > -1 Then

                        temps = CInt(BitmapStore.GetWidth(ShieldVar, Zoom) / wost)
                        tempint = 0
                        If temps > 1 Then
                            rr = New System.Random(CInt(randomvalue))
                            tempint = rr.Next(0, temps - 1)
                        End If

                        DrawMod.DrawSimplePart2(g3, BitmapStore.GetBitmap(ShieldVar, Zoom), New Rectangle(tempint * wost, 0, wost, hisst), New Rectangle(tx, ty, wost, hisst))
                    End If
                End If
            Next


            ' Second blending pass. It looks for Interior neighbour types that this hex's type
            ' lets reach into it: ExtraExteriorSame must be set and CheckOverride2 must accept
            ' the neighbour's type. Weight keeps only accepted types, while ExternalWeights
            ' keeps every on-map neighbour's type for the mask test below.
            ReDim Weight(6)
            ReDim ExternalWeights(6)

            SpecialCounter = -1
            For i = 1 To 6

                StandardCoord(i) = game.HandyFunctionsObj.HexNeighbourSameMap(cx, cy, cmap, i)
                Weight(i) = -1
                ExternalWeights(i) = -1

                If StandardCoord(i).onmap = True Then

                    Weight(i) = game.Data.MapObj(cmap).HexObj(StandardCoord(i).x, StandardCoord(i).y).LandscapeType
                    ExternalWeights(i) = game.Data.MapObj(cmap).HexObj(StandardCoord(i).x, StandardCoord(i).y).LandscapeType


                    If game.Data.LandscapeTypeObj(Weight(i)).Interior = True Then
                        If game.Data.LandscapeTypeObj(tmp).ExtraExteriorSame = True Then
                            If game.Data.LandscapeTypeObj(tmp).CheckOverride2(Weight(i)) = True Then Weight(i) = Weight(i) Else Weight(i) = -1
                        Else
                            Weight(i) = -1
                        End If
                    Else
                        Weight(i) = -1


                    End If
                End If
                ' teamind is cleared for every direction before entries are built.
                teamind(i) = 0
            Next i

            'Determine if we must draw special layer
            For i = 1 To 6
                If StandardCoord(i).onmap = True Then

                    If Weight(i) > -1 Then
                        If game.Data.LandscapeTypeObj(Weight(i)).SpecialLayer = True Then
                            If teamind(i) = 0 Then

                                ' k keeps the type being gathered, so each of the six sides
                                ' can be compared with it.
                                k = Weight(i)
                                For j = 1 To 6
                                    If Weight(j) = k Then
                                        SpecialLayerPicID(j) = 1
                                        teamind(j) = 1

                                    Else
                                        If ExternalWeights(j) > -1 Then
                                            If game.Data.LandscapeTypeObj(ExternalWeights(j)).CheckOverride2(k) = True Then
                                                SpecialLayerPicID(j) = 1
                                            Else
                                                SpecialLayerPicID(j) = 0
                                            End If
                                        Else
                                            SpecialLayerPicID(j) = 0
                                        End If
                                    End If
                                Next j

                                SpecialCounter = SpecialCounter + 1

                                ' A SpecialLayer6 type has one sprite per side. Each marked
                                ' side's sprite is looked up with a single-side mask and
                                ' stored in SpecialHexPic columns 0 to 5, which stand for
                                ' directions 1 to 6.
                                If game.Data.LandscapeTypeObj(Weight(i)).SpecialLayer6 = True Then

                                    SpecialWeight(SpecialCounter) = True
                                    If SpecialLayerPicID(1) > 0 Then SpecialHexPic(SpecialCounter, 0) = game.Data.LandscapeTypeObj(k).LayerSpriteID(game.SPRITE64(1, 0, 0, 0, 0, 0))
                                    If SpecialLayerPicID(2) > 0 Then SpecialHexPic(SpecialCounter, 1) = game.Data.LandscapeTypeObj(k).LayerSpriteID(game.SPRITE64(0, 1, 0, 0, 0, 0))
                                    If SpecialLayerPicID(3) > 0 Then SpecialHexPic(SpecialCounter, 2) = game.Data.LandscapeTypeObj(k).LayerSpriteID(game.SPRITE64(0, 0, 1, 0, 0, 0))
                                    If SpecialLayerPicID(4) > 0 Then SpecialHexPic(SpecialCounter, 3) = game.Data.LandscapeTypeObj(k).LayerSpriteID(game.SPRITE64(0, 0, 0, 1, 0, 0))
                                    If SpecialLayerPicID(5) > 0 Then SpecialHexPic(SpecialCounter, 4) = game.Data.LandscapeTypeObj(k).LayerSpriteID(game.SPRITE64(0, 0, 0, 0, 1, 0))
                                    If SpecialLayerPicID(6) > 0 Then SpecialHexPic(SpecialCounter, 5) = game.Data.LandscapeTypeObj(k).LayerSpriteID(game.SPRITE64(0, 0, 0, 0, 0, 1))

                                Else
                                    ' Any other special type gets one sprite for the whole
                                    ' direction mask.
                                    SpecialLayerPic(SpecialCounter) = game.Data.LandscapeTypeObj(k).LayerSpriteID(game.SPRITE64(SpecialLayerPicID(1), SpecialLayerPicID(2), SpecialLayerPicID(3), SpecialLayerPicID(4), SpecialLayerPicID(5), SpecialLayerPicID(6)))
                                End If

                                ' The entry's draw order is the type's OverridesZ.
                                Sealevel(SpecialCounter) = game.Data.LandscapeTypeObj(k).OverridesZ

                            End If
                        End If
                    End If
                End If
            Next i

            ' The entries are bubble sorted by Sealevel in ascending order, running
            ' SpecialCounter+1 passes over all adjacent pairs. Every parallel array and the
            ' six-column SpecialHexPic row are swapped together, with SpecialLayerPicID 0 to 5
            ' as scratch space for the row. For example, z values 300 and 120 end up as 120
            ' and 300, so the z 300 layer is drawn over the other.
            If SpecialCounter > 0 Then

                For i = 0 To SpecialCounter
                    For j = 0 To SpecialCounter - 1
                        If Sealevel(j) > Sealevel(j + 1) Then
                            temps = Sealevel(j + 1)
                            tempint = SpecialLayerPic(j + 1) : tempint2 = ExternalLayerPicID(j + 1) : tempflag = SpecialWeight(j + 1)
                            For ix = 0 To 5
                                SpecialLayerPicID(ix) = SpecialHexPic(j + 1, ix)
                            Next ix

                            Sealevel(j + 1) = Sealevel(j) : SpecialLayerPic(j + 1) = SpecialLayerPic(j) : ExternalLayerPicID(j + 1) = ExternalLayerPicID(j) : SpecialWeight(j + 1) = SpecialWeight(j)
                            For ix = 0 To 5
                                SpecialHexPic(j + 1, ix) = SpecialHexPic(j, ix)
                            Next ix

                            Sealevel(j) = temps : SpecialLayerPic(j) = tempint : ExternalLayerPicID(j) = tempint2 : SpecialWeight(j) = tempflag
                            For ix = 0 To 5
                                SpecialHexPic(j, ix) = SpecialLayerPicID(ix)
                            Next ix

                        End If
                    Next j
                Next i
            End If

            ' Entries are drawn in sorted order, and only those with Sealevel up to 900.
            If SpecialCounter > -1 Then
                For i = 0 To SpecialCounter
                    ' A six-sprite entry draws each side whose sprite id is above 0, each with
                    ' its own seeded frame.
                    If SpecialWeight(i) = True Then
                        For v = 0 To 5
                            If SpecialHexPic(i, v) > 0 Then
                                If Sealevel(i) <= 900 Then
                                    temps = CInt(BitmapStore.GetWidth(SpecialHexPic(i, v), Zoom) / wost)
                                    tempint = 0
                                    If temps > 1 Then
                                        rr = New System.Random(CInt(randomvalue))
                                        tempint = rr.Next(0, temps - 1)
                                    End If

                                    DrawMod.DrawSimplePart2(g3, BitmapStore.GetBitmap(SpecialHexPic(i, v), Zoom), New Rectangle(tempint * wost, 0, wost, hisst), New Rectangle(tx, ty, wost, hisst))
                                End If
                            End If
                        Next v
                    Else
                        ' A combined entry draws its single sprite, with the frame count taken
                        ' from its strip width at this zoom.
                        If Sealevel(i) <= 900 Then
                            temps = CInt(BitmapStore.GetWidth(SpecialLayerPic(i), Zoom) / wost)
                            tempint = 0
                            If temps > 1 Then
                                rr = New System.Random(CInt(randomvalue))
                                tempint = rr.Next(0, temps - 1)
                            End If

                            DrawMod.DrawSimplePart2(g3, BitmapStore.GetBitmap(SpecialLayerPic(i), Zoom), New Rectangle(tempint * wost, 0, wost, hisst), New Rectangle(tx, ty, wost, hisst))
                        End If
                    End If
                Next i
            End If

            ' The hex's own picture comes next, so it covers the blended edges. It is the
            ' type's BasicSpriteID for SpriteNr, or NOHEX when SpriteNr is -1.
            tmp = game.Data.MapObj(cmap).HexObj(cx, cy).LandscapeType
            tmp2 = game.Data.MapObj(cmap).HexObj(cx, cy).SpriteNr

            ' The direction mask is reset to all zeros, ready for the Interior connection
            ' test.
            ReDim SpecialLayerPicID(6)


            If tmp > -1 Then
                If tmp > -1 Then
                    If tmp2 > -1 Then
                        picid = game.Data.LandscapeTypeObj(tmp).BasicSpriteID(tmp2)
                    Else
                        picid = game.NOHEX
                    End If
                Else
                    picid = game.NOHEX
                End If

                ' An Interior type picks its sprite from which sides connect. A side counts
                ' when the neighbour has the same type, or a type in this type's OverridesType
                ' list, unless ExtraExterior is set while ExtraExteriorSame is not. An off-map
                ' side always counts, so the map edge is treated as more of the same type.
                If game.Data.LandscapeTypeObj(tmp).Interior = True Then
                    For i = 1 To 6
                        StandardCoord(i) = game.HandyFunctionsObj.HexNeighbourSameMap(cx, cy, cmap, i)
                        SpecialLayerPicID(i) = 0
                        If StandardCoord(i).onmap = True Then
                            If game.Data.MapObj(cmap).HexObj(StandardCoord(i).x, StandardCoord(i).y).LandscapeType = tmp Then
                                SpecialLayerPicID(i) = 1
                            Else
                                ' OverridesCount is the last valid index, hence the loop from
                                ' 0 up to and including it.
                                For j = 0 To game.Data.LandscapeTypeObj(tmp).OverridesCount
                                    If game.Data.LandscapeTypeObj(tmp).OverridesType(j) = game.Data.MapObj(cmap).HexObj(StandardCoord(i).x, StandardCoord(i).y).LandscapeType Then
                                        SpecialLayerPicID(i) = 1

                                        If game.Data.LandscapeTypeObj(tmp).ExtraExterior > -1 And game.Data.LandscapeTypeObj(tmp).ExtraExteriorSame = False Then
                                            SpecialLayerPicID(i) = 0
                                        End If

                                    End If
                                Next j
                            End If
                        Else
                            SpecialLayerPicID(i) = 1
                        End If
                    Next i

                    ' The connection mask replaces the basic sprite chosen above.
                    picid = game.Data.LandscapeTypeObj(tmp).LayerSpriteID(game.SPRITE64(SpecialLayerPicID(1), SpecialLayerPicID(2), SpecialLayerPicID(3), SpecialLayerPicID(4), SpecialLayerPicID(5), SpecialLayerPicID(6)))
                End If


                ' A marked sea hex gets the ROUNDBALL marker over its picture here. A marked
                ' land hex gets WHITEHEX later, after the overlay layers.
                If NoColour = True And game.Data.LandscapeTypeObj(tmp).IsSea = True Then

                    temps = CInt(BitmapStore.GetWidth(picid, Zoom) / wost)
                    tempint = 0
                    If temps > 1 Then
                        rr = New System.Random(CInt(randomvalue))
                        tempint = rr.Next(0, temps - 1)
                    End If


                    DrawMod.DrawSimplePart2(g3, BitmapStore.GetBitmap(picid, Zoom), New Rectangle(tempint * wost, 0, wost, hisst), New Rectangle(tx, ty, wost, hisst))
                    DrawMod.DrawSimple(g3, BitmapStore.GetBitmap(game.ROUNDBALL, Zoom), tx, ty)

                Else
                    temps = CInt(BitmapStore.GetWidth(picid, Zoom) / wost)
                    tempint = 0
                    If temps > 1 Then
                        rr = New System.Random(CInt(randomvalue))
                        tempint = rr.Next(0, temps - 1)
                    End If

                    ' An unmarked hex, or a marked land hex, draws its picture with a seeded
                    ' frame and no marker yet.
                    DrawMod.DrawSimplePart2(g3, BitmapStore.GetBitmap(picid, Zoom), New Rectangle(tempint * wost, 0, wost, hisst), New Rectangle(tx, ty, wost, hisst))
                End If
            Else
                ' A hex with no landscape type shows NOHEX. This line is reached only if the
                ' early exit above was not taken.
                picid = game.NOHEX
                DrawMod.DrawSimple(g3, BitmapStore.GetBitmap(picid, Zoom), tx, ty)

            End If


            ' The viewing regime's own location hexes, in live play with RuleVar(327) at 0 and
            ' outside InfoMode, get a bottom marker when the location can produce. BOTTOMBLACK
            ' means no HQ is assigned and the location type needs one, BOTTOMRED means
            ' StructuralPts are below the type's full value, and BOTTOMGREEN covers the rest.
            If InfoMode = False Then
                If game.Data.MapObj(cmap).HexObj(cx, cy).Regime = tempplot And game.Data.Round > 0 And tempv = False And game.Data.RuleVar(327) = 0 Then
                    If game.Data.MapObj(cmap).HexObj(cx, cy).Location > -1 Then

                        If game.HandyFunctionsObj.CanLocProduce(game.Data.MapObj(cmap).HexObj(cx, cy).Location, tempplot) = True Then
                            tempint = game.Data.LocObj(game.Data.MapObj(cmap).HexObj(cx, cy).Location).HQ

                            If tempint = -1 And game.Data.LocTypeObj(game.Data.LocObj(game.Data.MapObj(cmap).HexObj(cx, cy).Location).Type).NoHQ = False Then
                                DrawMod.DrawSimple(g3, BitmapStore.GetBitmap(game.BOTTOMBLACK, Zoom), tx, ty)
                            Else
                                If game.Data.LocObj(game.Data.MapObj(cmap).HexObj(cx, cy).Location).StructuralPts < game.Data.LocTypeObj(game.Data.LocObj(game.Data.MapObj(cmap).HexObj(cx, cy).Location).Type).StructuralPts Then
                                    DrawMod.DrawSimple(g3, BitmapStore.GetBitmap(game.BOTTOMRED, Zoom), tx, ty)
                                Else
                                    DrawMod.DrawSimple(g3, BitmapStore.GetBitmap(game.BOTTOMGREEN, Zoom), tx, ty)
                                End If
                            End If
                        Else
                            If game.Data.LocTypeObj(game.Data.LocObj(game.Data.MapObj(cmap).HexObj(cx, cy).Location).Type).MaxProd > 0 Then

                            End If
                        End If
                    End If
                End If
            End If

            ' Third pass. It picks non-Interior neighbours whose types CheckOverride accepts
            ' over this hex's type; Interior neighbours and off-map sides are left at -1. The
            ' special layer arrays are refilled from index 0, replacing the second pass's
            ' entries.
            SpecialCounter = -1
            For i = 1 To 6

                StandardCoord(i) = game.HandyFunctionsObj.HexNeighbourSameMap(cx, cy, cmap, i)
                Weight(i) = -1
                If StandardCoord(i).onmap = True Then
                    Weight(i) = game.Data.MapObj(cmap).HexObj(StandardCoord(i).x, StandardCoord(i).y).LandscapeType

                    If game.Data.LandscapeTypeObj(Weight(i)).Interior = True Then
                        Weight(i) = -1
                    Else
                        If game.Data.LandscapeTypeObj(Weight(i)).CheckOverride(tmp) = False Then Weight(i) = -1
                    End If
                End If
                teamind(i) = 0
            Next i

            'Determine if we must draw special layer
            For i = 1 To 6
                If StandardCoord(i).onmap = True Then
                    If Weight(i) > -1 Then
                        If game.Data.LandscapeTypeObj(Weight(i)).SpecialLayer = True Then
                            If teamind(i) = 0 Then

                                k = Weight(i)
                                For j = 1 To 6
                                    If Weight(j) = k Then
                                        SpecialLayerPicID(j) = 1
                                        teamind(j) = 1

                                    Else
                                        SpecialLayerPicID(j) = 0
                                    End If
                                Next j

                                SpecialCounter = SpecialCounter + 1

                                If game.Data.LandscapeTypeObj(Weight(i)).SpecialLayer6 = True Then

                                    SpecialWeight(SpecialCounter) = True
                                    For ix = 0 To 5
                                        SpecialHexPic(SpecialCounter, ix) = 0
                                    Next ix
                                    If SpecialLayerPicID(1) > 0 Then SpecialHexPic(SpecialCounter, 0) = game.Data.LandscapeTypeObj(k).LayerSpriteID(game.SPRITE64(1, 0, 0, 0, 0, 0))
                                    If SpecialLayerPicID(2) > 0 Then SpecialHexPic(SpecialCounter, 1) = game.Data.LandscapeTypeObj(k).LayerSpriteID(game.SPRITE64(0, 1, 0, 0, 0, 0))
                                    If SpecialLayerPicID(3) > 0 Then SpecialHexPic(SpecialCounter, 2) = game.Data.LandscapeTypeObj(k).LayerSpriteID(game.SPRITE64(0, 0, 1, 0, 0, 0))
                                    If SpecialLayerPicID(4) > 0 Then SpecialHexPic(SpecialCounter, 3) = game.Data.LandscapeTypeObj(k).LayerSpriteID(game.SPRITE64(0, 0, 0, 1, 0, 0))
                                    If SpecialLayerPicID(5) > 0 Then SpecialHexPic(SpecialCounter, 4) = game.Data.LandscapeTypeObj(k).LayerSpriteID(game.SPRITE64(0, 0, 0, 0, 1, 0))
                                    If SpecialLayerPicID(6) > 0 Then SpecialHexPic(SpecialCounter, 5) = game.Data.LandscapeTypeObj(k).LayerSpriteID(game.SPRITE64(0, 0, 0, 0, 0, 1))

                                Else
                                    SpecialWeight(SpecialCounter) = False
                                    SpecialLayerPic(SpecialCounter) = game.Data.LandscapeTypeObj(k).LayerSpriteID(game.SPRITE64(SpecialLayerPicID(1), SpecialLayerPicID(2), SpecialLayerPicID(3), SpecialLayerPicID(4), SpecialLayerPicID(5), SpecialLayerPicID(6)))

                                End If

                                Sealevel(SpecialCounter) = game.Data.LandscapeTypeObj(k).OverridesZ
                                ' ExternalLayerPicID records whether the entry's type is sea,
                                ' so sea layers can wait until after the rivers.
                                If game.Data.LandscapeTypeObj(Weight(i)).IsSea = True Then
                                    ExternalLayerPicID(SpecialCounter) = 1
                                Else
                                    ExternalLayerPicID(SpecialCounter) = 0
                                End If

                            End If
                        End If
                    End If
                End If

            Next i


            ' The same Sealevel sort is applied to the third pass's entries.
            ix = 0
            tempflag = False
            If SpecialCounter > 0 Then

                For i = 0 To SpecialCounter
                    For j = 0 To SpecialCounter - 1
                        If Sealevel(j) > Sealevel(j + 1) Then
                            temps = Sealevel(j + 1)
                            tempint = SpecialLayerPic(j + 1) : tempint2 = ExternalLayerPicID(j + 1) : tempflag = SpecialWeight(j + 1)
                            For ix = 0 To 5
                                SpecialLayerPicID(ix) = SpecialHexPic(j + 1, ix)
                            Next ix

                            Sealevel(j + 1) = Sealevel(j) : SpecialLayerPic(j + 1) = SpecialLayerPic(j) : ExternalLayerPicID(j + 1) = ExternalLayerPicID(j) : SpecialWeight(j + 1) = SpecialWeight(j)
                            For ix = 0 To 5
                                SpecialHexPic(j + 1, ix) = SpecialHexPic(j, ix)
                            Next ix

                            Sealevel(j) = temps : SpecialLayerPic(j) = tempint : ExternalLayerPicID(j) = tempint2 : SpecialWeight(j) = tempflag
                            For ix = 0 To 5
                                SpecialHexPic(j, ix) = SpecialLayerPicID(ix)
                            Next ix

                        End If
                    Next j
                Next i
            End If

            ' Entries are walked in z order. Just before the first entry with Sealevel 100 or
            ' more, a marked land hex gets WHITEHEX tinted by -RuleVar(302) at opacity
            ' RuleVar(306). Layers from z 100 up therefore lie above the mark and lower ones
            ' below it.
            If SpecialCounter > -1 Then
                For i = 0 To SpecialCounter
                    If Sealevel(i) >= 100 And showcounter = 0 Then
                        If NoColour = True Then
                            If game.Data.LandscapeTypeObj(tmp).IsSea = False Then
                                DrawMod.Draw(g3, BitmapStore.GetBitmap(game.WHITEHEX, Zoom), tx, ty, -game.Data.RuleVar(302), -game.Data.RuleVar(302), -game.Data.RuleVar(302), game.Data.RuleVar(306))
                                showcounter = 1
                            End If
                        End If
                    End If
                    ' Only non-sea entries are drawn now. Sea entries follow after the rivers,
                    ' with the same 900 cap.
                    If ExternalLayerPicID(i) = 0 Then
                        If SpecialWeight(i) = True Then
                            For v = 0 To 5
                                If SpecialHexPic(i, v) > 0 Then
                                    If Sealevel(i) <= 900 Then
                                        temps = CInt(BitmapStore.GetWidth(SpecialHexPic(i, v), Zoom) / wost)
                                        tempint = 0
                                        If temps > 1 Then
                                            rr = New System.Random(CInt(randomvalue))
                                            tempint = rr.Next(0, temps - 1)
                                        End If
                                        DrawMod.DrawSimplePart2(g3, BitmapStore.GetBitmap(SpecialHexPic(i, v), Zoom), New Rectangle(tempint * wost, 0, wost, hisst), New Rectangle(tx, ty, wost, hisst))
                                    End If
                                End If
                            Next v

                        Else
                            If Sealevel(i) <= 900 Then
                                temps = CInt(BitmapStore.GetWidth(SpecialLayerPic(i), Zoom) / wost)
                                tempint = 0
                                If temps > 1 Then
                                    rr = New System.Random(CInt(randomvalue))
                                    tempint = rr.Next(0, temps - 1)
                                End If

                                DrawMod.DrawSimplePart2(g3, BitmapStore.GetBitmap(SpecialLayerPic(i), Zoom), New Rectangle(tempint * wost, 0, wost, hisst), New Rectangle(tx, ty, wost, hisst))
                            End If
                        End If
                    End If
                Next i
            End If

            ' If no entry reached z 100, a marked land hex still gets its overlay here, above
            ' every third-pass layer drawn so far.
            If showcounter = 0 Then
                If NoColour = True Then
                    If game.Data.LandscapeTypeObj(tmp).IsSea = False Then
                        DrawMod.Draw(g3, BitmapStore.GetBitmap(game.WHITEHEX, Zoom), tx, ty, -game.Data.RuleVar(302), -game.Data.RuleVar(302), -game.Data.RuleVar(302), game.Data.RuleVar(306))
                        showcounter = 1
                    End If
                End If
            End If

            ' With RuleVar(32) at -1, rivers and then roads are drawn here, before the sea
            ' layers. Otherwise rivers come later, and roads only after the sea layers.
            ' RuleVar(32) also serves as a road type index in the route preview, so every
            ' value from 0 up selects the second order.
            ReDim SHIELDE(6)


            If game.Data.RuleVar(32) = -1 Then
                ' Side j runs from 0 to 5 and matches neighbour direction j+1. A plain river
                ' type draws its per-side BasicSpriteID. A SpecialLayer river marks every side
                ' carrying the same river type in Shieldi and SHIELDE and draws one combined
                ' LayerSpriteID; SHIELDE then stops later sides of that river from drawing it
                ' again. For example, river on sides 1 and 4 gives mask (0,1,0,0,1,0), drawn
                ' once at side 1.
                For j = 0 To 5
                    temps = game.Data.MapObj(cmap).HexObj(cx, cy).RiverType(j)
                    If temps > -1 And SHIELDE(j) = 0 AndAlso (game.Data.MapObj(cmap).HexObj(cx, cy).RiverType(j) > -1 And game.Data.RiverTypeObj(temps).SpecialLayer = False Or game.Data.RiverTypeObj(temps).SpecialLayer = True) Then

                        If game.Data.RiverTypeObj(temps).SpecialLayer = False Then
                            ShieldVar = game.Data.RiverTypeObj(temps).BasicSpriteID(j)
                        Else

                            For i = 0 To 5
                                If game.Data.MapObj(cmap).HexObj(cx, cy).RiverType(i) = game.Data.MapObj(cmap).HexObj(cx, cy).RiverType(j) Then
                                    Shieldi(i) = 1
                                    SHIELDE(i) = 1
                                Else
                                    Shieldi(i) = 0
                                End If
                            Next i
                            ShieldVar = game.Data.RiverTypeObj(temps).LayerSpriteID(game.SPRITE64(Shieldi(0), Shieldi(1), Shieldi(2), Shieldi(3), Shieldi(4), Shieldi(5)))

                        End If

                        'to randomly pick an image in the tile artwork (if available)

                        temps = CInt(BitmapStore.GetWidth(ShieldVar, Zoom) / wost)
                        tempint = 0
                        tempcoord3 = game.HandyFunctionsObj.HexNeighbourSameMap(cx, cy, cmap, j + 1)
                        If temps > 1 Then

                            If tempcoord3.onmap = True Then
                                rr = New System.Random(CInt(randomvalue))
                                tempint = rr.Next(0, temps - 1)
                            Else
                                rr = New System.Random(CInt(randomvalue))
                                tempint = rr.Next(0, temps - 1)
                            End If
                        End If

                        DrawMod.DrawSimplePart2(g3, BitmapStore.GetBitmap(ShieldVar, Zoom), New Rectangle(tempint * wost, 0, wost, hisst), New Rectangle(tx, ty, wost, hisst))

                    End If
                Next j

                ' Roads start with fresh masks. A plain road type draws its per-side sprite
                ' for side j.
                ReDim SHIELDE(6)
                ReDim Shieldi(6)
                For j = 0 To 5
                    If game.Data.MapObj(cmap).HexObj(cx, cy).RoadType(j) > -1 Then

                        temps = game.Data.MapObj(cmap).HexObj(cx, cy).RoadType(j)

                        If game.Data.RoadTypeObj(temps).SpecialLayer = False Then

                            ShieldVar = game.Data.RoadTypeObj(temps).BasicSpriteID(j)

                            'to randomly pick an image in the tile artwork (if available)

                            temps = CInt(BitmapStore.GetWidth(ShieldVar, Zoom) / wost)
                            tempint = 0
                            tempcoord3 = game.HandyFunctionsObj.HexNeighbourSameMap(cx, cy, cmap, j + 1)

                            If temps > 1 Then
                                If tempcoord3.onmap = True Then
                                    rr = New System.Random(CInt(randomvalue))
                                    tempint = rr.Next(0, temps - 1)
                                Else

                                    rr = New System.Random(CInt(randomvalue))
                                    tempint = rr.Next(0, temps - 1)
                                End If
                            End If


                            DrawMod.DrawSimplePart2(g3, BitmapStore.GetBitmap(ShieldVar, Zoom), New Rectangle(tempint * wost, 0, wost, hisst), New Rectangle(tx, ty, wost, hisst))

                        Else
                            ' A SpecialLayer road whose FirstDrawOther names another road type
                            ' first draws that type's combined sprite over the sides carrying
                            ' it, so the other road lies underneath.
                            If game.Data.RoadTypeObj(temps).FirstDrawOther > -1 Then
                                For i = 0 To 5
                                    If game.Data.MapObj(cmap).HexObj(cx, cy).RoadType(i) = game.Data.RoadTypeObj(temps).FirstDrawOther Then
                                        Shieldi(i) = 1
                                        SHIELDE(i) = 1
                                    Else
                                        Shieldi(i) = 0
                                    End If
                                Next i
                                ShieldVar = game.Data.RoadTypeObj(game.Data.RoadTypeObj(temps).FirstDrawOther).LayerSpriteID(game.SPRITE64(Shieldi(0), Shieldi(1), Shieldi(2), Shieldi(3), Shieldi(4), Shieldi(5)))
                                ' to randomly pick an image in the tile artwork (if available)
                                temps = CInt(BitmapStore.GetWidth(ShieldVar, Zoom) / wost)
                                tempint = 0
                                tempcoord3 = game.HandyFunctionsObj.HexNeighbourSameMap(cx, cy, cmap, j + 1)

                                If temps > 1 Then
                                    If tempcoord3.onmap = True Then
                                        rr = New System.Random(CInt(randomvalue))
                                        tempint = rr.Next(0, temps - 1)
                                    Else
                                        rr = New System.Random(CInt(randomvalue))
                                        tempint = rr.Next(0, temps - 1)
                                    End If
                                End If

                                DrawMod.DrawSimplePart2(g3, BitmapStore.GetBitmap(ShieldVar, Zoom), New Rectangle(tempint * wost, 0, wost, hisst), New Rectangle(tx, ty, wost, hisst))
                                ' Resetting Shieldi to zeros clears the FirstDrawOther mask
                                ' before the road's own mask is built.
                                ReDim Shieldi(5)

                            End If

                            ' The road's own combined sprite covers every side carrying the
                            ' same road type as side j.
                            For i = 0 To 5
                                If game.Data.MapObj(cmap).HexObj(cx, cy).RoadType(i) = game.Data.MapObj(cmap).HexObj(cx, cy).RoadType(j) Then
                                    Shieldi(i) = 1
                                    SHIELDE(i) = 1
                                Else
                                    Shieldi(i) = 0
                                End If
                            Next i
                            temps = game.Data.MapObj(cmap).HexObj(cx, cy).RoadType(j)
                            ShieldVar = game.Data.RoadTypeObj(temps).LayerSpriteID(game.SPRITE64(Shieldi(0), Shieldi(1), Shieldi(2), Shieldi(3), Shieldi(4), Shieldi(5)))


                            'to randomly pick an image in the tile artwork (if available)
                            temps = CInt(BitmapStore.GetWidth(ShieldVar, Zoom) / wost)
                            tempint = 0
                            tempcoord3 = game.HandyFunctionsObj.HexNeighbourSameMap(cx, cy, cmap, j + 1)
                            If temps > 1 Then

                                If tempcoord3.onmap = True Then
                                    rr = New System.Random(CInt(randomvalue))
                                    tempint = rr.Next(0, temps - 1)
                                Else
                                    rr = New System.Random(CInt(randomvalue))
                                    tempint = rr.Next(0, temps - 1)
                                End If
                            End If

                            DrawMod.DrawSimplePart2(g3, BitmapStore.GetBitmap(ShieldVar, Zoom), New Rectangle(tempint * wost, 0, wost, hisst), New Rectangle(tx, ty, wost, hisst))
                        End If
                    End If
                Next j
            End If

            ' Second ordering: rivers are drawn with the same per-side and combined rules, but
            ' after the overlay layers and before the sea layers.
            If game.Data.RuleVar(32) > -1 Then
                ReDim SHIELDE(6)
                ReDim Shieldi(6)
                For j = 0 To 5
                    temps = game.Data.MapObj(cmap).HexObj(cx, cy).RiverType(j)
                    If temps > -1 And SHIELDE(j) = 0 AndAlso (game.Data.MapObj(cmap).HexObj(cx, cy).RiverType(j) > -1 And game.Data.RiverTypeObj(temps).SpecialLayer = False Or game.Data.RiverTypeObj(temps).SpecialLayer = True) Then

                        If game.Data.RiverTypeObj(temps).SpecialLayer = False Then
                            ShieldVar = game.Data.RiverTypeObj(temps).BasicSpriteID(j)
                        Else

                            For i = 0 To 5
                                If game.Data.MapObj(cmap).HexObj(cx, cy).RiverType(i) = game.Data.MapObj(cmap).HexObj(cx, cy).RiverType(j) Then
                                    Shieldi(i) = 1
                                    SHIELDE(i) = 1
                                Else
                                    Shieldi(i) = 0
                                End If
                            Next i
                            ShieldVar = game.Data.RiverTypeObj(temps).LayerSpriteID(game.SPRITE64(Shieldi(0), Shieldi(1), Shieldi(2), Shieldi(3), Shieldi(4), Shieldi(5)))

                        End If

                        'to randomly pick an image in the tile artwork (if available)

                        temps = CInt(BitmapStore.GetWidth(ShieldVar, Zoom) / wost)
                        tempint = 0
                        tempcoord3 = game.HandyFunctionsObj.HexNeighbourSameMap(cx, cy, cmap, j + 1)
                        If temps > 1 Then

                            If tempcoord3.onmap = True Then
                                rr = New System.Random(CInt(randomvalue))
                                tempint = rr.Next(0, temps - 1)
                            Else
                                rr = New System.Random(CInt(randomvalue))
                                tempint = rr.Next(0, temps - 1)
                            End If
                        End If

                        DrawMod.DrawSimplePart2(g3, BitmapStore.GetBitmap(ShieldVar, Zoom), New Rectangle(tempint * wost, 0, wost, hisst), New Rectangle(tx, ty, wost, hisst))

                    End If
                Next j
            End If


            ' Sea entries from the third pass are drawn now, above the rivers, with the same
            ' 900 cap.
            If SpecialCounter > -1 Then
                For j = 0 To SpecialCounter

                    If ExternalLayerPicID(j) > 0 Then

                        If SpecialWeight(j) = True Then
                            For v = 0 To 5
                                If SpecialHexPic(j, v) > 0 Then
                                    If Sealevel(j) <= 900 Then
                                        temps = CInt(BitmapStore.GetWidth(SpecialHexPic(j, v), Zoom) / wost)
                                        tempint = 0
                                        If temps > 1 Then
                                            rr = New System.Random(CInt(randomvalue))
                                            tempint = rr.Next(0, temps - 1)
                                        End If

                                        DrawMod.DrawSimplePart2(g3, BitmapStore.GetBitmap(SpecialHexPic(j, v), Zoom), New Rectangle(tempint * wost, 0, wost, hisst), New Rectangle(tx, ty, wost, hisst))
                                    End If
                                End If
                            Next v

                        Else
                            If Sealevel(j) <= 900 Then
                                temps = CInt(BitmapStore.GetWidth(SpecialLayerPic(j), Zoom) / wost)
                                tempint = 0
                                If temps > 1 Then
                                    rr = New System.Random(CInt(randomvalue))
                                    tempint = rr.Next(0, temps - 1)
                                End If

                                DrawMod.DrawSimplePart2(g3, BitmapStore.GetBitmap(SpecialLayerPic(j), Zoom), New Rectangle(tempint * wost, 0, wost, hisst), New Rectangle(tx, ty, wost, hisst))
                            End If
                        End If
                    End If

                Next j
            End If

            ' Second ordering's roads come after the sea layers, so they lie over coastal
            ' water pictures. Plain road types draw per side as before.
            If game.Data.RuleVar(32) > -1 Then
                ReDim SHIELDE(6)
                ReDim Shieldi(6)
                For j = 0 To 5
                    If game.Data.MapObj(cmap).HexObj(cx, cy).RoadType(j) > -1 Then

                        temps = game.Data.MapObj(cmap).HexObj(cx, cy).RoadType(j)

                        If game.Data.RoadTypeObj(temps).SpecialLayer = False Then

                            ShieldVar = game.Data.RoadTypeObj(temps).BasicSpriteID(j)

                            'to randomly pick an image in the tile artwork (if available)

                            temps = CInt(BitmapStore.GetWidth(ShieldVar, Zoom) / wost)
                            tempint = 0
                            tempcoord3 = game.HandyFunctionsObj.HexNeighbourSameMap(cx, cy, cmap, j + 1)

                            If temps > 1 Then
                                If tempcoord3.onmap = True Then
                                    rr = New System.Random(CInt(randomvalue))
                                    tempint = rr.Next(0, temps - 1)
                                Else

                                    rr = New System.Random(CInt(randomvalue))
                                    tempint = rr.Next(0, temps - 1)
                                End If
                            End If


                            DrawMod.DrawSimplePart2(g3, BitmapStore.GetBitmap(ShieldVar, Zoom), New Rectangle(tempint * wost, 0, wost, hisst), New Rectangle(tx, ty, wost, hisst))

                        Else
                            ' Here the FirstDrawOther mask also takes in sides carrying this
                            ' road's own type, so the other road's picture runs up to where
                            ' this road continues.
                            If game.Data.RoadTypeObj(temps).FirstDrawOther > -1 Then
                                For i = 0 To 5
                                    If game.Data.MapObj(cmap).HexObj(cx, cy).RoadType(i) = game.Data.RoadTypeObj(temps).FirstDrawOther Then
                                        Shieldi(i) = 1
                                    Else
                                        If game.Data.MapObj(cmap).HexObj(cx, cy).RoadType(i) = game.Data.MapObj(cmap).HexObj(cx, cy).RoadType(j) Then
                                            Shieldi(i) = 1
                                        Else
                                            Shieldi(i) = 0
                                        End If
                                    End If
                                Next i
                                ShieldVar = game.Data.RoadTypeObj(game.Data.RoadTypeObj(temps).FirstDrawOther).LayerSpriteID(game.SPRITE64(Shieldi(0), Shieldi(1), Shieldi(2), Shieldi(3), Shieldi(4), Shieldi(5)))
                                ' to randomly pick an image in the tile artwork (if available)
                                temps = CInt(BitmapStore.GetWidth(ShieldVar, Zoom) / wost)
                                tempint = 0
                                tempcoord3 = game.HandyFunctionsObj.HexNeighbourSameMap(cx, cy, cmap, j + 1)

                                If temps > 1 Then
                                    If tempcoord3.onmap = True Then
                                        rr = New System.Random(CInt(randomvalue))
                                        tempint = rr.Next(0, temps - 1)
                                    Else
                                        rr = New System.Random(CInt(randomvalue))
                                        tempint = rr.Next(0, temps - 1)
                                    End If
                                End If

                                DrawMod.DrawSimplePart2(g3, BitmapStore.GetBitmap(ShieldVar, Zoom), New Rectangle(tempint * wost, 0, wost, hisst), New Rectangle(tx, ty, wost, hisst))
                                ReDim Shieldi(5)

                            End If

                            ' The road's own mask also marks sides whose road type has this
                            ' road as its FirstDrawOther, so two linked road types meet in one
                            ' picture. For example, road A on side 0 and road B on side 3 with
                            ' B's FirstDrawOther = A: A's mask at j=0 includes side 3.
                            For i = 0 To 5
                                ' ShieldVar briefly holds the side's road type here; -1 means
                                ' no road, and is tested before RoadTypeObj is indexed.
                                ShieldVar = game.Data.MapObj(cmap).HexObj(cx, cy).RoadType(i)
                                If ShieldVar = game.Data.MapObj(cmap).HexObj(cx, cy).RoadType(j) Then

                                    Shieldi(i) = 1
                                    SHIELDE(i) = 1
                                Else
                                    If ShieldVar = -1 Then
                                        Shieldi(i) = 0
                                    Else
                                        If game.Data.RoadTypeObj(ShieldVar).FirstDrawOther = game.Data.MapObj(cmap).HexObj(cx, cy).RoadType(j) Then
                                            Shieldi(i) = 1
                                            SHIELDE(i) = 1
                                        Else
                                            Shieldi(i) = 0
                                        End If
                                    End If
                                End If
                            Next i
                            temps = game.Data.MapObj(cmap).HexObj(cx, cy).RoadType(j)
                            ShieldVar = game.Data.RoadTypeObj(temps).LayerSpriteID(game.SPRITE64(Shieldi(0), Shieldi(1), Shieldi(2), Shieldi(3), Shieldi(4), Shieldi(5)))


                            'to randomly pick an image in the tile artwork (if available)
                            temps = CInt(BitmapStore.GetWidth(ShieldVar, Zoom) / wost)
                            tempint = 0
                            tempcoord3 = game.HandyFunctionsObj.HexNeighbourSameMap(cx, cy, cmap, j + 1)
                            If temps > 1 Then

                                If tempcoord3.onmap = True Then
                                    rr = New System.Random(CInt(randomvalue))
                                    tempint = rr.Next(0, temps - 1)
                                Else
                                    rr = New System.Random(CInt(randomvalue))
                                    tempint = rr.Next(0, temps - 1)
                                End If
                            End If
                            DrawMod.DrawSimplePart2(g3, BitmapStore.GetBitmap(ShieldVar, Zoom), New Rectangle(tempint * wost, 0, wost, hisst), New Rectangle(tx, ty, wost, hisst))
                        End If
                    End If
                Next j
            End If

            ' Bridges and blocked crossings come next. Side i from 0 to 5 faces neighbour
            ' direction i+1, and j is the matching side as seen from that neighbour; for
            ' example, i=4 gives j=7-6=1.
            For i = 0 To 5

                ' j = reverse direction of i
                j = i + 3
                If j > 5 Then j = j - 6

                tempcoord = game.HandyFunctionsObj.HexNeighbour(cx, cy, cmap, i + 1)

                ' These are drawn only when this hex's MaxRecon reaches RuleVar(8), in round
                ' 0, or with fog of war off.
                If game.Data.MapObj(cmap).HexObj(cx, cy).MaxRecon >= game.Data.RuleVar(8) Or game.Data.Round = 0 Or game.Data.FOWOn = False Then
                    'basic hex bits of each hex
                    If game.Data.MapObj(cmap).HexObj(cx, cy).Bridge(i) = True Then
                        DrawMod.DrawSimple(g3, BitmapStore.GetBitmap(game.Data.BridgeObj(0).BasicSpriteID(i), Zoom), tx, ty)
                        'we need to verify that this neighbour is also grid layout5 to be able to draw the alternate picture (upper layer). To avoid bridging ends with nothing to bridge.
                        If tempcoord.onmap = True Then
                            ' An AlternateIfRoadType of -1 turns the upper bridge picture off
                            ' altogether.
                            If game.Data.BridgeObj(0).AlternateIfRoadType > -1 And game.Data.MapObj(cmap).HexObj(cx, cy).RoadType(i) = game.Data.BridgeObj(0).AlternateIfRoadType Then
                                If game.Data.MapObj(tempcoord.map).HexObj(tempcoord.x, tempcoord.y).RoadType(j) = game.Data.BridgeObj(0).AlternateIfRoadType Then
                                    DrawMod.DrawSimple(g3, BitmapStore.GetBitmap(game.Data.BridgeObj(0).AlternateSpriteID(i), Zoom), tx, ty)
                                End If
                            End If
                        End If
                    End If
                    ' A side with both a road and a river but no bridge gets NOBRIDGE when all
                    ' of these hold: RuleVar(308) is below 1, RuleVar(32) is not -1, and the
                    ' neighbour's side facing back at this hex also has a road. Subtracting 1
                    ' turns HexFacing's result into a side index from 0 to 5.
                    If game.Data.MapObj(cmap).HexObj(cx, cy).RoadType(i) > -1 And game.Data.MapObj(cmap).HexObj(cx, cy).RiverType(i) > -1 And game.Data.MapObj(cmap).HexObj(cx, cy).Bridge(i) = False Then
                        If game.Data.RuleVar(308) < 1 Then
                            tempcoord = game.HandyFunctionsObj.HexNeighbourSameMap(cx, cy, cmap, i + 1)
                            If tempcoord.onmap = True Then
                                temps = game.HandyFunctionsObj.HexFacing(tempcoord.x, tempcoord.y, tempcoord.map, cx, cy, cmap) - 1
                                If game.Data.MapObj(cmap).HexObj(tempcoord.x, tempcoord.y).RoadType(temps) > -1 And game.Data.RuleVar(32) > -1 Then
                                    DrawMod.DrawSimple(g3, BitmapStore.GetBitmap(game.NOBRIDGE(i), Zoom), tx, ty)
                                End If
                            End If
                        End If
                    End If
                End If

            Next i


            ' After roads, rivers and bridges, a sprite marked PlotLast redraws the production
            ' marker and then its BasicSpriteID2 frame. That upper layer therefore covers the
            ' roads and rivers beneath it.
            tmp = game.Data.MapObj(cmap).HexObj(cx, cy).LandscapeType
            tmp2 = game.Data.MapObj(cmap).HexObj(cx, cy).SpriteNr

            If tmp > -1 Then
                If tmp2 > -1 AndAlso game.Data.LandscapeTypeObj(tmp).PlotLast(tmp2) = True Then

                    If InfoMode = False Then
                        If game.Data.MapObj(cmap).HexObj(cx, cy).Regime = tempplot And game.Data.Round > 0 And tempv = False And game.Data.RuleVar(327) = 0 Then
                            If game.Data.MapObj(cmap).HexObj(cx, cy).Location > -1 Then

                                If game.HandyFunctionsObj.CanLocProduce(game.Data.MapObj(cmap).HexObj(cx, cy).Location, tempplot) = True Then
                                    tempint = game.Data.LocObj(game.Data.MapObj(cmap).HexObj(cx, cy).Location).HQ

                                    If tempint = -1 And game.Data.LocTypeObj(game.Data.LocObj(game.Data.MapObj(cmap).HexObj(cx, cy).Location).Type).NoHQ = False Then
                                        DrawMod.DrawSimple(g3, BitmapStore.GetBitmap(game.BOTTOMBLACK, Zoom), tx, ty)
                                    Else
                                        If game.Data.LocObj(game.Data.MapObj(cmap).HexObj(cx, cy).Location).StructuralPts < game.Data.LocTypeObj(game.Data.LocObj(game.Data.MapObj(cmap).HexObj(cx, cy).Location).Type).StructuralPts Then
                                            DrawMod.DrawSimple(g3, BitmapStore.GetBitmap(game.BOTTOMRED, Zoom), tx, ty)
                                        Else
                                            DrawMod.DrawSimple(g3, BitmapStore.GetBitmap(game.BOTTOMGREEN, Zoom), tx, ty)
                                        End If
                                    End If
                                Else
                                    If game.Data.LocTypeObj(game.Data.LocObj(game.Data.MapObj(cmap).HexObj(cx, cy).Location).Type).MaxProd > 0 Then

                                    End If
                                End If
                            End If
                        End If
                    End If

                    ' The upper sprite has its own strip, so its frame is chosen again from
                    ' the same seed.
                    If tmp2 > -1 Then
                        picid = game.Data.LandscapeTypeObj(tmp).BasicSpriteID2(tmp2)
                        temps = CInt(BitmapStore.GetWidth(picid, Zoom) / wost)
                        tempint = 0
                        If temps > 1 Then
                            rr = New System.Random(CInt(randomvalue))
                            tempint = rr.Next(0, temps - 1)
                        End If

                        DrawMod.DrawSimplePart2(g3, BitmapStore.GetBitmap(picid, Zoom), New Rectangle(tempint * wost, 0, wost, hisst), New Rectangle(tx, ty, wost, hisst))
                    Else
                        picid = game.NOHEX
                    End If

                End If

            Else
                picid = game.NOHEX

            End If

            If game.Data.MapObj(cmap).HexObj(cx, cy).Regime = tempplot And game.Data.Round > 0 And tempv = False Then
                If game.Data.MapObj(cmap).HexObj(cx, cy).Location > -1 Then
                    tempint = game.Data.LocObj(game.Data.MapObj(cmap).HexObj(cx, cy).Location).HQ
                End If
            End If


            ' temps becomes 1 when this land hex has a land neighbour with a different owner.
            ' In live play under shroud, a different remembered owner (LastReg) also counts,
            ' and during predrawing the test is skipped; in the His* view owners come from
            ' HisOwner.
            temps = 0

            If tempv = False Then
                If ispredrawing = False Then
                    If game.Data.LandscapeTypeObj(tmp).IsSea = False Then
                        For i = 1 To 6

                            StandardCoord(i) = game.HandyFunctionsObj.HexNeighbourSameMap(cx, cy, cmap, i)
                            If StandardCoord(i).onmap = True Then
                                If game.Data.LandscapeTypeObj(game.Data.MapObj(cmap).HexObj(StandardCoord(i).x, StandardCoord(i).y).LandscapeType).IsSea = False Then
                                    If game.Data.MapObj(cmap).HexObj(StandardCoord(i).x, StandardCoord(i).y).Regime <> game.Data.MapObj(cmap).HexObj(cx, cy).Regime Then
                                        temps = 1
                                    End If
                                    If game.Data.ShrowdOn And game.Data.Round > 0 Then
                                        If game.Data.MapObj(cmap).HexObj(StandardCoord(i).x, StandardCoord(i).y).LastReg(tempplot) <> game.Data.MapObj(cmap).HexObj(cx, cy).LastReg(tempplot) Then temps = 1
                                    End If
                                End If
                            End If
                        Next i
                    End If
                End If
            Else
                If game.Data.LandscapeTypeObj(tmp).IsSea = False Then
                    For i = 1 To 6
                        StandardCoord(i) = game.HandyFunctionsObj.HexNeighbourSameMap(cx, cy, cmap, i)
                        If StandardCoord(i).onmap = True Then
                            If game.Data.LandscapeTypeObj(game.Data.MapObj(cmap).HexObj(StandardCoord(i).x, StandardCoord(i).y).LandscapeType).IsSea = False Then
                                If game.EditObj.HisOwner(StandardCoord(i).map).Value(StandardCoord(i).x, StandardCoord(i).y) <> game.EditObj.HisOwner(cmap).Value(cx, cy) Then
                                    temps = 1
                                End If
                            End If
                        End If
                    Next i
                End If
            End If


            ' Border edges are drawn only on sides where both hexes are land, neither type is
            ' BlackedOut, and the owners differ. Direction i draws BORDER(i-1).
            If temps = 1 Then
                If tempv = False Then
                    If game.Data.LandscapeTypeObj(tmp).IsSea = False And game.Data.LandscapeTypeObj(tmp).BlackedOut = False Then
                        For i = 1 To 6
                            StandardCoord(i) = game.HandyFunctionsObj.HexNeighbourSameMap(cx, cy, cmap, i)
                            If StandardCoord(i).onmap = True Then

                                If StandardCoord(i).onmap = True Then
                                    If game.Data.LandscapeTypeObj(game.Data.MapObj(StandardCoord(i).map).HexObj(StandardCoord(i).x, StandardCoord(i).y).LandscapeType).BlackedOut = False Then
                                        If game.Data.LandscapeTypeObj(game.Data.MapObj(cmap).HexObj(StandardCoord(i).x, StandardCoord(i).y).LandscapeType).IsSea = False Then

                                            If game.Data.MapObj(cmap).HexObj(StandardCoord(i).x, StandardCoord(i).y).Regime <> game.Data.MapObj(cmap).HexObj(cx, cy).Regime Then
                                                ' A side next to an unowned hex (Regime -1) gets the
                                                ' plain edge. Between two regimes whose RegimeRel is
                                                ' 2 it is drawn through DrawMod.Draw with (1, 0, 0,
                                                ' 0.35); other pairs are plain.
                                                If game.Data.MapObj(cmap).HexObj(StandardCoord(i).x, StandardCoord(i).y).Regime = -1 Or game.Data.MapObj(cmap).HexObj(cx, cy).Regime = -1 Then
                                                    DrawMod.DrawSimple(g3, BitmapStore.GetBitmap(game.BORDER(i - 1), Zoom), tx, ty)
                                                Else
                                                    If game.Data.RegimeObj(game.Data.MapObj(cmap).HexObj(StandardCoord(i).x, StandardCoord(i).y).Regime).RegimeRel(game.Data.MapObj(cmap).HexObj(cx, cy).Regime) = 2 Then
                                                        DrawMod.Draw(g3, BitmapStore.GetBitmap(game.BORDER(i - 1), Zoom), tx, ty, 1, 0, 0, 0.35)
                                                    Else
                                                        DrawMod.DrawSimple(g3, BitmapStore.GetBitmap(game.BORDER(i - 1), Zoom), tx, ty)
                                                    End If
                                                End If
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                        Next i
                    End If
                Else
                    ' In the His* view a side gets an edge only when IsAlliedOrSelf finds the
                    ' two HisOwner values neither allied nor the same.
                    If game.Data.LandscapeTypeObj(tmp).IsSea = False And game.Data.LandscapeTypeObj(tmp).BlackedOut = False Then
                        For i = 1 To 6
                            StandardCoord(i) = game.HandyFunctionsObj.HexNeighbourSameMap(cx, cy, cmap, i)
                            If StandardCoord(i).onmap = True Then

                                If StandardCoord(i).onmap = True Then
                                    If game.Data.LandscapeTypeObj(game.Data.MapObj(StandardCoord(i).map).HexObj(StandardCoord(i).x, StandardCoord(i).y).LandscapeType).BlackedOut = False Then
                                        If game.Data.LandscapeTypeObj(game.Data.MapObj(cmap).HexObj(StandardCoord(i).x, StandardCoord(i).y).LandscapeType).IsSea = False Then

                                            If game.HandyFunctionsObj.IsAlliedOrSelf(game.EditObj.HisOwner(cmap).Value(StandardCoord(i).x, StandardCoord(i).y), game.EditObj.HisOwner(cmap).Value(cx, cy), False) = False Then

                                                DrawMod.DrawSimple(g3, BitmapStore.GetBitmap(game.BORDER(i - 1), Zoom), tx, ty)

                                            End If
                                        End If
                                    End If
                                End If
                            End If
                        Next i
                    End If
                End If
            End If


            ' Entries with z above 900 are drawn after the regime borders, so they lie on top
            ' of them. At this point the arrays hold the third pass's entries.
            If SpecialCounter > -1 Then
                For i = 0 To SpecialCounter
                    If Sealevel(i) > 900 Then
                        temps = CInt(BitmapStore.GetWidth(SpecialLayerPic(i), Zoom) / wost)
                        tempint = 0
                        If temps > 1 Then
                            rr = New System.Random(CInt(randomvalue))
                            tempint = rr.Next(0, temps - 1)
                        End If

                        DrawMod.DrawSimplePart2(g3, BitmapStore.GetBitmap(SpecialLayerPic(i), Zoom), New Rectangle(tempint * wost, 0, wost, hisst), New Rectangle(tx, ty, wost, hisst))

                    End If
                Next i
            End If

            ' Unless HideAS is set, a hex with both SpecialType and SpecialSprite set draws
            ' that landscape type's sprite as an extra layer, with a seeded frame.
            If game.EditObj.HideAS = False Then
                If game.Data.MapObj(cmap).HexObj(cx, cy).SpecialType > -1 Then
                    If game.Data.MapObj(cmap).HexObj(cx, cy).SpecialSprite > -1 Then
                        picid = game.Data.LandscapeTypeObj(game.Data.MapObj(cmap).HexObj(cx, cy).SpecialType).BasicSpriteID(game.Data.MapObj(cmap).HexObj(cx, cy).SpecialSprite)

                        temps = CInt(BitmapStore.GetWidth(picid, Zoom) / wost)
                        tempint = 0
                        If temps > 1 Then
                            rr = New System.Random(CInt(randomvalue))
                            tempint = rr.Next(0, temps - 1)
                        End If

                        DrawMod.DrawSimplePart2(g3, BitmapStore.GetBitmap(picid, Zoom), New Rectangle(tempint * wost, 0, wost, hisst), New Rectangle(tx, ty, wost, hisst))
                    End If
                End If
            End If

            'to draw nato sign
            If game.Data.MapObj(cmap).HexObj(cx, cy).Location > -1 Then
                tempint = game.Data.LocObj(game.Data.MapObj(cmap).HexObj(cx, cy).Location).Type
                If game.Data.LocTypeObj(tempint).ExtraGraphic > -1 Then
                    tempint2 = game.Data.LocTypeObj(tempint).ExtraGraphic
                    If tempint2 > -1 Then
                        picid = game.NATO(tempint2)
                        DrawMod.DrawSimplePart2(g3, BitmapStore.GetBitmap(picid, Zoom), New Rectangle(0, 0, wost, hisst), New Rectangle(tx, ty, wost, hisst))

                    End If
                End If
            End If


            ' TempValue3 is allocated on first use through RedimTempValue3(9999). A value at
            ' or below hvertkind puts ATTACKAIR at half size in the middle of the hex; at zoom
            ' 0 it covers 32x24 from (tx+16, ty+12).
            If game.Data.Round > 0 Then
                If IsNothing(game.EditObj.TempValue3(cmap)) Then game.HandyFunctionsObj.RedimTempValue3(9999)
                If game.EditObj.TempValue3(cmap).Value(cx, cy) <= hvertkind Then
                    DrawMod.DrawScaled(g3, BitmapStore.GetBitmap(game.ATTACKAIR, Zoom), CInt(tx + wost / 4), CInt(ty + hisst / 4), CInt(wost / 2), CInt(hisst / 2), False)

                End If
            End If

            ' With the supply layer on, a TempSup under 9999 on land tints the hex through
            ' WHITEHEX at half opacity. Values above RuleVar(3), and exactly 0, get fixed
            ' tints. Otherwise the bands are tested from RuleVar(53) down through RuleVar(52)
            ' and RuleVar(51), the first one exceeded wins, and that band's channels scale
            ' with value/RuleVar(3).
            If game.EditObj.LayerSupplyOn = True Then

                If game.EditObj.TempSup(cmap).Value(cx, cy) < 9999 Then
                    If game.Data.LandscapeTypeObj(game.Data.MapObj(cmap).HexObj(cx, cy).LandscapeType).IsSea = False Then
                        If game.EditObj.TempSup(cmap).Value(cx, cy) > game.Data.RuleVar(3) Then
                            DrawMod.Draw(g3, BitmapStore.GetBitmap(game.WHITEHEX, Zoom), tx, ty, -1, -1, -1, 0.5)
                        ElseIf game.EditObj.TempSup(cmap).Value(cx, cy) = 0 Then

                            DrawMod.Draw(g3, BitmapStore.GetBitmap(game.WHITEHEX, Zoom), tx, ty, 0, 0, 0, 0.5)
                        ElseIf game.EditObj.TempSup(cmap).Value(cx, cy) > game.Data.RuleVar(53) Then

                            DrawMod.Draw(g3, BitmapStore.GetBitmap(game.WHITEHEX, Zoom), tx, ty, -0.5 * (game.EditObj.TempSup(cmap).Value(cx, cy) / game.Data.RuleVar(3)), -1, -1, 0.5)

                        ElseIf game.EditObj.TempSup(cmap).Value(cx, cy) > game.Data.RuleVar(52) Then

                            ' For example, if RuleVar(3) were 100, a value of 40 in this band
                            ' gives -0.75*0.4 = -0.3 on the second and third channels.
                            DrawMod.Draw(g3, BitmapStore.GetBitmap(game.WHITEHEX, Zoom), tx, ty, -1, -0.75 * (game.EditObj.TempSup(cmap).Value(cx, cy) / game.Data.RuleVar(3)), -0.75 * (game.EditObj.TempSup(cmap).Value(cx, cy) / game.Data.RuleVar(3)), 0.5)

                        ElseIf game.EditObj.TempSup(cmap).Value(cx, cy) > game.Data.RuleVar(51) Then

                            DrawMod.Draw(g3, BitmapStore.GetBitmap(game.WHITEHEX, Zoom), tx, ty, -0.75 * (game.EditObj.TempSup(cmap).Value(cx, cy) / game.Data.RuleVar(3)), -0.75 * (game.EditObj.TempSup(cmap).Value(cx, cy) / game.Data.RuleVar(3)), -1, 0.5)

                        Else

                            DrawMod.Draw(g3, BitmapStore.GetBitmap(game.WHITEHEX, Zoom), tx, ty, -1, -0.75 * (game.EditObj.TempSup(cmap).Value(cx, cy) / game.Data.RuleVar(3)), -1, 0.5)

                        End If
                    End If
                    ' pathflag stays 0 when no supply path exists. It becomes 1 only when
                    ' SupplyPath holds this exact hex and map.
                    If IsNothing(game.EditObj.SupplyPath) = True Then
                        pathflag = 0
                    Else
                        If game.EditObj.SupplyPath.Exists(cx, cy, cmap) = True Then
                            pathflag = 1
                        End If
                    End If

                    ' On the path, TempSupCameFrom gives the hex the supply came from. Its
                    ' facing, from 0 to 5 after subtracting 1, picks the direction marker
                    ' ATTACK0 to ATTACK5.
                    If pathflag = 1 Then
                        tempcoord = game.EditObj.TempSupCameFrom(cmap).Value(cx, cy)
                        temps = game.HandyFunctionsObj.HexFacing(cx, cy, cmap, tempcoord.x, tempcoord.y, tempcoord.map) - 1

                        If temps = 0 Then
                            DrawMod.DrawSimple(g3, BitmapStore.GetBitmap(game.ATTACK0, Zoom), tx, ty)
                        ElseIf temps = 1 Then
                            DrawMod.DrawSimple(g3, BitmapStore.GetBitmap(game.ATTACK1, Zoom), tx, ty)
                        ElseIf temps = 2 Then
                            DrawMod.DrawSimple(g3, BitmapStore.GetBitmap(game.ATTACK2, Zoom), tx, ty)
                        ElseIf temps = 3 Then
                            DrawMod.DrawSimple(g3, BitmapStore.GetBitmap(game.ATTACK3, Zoom), tx, ty)
                        ElseIf temps = 4 Then
                            DrawMod.DrawSimple(g3, BitmapStore.GetBitmap(game.ATTACK4, Zoom), tx, ty)
                        ElseIf temps = 5 Then
                            DrawMod.DrawSimple(g3, BitmapStore.GetBitmap(game.ATTACK5, Zoom), tx, ty)
                        End If
                    End If
                End If
            Else
                ' Without the supply layer, ShowTransfer tints land hexes with TempValue under
                ' 9999 in the same bands. Division = RuleVar(78)/RuleVar(3) scales the band
                ' thresholds and RuleVar(78) scales the tints; with RuleVar(78)=200 and
                ' RuleVar(3)=100, the top band starts above twice RuleVar(53).
                If game.EditObj.ShowTransfer = True Then
                    If game.EditObj.TempValue(cmap).Value(cx, cy) < 9999 And game.Data.LandscapeTypeObj(game.Data.MapObj(cmap).HexObj(cx, cy).LandscapeType).IsSea = False Then
                        Division = game.Data.RuleVar(78) / game.Data.RuleVar(3)
                        If game.EditObj.TempValue(cmap).Value(cx, cy) > 0 Then
                            If game.EditObj.TempValue(cmap).Value(cx, cy) > game.Data.RuleVar(53) * Division Then
                                DrawMod.Draw(g3, BitmapStore.GetBitmap(game.WHITEHEX, Zoom), tx, ty, -0.5 * (game.EditObj.TempValue(cmap).Value(cx, cy) / game.Data.RuleVar(78)), -1, -1, 0.5)
                            ElseIf game.EditObj.TempValue(cmap).Value(cx, cy) > game.Data.RuleVar(52) * Division Then
                                DrawMod.Draw(g3, BitmapStore.GetBitmap(game.WHITEHEX, Zoom), tx, ty, -1, -0.75 * (game.EditObj.TempValue(cmap).Value(cx, cy) / game.Data.RuleVar(78)), -0.75 * (game.EditObj.TempValue(cmap).Value(cx, cy) / game.Data.RuleVar(78)), 0.5)
                            ElseIf game.EditObj.TempValue(cmap).Value(cx, cy) > game.Data.RuleVar(51) * Division Then
                                DrawMod.Draw(g3, BitmapStore.GetBitmap(game.WHITEHEX, Zoom), tx, ty, -0.75 * (game.EditObj.TempValue(cmap).Value(cx, cy) / game.Data.RuleVar(78)), -0.75 * (game.EditObj.TempValue(cmap).Value(cx, cy) / game.Data.RuleVar(78)), -1, 0.5)
                            Else
                                DrawMod.Draw(g3, BitmapStore.GetBitmap(game.WHITEHEX, Zoom), tx, ty, -1, -0.75 * (game.EditObj.TempValue(cmap).Value(cx, cy) / game.Data.RuleVar(78)), -1, 0.5)
                            End If
                        Else
                            ' A transfer value of 0 or below gets the fixed tint used for zero
                            ' supply.
                            DrawMod.Draw(g3, BitmapStore.GetBitmap(game.WHITEHEX, Zoom), tx, ty, 0, 0, 0, 0.5)

                        End If

                    End If

                End If


            End If


            ' Dettermine additional drawings
            If game.EditObj.LayerSupplyOn = True Or game.EditObj.LayerSupplyOn = False And game.EditObj.HideAS = False Then
                If tempv = False Then
                    If ispredrawing = False Then
                        If game.Data.Round > 0 Then
                            ' The counters are live-play only: not in the His* view, not while
                            ' predrawing, from round 1 on, and not while the global
                            ' EditObj.Zoom is -1.
                            If game.EditObj.Zoom > -1 Then
                                'reconpts
                                If game.Data.MapObj(cmap).HexObj(cx, cy).ReconPts(tempplot) >= game.Data.RuleVar(8) Or game.Data.FOWOn = False Then
                                    If game.Data.MapObj(cmap).HexObj(cx, cy).DammageVisible > 0 Then
                                        tempint = game.Data.MapObj(cmap).HexObj(cx, cy).DammageVisible
                                        If tempint > 999 Then tempint = 999
                                    End If
                                End If
                                ' Supply and power point counters for the viewing regime are
                                ' capped at 999, so three digits fit an oval. Losses use
                                ' REDOVAL along the top and kills use BLUEOVAL and BROWNOVAL
                                ' along the bottom; the ovals always come from the zoom-0
                                ' store and only their positions change with size.
                                If game.Data.MapObj(cmap).HexObj(cx, cy).SupplyLost(tempplot) > 0 Then
                                    tempint = game.Data.MapObj(cmap).HexObj(cx, cy).SupplyLost(tempplot)
                                    If tempint > 999 Then tempint = 999
                                    If Zoom = 0 Then
                                        DrawMod.Draw(g3, BitmapStore.GetBitmap(game.REDOVAL, 0), tx + 7, ty + 3, 0, 0, 0, 0.5)
                                        ' Str puts a leading space before a non-negative
                                        ' number, which the text position allows for.
                                        DrawTextColouredBradatro(g3, Str(tempint), New Font("Times New Roman", 11, FontStyle.Bold, GraphicsUnit.Pixel), tx + 5, ty + 6, Color.White, False)
                                    Else
                                        DrawMod.Draw(g3, BitmapStore.GetBitmap(game.REDOVAL, 0), tx + 23, ty + 3, 0, 0, 0, 0.5)
                                        DrawTextColouredBradatro(g3, Str(tempint), New Font("Times New Roman", 11, FontStyle.Bold, GraphicsUnit.Pixel), tx + 23, ty + 6, Color.White, False)
                                    End If


                                End If

                                If game.Data.MapObj(cmap).HexObj(cx, cy).PowerPointsLost(tempplot) > 0 Then
                                    tempint = game.Data.MapObj(cmap).HexObj(cx, cy).PowerPointsLost(tempplot)
                                    If tempint > 999 Then tempint = 999
                                    If Zoom = 0 Then
                                        DrawMod.Draw(g3, BitmapStore.GetBitmap(game.REDOVAL, 0), tx + 35, ty + 3, 0, 0, 0, 0.5)
                                        DrawTextColouredBradatro(g3, Str(tempint), New Font("Times New Roman", 11, FontStyle.Bold, GraphicsUnit.Pixel), tx + 33, ty + 6, Color.White, False)
                                    Else
                                        DrawMod.Draw(g3, BitmapStore.GetBitmap(game.REDOVAL, 0), tx + 82, ty + 3, 0, 0, 0, 0.5)
                                        DrawTextColouredBradatro(g3, Str(tempint), New Font("Times New Roman", 11, FontStyle.Bold, GraphicsUnit.Pixel), tx + 80, ty + 6, Color.White, False)
                                    End If

                                End If

                                If game.Data.MapObj(cmap).HexObj(cx, cy).SupplyKilled(tempplot) > 0 Then
                                    tempint = game.Data.MapObj(cmap).HexObj(cx, cy).SupplyKilled(tempplot)
                                    If tempint > 999 Then tempint = 999
                                    If Zoom = 0 Then
                                        DrawMod.Draw(g3, BitmapStore.GetBitmap(game.BLUEOVAL, 0), tx + 7, ty + 23, 0, 0, 0, 0.5)
                                        DrawTextColouredBradatro(g3, Str(tempint), New Font("Times New Roman", 11, FontStyle.Bold, GraphicsUnit.Pixel), tx + 5, ty + 26, Color.White, False)
                                    Else
                                        DrawMod.Draw(g3, BitmapStore.GetBitmap(game.BLUEOVAL, 0), tx + 23, ty + 70, 0, 0, 0, 0.5)
                                        DrawTextColouredBradatro(g3, Str(tempint), New Font("Times New Roman", 11, FontStyle.Bold, GraphicsUnit.Pixel), tx + 21, ty + 73, Color.White, False)
                                    End If
                                End If

                                If game.Data.MapObj(cmap).HexObj(cx, cy).PowerPointsKilled(tempplot) > 0 Then
                                    tempint = game.Data.MapObj(cmap).HexObj(cx, cy).PowerPointsKilled(tempplot)
                                    If tempint > 999 Then tempint = 999
                                    If Zoom = 0 Then
                                        DrawMod.Draw(g3, BitmapStore.GetBitmap(game.BROWNOVAL, 0), tx + 35, ty + 23, 0, 0, 0, 0.5)
                                        DrawTextColouredBradatro(g3, Str(tempint), New Font("Times New Roman", 11, FontStyle.Bold, GraphicsUnit.Pixel), tx + 33, ty + 24, Color.White, False)
                                    Else
                                        DrawMod.Draw(g3, BitmapStore.GetBitmap(game.BROWNOVAL, 0), tx + 82, ty + 70, 0, 0, 0, 0.5)
                                        DrawTextColouredBradatro(g3, Str(tempint), New Font("Times New Roman", 11, FontStyle.Bold, GraphicsUnit.Pixel), tx + 80, ty + 71, Color.White, False)
                                    End If
                                End If
                                If game.HandyFunctionsObj.IsAlliedOrSelf(game.Data.MapObj(cmap).HexObj(cx, cy).Regime, game.Data.Turn, False) = True Then
                                    If game.Data.MapObj(cmap).HexObj(cx, cy).BattlePenalty(tempplot) > 0 Then
                                        tempint = game.Data.MapObj(cmap).HexObj(cx, cy).BattlePenalty(tempplot)
                                        If tempint > 999 Then tempint = 999

                                        If Zoom = 0 Then

                                        Else

                                        End If

                                    End If
                                Else
                                    If game.Data.MapObj(cmap).HexObj(cx, cy).BattleStack(tempplot) > 0 Then
                                        tempint = game.Data.MapObj(cmap).HexObj(cx, cy).BattleStack(tempplot)
                                        If tempint > 999 Then tempint = 999
                                        If Zoom = 0 Then

                                        Else

                                        End If
                                    End If
                                End If
                            End If

                        End If
                    End If
                End If
            End If

            ' The grid outline goes over the terrain unless predrawing.
            If game.EditObj.HexRasterOn = True And ispredrawing = False Then
                DrawMod.DrawSimple(g3, BitmapStore.GetBitmap(game.HEXRASTER, Zoom), tx, ty)
            End If

            ' Fog of war in live play, when the PrefShowFOW preference is on. A hex whose
            ' MaxRecon is below RuleVar(8) gets SHADEDHEX unless NoShader is set.
            If game.Data.FOWOn = True And game.Data.Round > 0 And tempv = False Then
                If game.EditObj.PrefShowFOW Then
                    If game.Data.MapObj(cmap).HexObj(cx, cy).MaxRecon < game.Data.RuleVar(8) Then

                        If NoShader = False Then DrawMod.DrawSimple(g3, BitmapStore.GetBitmap(game.SHADEDHEX, Zoom), tx, ty)

                        temps = 0
                        tempint = 0
                        ' With shroud on, a SHROWD edge sprite is added, masked by neighbours
                        ' the side to move has never seen (LastLT of -1). Off-map sides stay
                        ' 0, and this test uses game.Data.Turn, not tempplot.
                        For j = 0 To 5
                            tempcoord = game.HandyFunctionsObj.HexNeighbour(cx, cy, cmap, j + 1)
                            If tempcoord.onmap = False Then
                                Shieldi(j) = 0
                            Else
                                If game.Data.MapObj(tempcoord.map).HexObj(tempcoord.x, tempcoord.y).LastLT(game.Data.Turn) = -1 Then
                                    Shieldi(j) = 1
                                    tempint = 1
                                Else
                                    Shieldi(j) = 0
                                End If
                            End If
                        Next j
                        If tempint = 1 And game.Data.ShrowdOn = True Then
                            DrawMod.DrawSimple(g3, BitmapStore.GetBitmap(game.SHROWD(game.SPRITE64(Shieldi(0), Shieldi(1), Shieldi(2), Shieldi(3), Shieldi(4), Shieldi(5))), Zoom), tx, ty)
                        End If
                    Else

                        ' A hex with enough recon instead gets a FOG edge sprite masked by
                        ' neighbours still below the recon threshold. The same never-seen
                        ' SHROWD edge follows.
                        temps = 0
                        tempint = 0

                        For j = 0 To 5

                            tempcoord = game.HandyFunctionsObj.HexNeighbour(cx, cy, cmap, j + 1)
                            If tempcoord.onmap = False Then
                                SPRITE(j) = 0
                                Shieldi(j) = 0
                            Else
                                If game.Data.MapObj(tempcoord.map).HexObj(tempcoord.x, tempcoord.y).MaxRecon < game.Data.RuleVar(8) Then
                                    SPRITE(j) = 1
                                    tempint = 1
                                Else
                                    SPRITE(j) = 0
                                End If

                                If game.Data.MapObj(tempcoord.map).HexObj(tempcoord.x, tempcoord.y).LastLT(game.Data.Turn) = -1 Then
                                    Shieldi(j) = 1
                                    temps = 1
                                Else
                                    Shieldi(j) = 0
                                End If



                            End If


                        Next j
                        If tempint = 1 Then
                            If NoShader = False Then DrawMod.DrawSimple(g3, BitmapStore.GetBitmap(game.FOG(game.SPRITE64(SPRITE(0), SPRITE(1), SPRITE(2), SPRITE(3), SPRITE(4), SPRITE(5))), Zoom), tx, ty)
                        End If
                        If temps = 1 And game.Data.ShrowdOn = True Then
                            DrawMod.DrawSimple(g3, BitmapStore.GetBitmap(game.SHROWD(game.SPRITE64(Shieldi(0), Shieldi(1), Shieldi(2), Shieldi(3), Shieldi(4), Shieldi(5))), Zoom), tx, ty)
                        End If

                    End If
                End If
            End If

            ' Labels are drawn except while predrawing or in InfoMode. LabelType 1 to 5
            ' selects White, Blue, Black, Red or Yellow and prints up to five uppercase
            ' letters one at a time; types 6 to 10 select the same colours but print only the
            ' first letter, centred. Any other type leaves the colour Transparent.
            If ispredrawing = False Then

                If InfoMode = False Then

                    If Len(game.Data.MapObj(cmap).HexObj(cx, cy).LabelText1) > 0 Then
                        If game.Data.MapObj(cmap).HexObj(cx, cy).LabelType1 <= 5 Then

                            tempcolor = Color.Transparent
                            If game.Data.MapObj(cmap).HexObj(cx, cy).LabelType1 = 1 Then tempcolor = Color.White
                            If game.Data.MapObj(cmap).HexObj(cx, cy).LabelType1 = 2 Then tempcolor = Color.Blue
                            If game.Data.MapObj(cmap).HexObj(cx, cy).LabelType1 = 3 Then tempcolor = Color.Black
                            If game.Data.MapObj(cmap).HexObj(cx, cy).LabelType1 = 4 Then tempcolor = Color.Red
                            If game.Data.MapObj(cmap).HexObj(cx, cy).LabelType1 = 5 Then tempcolor = Color.Yellow

                            ' At zoom 0 letters sit 10 pixels apart from tx+7, with the fifth
                            ' at tx+48 to allow for the wider final cell. At zoom 1 with
                            ' RuleVar(352) at 0 they sit 20 apart from tx+16 in Arial Black.
                            ' At zoom 1 with RuleVar(352) non-zero nothing is printed.
                            If Zoom = 0 Then
                                tempstring = UCase$(Left$(game.Data.MapObj(cmap).HexObj(cx, cy).LabelText1, 5))
                                If Len(tempstring) >= 1 Then
                                    DrawTextColouredOutline(g3, Mid(tempstring, 1, 1), New Font("Courier New", 12, FontStyle.Bold, GraphicsUnit.Pixel), tx + 7, ty + 6, tempcolor, True)
                                End If
                                If Len(tempstring) >= 2 Then
                                    DrawTextColouredOutline(g3, Mid(tempstring, 2, 1), New Font("Courier New", 12, FontStyle.Bold, GraphicsUnit.Pixel), tx + 17, ty + 6, tempcolor, True)
                                End If
                                If Len(tempstring) >= 3 Then
                                    DrawTextColouredOutline(g3, Mid(tempstring, 3, 1), New Font("Courier New", 12, FontStyle.Bold, GraphicsUnit.Pixel), tx + 27, ty + 6, tempcolor, True)
                                End If
                                If Len(tempstring) >= 4 Then
                                    DrawTextColouredOutline(g3, Mid(tempstring, 4, 1), New Font("Courier New", 12, FontStyle.Bold, GraphicsUnit.Pixel), tx + 37, ty + 6, tempcolor, True)
                                End If
                                If Len(tempstring) >= 5 Then
                                    DrawTextColouredOutline(g3, Mid(tempstring, 5, 1), New Font("Courier New", 12, FontStyle.Bold, GraphicsUnit.Pixel), tx + 48, ty + 6, tempcolor, True)
                                End If
                            Else
                                If game.Data.RuleVar(352) = 0 And Zoom = 1 Then
                                    For i = 1 To 5
                                        tempstring = UCase$(Mid$(game.Data.MapObj(cmap).HexObj(cx, cy).LabelText1, i, 1))
                                        If Len(tempstring) >= 1 Then
                                            ' Mid$ past the end of the text returns an empty
                                            ' string, so the Len test skips the missing letters
                                            ' of a short label.
                                            DrawTextColouredOutline(g3, tempstring, New Font("Arial Black", 16, FontStyle.Bold, GraphicsUnit.Pixel), tx + 16 + (20 * (i - 1)), ty + 12, tempcolor, True)
                                        End If
                                    Next i
                                ElseIf Zoom = -1 Then
                                    ' At zoom -1 letters sit 5 pixels apart in 9-pixel
                                    ' Courier, starting at tx+2 on the top row.
                                    tempstring = UCase$(Left$(game.Data.MapObj(cmap).HexObj(cx, cy).LabelText1, 5))
                                    If Len(tempstring) >= 1 Then
                                        DrawTextColouredOutline(g3, Mid(tempstring, 1, 1), New Font("Courier New", 9, FontStyle.Bold, GraphicsUnit.Pixel), tx + 2, ty + 0, tempcolor, False)
                                    End If
                                    If Len(tempstring) >= 2 Then
                                        DrawTextColouredOutline(g3, Mid(tempstring, 2, 1), New Font("Courier New", 9, FontStyle.Bold, GraphicsUnit.Pixel), tx + 7, ty + 0, tempcolor, False)
                                    End If
                                    If Len(tempstring) >= 3 Then
                                        DrawTextColouredOutline(g3, Mid(tempstring, 3, 1), New Font("Courier New", 9, FontStyle.Bold, GraphicsUnit.Pixel), tx + 12, ty + 0, tempcolor, False)
                                    End If
                                    If Len(tempstring) >= 4 Then
                                        DrawTextColouredOutline(g3, Mid(tempstring, 4, 1), New Font("Courier New", 9, FontStyle.Bold, GraphicsUnit.Pixel), tx + 17, ty + 0, tempcolor, False)
                                    End If
                                    If Len(tempstring) >= 5 Then
                                        DrawTextColouredOutline(g3, Mid(tempstring, 5, 1), New Font("Courier New", 9, FontStyle.Bold, GraphicsUnit.Pixel), tx + 22, ty + 0, tempcolor, False)
                                    End If

                                End If
                            End If
                        Else


                            If Zoom = 0 Then
                                If Len(game.Data.MapObj(cmap).HexObj(cx, cy).LabelText1) > 0 Then
                                    tempstring = UCase$(Left$(game.Data.MapObj(cmap).HexObj(cx, cy).LabelText1, 1))
                                    ' The single letter is measured and its left edge placed
                                    ' at half the hex width minus half the letter's width. A
                                    ' 14-pixel letter at zoom 0 starts at tx+32-7 = tx+25; at
                                    ' zoom -1 the centre is tx+16.
                                    textsize = g3.MeasureString(Left$(tempstring, 1), New Font("Arial Black", 16, FontStyle.Bold, GraphicsUnit.Pixel))

                                    tempcolor = Color.Transparent
                                    If game.Data.MapObj(cmap).HexObj(cx, cy).LabelType1 = 6 Then tempcolor = Color.White
                                    If game.Data.MapObj(cmap).HexObj(cx, cy).LabelType1 = 7 Then tempcolor = Color.Blue
                                    If game.Data.MapObj(cmap).HexObj(cx, cy).LabelType1 = 8 Then tempcolor = Color.Black
                                    If game.Data.MapObj(cmap).HexObj(cx, cy).LabelType1 = 9 Then tempcolor = Color.Red
                                    If game.Data.MapObj(cmap).HexObj(cx, cy).LabelType1 = 10 Then tempcolor = Color.Yellow

                                    If Len(tempstring) >= 1 Then
                                        DrawTextColouredOutline(g3, Mid(tempstring, 1, 1), New Font("Arial Black", 16, FontStyle.Bold, GraphicsUnit.Pixel), tx + 32 - (textsize.Width / 2), ty + 4, tempcolor, True)
                                    End If
                                End If
                            Else
                                If Zoom = -1 Then
                                    If Len(game.Data.MapObj(cmap).HexObj(cx, cy).LabelText1) > 0 Then
                                        tempstring = UCase$(Left$(game.Data.MapObj(cmap).HexObj(cx, cy).LabelText1, 1))
                                        textsize = g3.MeasureString(Left$(tempstring, 1), New Font("Arial Black", 12, FontStyle.Bold, GraphicsUnit.Pixel))

                                        tempcolor = Color.Transparent
                                        If game.Data.MapObj(cmap).HexObj(cx, cy).LabelType1 = 6 Then tempcolor = Color.White
                                        If game.Data.MapObj(cmap).HexObj(cx, cy).LabelType1 = 7 Then tempcolor = Color.Blue
                                        If game.Data.MapObj(cmap).HexObj(cx, cy).LabelType1 = 8 Then tempcolor = Color.Black
                                        If game.Data.MapObj(cmap).HexObj(cx, cy).LabelType1 = 9 Then tempcolor = Color.Red
                                        If game.Data.MapObj(cmap).HexObj(cx, cy).LabelType1 = 10 Then tempcolor = Color.Yellow


                                        If Len(tempstring) >= 1 Then
                                            DrawTextColouredOutline(g3, Mid(tempstring, 1, 1), New Font("Arial Black", 12, FontStyle.Bold, GraphicsUnit.Pixel), tx + 16 - (textsize.Width / 2), ty - 3, tempcolor, True)
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    End If

                    ' The second label follows the same rules one row lower: ty+30 at zoom 0,
                    ' ty+60 at zoom 1 and ty+12 at zoom -1.
                    If Len(game.Data.MapObj(cmap).HexObj(cx, cy).LabelText2) > 0 Then
                        If game.Data.MapObj(cmap).HexObj(cx, cy).LabelType2 <= 5 Then

                            tempcolor = Color.Transparent
                            If game.Data.MapObj(cmap).HexObj(cx, cy).LabelType2 = 1 Then tempcolor = Color.White
                            If game.Data.MapObj(cmap).HexObj(cx, cy).LabelType2 = 2 Then tempcolor = Color.Blue
                            If game.Data.MapObj(cmap).HexObj(cx, cy).LabelType2 = 3 Then tempcolor = Color.Black
                            If game.Data.MapObj(cmap).HexObj(cx, cy).LabelType2 = 4 Then tempcolor = Color.Red
                            If game.Data.MapObj(cmap).HexObj(cx, cy).LabelType2 = 5 Then tempcolor = Color.Yellow

                            If Zoom = 0 Then
                                tempstring = UCase$(Left$(game.Data.MapObj(cmap).HexObj(cx, cy).LabelText2, 5))
                                If Len(tempstring) >= 1 Then
                                    DrawTextColouredOutline(g3, Mid(tempstring, 1, 1), New Font("Courier New", 12, FontStyle.Bold, GraphicsUnit.Pixel), tx + 7, ty + 30, tempcolor, True)
                                End If
                                If Len(tempstring) >= 2 Then
                                    DrawTextColouredOutline(g3, Mid(tempstring, 2, 1), New Font("Courier New", 12, FontStyle.Bold, GraphicsUnit.Pixel), tx + 17, ty + 30, tempcolor, True)
                                End If
                                If Len(tempstring) >= 3 Then
                                    DrawTextColouredOutline(g3, Mid(tempstring, 3, 1), New Font("Courier New", 12, FontStyle.Bold, GraphicsUnit.Pixel), tx + 27, ty + 30, tempcolor, True)
                                End If
                                If Len(tempstring) >= 4 Then
                                    DrawTextColouredOutline(g3, Mid(tempstring, 4, 1), New Font("Courier New", 12, FontStyle.Bold, GraphicsUnit.Pixel), tx + 37, ty + 30, tempcolor, True)
                                End If
                                If Len(tempstring) >= 5 Then
                                    DrawTextColouredOutline(g3, Mid(tempstring, 5, 1), New Font("Courier New", 12, FontStyle.Bold, GraphicsUnit.Pixel), tx + 48, ty + 30, tempcolor, True)
                                End If
                            Else
                                If game.Data.RuleVar(352) = 0 And Zoom = 1 Then
                                    For i = 1 To 5
                                        tempstring = UCase$(Mid$(game.Data.MapObj(cmap).HexObj(cx, cy).LabelText2, i, 1))
                                        If Len(tempstring) >= 1 Then
                                            DrawTextColouredOutline(g3, tempstring, New Font("Arial Black", 16, FontStyle.Bold, GraphicsUnit.Pixel), tx + 16 + (20 * (i - 1)), ty + 12 + 48, tempcolor, True)
                                        End If
                                    Next i
                                Else
                                    If Zoom = -1 Then
                                        tempstring = UCase$(Left$(game.Data.MapObj(cmap).HexObj(cx, cy).LabelText2, 5))
                                        If Len(tempstring) >= 1 Then
                                            DrawTextColouredOutline(g3, Mid(tempstring, 1, 1), New Font("Courier New", 9, FontStyle.Regular, GraphicsUnit.Pixel), tx + 1, ty + 12, tempcolor, False)
                                        End If
                                        If Len(tempstring) >= 2 Then
                                            DrawTextColouredOutline(g3, Mid(tempstring, 2, 1), New Font("Courier New", 9, FontStyle.Regular, GraphicsUnit.Pixel), tx + 6, ty + 12, tempcolor, False)
                                        End If
                                        If Len(tempstring) >= 3 Then
                                            DrawTextColouredOutline(g3, Mid(tempstring, 3, 1), New Font("Courier New", 9, FontStyle.Regular, GraphicsUnit.Pixel), tx + 11, ty + 12, tempcolor, False)
                                        End If
                                        If Len(tempstring) >= 4 Then
                                            DrawTextColouredOutline(g3, Mid(tempstring, 4, 1), New Font("Courier New", 9, FontStyle.Regular, GraphicsUnit.Pixel), tx + 16, ty + 12, tempcolor, False)
                                        End If
                                        If Len(tempstring) >= 5 Then
                                            DrawTextColouredOutline(g3, Mid(tempstring, 5, 1), New Font("Courier New", 9, FontStyle.Regular, GraphicsUnit.Pixel), tx + 21, ty + 12, tempcolor, False)
                                        End If

                                    End If
                                End If
                            End If
                        Else


                            If Zoom = 0 Then
                                If Len(game.Data.MapObj(cmap).HexObj(cx, cy).LabelText2) > 0 Then
                                    tempstring = UCase$(Left$(game.Data.MapObj(cmap).HexObj(cx, cy).LabelText2, 1))
                                    textsize = g3.MeasureString(Left$(tempstring, 1), New Font("Arial Black", 16, FontStyle.Bold, GraphicsUnit.Pixel))

                                    tempcolor = Color.Transparent
                                    If game.Data.MapObj(cmap).HexObj(cx, cy).LabelType2 = 6 Then tempcolor = Color.White
                                    If game.Data.MapObj(cmap).HexObj(cx, cy).LabelType2 = 7 Then tempcolor = Color.Blue
                                    If game.Data.MapObj(cmap).HexObj(cx, cy).LabelType2 = 8 Then tempcolor = Color.Black
                                    If game.Data.MapObj(cmap).HexObj(cx, cy).LabelType2 = 9 Then tempcolor = Color.Red
                                    If game.Data.MapObj(cmap).HexObj(cx, cy).LabelType2 = 10 Then tempcolor = Color.Yellow

                                    If Len(tempstring) >= 1 Then
                                        DrawTextColouredOutline(g3, Mid(tempstring, 1, 1), New Font("Arial Black", 16, FontStyle.Bold, GraphicsUnit.Pixel), tx + 32 - (textsize.Width / 2), ty + 28, tempcolor, True)
                                    End If
                                End If
                            Else
                                If Zoom = -1 Then
                                    If Len(game.Data.MapObj(cmap).HexObj(cx, cy).LabelText2) > 0 Then
                                        tempstring = UCase$(Left$(game.Data.MapObj(cmap).HexObj(cx, cy).LabelText2, 1))
                                        textsize = g3.MeasureString(Left$(tempstring, 1), New Font("Arial Black", 12, FontStyle.Bold, GraphicsUnit.Pixel))

                                        tempcolor = Color.Transparent
                                        If game.Data.MapObj(cmap).HexObj(cx, cy).LabelType2 = 6 Then tempcolor = Color.White
                                        If game.Data.MapObj(cmap).HexObj(cx, cy).LabelType2 = 7 Then tempcolor = Color.Blue
                                        If game.Data.MapObj(cmap).HexObj(cx, cy).LabelType2 = 8 Then tempcolor = Color.Black
                                        If game.Data.MapObj(cmap).HexObj(cx, cy).LabelType2 = 9 Then tempcolor = Color.Red
                                        If game.Data.MapObj(cmap).HexObj(cx, cy).LabelType2 = 10 Then tempcolor = Color.Yellow

                                        If Len(tempstring) >= 1 Then
                                            DrawTextColouredOutline(g3, Mid(tempstring, 1, 1), New Font("Arial Black", 12, FontStyle.Bold, GraphicsUnit.Pixel), tx + 16 - (textsize.Width / 2), ty + 9, tempcolor, True)
                                        End If
                                    End If
                                End If

                            End If
                        End If
                    End If
                End If
            End If

            ' Unit stacks in live play, drawn when HideUnit is above 0 and outside InfoMode.
            ' The first loop counts the units the viewing regime can see; temps ends as that
            ' count minus 1, so with none visible it stays -1 and nothing is drawn.
            If tempv = False Then

                If game.EditObj.HideUnit > 0 Then
                    If game.Data.MapObj(cmap).HexObj(cx, cy).UnitCounter > -1 And InfoMode = False Then
                        counter = game.Data.MapObj(cmap).HexObj(cx, cy).UnitCounter
                        target = -1
                        temps = -1
                        tempint = 0
                        stackpos = -1

                        For i = counter To 0 Step -1
                            If game.HandyFunctionsObj.CanWeSeeUnit(game.Data.MapObj(cmap).HexObj(cx, cy).UnitList(i), tempplot) > 0 Then temps = temps + 1
                        Next i

                        ' At zoom 0, or without SpreadUnit, at most four units are drawn, with
                        ' temps capped at 3. At zoom 1 with SpreadUnit the cap is seven.
                        ' tempint is how many visible units are skipped: five visible give
                        ' temps=4, then tempint=1 and temps=3.
                        If Zoom = 0 Or game.EditObj.SpreadUnit = False Then
                            If temps > 3 Then
                                tempint = temps - 3
                                temps = 3

                            End If
                        Else

                            If Zoom = 1 Then
                                If temps > 6 Then
                                    tempint = temps - 6
                                    temps = 6
                                End If
                            End If
                        End If
                        ' Other zooms with SpreadUnit keep every visible unit, and tempint is
                        ' kept at 0 or above.
                        If 0 > tempint Then tempint = 0

                        ' The list is walked from its last index down, and the first tempint
                        ' visible units met are skipped. The lowest indices are therefore
                        ' drawn, with index 0 drawn last and in front.
                        For i = counter To 0 Step -1
                            If game.HandyFunctionsObj.CanWeSeeUnit(game.Data.MapObj(cmap).HexObj(cx, cy).UnitList(i), tempplot) > 0 Then
                                target = target + 1
                                If target >= tempint Then


                                    stackpos = stackpos + 1
                                    tempflag = False
                                    ' The selected unit is flagged so DrawUnit can highlight
                                    ' it.
                                    If game.Data.MapObj(cmap).HexObj(cx, cy).UnitList(i) = game.EditObj.UnitSelected Then tempflag = True

                                    If Zoom = 0 Then
                                        ' At zoom 0 each unit moves 2 pixels right and down.
                                        ' Three visible units (temps=2) land at (tx+11, ty+3),
                                        ' (tx+13, ty+5) and (tx+15, ty+7); taller stacks start
                                        ' further up-left.
                                        DrawUnit(game.Data.MapObj(cmap).HexObj(cx, cy).UnitList(i), tempflag, g3, tx - 1 + (14 - temps) + (stackpos * 2), ty + 1 + (4 - temps) + (stackpos * 2), True, -1, -1, -1, False)
                                    Else

                                        If Zoom = -1 Then

                                            ' At zoom -1 the small counters step 1 pixel each,
                                            ' starting half a pixel up-left per extra unit.
                                            DrawUnitSmall(game.Data.MapObj(cmap).HexObj(cx, cy).UnitList(i), tempflag, g3, tx + 0 + 7 - CInt(temps * 0.5) + stackpos, ty + 0 + 3 - CInt(temps * 0.5) + stackpos, True, -1, -1, -1)
                                        Else
                                            ' With SpreadUnit at zoom 1, stacks of one to five
                                            ' units with nothing skipped use fixed slots spread
                                            ' over the hex. Larger stacks fall back to a
                                            ' cascade.
                                            If game.EditObj.SpreadUnit = True Then

                                                ' temps is the visible count minus one, so temps=0
                                                ' means a single unit, placed at (tx+45, ty+30) near
                                                ' the centre.
                                                If tempint = 0 And temps = 0 Then

                                                    DrawUnit(game.Data.MapObj(cmap).HexObj(cx, cy).UnitList(i), tempflag, g3, tx + 45, ty + 30, True, -1, -1, -1, False)
                                                ElseIf tempint = 0 And temps = 1 Then

                                                    ' Two units sit side by side on the middle row, at
                                                    ' tx+24 and tx+67.
                                                    If stackpos = 0 Then


                                                        DrawUnit(game.Data.MapObj(cmap).HexObj(cx, cy).UnitList(i), tempflag, g3, tx + 24, ty + 30, True, -1, -1, -1, False)
                                                    End If
                                                    If stackpos = 1 Then


                                                        DrawUnit(game.Data.MapObj(cmap).HexObj(cx, cy).UnitList(i), tempflag, g3, tx + 67, ty + 30, True, -1, -1, -1, False)
                                                    End If

                                                ElseIf tempint = 0 And temps = 2 Then

                                                    ' Three units: one at top centre and two on the
                                                    ' bottom row.
                                                    If stackpos = 0 Then

                                                        'Display Unit
                                                        DrawUnit(game.Data.MapObj(cmap).HexObj(cx, cy).UnitList(i), tempflag, g3, tx + 45, ty + 8, True, -1, -1, -1, False)
                                                    End If

                                                    If stackpos = 1 Then


                                                        DrawUnit(game.Data.MapObj(cmap).HexObj(cx, cy).UnitList(i), tempflag, g3, tx + 24, ty + 51, True, -1, -1, -1, False)
                                                    End If

                                                    If stackpos = 2 Then


                                                        DrawUnit(game.Data.MapObj(cmap).HexObj(cx, cy).UnitList(i), tempflag, g3, tx + 67, ty + 51, True, -1, -1, -1, False)
                                                    End If

                                                ElseIf tempint = 0 And temps = 3 Then

                                                    ' Four units fill a two-by-two grid: tx+24 and tx+67
                                                    ' across, ty+8 and ty+51 down.
                                                    If stackpos = 0 Then
                                                        DrawUnit(game.Data.MapObj(cmap).HexObj(cx, cy).UnitList(i), tempflag, g3, tx + 24, ty + 8, True, -1, -1, -1, False)
                                                    End If

                                                    If stackpos = 1 Then


                                                        DrawUnit(game.Data.MapObj(cmap).HexObj(cx, cy).UnitList(i), tempflag, g3, tx + 67, ty + 8, True, -1, -1, -1, False)
                                                    End If
                                                    If stackpos = 2 Then

                                                        'Display Unit
                                                        DrawUnit(game.Data.MapObj(cmap).HexObj(cx, cy).UnitList(i), tempflag, g3, tx + 24, ty + 51, True, -1, -1, -1, False)
                                                    End If

                                                    If stackpos = 3 Then


                                                        DrawUnit(game.Data.MapObj(cmap).HexObj(cx, cy).UnitList(i), tempflag, g3, tx + 67, ty + 51, True, -1, -1, -1, False)
                                                    End If

                                                ElseIf tempint = 0 And temps = 4 Then

                                                    ' Five units use the same grid, and the fifth goes
                                                    ' in the centre at (tx+45, ty+30).
                                                    If stackpos = 0 Then


                                                        DrawUnit(game.Data.MapObj(cmap).HexObj(cx, cy).UnitList(i), tempflag, g3, tx + 24, ty + 8, True, -1, -1, -1, False)
                                                    End If

                                                    If stackpos = 1 Then

                                                        'Display Unit
                                                        DrawUnit(game.Data.MapObj(cmap).HexObj(cx, cy).UnitList(i), tempflag, g3, tx + 67, ty + 8, True, -1, -1, -1, False)
                                                    End If

                                                    If stackpos = 2 Then
                                                        DrawUnit(game.Data.MapObj(cmap).HexObj(cx, cy).UnitList(i), tempflag, g3, tx + 24, ty + 51, True, -1, -1, -1, False)
                                                    End If

                                                    If stackpos = 3 Then


                                                        DrawUnit(game.Data.MapObj(cmap).HexObj(cx, cy).UnitList(i), tempflag, g3, tx + 67, ty + 51, True, -1, -1, -1, False)
                                                    End If

                                                    If stackpos = 4 Then
                                                        DrawUnit(game.Data.MapObj(cmap).HexObj(cx, cy).UnitList(i), tempflag, g3, tx + 45, ty + 30, True, -1, -1, -1, False)

                                                    End If
                                                Else

                                                    ' The cascade steps 4 pixels per unit from
                                                    ' (tx+40-2*temps, ty+29-2*temps), so bigger stacks
                                                    ' start further up-left.
                                                    DrawUnit(game.Data.MapObj(cmap).HexObj(cx, cy).UnitList(i), tempflag, g3, tx + 0 + (14 - (temps * 2)) + (stackpos * 4) + 26, ty + 0 + (5 - (temps * 2)) + (stackpos * 4) + 24, True, -1, -1, -1, False)

                                                End If
                                            Else
                                                ' Without SpreadUnit at zoom 1, DrawUnitBig steps 2
                                                ' pixels right and 4 down per unit from
                                                ' (tx+28-temps, ty+10-2*temps).
                                                DrawUnitBig(game.Data.MapObj(cmap).HexObj(cx, cy).UnitList(i), tempflag, g3, tx + 0 + (28 - (temps * 1)) + (stackpos * 2) + 0, ty + 0 + (10 - (temps * 2)) + (stackpos * 4) + 0, True, -1, -1, -1)
                                            End If
                                        End If
                                    End If
                                End If
                            End If

                        Next i
                    End If
                End If
            Else
                If cx = 12 And cy = 37 Then cx = cx

                ' In the His* view a stack is drawn when HisForce is at least 0 or equals
                ' -9999.
                If game.EditObj.HisForce(cmap).Value(cx, cy) > -1 Or game.EditObj.HisForce(cmap).Value(cx, cy) = -9999 Or game.EditObj.HisForce(cmap).Value(cx, cy) > 0 Then


                    If game.EditObj.HideUnit = 2 Then
                        ' With HideUnit 2, HisDepth counters are drawn as a cascade capped at
                        ' four, as at zoom 0. Entries with HisHis set, or with HisForce -9999,
                        ' go through DrawUnit with the His* values; others show the
                        ' DrawHistoryForce picture at (tx+14, ty+5).
                        counter = game.EditObj.HisDepth(cmap).Value(cx, cy) - 1
                        target = -1
                        temps = game.EditObj.HisDepth(cmap).Value(cx, cy) - 1
                        tempint = 0
                        stackpos = -1


                        If temps > 3 Then
                            tempint = temps - 3
                            temps = 3
                        End If
                        If 0 > tempint Then tempint = 0

                        For i = counter To 0 Step -1
                            target = target + 1

                            If target >= tempint Then


                                stackpos = stackpos + 1
                                If game.EditObj.HisHis(cmap).Value(cx, cy) > -1 Or game.EditObj.HisForce(cmap).Value(cx, cy) = -9999 Then




                                    DrawUnit(-1, False, g3, tx + 0 + (14 - temps) + (stackpos * 2), ty + 0 + (5 - temps) + (stackpos * 2), False, game.EditObj.HisHis(cmap).Value(cx, cy), game.EditObj.HisForce(cmap).Value(cx, cy), game.EditObj.HisOwner(cmap).Value(cx, cy), False)

                                Else

                                    DrawMod.DrawSimple(g3, DrawHistoryForce(game.EditObj.HisOwner(cmap).Value(cx, cy), game.EditObj.HisForce(cmap).Value(cx, cy), game.EditObj.HisSFType(cmap).Value(cx, cy)), tx + 14, ty + 5)

                                End If


                            End If

                        Next i
                    Else


                        ' Any other HideUnit value shows only the DrawHistoryForce picture for
                        ' the hex's owner, force and type.
                        DrawMod.DrawSimple(g3, DrawHistoryForce(game.EditObj.HisOwner(cmap).Value(cx, cy), game.EditObj.HisForce(cmap).Value(cx, cy), game.EditObj.HisSFType(cmap).Value(cx, cy)), tx + 14, ty + 5)

                    End If
                End If

            End If

            ' This uses the same gate as the counters above. For hexes owned by the side to
            ' move or an ally, BattlePenalty is shown in a BLACKBOX, capped at 999.
            If game.EditObj.LayerSupplyOn = True Or game.EditObj.LayerSupplyOn = False And game.EditObj.HideAS = False Then
                If tempv = False Then
                    If ispredrawing = False Then
                        If game.Data.Round > 0 Then
                            If game.EditObj.Zoom > -1 Then

                                If game.HandyFunctionsObj.IsAlliedOrSelf(game.Data.MapObj(cmap).HexObj(cx, cy).Regime, game.Data.Turn, False) = True Then
                                    If game.Data.MapObj(cmap).HexObj(cx, cy).BattlePenalty(tempplot) > 0 Then
                                        tempint = game.Data.MapObj(cmap).HexObj(cx, cy).BattlePenalty(tempplot)
                                        If tempint > 999 Then tempint = 999


                                        If Zoom = 0 Then
                                            DrawMod.Draw(g3, BitmapStore.GetBitmap(game.BLACKBOX, 0), tx + 22, ty + 23, 0, 0, 0, 0.5)
                                            DrawTextColouredBradatro(g3, Str(tempint), New Font("Arial", 11, FontStyle.Bold, GraphicsUnit.Pixel), tx + 20, ty + 26, Color.White, False)
                                        Else

                                            DrawMod.Draw(g3, BitmapStore.GetBitmap(game.BLACKBOX, 0), tx + 54, ty + 70, 0, 0, 0, 0.5)
                                            DrawTextColouredBradatro(g3, Str(tempint), New Font("Arial", 11, FontStyle.Bold, GraphicsUnit.Pixel), tx + 51, ty + 73, Color.White, False)
                                        End If

                                    End If
                                Else


                                    ' For other hexes, ovals reading art and air flag
                                    ' BattleStackArt and BattleStackAir, and a third oval
                                    ' shows the BattleStack count.
                                    If game.Data.MapObj(cmap).HexObj(cx, cy).BattleStackArt(tempplot) > 0 Then
                                        tempint = game.Data.MapObj(cmap).HexObj(cx, cy).BattleStackArt(tempplot)
                                        If tempint > 999 Then tempint = 999
                                        If Zoom = 0 Then
                                            DrawMod.Draw(g3, BitmapStore.GetBitmap(game.BLACKOVAL, 0), tx + 9, ty + 23, 0, 0, 0, 0.5)
                                            DrawTextColouredBradatro(g3, "art", New Font("Arial", 11, FontStyle.Bold, GraphicsUnit.Pixel), tx + 11, ty + 26, Color.White, False)
                                        Else

                                            DrawMod.Draw(g3, BitmapStore.GetBitmap(game.BLACKOVAL, 0), tx + 26, ty + 70, 0, 0, 0, 0.5)
                                            DrawTextColouredBradatro(g3, "art", New Font("Arial", 11, FontStyle.Bold, GraphicsUnit.Pixel), tx + 28, ty + 73, Color.White, False)
                                        End If
                                    End If
                                    If game.Data.MapObj(cmap).HexObj(cx, cy).BattleStackAir(tempplot) > 0 Then
                                        tempint = game.Data.MapObj(cmap).HexObj(cx, cy).BattleStackAir(tempplot)
                                        If tempint > 999 Then tempint = 999
                                        If Zoom = 0 Then
                                            DrawMod.Draw(g3, BitmapStore.GetBitmap(game.BLACKOVAL, 0), tx + 29, ty + 23, 0, 0, 0, 0.5)
                                            DrawTextColouredBradatro(g3, "air", New Font("Arial", 11, FontStyle.Bold, GraphicsUnit.Pixel), tx + 31, ty + 26, Color.White, False)
                                        Else

                                            DrawMod.Draw(g3, BitmapStore.GetBitmap(game.BLACKOVAL, 0), tx + 82, ty + 70, 0, 0, 0, 0.5)
                                            DrawTextColouredBradatro(g3, "air", New Font("Arial", 11, FontStyle.Bold, GraphicsUnit.Pixel), tx + 84, ty + 73, Color.White, False)
                                        End If
                                    End If
                                    If game.Data.MapObj(cmap).HexObj(cx, cy).BattleStack(tempplot) > 0 Then
                                        tempint = game.Data.MapObj(cmap).HexObj(cx, cy).BattleStack(tempplot)
                                        If tempint > 999 Then tempint = 999
                                        If Zoom = 0 Then
                                            DrawMod.Draw(g3, BitmapStore.GetBitmap(game.BLACKOVAL, 0), tx + 22, ty + 23, 0, 0, 0, 0.5)
                                            DrawTextColouredBradatro(g3, Str(tempint), New Font("Arial", 11, FontStyle.Bold, GraphicsUnit.Pixel), tx + 21, ty + 26, Color.White, False)
                                        Else

                                            DrawMod.Draw(g3, BitmapStore.GetBitmap(game.BLACKOVAL, 0), tx + 54, ty + 70, 0, 0, 0, 0.5)
                                            DrawTextColouredBradatro(g3, Str(tempint), New Font("Arial", 11, FontStyle.Bold, GraphicsUnit.Pixel), tx + 52, ty + 73, Color.White, False)
                                        End If

                                    End If
                                End If
                            End If
                        End If
                    End If
                End If
            End If

            'Drawing regimes with a square on the hex-recon center
            If game.Data.RuleVar(860) > 0 Then
                If game.Data.MapObj(cmap).HexObj(cx, cy).Location > -1 And (game.Data.FOWOn = False Or game.HandyFunctionsObj.IsAlliedOrSelf(game.Data.MapObj(cmap).HexObj(cx, cy).Regime, game.Data.Turn, False)) Then
                    tempint = game.Data.LocObj(game.Data.MapObj(cmap).HexObj(cx, cy).Location).HQ
                    tempcolor = Nothing
                    If tempint > -1 Then
                        tempcolor = Color.FromArgb(255, game.Data.UnitObj(tempint).Red, game.Data.UnitObj(tempint).Green, game.Data.UnitObj(tempint).Blue)
                        DrawBlock(g3, CInt(tx + wost / 5), ty + 2, CInt(wost / 6), CInt(hisst / 6), tempcolor.R, tempcolor.G, tempcolor.B, tempcolor.A)
                        DrawRectangle(g3, CInt(tx + wost / 5), ty + 2, CInt(wost / 6), CInt(hisst / 6), 0, 0, 0, 255, 1)
                    End If
                End If
            End If

        End If

        ' Shroud branch, for live-play hexes that the viewing regime does not see now. A hex
        ' never seen gets NOHEX. A remembered hex gets its remembered landscape with the
        ' brightest-channel weather tint, then its remembered sprite.
        If CanSee = 0 And game.Data.ShrowdOn = True And game.Data.Round > 0 And tempv = False Then

            'DONT DRAW WHITE HEX

            If game.Data.MapObj(cmap).HexObj(cx, cy).SeeNow(tempplot) < 1 Then
                AtStart = 0
                If game.Data.MapObj(cmap).HexObj(cx, cy).LastLT(tempplot) = -1 Then
                    DrawMod.DrawSimple(g3, BitmapStore.GetBitmap(game.NOHEX, Zoom), tx, ty)
                Else
                    AtStart = 1
                    tmp = game.Data.MapObj(cmap).HexObj(cx, cy).LastLT(tempplot)
                    shownative = game.Data.MapObj(cmap).HexObj(cx, cy).LastSpr(tempplot)
                    If tmp > -1 Then
                        picid = game.Data.LandscapeTypeObj(tmp).PreHexPicID
                    End If

                    ' This branch can be the first to fill a type's cache, and the tint it
                    ' uses then stays for that type.
                    If IsNothing(game.Data.LandscapeTypeObj(tmp).TempHexBitmap) = True Then
                        game.Data.LandscapeTypeObj(tmp).TempHexBitmap = New System.Drawing.Bitmap(BitmapStore.GetWidth(picid, Zoom), hisst, System.Drawing.Imaging.PixelFormat.Format32bppPArgb)
                        game.Data.LandscapeTypeObj(tmp).TempHexBitmap.SetResolution(DPIx, DPIy)
                        game.Data.LandscapeTypeObj(tmp).TempHexBitmap.MakeTransparent(Color.FromArgb(255, 255, 0, 255))

                        If (game.Data.WheaterColor(0) <> 0 Or game.Data.WheaterColor(1) <> 0 Or game.Data.WheaterColor(2) <> 0) And game.Data.LandscapeTypeObj(tmp).IsSea = False Then


                            For v = 0 To game.Data.LandscapeTypeObj(tmp).TempHexBitmap.Height - 1
                                For u = 0 To game.Data.LandscapeTypeObj(tmp).TempHexBitmap.Width - 1
                                    tempcolor = BitmapStore.GetBitmap(picid, Zoom).GetPixel(u, v)
                                    temps = 0
                                    tempint = tempcolor.A
                                    If tempcolor.R = 255 And tempcolor.B = 255 Then tempint = 0
                                    If tempcolor.R > temps Then temps = tempcolor.R
                                    If tempcolor.B > temps Then temps = tempcolor.B
                                    If tempcolor.G > temps Then temps = tempcolor.G

                                    r = temps * (game.Data.WheaterColor(0) / 255)
                                    g = temps * (game.Data.WheaterColor(1) / 255)
                                    b = temps * (game.Data.WheaterColor(2) / 255)

                                    game.Data.LandscapeTypeObj(tmp).TempHexBitmap.SetPixel(u, v, Color.FromArgb(tempint, r, g, b))
                                Next
                            Next
                        Else
                            g4 = Graphics.FromImage(game.Data.LandscapeTypeObj(tmp).TempHexBitmap)
                            DrawMod.DrawSimple(g4, BitmapStore.GetBitmap(picid, Zoom), 0, 0)
                            g4.Dispose()
                            g4 = Nothing

                        End If
                    End If

                    If IsNothing(game.Data.LandscapeTypeObj(tmp).TempHexBitmap) = False Then
                        temps = CInt(game.Data.LandscapeTypeObj(tmp).TempHexBitmap.Width / wost)
                        tempint = 0
                        If temps > 1 Then
                            rr = New System.Random(CInt(randomvalue))
                            tempint = rr.Next(0, temps - 1)
                        End If

                        DrawMod.DrawSimplePart2(g3, game.Data.LandscapeTypeObj(tmp).TempHexBitmap, New Rectangle(tempint * wost, 0, wost, hisst), New Rectangle(tx, ty, wost, hisst))

                    End If

                    temps = CInt(BitmapStore.GetWidth(game.Data.LandscapeTypeObj(tmp).BasicSpriteID(shownative), Zoom) / wost)
                    tempint = 0
                    If temps > 1 Then
                        rr = New System.Random(CInt(randomvalue))
                        tempint = rr.Next(0, temps - 1)
                    End If

                    ' The basic sprite's frame index is kept in tempint and reused for the
                    ' upper sprite, so the two layers line up.
                    DrawMod.DrawSimplePart2(g3, BitmapStore.GetBitmap(game.Data.LandscapeTypeObj(tmp).BasicSpriteID(shownative), Zoom), New Rectangle(tempint * wost, 0, wost, hisst), New Rectangle(tx, ty, wost, hisst))

                    If game.Data.LandscapeTypeObj(tmp).BasicSpriteID2(shownative) > 0 And game.Data.LandscapeTypeObj(tmp).PlotLast(shownative) = True Then

                        DrawMod.DrawSimplePart2(g3, BitmapStore.GetBitmap(game.Data.LandscapeTypeObj(tmp).BasicSpriteID2(shownative), Zoom), New Rectangle(tempint * wost, 0, wost, hisst), New Rectangle(tx, ty, wost, hisst))
                    End If
                End If
                ' On a remembered hex, rivers come from the current RiverType and are drawn
                ' per side with BasicSpriteID only, without combining special layers.
                If AtStart = 1 Then
                    For j = 0 To 5
                        If game.Data.MapObj(cmap).HexObj(cx, cy).RiverType(j) > -1 Then
                            temps = game.Data.MapObj(cmap).HexObj(cx, cy).RiverType(j)
                            tempint2 = CInt((BitmapStore.GetWidth(game.Data.RiverTypeObj(temps).BasicSpriteID(j), Zoom) / wost))
                            tempint = 0
                            tempcoord3 = game.HandyFunctionsObj.HexNeighbourSameMap(cx, cy, cmap, j)
                            If tempint2 > 1 Then

                                If tempcoord3.onmap = True Then
                                    rr = New System.Random(CInt(randomvalue))
                                    tempint = rr.Next(0, tempint2 - 1)
                                Else
                                    rr = New System.Random(CInt(randomvalue))
                                    tempint = rr.Next(0, tempint2 - 1)
                                End If
                            End If

                            DrawMod.DrawSimplePart2(g3, BitmapStore.GetBitmap(game.Data.RiverTypeObj(temps).BasicSpriteID(j), Zoom), New Rectangle(tempint * wost, 0, wost, hisst), New Rectangle(tx, ty, wost, hisst))

                        End If
                    Next j
                End If
                ' A marked hex gets WHITEHEX at 0.4 opacity when it is land or was never seen
                ' (AtStart 0). A marked, remembered sea hex gets ROUNDBALL instead.
                If (NoColour = True And game.Data.LandscapeTypeObj(tmp).IsSea = False) Or (AtStart = 0 And NoColour = True) Then

                    DrawMod.Draw(g3, BitmapStore.GetBitmap(game.WHITEHEX, Zoom), tx, ty, 0, 0, 0, 0.4)
                    showcounter = 1
                ElseIf AtStart = 1 And NoColour = True And game.Data.LandscapeTypeObj(tmp).IsSea = True Then
                    DrawMod.DrawSimple(g3, BitmapStore.GetBitmap(game.ROUNDBALL, Zoom), tx, ty)

                End If

                ' Labels appear only on hexes the regime remembers, with the same layout as in
                ' the visible branch.
                If game.Data.MapObj(cmap).HexObj(cx, cy).LastLT(tempplot) <> -1 Then

                    If ispredrawing = False Then

                        If Len(game.Data.MapObj(cmap).HexObj(cx, cy).LabelText1) > 0 Then
                            If game.Data.MapObj(cmap).HexObj(cx, cy).LabelType1 <= 5 Then

                                tempcolor = Color.Transparent
                                If game.Data.MapObj(cmap).HexObj(cx, cy).LabelType1 = 1 Then tempcolor = Color.White
                                If game.Data.MapObj(cmap).HexObj(cx, cy).LabelType1 = 2 Then tempcolor = Color.Blue
                                If game.Data.MapObj(cmap).HexObj(cx, cy).LabelType1 = 3 Then tempcolor = Color.Black
                                If game.Data.MapObj(cmap).HexObj(cx, cy).LabelType1 = 4 Then tempcolor = Color.Red
                                If game.Data.MapObj(cmap).HexObj(cx, cy).LabelType1 = 5 Then tempcolor = Color.Yellow

                                If Zoom = 0 Then
                                    tempstring = UCase$(Left$(game.Data.MapObj(cmap).HexObj(cx, cy).LabelText1, 5))
                                    If Len(tempstring) >= 1 Then
                                        DrawTextColouredOutline(g3, Mid(tempstring, 1, 1), New Font("Courier New", 12, FontStyle.Bold, GraphicsUnit.Pixel), tx + 7, ty + 6, tempcolor, True)
                                    End If
                                    If Len(tempstring) >= 2 Then
                                        DrawTextColouredOutline(g3, Mid(tempstring, 2, 1), New Font("Courier New", 12, FontStyle.Bold, GraphicsUnit.Pixel), tx + 17, ty + 6, tempcolor, True)
                                    End If
                                    If Len(tempstring) >= 3 Then
                                        DrawTextColouredOutline(g3, Mid(tempstring, 3, 1), New Font("Courier New", 12, FontStyle.Bold, GraphicsUnit.Pixel), tx + 27, ty + 6, tempcolor, True)
                                    End If
                                    If Len(tempstring) >= 4 Then
                                        DrawTextColouredOutline(g3, Mid(tempstring, 4, 1), New Font("Courier New", 12, FontStyle.Bold, GraphicsUnit.Pixel), tx + 37, ty + 6, tempcolor, True)
                                    End If
                                    If Len(tempstring) >= 5 Then
                                        DrawTextColouredOutline(g3, Mid(tempstring, 5, 1), New Font("Courier New", 12, FontStyle.Bold, GraphicsUnit.Pixel), tx + 48, ty + 6, tempcolor, True)
                                    End If
                                Else
                                    If game.Data.RuleVar(352) = 0 And Zoom = 1 Then
                                        For i = 1 To 5
                                            tempstring = UCase$(Mid$(game.Data.MapObj(cmap).HexObj(cx, cy).LabelText1, i, 1))
                                            If Len(tempstring) >= 1 Then
                                                DrawTextColouredOutline(g3, tempstring, New Font("Arial Black", 16, FontStyle.Bold, GraphicsUnit.Pixel), tx + 16 + (20 * (i - 1)), ty + 12, tempcolor, True)
                                            End If
                                        Next i

                                    ElseIf Zoom = -1 Then

                                        tempstring = UCase$(Left$(game.Data.MapObj(cmap).HexObj(cx, cy).LabelText1, 5))
                                        If Len(tempstring) >= 1 Then
                                            DrawTextColouredOutline(g3, Mid(tempstring, 1, 1), New Font("Courier New", 9, FontStyle.Bold, GraphicsUnit.Pixel), tx + 2, ty + 0, tempcolor, False)
                                        End If
                                        If Len(tempstring) >= 2 Then
                                            DrawTextColouredOutline(g3, Mid(tempstring, 2, 1), New Font("Courier New", 9, FontStyle.Bold, GraphicsUnit.Pixel), tx + 7, ty + 0, tempcolor, False)
                                        End If
                                        If Len(tempstring) >= 3 Then
                                            DrawTextColouredOutline(g3, Mid(tempstring, 3, 1), New Font("Courier New", 9, FontStyle.Bold, GraphicsUnit.Pixel), tx + 12, ty + 0, tempcolor, False)
                                        End If
                                        If Len(tempstring) >= 4 Then
                                            DrawTextColouredOutline(g3, Mid(tempstring, 4, 1), New Font("Courier New", 9, FontStyle.Bold, GraphicsUnit.Pixel), tx + 17, ty + 0, tempcolor, False)
                                        End If
                                        If Len(tempstring) >= 5 Then
                                            DrawTextColouredOutline(g3, Mid(tempstring, 5, 1), New Font("Courier New", 9, FontStyle.Bold, GraphicsUnit.Pixel), tx + 22, ty + 0, tempcolor, False)
                                        End If
                                    End If
                                End If
                            Else
                                If Zoom = 0 Then
                                    If Len(game.Data.MapObj(cmap).HexObj(cx, cy).LabelText1) > 0 Then
                                        tempstring = UCase$(Left$(game.Data.MapObj(cmap).HexObj(cx, cy).LabelText1, 1))
                                        textsize = g3.MeasureString(Left$(tempstring, 1), New Font("Arial Black", 16, FontStyle.Bold, GraphicsUnit.Pixel))

                                        tempcolor = Color.Transparent
                                        If game.Data.MapObj(cmap).HexObj(cx, cy).LabelType1 = 6 Then tempcolor = Color.White
                                        If game.Data.MapObj(cmap).HexObj(cx, cy).LabelType1 = 7 Then tempcolor = Color.Blue
                                        If game.Data.MapObj(cmap).HexObj(cx, cy).LabelType1 = 8 Then tempcolor = Color.Black
                                        If game.Data.MapObj(cmap).HexObj(cx, cy).LabelType1 = 9 Then tempcolor = Color.Red
                                        If game.Data.MapObj(cmap).HexObj(cx, cy).LabelType1 = 10 Then tempcolor = Color.Yellow

                                        If Len(tempstring) >= 1 Then
                                            DrawTextColouredOutline(g3, Mid(tempstring, 1, 1), New Font("Arial Black", 16, FontStyle.Bold, GraphicsUnit.Pixel), tx + 32 - (textsize.Width / 2), ty + 4, tempcolor, True)
                                        End If
                                    End If
                                Else
                                    If Zoom = -1 Then
                                        If Len(game.Data.MapObj(cmap).HexObj(cx, cy).LabelText1) > 0 Then
                                            tempstring = UCase$(Left$(game.Data.MapObj(cmap).HexObj(cx, cy).LabelText1, 1))
                                            textsize = g3.MeasureString(Left$(tempstring, 1), New Font("Arial Black", 12, FontStyle.Bold, GraphicsUnit.Pixel))

                                            tempcolor = Color.Transparent
                                            If game.Data.MapObj(cmap).HexObj(cx, cy).LabelType1 = 6 Then tempcolor = Color.White
                                            If game.Data.MapObj(cmap).HexObj(cx, cy).LabelType1 = 7 Then tempcolor = Color.Blue
                                            If game.Data.MapObj(cmap).HexObj(cx, cy).LabelType1 = 8 Then tempcolor = Color.Black
                                            If game.Data.MapObj(cmap).HexObj(cx, cy).LabelType1 = 9 Then tempcolor = Color.Red
                                            If game.Data.MapObj(cmap).HexObj(cx, cy).LabelType1 = 10 Then tempcolor = Color.Yellow

                                            If Len(tempstring) >= 1 Then
                                                DrawTextColouredOutline(g3, Mid(tempstring, 1, 1), New Font("Arial Black", 12, FontStyle.Bold, GraphicsUnit.Pixel), tx + 16 - (textsize.Width / 2), ty - 3, tempcolor, True)
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                        End If

                        If Len(game.Data.MapObj(cmap).HexObj(cx, cy).LabelText2) > 0 Then
                            If game.Data.MapObj(cmap).HexObj(cx, cy).LabelType2 <= 5 Then

                                tempcolor = Color.Transparent
                                If game.Data.MapObj(cmap).HexObj(cx, cy).LabelType2 = 1 Then tempcolor = Color.White
                                If game.Data.MapObj(cmap).HexObj(cx, cy).LabelType2 = 2 Then tempcolor = Color.Blue
                                If game.Data.MapObj(cmap).HexObj(cx, cy).LabelType2 = 3 Then tempcolor = Color.Black
                                If game.Data.MapObj(cmap).HexObj(cx, cy).LabelType2 = 4 Then tempcolor = Color.Red
                                If game.Data.MapObj(cmap).HexObj(cx, cy).LabelType2 = 5 Then tempcolor = Color.Yellow

                                If Zoom = 0 Then
                                    tempstring = UCase$(Left$(game.Data.MapObj(cmap).HexObj(cx, cy).LabelText2, 5))
                                    If Len(tempstring) >= 1 Then

                                        DrawTextColouredOutline(g3, Mid(tempstring, 1, 1), New Font("Courier New", 12, FontStyle.Bold, GraphicsUnit.Pixel), tx + 7, ty + 30, tempcolor, True)
                                    End If
                                    If Len(tempstring) >= 2 Then
                                        DrawTextColouredOutline(g3, Mid(tempstring, 2, 1), New Font("Courier New", 12, FontStyle.Bold, GraphicsUnit.Pixel), tx + 17, ty + 30, tempcolor, True)
                                    End If
                                    If Len(tempstring) >= 3 Then
                                        DrawTextColouredOutline(g3, Mid(tempstring, 3, 1), New Font("Courier New", 12, FontStyle.Bold, GraphicsUnit.Pixel), tx + 27, ty + 30, tempcolor, True)
                                    End If
                                    If Len(tempstring) >= 4 Then
                                        DrawTextColouredOutline(g3, Mid(tempstring, 4, 1), New Font("Courier New", 12, FontStyle.Bold, GraphicsUnit.Pixel), tx + 37, ty + 30, tempcolor, True)
                                    End If
                                    If Len(tempstring) >= 5 Then
                                        DrawTextColouredOutline(g3, Mid(tempstring, 5, 1), New Font("Courier New", 12, FontStyle.Bold, GraphicsUnit.Pixel), tx + 48, ty + 30, tempcolor, True)
                                    End If
                                Else
                                    If game.Data.RuleVar(352) = 0 And Zoom = 1 Then
                                        For i = 1 To 5
                                            tempstring = UCase$(Mid$(game.Data.MapObj(cmap).HexObj(cx, cy).LabelText2, i, 1))
                                            If Len(tempstring) >= 1 Then

                                                DrawTextColouredOutline(g3, tempstring, New Font("Arial Black", 16, FontStyle.Bold, GraphicsUnit.Pixel), tx + 16 + (20 * (i - 1)), ty + 12 + 48, tempcolor, True)
                                            End If
                                        Next i
                                    ElseIf Zoom = -1 Then
                                        tempstring = UCase$(Left$(game.Data.MapObj(cmap).HexObj(cx, cy).LabelText2, 5))
                                        If Len(tempstring) >= 1 Then

                                            DrawTextColouredOutline(g3, Mid(tempstring, 1, 1), New Font("Courier New", 9, FontStyle.Regular, GraphicsUnit.Pixel), tx + 1, ty + 12, tempcolor, False)
                                        End If
                                        If Len(tempstring) >= 2 Then
                                            DrawTextColouredOutline(g3, Mid(tempstring, 2, 1), New Font("Courier New", 9, FontStyle.Regular, GraphicsUnit.Pixel), tx + 6, ty + 12, tempcolor, False)
                                        End If
                                        If Len(tempstring) >= 3 Then
                                            DrawTextColouredOutline(g3, Mid(tempstring, 3, 1), New Font("Courier New", 9, FontStyle.Regular, GraphicsUnit.Pixel), tx + 11, ty + 12, tempcolor, False)
                                        End If
                                        If Len(tempstring) >= 4 Then
                                            DrawTextColouredOutline(g3, Mid(tempstring, 4, 1), New Font("Courier New", 9, FontStyle.Regular, GraphicsUnit.Pixel), tx + 16, ty + 12, tempcolor, False)
                                        End If
                                        If Len(tempstring) >= 5 Then
                                            DrawTextColouredOutline(g3, Mid(tempstring, 5, 1), New Font("Courier New", 9, FontStyle.Regular, GraphicsUnit.Pixel), tx + 21, ty + 12, tempcolor, False)
                                        End If
                                    End If
                                End If
                            Else
                                If Zoom = 0 Then
                                    If Len(game.Data.MapObj(cmap).HexObj(cx, cy).LabelText2) > 0 Then
                                        tempstring = UCase$(Left$(game.Data.MapObj(cmap).HexObj(cx, cy).LabelText2, 1))
                                        textsize = g3.MeasureString(Left$(tempstring, 1), New Font("Arial Black", 16, FontStyle.Bold, GraphicsUnit.Pixel))

                                        tempcolor = Color.Transparent
                                        If game.Data.MapObj(cmap).HexObj(cx, cy).LabelType2 = 6 Then tempcolor = Color.White
                                        If game.Data.MapObj(cmap).HexObj(cx, cy).LabelType2 = 7 Then tempcolor = Color.Blue
                                        If game.Data.MapObj(cmap).HexObj(cx, cy).LabelType2 = 8 Then tempcolor = Color.Black
                                        If game.Data.MapObj(cmap).HexObj(cx, cy).LabelType2 = 9 Then tempcolor = Color.Red
                                        If game.Data.MapObj(cmap).HexObj(cx, cy).LabelType2 = 10 Then tempcolor = Color.Yellow

                                        If Len(tempstring) >= 1 Then
                                            DrawTextColouredOutline(g3, Mid(tempstring, 1, 1), New Font("Arial Black", 16, FontStyle.Bold, GraphicsUnit.Pixel), tx + 32 - (textsize.Width / 2), ty + 28, tempcolor, True)
                                        End If
                                    End If
                                Else
                                    If Zoom = -1 Then
                                        If Len(game.Data.MapObj(cmap).HexObj(cx, cy).LabelText2) > 0 Then
                                            tempstring = UCase$(Left$(game.Data.MapObj(cmap).HexObj(cx, cy).LabelText2, 1))
                                            textsize = g3.MeasureString(Left$(tempstring, 1), New Font("Arial Black", 12, FontStyle.Bold, GraphicsUnit.Pixel))

                                            tempcolor = Color.Transparent
                                            If game.Data.MapObj(cmap).HexObj(cx, cy).LabelType2 = 6 Then tempcolor = Color.White
                                            If game.Data.MapObj(cmap).HexObj(cx, cy).LabelType2 = 7 Then tempcolor = Color.Blue
                                            If game.Data.MapObj(cmap).HexObj(cx, cy).LabelType2 = 8 Then tempcolor = Color.Black
                                            If game.Data.MapObj(cmap).HexObj(cx, cy).LabelType2 = 9 Then tempcolor = Color.Red
                                            If game.Data.MapObj(cmap).HexObj(cx, cy).LabelType2 = 10 Then tempcolor = Color.Yellow

                                            If Len(tempstring) >= 1 Then
                                                DrawTextColouredOutline(g3, Mid(tempstring, 1, 1), New Font("Arial Black", 12, FontStyle.Bold, GraphicsUnit.Pixel), tx + 16 - (textsize.Width / 2), ty + 9, tempcolor, True)

                                            End If
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    End If
                End If

                ' SHADEDHEX goes over everything drawn for a remembered hex, labels included,
                ' unless NoShader is set.
                If AtStart = 1 And NoShader = False Then
                    DrawMod.DrawSimple(g3, BitmapStore.GetBitmap(game.SHADEDHEX, Zoom), tx, ty)
                End If
            Else
                ' When SeeNow is 1 or more, this branch only draws NOHEX.
                DrawMod.DrawSimple(g3, BitmapStore.GetBitmap(game.NOHEX, Zoom), tx, ty)
            End If
        End If

        ' Road plan preview for order type 25, subtype 1. TempCoordList is the planned route
        ' and counter its last index; a hex on the route gets the road sprite of type
        ' RuleVar(32) toward the next hex and toward the previous one, tinted with (0.6, 0.2,
        ' 0.6, 0.6).
        If game.EditObj.OrderType = 25 And game.EditObj.OrderSubType = 1 Then

            If game.EditObj.TempCoordList.counter > 0 Then
                For i = 0 To game.EditObj.TempCoordList.counter
                    tempcoord1 = game.EditObj.TempCoordList.coord(i)
                    ' Only x and y are compared with the route entry, not the map.
                    If tempcoord1.x = cx And tempcoord1.y = cy Then
                        If i < game.EditObj.TempCoordList.counter Then
                            tempcoord2 = game.EditObj.TempCoordList.coord(i + 1)
                            ' Subtracting 1 turns HexFacing's result into the side index used
                            ' by BasicSpriteID.
                            temps = game.HandyFunctionsObj.HexFacing(tempcoord1.x, tempcoord1.y, tempcoord1.map, tempcoord2.x, tempcoord2.y, tempcoord2.map) - 1
                            tempint2 = CInt(game.Data.RuleVar(32))
                            DrawMod.Draw(g3, BitmapStore.GetBitmap(game.Data.RoadTypeObj(tempint2).BasicSpriteID(temps), Zoom), tx, ty, 0.6, 0.2, 0.6, 0.6)
                        End If
                    End If
                    If tempcoord1.x = cx And tempcoord1.y = cy Then
                        If i > 0 Then
                            tempcoord2 = game.EditObj.TempCoordList.coord(i - 1)
                            temps = game.HandyFunctionsObj.HexFacing(tempcoord1.x, tempcoord1.y, tempcoord1.map, tempcoord2.x, tempcoord2.y, tempcoord2.map) - 1
                            tempint2 = CInt(game.Data.RuleVar(32))

                            DrawMod.Draw(g3, BitmapStore.GetBitmap(game.Data.RoadTypeObj(tempint2).BasicSpriteID(temps), Zoom), tx, ty, 0.6, 0.2, 0.6, 0.6)
                        End If
                    End If
                Next i
            Else
                ' A route of a single hex shows the side-0 road sprite on that hex.
                If game.EditObj.TempCoordList.counter = 0 Then
                    tempcoord1 = game.EditObj.TempCoordList.coord(game.EditObj.TempCoordList.counter)
                    If tempcoord1.x = cx And tempcoord1.y = cy Then
                        tempint2 = CInt(game.Data.RuleVar(32))
                        DrawMod.Draw(g3, BitmapStore.GetBitmap(game.Data.RoadTypeObj(tempint2).BasicSpriteID(0), Zoom), tx, ty, 0.6, 0.2, 0.6, 0.6)
                    End If
                End If
            End If
        End If


        'give it this order to temp mark those hex we have allready shot at

        If tempv = True Then
            For i = 0 To 5
                If game.EditObj.HisHotX = cx And game.EditObj.HisHotY = cy And game.EditObj.HisHotMap = cmap Then
                    If game.EditObj.HisAttackType = 2 Or game.EditObj.HisAttackType = 12 Then

                        If game.EditObj.HisNeighbour.data(0) > 0 Then

                            DrawMod.DrawSimple(g3, BitmapStore.GetBitmap(game.ATTACK0, Zoom), tx, ty)
                        End If
                        If game.EditObj.HisNeighbour.data(1) > 0 Then


                            DrawMod.DrawSimple(g3, BitmapStore.GetBitmap(game.ATTACK1, Zoom), tx, ty)

                        End If
                        If game.EditObj.HisNeighbour.data(2) > 0 Then


                            DrawMod.DrawSimple(g3, BitmapStore.GetBitmap(game.ATTACK2, Zoom), tx, ty)
                        End If
                        If game.EditObj.HisNeighbour.data(3) > 0 Then


                            DrawMod.DrawSimple(g3, BitmapStore.GetBitmap(game.ATTACK3, Zoom), tx, ty)
                        End If
                        If game.EditObj.HisNeighbour.data(4) > 0 Then


                            DrawMod.DrawSimple(g3, BitmapStore.GetBitmap(game.ATTACK4, Zoom), tx, ty)
                        End If
                        If game.EditObj.HisNeighbour.data(5) > 0 Then


                            DrawMod.DrawSimple(g3, BitmapStore.GetBitmap(game.ATTACK5, Zoom), tx, ty)
                        End If
                    End If

                    If game.EditObj.HisAttackType = 21 Then


                        DrawMod.DrawSimple(g3, BitmapStore.GetBitmap(game.ATTACKAMPH, Zoom), tx, ty)
                    End If
                    If game.EditObj.HisAttackType = 19 Then


                        DrawMod.DrawSimple(g3, BitmapStore.GetBitmap(game.ATTACKPARADROP, Zoom), tx, ty)
                    End If
                    If game.EditObj.HisAttackType = 11 Or game.EditObj.HisAttackType = 13 Then

                        DrawMod.DrawSimple(g3, BitmapStore.GetBitmap(game.ATTACKART, Zoom), tx, ty)
                    End If
                    If game.EditObj.HisAttackType = 14 Or game.EditObj.HisAttackType = 15 Or game.EditObj.HisAttackType = 17 Then

                        DrawMod.DrawSimple(g3, BitmapStore.GetBitmap(game.ATTACKAIR, Zoom), tx, ty)
                    End If

                End If
            Next i
        End If

        'and here show the neighbours
        If game.EditObj.OrderType = 1 And game.Data.Round > 0 Then

            For i = 0 To 5
                If game.EditObj.TempAttack(cmap).Value(cx, cy, i) = True Then
                    'should draw attack crosses here
                    If i = 0 Then


                        DrawMod.DrawSimple(g3, BitmapStore.GetBitmap(game.ATTACK0, Zoom), tx, ty)
                    End If
                    If i = 1 Then

                        DrawMod.DrawSimple(g3, BitmapStore.GetBitmap(game.ATTACK1, Zoom), tx, ty)
                    End If
                    If i = 2 Then


                        DrawMod.DrawSimple(g3, BitmapStore.GetBitmap(game.ATTACK2, Zoom), tx, ty)
                    End If
                    If i = 3 Then

                        DrawMod.DrawSimple(g3, BitmapStore.GetBitmap(game.ATTACK3, Zoom), tx, ty)
                    End If
                    If i = 4 Then


                        DrawMod.DrawSimple(g3, BitmapStore.GetBitmap(game.ATTACK4, Zoom), tx, ty)
                    End If
                    If i = 5 Then


                        DrawMod.DrawSimple(g3, BitmapStore.GetBitmap(game.ATTACK5, Zoom), tx, ty)
                    End If
                End If
            Next i
        End If

        ' get coord for other hexsides 
        If game.Data.RuleVar(330) = 1 Then
            If game.Data.LandscapeTypeObj(tmp).BlackedOut = False Then
                For j = 1 To 6
                    If j = 1 Then i = 2
                    If j = 2 Then i = 3
                    If j = 3 Then i = 6
                    If j = 4 Then i = 5
                    If j = 5 Then i = 4
                    If j = 6 Then i = 1

                    tempcoord = game.HandyFunctionsObj.HexNeighbour(cx, cy, cmap, i)
                    If tempcoord.onmap = False Then
                        If game.Data.LandscapeTypeObj(game.Data.MapObj(tempcoord.map).HexObj(tempcoord.x, tempcoord.y).LandscapeType).BlackedOut = False Then
                            ' Corner cases swap in pieces 7 to 11. Direction 1 in an odd
                            ' column becomes 7, and direction 4 in an even non-zero column
                            ' becomes 8; for example, cx=3 with direction 1 draws
                            ' MAPBORDER(6).
                            If cx Mod 2 > 0 And i = 1 Then
                                i = 7
                            End If
                            If cx <> 0 And cx Mod 2 = 0 And i = 4 Then
                                i = 8
                            End If
                            ' On row 0, direction 6 in an even non-zero column becomes 11. On
                            ' the last row, direction 3 becomes 9 away from the last column,
                            ' and direction 5 becomes 10 outside column 0; the width and
                            ' height come from the map in MapSelected.
                            If cy = 0 And cx <> 0 And cx Mod 2 = 0 And i = 6 Then
                                i = 11
                            End If

                            If cx <> game.Data.MapObj(game.EditObj.MapSelected).MapWidth And cy = game.Data.MapObj(game.EditObj.MapSelected).MapHeight And i = 3 Then
                                i = 9
                            End If
                            If cx <> 0 And cy = game.Data.MapObj(game.EditObj.MapSelected).MapHeight And i = 5 Then
                                i = 10
                            End If
                            DrawMod.DrawSimple(g3, BitmapStore.GetBitmap(game.MAPBORDER(i - 1), Zoom), tx, ty)

                        End If
                    End If
                Next j
            End If

        End If


        'show tut
        If InfoMode = False Then
            ' The tutorial, selection and target markers are drawn only outside InfoMode.
            If game.EditObj.TutX = cx And game.EditObj.TutY = cy Then
                DrawMod.DrawSimple(g3, BitmapStore.GetBitmap(game.TUTHEX, Zoom), tx, ty)
            End If

            If game.SelectX = cx And game.SelectY = cy Then

                ' The selected hex is drawn at opacity counteralpha/255, so the default 255
                ' shows it fully and 128 shows it at about half.
                DrawMod.Draw(g3, BitmapStore.GetBitmap(game.SELECTEDHEX, Zoom), tx, ty, 0, 0, 0, counteralpha / 255)
            End If

            If game.EditObj.TargetX = cx And game.EditObj.TargetY = cy Then
                DrawMod.DrawSimple(g3, BitmapStore.GetBitmap(game.TARGETHEX, Zoom), tx, ty)
            End If

        End If

        ' In round 0 with pencil type 9, the editor prints the hex's AreaCode for slot
        ' PencilData1 and, if the area has one, its name. Sizes and offsets differ between
        ' zoom -1 and the larger hexes.
        If game.Data.Round = 0 Then
            If game.EditObj.PencilType = 9 Then

                If Zoom = -1 Then
                    DrawText(g3, Str(game.Data.MapObj(cmap).HexObj(cx, cy).AreaCode(game.EditObj.PencilData1)), New Font("Times New Roman", 10, FontStyle.Bold, GraphicsUnit.Pixel), tx + 8, ty + 3)
                    tempstring = game.HandyFunctionsObj.GetAreaName(game.EditObj.PencilData1, game.Data.MapObj(cmap).HexObj(cx, cy).AreaCode(game.EditObj.PencilData1))
                    If Len(tempstring) > 0 Then
                        ' A name longer than ten characters is cut to nine plus a dot, so a
                        ' twelve-letter name shows its first nine letters and a full stop.
                        If Len(tempstring) > 10 Then tempstring = Left$(tempstring, 9) & "."
                        DrawText(g3, tempstring, New Font("Arial", 8, FontStyle.Bold, GraphicsUnit.Pixel), tx + 3, ty + 10)
                    End If
                Else
                    DrawText(g3, Str(game.Data.MapObj(cmap).HexObj(cx, cy).AreaCode(game.EditObj.PencilData1)), New Font("Times New Roman", 16, FontStyle.Bold, GraphicsUnit.Pixel), tx + 16, ty + 7)
                    tempstring = game.HandyFunctionsObj.GetAreaName(game.EditObj.PencilData1, game.Data.MapObj(cmap).HexObj(cx, cy).AreaCode(game.EditObj.PencilData1))
                    If Len(tempstring) > 0 Then
                        If Len(tempstring) > 10 Then tempstring = Left$(tempstring, 9) & "."
                        DrawText(g3, tempstring, New Font("Arial", 10, FontStyle.Bold, GraphicsUnit.Pixel), tx + 6, ty + 22)
                    End If
                End If
            End If
        End If

        ' Only own-bitmap mode returns tmpbmp3. For a caller's surface, control reaches skip
        ' and the function returns Nothing.
        If IsNothing(tempg) = True Then
            Return tmpbmp3
        End If

skip:

    End Function

End Class
