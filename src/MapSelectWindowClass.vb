''' <summary>
''' Dialog that lets the player pick a target hex for an action card. It snapshots the view and
''' selection on opening, rebuilds its controls after every pick, and either restores the snapshot
''' on cancel or plays the card on confirm.
''' </summary>
Public Class MapSelectWindowClass
    Inherits WindowClass
    ''' <summary>
    ''' Subpart ids returned by AddSubPart; zero means the control is not currently present, which
    ''' is how ViewMessage knows whether to remove it.
    ''' </summary>
    Dim okid, cancelid, oktextid, Pic1Id As Integer
    Dim mapid As Integer
    ''' <summary>
    ''' Copied from EditObj when the dialog opens; the confirm path writes the new message count
    ''' back to EditObj.FromMessage, not to this field.
    ''' </summary>
    Dim FromMessage As Integer
    Dim UnitSelected As Integer
    ''' <summary>
    ''' Corner at opening, put back on confirm before the card is played so the map returns to the
    ''' player's original view.
    ''' </summary>
    Dim tcx, tcy As Integer
    ''' <summary>
    ''' Snapshot of corner, selection and map, restored when the player cancels.
    ''' </summary>
    Dim tSelectX, tSelectY, tSelectMap, tCornerX, tCornerY As Integer
    Public Sub New(ByRef tGame As GameClass)
        MyBase.New(tGame, 810, 610, -1, tGame.BACKGROUND810, False, 0, True, "", True, Nothing, -1, -1, False)
        FromMessage = tGame.EditObj.FromMessage
        tSelectX = game.SelectX
        tSelectY = game.SelectY
        tCornerX = game.CornerX
        tCornerY = game.CornerY
        tSelectMap = game.EditObj.MapSelected
        tcx = game.CornerX
        tcy = game.CornerY
        ' Centres the view roughly on the current selection, five columns left and four rows above
        ' it. For example, selection (3,10) gives corner (-2,6), which the clamps below turn into
        ' (0,6).
        game.CornerX = game.SelectX - 5
        game.CornerY = game.SelectY - 4
        If 0 > game.CornerX Then game.CornerX = 0
        If 0 > game.CornerY Then game.CornerY = 0
        UnitSelected = game.EditObj.UnitSelected
        Dim g As Graphics = Graphics.FromImage(OwnBitmap)
        Dim titleFont As New Font("Arial Black", 19, FontStyle.Regular, GraphicsUnit.Pixel)
        Call DrawMod.DrawTextColouredOutline(g, "Select a highlighted hex", titleFont, 250, 15, Color.White, False)
        titleFont.Dispose()
        Dim c As Bitmap
        ' A hand card takes precedence over a regime card slot when deciding which card image to
        ' draw on the right.
        If game.EditObj.HandCard > -1 Then
            c = game.CustomBitmapObj.DrawActionCard(game.EditObj.HandCard, -1, False)
            Call DrawMod.DrawScaled(g, c, 580, 220, 200, 300, False)
        ElseIf game.EditObj.DoCardSlot > -1 Then
            c = game.CustomBitmapObj.DrawActionCard(game.Data.RegimeObj(game.Data.Turn).ActionCard(game.EditObj.DoCardSlot), -1, False)
            Call DrawMod.DrawScaled(g, c, 580, 220, 200, 300, False)
        End If
        g.Dispose()
        ViewMessage()
    End Sub


    ''' <summary>
    ''' Tears down and re-adds every control, so it can be called again after each click. The Select
    ''' button is recreated only when the current hex qualifies, so picking a non-matching hex
    ''' removes it.
    ''' </summary>
    Public Sub ViewMessage()
        If Pic1Id > 0 Then Call RemoveSubPart(Pic1Id)
        If okid > 0 Then
            Call RemoveSubPart(okid)
            okid = 0
        End If
        If cancelid > 0 Then
            Call RemoveSubPart(cancelid)
            cancelid = 0
        End If
        If oktextid > 0 Then
            Call RemoveSubPart(oktextid)
        End If
        If mapid > 0 Then Call RemoveSubPart(mapid)
        ' Cleared on every rebuild, so no coordinate list carries over between picks.
        game.EditObj.TempCoordList = New CoordList
        Dim kx As Integer = 40
        mapid = AddSubPart(New MapPartClass(550, 480, game, False, 0), 20, 50, 550, 460, 0)

        If game.SelectX > -1 And game.SelectY > -1 Then
            ' A hex qualifies when its area code in slot AreaSlot equals AreaValue; both values
            ' are set before the dialog opens.
            If game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).AreaCode(game.EditObj.AreaSlot) = game.EditObj.AreaValue Then
                okid = AddSubPart(New TextButtonPartClass("Select", 200, "", OwnBitmap, 150, 540, False, False, 35, 13, Nothing, False, False), 150, 540, 200, 35, 1)
            End If
        End If
        cancelid = AddSubPart(New TextButtonPartClass("Cancel", 200, "", OwnBitmap, 450, 540, False, False, 35, 13, Nothing, False, False), 450, 540, 200, 35, 1)
        Pic1Id = AddSubPart(New MiniMapPartClass(game, True, 200, 150, False, False, 550, 460, 0, -1), 580, 50, 200, 150, 0)
    End Sub

    ''' <summary>
    ''' Hit-tests each subpart rectangle in order, using strict bounds so edge pixels miss, and
    ''' handles the first control whose id matches. Minimap, map, cancel and confirm clicks return
    ''' straight away.
    ''' </summary>
    Public Overrides Function HandleMouseClick(ByVal x As Integer, ByVal y As Integer, ByVal b As Integer) As WindowReturnClass
        Dim gc As Integer
        Dim tempreturn As New WindowReturnClass
        If SubPartCounter > -1 Then
            For gc = 0 To SubPartCounter
                If x > SubPartX(gc) And x < SubPartX(gc) + SubPartW(gc) And y > SubPartY(gc) And y < SubPartY(gc) + SubPartH(gc) Then
                    Select Case SubPartID(gc)
                        Case Pic1Id
                            Dim ox, oy As Integer
                            ox = game.SelectX
                            oy = game.SelectY
                            ' The minimap's own Click moves the view; the dialog then rebuilds so
                            ' the main map reflects it.
                            Dim c As Integer = SubPartList(gc).Click(x - SubPartX(gc), y - SubPartY(gc), 1)
                            ViewMessage()
                            tempreturn.SetFlag(True)
                            Return tempreturn
                        Case mapid
                            Dim ck As Integer = game.SelectX
                            Dim ck1 As Integer = game.SelectY
                            Dim d As Coordinate
                            ' ClickMap converts the pixel offset inside the map control into a hex
                            ' coordinate; onmap is false when the click falls outside the map.
                            d = SubPartList(gc).ClickMap(x - SubPartX(gc), y - SubPartY(gc))
                            If d.onmap Then
                                game.SelectX = d.x
                                game.SelectY = d.y
                                ' When there was an earlier selection (ck not -1), that hex is
                                ' repainted so it no longer shows as selected.
                                If ck > -1 Then
                                    SubPartList(gc).PaintCoordinate(Nothing, ck, ck1, d.map, 255)
                                End If
                            End If
                            ViewMessage()
                            tempreturn.SetFlag(True)
                            Return tempreturn
                        ' Cancel returns the view, selection and map to the opening snapshot and
                        ' clears the card slot and area state, so nothing from this pick persists.
                        Case cancelid
                            game.EditObj.AreaX = -1
                            game.EditObj.AreaY = -1
                            game.EditObj.DoCardSlot = -1
                            game.CornerX = tCornerX
                            game.CornerY = tCornerY
                            game.SelectX = tSelectX
                            game.SelectY = tSelectY
                            game.EditObj.AreaSlot = -1
                            game.EditObj.MapSelected = tSelectMap
                            game.EditObj.TempCoordList = New CoordList
                            ' Resizes the temporary value array to 9999 entries, discarding any
                            ' values held for the pick.
                            game.HandyFunctionsObj.RedimTempValue(9999)
                            tempreturn.AddCommand(6, 0)
                            tempreturn.SetFlag(True)
                            Return tempreturn
                        Case okid
                            Dim f As Integer
                            ' The chosen hex becomes the card's target coordinates, which the
                            ' PlayCard calls below can read.
                            game.EditObj.AreaX = game.SelectX
                            game.EditObj.AreaY = game.SelectY
                            If game.EditObj.DoCardSlot > -1 Or game.EditObj.HandCard > -1 Then
                                Dim fromsave As Integer

                                game.CornerX = tcx
                                game.CornerY = tcy
                                ' AreaX is -1 only if SelectX was -1. In that case all card state
                                ' is cleared and no card is played.
                                If game.EditObj.AreaX = -1 Then
                                    game.EditObj.DoCardSlot = -1
                                    game.EditObj.AreaX = -1
                                    game.EditObj.HandCard = -1
                                    game.EditObj.AreaY = -1
                                    tempreturn.AddCommand(6, 0)
                                    tempreturn.SetFlag(True)
                                    Return tempreturn
                                End If
                                ' The message count is taken before playing so that any messages
                                ' the card generates can be detected afterwards.
                                fromsave = game.Data.RegimeObj(game.Data.Turn).MessCounter
                                ' Hand cards are played through the selected unit. OrderType 23
                                ' uses the overload that takes the turn's regime, and every other
                                ' case plays the slot directly.
                                If game.EditObj.HandCard > -1 Then
                                    game.ProcessingObj.PlayCardByUnit(UnitSelected, game.EditObj.HandCard)
                                ElseIf game.EditObj.OrderType = 23 Then
                                    game.ProcessingObj.PlayCard(game.Data.Turn, game.EditObj.DoCardSlot)
                                Else
                                    game.ProcessingObj.PlayCard(game.EditObj.DoCardSlot)
                                End If
                                game.EditObj.AreaX = -1
                                game.EditObj.AreaSlot = -1
                                game.EditObj.HandCard = -1
                                ' A card can set LoadGame. In that case the game is loaded at once
                                ' with a wait cursor. The form reference is saved and reassigned
                                ' around the load so that the cursor reset and later drawing use
                                ' the same form.
                                If Len(game.Data.LoadGame) > 0 Then
                                    game.FormRef.Cursor = Cursors.WaitCursor
                                    Dim tempform As Form = game.FormRef
                                    game.HandyFunctionsObj.LoadGameNow()
                                    game.FormRef = tempform
                                    game.FormRef.Cursor = Cursors.Default
                                    tempreturn.AddCommand(3, 4)
                                    Return tempreturn
                                Else
                                    ' LocCounter is an inclusive upper bound. Only locations on
                                    ' hexes owned by the current regime, looked up on the selected
                                    ' map, are checked.
                                    For fx As Integer = 0 To game.Data.LocCounter
                                        If game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.Data.LocObj(fx).X, game.Data.LocObj(fx).Y).Regime = game.Data.Turn Then
                                            'handle loc productions
                                            For loc3 As Integer = 0 To 3
                                                If game.Data.LocObj(fx).Production(loc3) > -1 Then
                                                    ' A line whose item the regime can no longer produce
                                                    ' after the card is emptied and its accumulated
                                                    ' points and percentage are reset, so it cannot
                                                    ' resume with stale progress.
                                                    If game.HandyFunctionsObj.CanProduceItem(fx, game.Data.Turn, game.Data.LocObj(fx).Production(loc3), -1, False, True).result = False Then
                                                        f += 1
                                                        game.Data.LocObj(fx).Production(loc3) = -1
                                                        game.Data.LocObj(fx).ProdPointRemainder(loc3) = 0
                                                        game.Data.LocObj(fx).ProdPercent(loc3) = 0
                                                    End If
                                                End If
                                            Next
                                        End If
                                    Next
                                End If
                                ' One count covers all locations. For example, two cities each
                                ' losing one line report 2.
                                If f > 0 Then
                                    MsgBox(Str(f) + " production lines have been cancelled due to this action card being played.", MsgBoxStyle.OkOnly, "Decisive Campaigns: The Blitzkrieg From Warsaw To Paris")
                                End If
                                ' If the card added messages, the dialog hands over to the message
                                ' view, starting at the newest message count, instead of closing
                                ' normally.
                                If game.Data.RegimeObj(game.Data.Turn).MessCounter > fromsave Then
                                    game.EditObj.PopupValue = 0
                                    game.EditObj.FromMessage = game.Data.RegimeObj(game.Data.Turn).MessCounter
                                    tempreturn.AddCommand(5, 10)
                                    tempreturn.SetFlag(True)
                                    Return tempreturn
                                End If

                                ' Normal completion issues the same command as cancel. DoCardSlot
                                ' is cleared last so that it stays set for the card play above.
                                tempreturn.AddCommand(6, 0)
                                tempreturn.SetFlag(True)
                                game.EditObj.DoCardSlot = -1
                                Return tempreturn

                            Else
                                ' Reached when neither a slot nor a hand card is set; the empty
                                ' result carries no flag.
                                Return tempreturn
                            End If
                    End Select
                End If
            Next
            ' No control was hit.
            tempreturn.SetFlag(False)
            Return tempreturn
        Else
            tempreturn.SetFlag(False)
            Return tempreturn
        End If
    End Function
    ''' <summary>
    ''' Turns one pending scroll request into one arrow-key step per tick. Directions 1 to 4 map to
    ''' key codes up 38, right 39, down 40 and left 37, and ScrollDir is reset so each request moves
    ''' only once.
    ''' </summary>
    Public Overrides Function handleTimer() As WindowReturnClass
        Dim tempreturn As New WindowReturnClass
        If game.FormRef.WindowState = FormWindowState.Minimized Then Return tempreturn
        If game.EditObj.ScrollDir = 1 Then
            game.EditObj.ScrollDir = 0
            tempreturn = HandleKeyPress(38)
            Return tempreturn
        ElseIf game.EditObj.ScrollDir = 2 Then
            game.EditObj.ScrollDir = 0
            tempreturn = HandleKeyPress(39)
            Return tempreturn
        ElseIf game.EditObj.ScrollDir = 3 Then
            game.EditObj.ScrollDir = 0
            tempreturn = HandleKeyPress(40)
            Return tempreturn
        ElseIf game.EditObj.ScrollDir = 4 Then
            game.EditObj.ScrollDir = 0
            tempreturn = HandleKeyPress(37)
            Return tempreturn
        Else
            If game.Data.Round > 0 Then
                ' With no scroll pending and after round 0, the selected hex is redrawn with
                ' CounterAlpha on every tick, so its highlight follows that value.
                SubPartList(SubpartNr(mapid)).PaintCoordinate(Nothing, game.SelectX, game.SelectY, game.EditObj.CounterAlpha, 255)
                PaintCurrentBitmap(mapid)
                tempreturn.SetFlag(True)
                Return tempreturn
            Else
                tempreturn.SetFlag(False)
                Return tempreturn
            End If
        End If
    End Function
    ''' <summary>
    ''' Moves the view corner by one hex per arrow key, then undoes any move that would leave blank
    ''' space past the map edge. The map control is redrawn only if the corner actually changed.
    ''' </summary>
    Public Overrides Function HandleKeyPress(ByVal nr As Integer) As WindowReturnClass
        Dim rePaint As Boolean
        Dim wdth As Integer
        Dim hgt As Integer
        Dim tempreturn As New WindowReturnClass
        rePaint = False
        Dim tp3 As Integer = game.CornerX
        Dim tp4 As Integer = game.CornerY
        If nr = 39 Then
            game.CornerX = game.CornerX + 1
            rePaint = True
        End If
        ' Left is allowed at column 0 only on looping maps, where it wraps further down.
        If nr = 37 And (game.CornerX > 0 Or game.Data.MapObj(game.EditObj.MapSelected).MapLoop) Then
            game.CornerX = game.CornerX - 1
            If 0 > game.CornerX And Not game.Data.MapObj(game.EditObj.MapSelected).MapLoop Then game.CornerX = 0
            rePaint = True
        End If
        If nr = 40 Then
            game.CornerY = game.CornerY + 1
            rePaint = True
        End If
        If nr = 38 And game.CornerY > 0 Then
            game.CornerY = game.CornerY - 1
            If game.CornerY < 0 Then game.CornerY = 0
            rePaint = True
        End If
        ' Vertical pixels reserved for other controls, with 100 more in round 0. These figures
        ' give how many hexes fit. At zoom 0 on the 810x610 bitmap, wdth = Int(560/53) = 10 and
        ' hgt = Int(380/48) = 7.
        Dim ch As Integer = 230
        If game.Data.Round = 0 Then ch += 100
        wdth = CInt(Int((OwnBitmap.Width - 250) / (53 * (game.EditObj.Zoom + 1))))
        hgt = CInt(Int((OwnBitmap.Height - ch) / (48 * (game.EditObj.Zoom + 1))))

        ' Columns from the corner to the right edge plus one. For MapWidth 20 and CornerX 12, fwx
        ' = 9, which is less than wdth 10, so the move right is undone.
        Dim fwx As Integer = game.Data.MapObj(game.EditObj.MapSelected).MapWidth - game.CornerX + 1
        Dim fwy As Integer = game.Data.MapObj(game.EditObj.MapSelected).MapHeight - game.CornerY + 1

        If wdth > fwx And Not game.Data.MapObj(game.EditObj.MapSelected).MapLoop Then
            rePaint = True
            game.CornerX = tp3
        End If
        ' On looping maps the corner wraps. With MapWidth 20, -1 becomes 20 and 21 becomes 0.
        If game.Data.MapObj(game.EditObj.MapSelected).MapLoop And 0 > game.CornerX Then game.CornerX = game.Data.MapObj(game.EditObj.MapSelected).MapWidth + game.CornerX + 1
        If game.Data.MapObj(game.EditObj.MapSelected).MapLoop And game.CornerX > game.Data.MapObj(game.EditObj.MapSelected).MapWidth Then game.CornerX = game.CornerX - (game.Data.MapObj(game.EditObj.MapSelected).MapWidth + 1)
        ' Rows have no wraparound, so a move that would show too few remaining rows is always
        ' reverted.
        If hgt > fwy Then
            rePaint = True
            game.CornerY = tp4
        End If
        ' A move that was clamped or reverted back to the starting corner causes no repaint.
        If game.CornerX = tp3 And game.CornerY = tp4 Then
            rePaint = False
        End If
        If rePaint Then
            ' Without an edit overlay, the existing image is shifted by one hex, opposite to the
            ' key: pressing right shifts the content left. With an overlay present, the whole map
            ' is repainted.
            If IsNothing(game.EditObj.EditOverlay) Then
                If nr = 39 Then SubPartList(SubpartNr(mapid)).ShiftLeft()
                If nr = 37 Then SubPartList(SubpartNr(mapid)).ShiftRight()
                If nr = 40 Then SubPartList(SubpartNr(mapid)).ShiftUp()
                If nr = 38 Then SubPartList(SubpartNr(mapid)).ShiftDown()
            Else
                SubPartList(SubpartNr(mapid)).Paint()
            End If
            PaintCurrentBitmap(mapid)
            tempreturn.SetFlag(True)
            Return tempreturn
        Else
            Return tempreturn
        End If
    End Function

End Class
