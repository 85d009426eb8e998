''' <summary>
''' The map panel of the play and history screens: one MapPartClass filling the window shows the
''' selected map (EditObj.MapSelected) from game.CornerX, CornerY, hexes and units drawn by
''' game.CustomBitmapObj. Arrow keys and edge scrolling (EditObj.ScrollDir) move the corner one
''' hex at a time, a left click selects a hex and its top visible unit, and the selected hex
''' pulses with EditObj.CounterAlpha on every tick.
''' </summary>
Public Class MapWindowClass
    Inherits WindowClass

    Private mapid As Integer
    ''' <summary>
    ''' Column step and row height of a hex in pixels at this zoom, as MapPartClass lays them out.
    ''' </summary>
    Private StepX As Integer
    Private HexH As Integer
    ''' <summary>
    ''' View the picture was last drawn for: corner, map, order type and selected hex. DoRefresh
    ''' draws only the hexes in EditObj.TempCoordList while the first four are unchanged.
    ''' </summary>
    Private PaintCornerX, PaintCornerY, PaintMapNr, PaintOrderType, PaintSelectX, PaintSelectY As Integer
    ''' <summary>
    ''' Hex the pointer was last over, -1 for none; the info bar is refreshed when it changes.
    ''' </summary>
    Private LastOverX As Integer = -1
    Private LastOverY As Integer = -1

    ''' <summary>
    ''' The window is the screen less tbottom pixels at the bottom (the panels under the map) and
    ''' tright pixels at the right (the main menu column). tzoom is the zoom to draw at; -2 takes
    ''' the player's setting, EditObj.Zoom.
    ''' </summary>
    Public Sub New(ByRef tgame As GameClass, ByVal tbottom As Integer, ByVal tright As Integer, ByVal tzoom As Integer)
        MyBase.New(tgame, tgame.ScreenWidth - tright, tgame.ScreenHeight - tbottom)
        ' Hexes are 64x48 at zoom 0, 32x24 at -1 and 128x96 above 0.
        Dim zoom As Integer = tzoom
        If zoom = -2 Then zoom = game.EditObj.Zoom
        Dim hexw As Integer = 64
        HexH = 48
        If zoom = -1 Then
            hexw = 32
            HexH = 24
        ElseIf zoom > 0 Then
            hexw = 128
            HexH = 96
        End If
        StepX = CInt(hexw * 53 / 64)
        BlockBlit = True
        mapid = AddSubPart(New MapPartClass(OwnBitmap.Width, OwnBitmap.Height, game, False, zoom), 0, 0, OwnBitmap.Width, OwnBitmap.Height, 0)
        PaintMap()
    End Sub

    ''' <summary>
    ''' Draws the whole view afresh and records what it shows.
    ''' </summary>
    Private Sub PaintMap()
        SubPartList(SubpartNr(mapid)).Paint()
        PaintCurrentBitmap(mapid)
        RecordView()
    End Sub

    Private Sub RecordView()
        PaintCornerX = game.CornerX
        PaintCornerY = game.CornerY
        PaintMapNr = game.EditObj.MapSelected
        PaintOrderType = game.EditObj.OrderType
        PaintSelectX = game.SelectX
        PaintSelectY = game.SelectY
    End Sub

    ''' <summary>
    ''' Brings the picture up to date with the game. With the same corner, map and order type as
    ''' the last drawing and hexes listed in EditObj.TempCoordList, only those hexes and the old
    ''' and new selected hex are drawn again; otherwise the whole view is.
    ''' </summary>
    Public Overrides Sub DoRefresh()
        Dim i As Integer
        Dim part As SubPartClass = SubPartList(SubpartNr(mapid))
        If game.CornerX = PaintCornerX And game.CornerY = PaintCornerY And game.EditObj.MapSelected = PaintMapNr And game.EditObj.OrderType = PaintOrderType And game.EditObj.TempCoordList.counter > -1 Then
            For i = 0 To game.EditObj.TempCoordList.counter
                If game.EditObj.TempCoordList.coord(i).map = game.EditObj.MapSelected Then
                    part.PaintCoordinate(Nothing, game.EditObj.TempCoordList.coord(i).x, game.EditObj.TempCoordList.coord(i).y)
                End If
            Next
            part.PaintCoordinate(Nothing, PaintSelectX, PaintSelectY)
            part.PaintCoordinate(Nothing, game.SelectX, game.SelectY)
            PaintCurrentBitmap(mapid)
            RecordView()
        Else
            PaintMap()
        End If
    End Sub

    ''' <summary>
    ''' A right click drops a pending order. A left click on a hex carries out the pending order
    ''' (see DoOrder) or, with none, selects the hex and, of the units there that the regime whose
    ''' turn it is can see, the last in the hex's list (the one drawn on top), or no unit. The lower
    ''' panel (4, 20), the order bar (4, 44) and the info bar (4, 29) are refreshed.
    ''' </summary>
    Public Overrides Function HandleMouseClick(ByVal x As Integer, ByVal y As Integer, ByVal b As Integer) As WindowReturnClass
        Dim tempreturn As New WindowReturnClass
        Dim i, unr As Integer
        If b = 2 And game.EditObj.OrderType <> 0 Then
            OrderWindowClass.ClearOrder(game)
            game.EditObj.FeedBackString = ""
            PaintMap()
            tempreturn.AddCommand(4, 20)
            tempreturn.AddCommand(4, 44)
            tempreturn.AddCommand(4, 29)
            tempreturn.SetFlag(True)
            Return tempreturn
        End If
        If b <> 1 Then Return tempreturn
        Dim nr As Integer = SubpartNr(mapid)
        Dim c As Coordinate = SubPartList(nr).ClickMap(x - SubPartX(nr), y - SubPartY(nr))
        If Not c.onmap Then Return tempreturn
        game.EditObj.FeedBackString = ""
        If game.EditObj.OrderType <> 0 Then
            DoOrder(c, tempreturn)
            PaintMap()
        Else
            Dim ox As Integer = game.SelectX
            Dim oy As Integer = game.SelectY
            game.SelectX = c.x
            game.SelectY = c.y
            game.EditObj.UnitSelected = -1
            With game.Data.MapObj(c.map).HexObj(c.x, c.y)
                For i = 0 To .UnitCounter
                    unr = .UnitList(i)
                    If game.HandyFunctionsObj.CanWeSeeUnit(unr, game.Data.Turn) > 0 Then game.EditObj.UnitSelected = unr
                Next
            End With
            SubPartList(nr).PaintCoordinate(Nothing, ox, oy)
            SubPartList(nr).PaintCoordinate(Nothing, c.x, c.y)
            PaintCurrentBitmap(mapid)
            RecordView()
        End If
        tempreturn.AddCommand(4, 20)
        tempreturn.AddCommand(4, 44)
        tempreturn.AddCommand(4, 29)
        tempreturn.SetFlag(True)
        Return tempreturn
    End Function

    ''' <summary>
    ''' Carries out the pending order on hex c. A move (1) goes there through ExecuteMovement, as
    ''' the AI moves, when MakeMovePrediction reached the hex within the unit's AP; the unit and hex
    ''' stay selected and the order ends. An attack (2, 11, 12, 14) takes the first clicked hex with
    ''' visible enemies as its target with the ordering unit as first attacker and shows the combat
    ''' tab; later clicks add an own unit of the clicked hex that can reach the target. The other
    ''' orders take their unit or hex (see OtherOrder). A refusal leaves the game as it was and puts
    ''' the reason in EditObj.FeedBackString for the info bar; the order stays pending.
    ''' </summary>
    Private Sub DoOrder(ByVal c As Coordinate, ByVal tempreturn As WindowReturnClass)
        Dim i, unr As Integer
        Dim reason As String
        unr = game.EditObj.OrderUnit
        If game.EditObj.OrderType = 1 Then
            With game.Data.UnitObj(unr)
                If c.x = .X And c.y = .Y Then Exit Sub
                If game.EditObj.TempValue(c.map).Value(c.x, c.y) >= 9999 Then
                    game.EditObj.FeedBackString = "Hex " & Trim(Str(c.x)) & "," & Trim(Str(c.y)) & " is out of the reach of " & .Name & " (" & Trim(Str(game.HandyFunctionsObj.GetLowestAp(unr, False))) & " AP left)."
                    Exit Sub
                End If
                game.ProcessingObj.ExecuteMovement(unr, .X, .Y, .Map, c.x, c.y, c.map)
                game.SelectX = .X
                game.SelectY = .Y
            End With
            OrderWindowClass.ClearOrder(game)
            Exit Sub
        End If
        If game.EditObj.OrderType <> 2 And game.EditObj.OrderType <> 11 And game.EditObj.OrderType <> 12 And game.EditObj.OrderType <> 14 Then
            OtherOrder(c, unr, tempreturn)
            Exit Sub
        End If
        If game.EditObj.TargetX = -1 Then
            If Not game.HandyFunctionsObj.VisibleEnemyUnitsInHex(c.x, c.y, c.map, game.Data.UnitObj(unr).Regime, False, False, False) Then
                game.EditObj.FeedBackString = "No enemy to attack on hex " & Trim(Str(c.x)) & "," & Trim(Str(c.y)) & "."
                Exit Sub
            End If
            reason = AttackReach(unr, c)
            If Len(reason) > 0 Then
                game.EditObj.FeedBackString = reason
                Exit Sub
            End If
            game.EditObj.TargetX = c.x
            game.EditObj.TargetY = c.y
            game.EditObj.TempUnitList.add(unr, -1)
            game.EditObj.SetViewMode = 2
            Exit Sub
        End If
        Dim target As New Coordinate
        target.x = game.EditObj.TargetX
        target.y = game.EditObj.TargetY
        target.map = c.map
        target.onmap = True
        reason = "No unit of yours on hex " & Trim(Str(c.x)) & "," & Trim(Str(c.y)) & " can join the attack."
        With game.Data.MapObj(c.map).HexObj(c.x, c.y)
            For i = .UnitCounter To 0 Step -1
                unr = .UnitList(i)
                If game.Data.UnitObj(unr).Regime = game.Data.Turn And Not game.EditObj.TempUnitList.CheckIfPresent(unr) Then
                    reason = AttackReach(unr, target)
                    If Len(reason) = 0 Then
                        game.EditObj.TempUnitList.add(unr, -1)
                        Exit For
                    End If
                End If
            Next
        End With
        game.EditObj.FeedBackString = reason
        game.EditObj.SetViewMode = 2
    End Sub

    ''' <summary>
    ''' The orders that take a unit or hex on the map, as the order bar marked it: a transfer (9)
    ''' takes an own unit of the hex as receiver and a strategic transfer (35) a hex its HQ
    ''' reaches, each then opening its panel (TransferWindowClass 2, 30; StrategicWindowClass 2,
    ''' 35); a paradrop (19) drops the unit there with its aircraft (OrderTarget); unloading (33)
    ''' puts the last unit the transport took aboard there; a new HQ (3) is an own HQ of the hex;
    ''' a road (48) is built towards the neighbour hex and a bridge (49) on its side is blown.
    ''' </summary>
    Private Sub OtherOrder(ByVal c As Coordinate, ByVal unr As Integer, ByVal tempreturn As WindowReturnClass)
        Dim i, t As Integer
        Dim r As OrderResult
        Dim hexname As String = "hex " & Trim(Str(c.x)) & "," & Trim(Str(c.y))
        Dim marked As Integer = 99999
        If game.EditObj.OrderType <> 9 And game.EditObj.OrderType <> 3 Then marked = game.EditObj.TempValue(c.map).Value(c.x, c.y)
        Dim u As UnitClass = game.Data.UnitObj(unr)
        t = -1
        Select Case game.EditObj.OrderType
            Case 9, 3
                With game.Data.MapObj(c.map).HexObj(c.x, c.y)
                    For i = 0 To .UnitCounter
                        If .UnitList(i) <> unr And game.Data.UnitObj(.UnitList(i)).Regime = u.Regime And (game.EditObj.OrderType = 9 Or game.Data.UnitObj(.UnitList(i)).IsHQ) Then t = .UnitList(i)
                    Next
                End With
                If t = -1 And game.EditObj.OrderType = 9 Then
                    game.EditObj.FeedBackString = "No unit of yours on " & hexname & " to receive the transfer."
                ElseIf t = -1 Then
                    game.EditObj.FeedBackString = "No HQ of yours on " & hexname & "."
                ElseIf game.EditObj.OrderType = 9 Then
                    game.EditObj.OrderTarget = t
                    tempreturn.AddCommand(1, 5)
                    tempreturn.AddCommand(2, 30)
                    tempreturn.AddCommand(4, 12)
                Else
                    game.ProcessingObj.SetUnitHq(unr, t)
                    game.EditObj.FeedBackString = u.Name & " is under " & game.Data.UnitObj(t).Name & " now."
                    OrderWindowClass.ClearOrder(game)
                End If
            Case 35
                If marked >= 9999 Then
                    game.EditObj.FeedBackString = hexname & " is out of the reach of the strategic transfer."
                Else
                    game.EditObj.TargetX = c.x
                    game.EditObj.TargetY = c.y
                    game.EditObj.TargetMap = c.map
                    tempreturn.AddCommand(1, 5)
                    tempreturn.AddCommand(2, 35)
                    tempreturn.AddCommand(4, 12)
                End If
            Case 19
                game.EditObj.OrderMap = c.map
                r = game.ProcessingObj.paradropUnit(unr, game.EditObj.OrderTarget, c.x, c.y, c.map)
                If r.OK Then
                    game.SelectX = c.x
                    game.SelectY = c.y
                    OrderWindowClass.ClearOrder(game)
                Else
                    game.EditObj.FeedBackString = "Paradrop on " & hexname & " refused: " & r.ErrorString
                End If
            Case 33, 48
                If marked >= 9999 And game.EditObj.OrderType = 48 Then
                    game.EditObj.FeedBackString = u.Name & " can't build a road to " & hexname & "."
                ElseIf marked >= 9999 Then
                    game.EditObj.FeedBackString = "Pick the unit's hex or a hex next to it."
                ElseIf game.EditObj.OrderType = 33 Then
                    t = u.PassengerList(u.PassengerCounter)
                    game.ProcessingObj.unLoadUnit(t, unr, c.x, c.y, c.map)
                    game.EditObj.FeedBackString = game.Data.UnitObj(t).Name & " is unloaded on " & hexname & "."
                    game.EditObj.UnitSelected = t
                    game.SelectX = c.x
                    game.SelectY = c.y
                    OrderWindowClass.ClearOrder(game)
                ElseIf game.HandyFunctionsObj.MoveApCostPreview(unr, u.X, u.Y, u.Map, c.x, c.y, c.map, False, False, False, False, False, False, False, False, -1, 0) > game.HandyFunctionsObj.GetLowestAp(unr, False) Then
                    game.EditObj.FeedBackString = u.Name & " has not the AP to build a road to " & hexname & "."
                Else
                    game.ProcessingObj.BuildInfra(unr, u.X, u.Y, u.Map, game.HandyFunctionsObj.HexFacing(u.X, u.Y, u.Map, c.x, c.y, c.map) - 1)
                    If Len(game.EditObj.FeedBackString) = 0 Then game.EditObj.FeedBackString = "Road built to " & hexname & "."
                    game.SelectX = c.x
                    game.SelectY = c.y
                    OrderWindowClass.ClearOrder(game)
                End If
            Case 49
                If marked >= 99990 Then
                    game.EditObj.FeedBackString = "No bridge between the unit and " & hexname & "."
                Else
                    game.ProcessingObj.BlowBridge(unr, u.X, u.Y, u.Map, game.HandyFunctionsObj.HexFacing(u.X, u.Y, u.Map, c.x, c.y, c.map) - 1)
                    OrderWindowClass.ClearOrder(game)
                End If
        End Select
    End Sub

    ''' <summary>
    ''' Why unit unr can't make the pending attack on target, "" when it can: land and naval
    ''' attackers stand next to it with the AP for the step in, as the AI joins them; artillery must
    ''' have it in range (CanDoArtAttack); aircraft need the AP to fly there.
    ''' </summary>
    Private Function AttackReach(ByVal unr As Integer, ByVal target As Coordinate) As String
        Dim ok As Boolean
        With game.Data.UnitObj(unr)
            Dim dist As Integer = game.HandyFunctionsObj.Distance(.X, .Y, .Map, target.x, target.y, target.map, 9999)
            Select Case game.EditObj.OrderType
                Case 11
                    ok = game.HandyFunctionsObj.CanDoArtAttack(unr, target, False)
                Case 14
                    ok = game.HandyFunctionsObj.HasUnitAirSF(unr) And game.HandyFunctionsObj.GetLowestAirAp(unr) >= dist * game.NewAIObj.GetSlowestAirSpeed(unr)
                Case 12
                    ok = dist = 1 And game.HandyFunctionsObj.HasUnitNavySF(unr) And game.HandyFunctionsObj.GetLowestAp(unr, False) >= game.HandyFunctionsObj.MoveApCostPreview(unr, .X, .Y, .Map, target.x, target.y, target.map, True, False, False, False, False, False, False, False, -1, 0)
                Case Else
                    ok = dist = 1 And game.HandyFunctionsObj.HasUnitlandSF(unr) And game.HandyFunctionsObj.GetLowestAp(unr, False) >= game.HandyFunctionsObj.MoveApCostPreview(unr, .X, .Y, .Map, target.x, target.y, target.map, True, False, False, False, False, False, False, False, -1, 0)
            End Select
            If ok Then Return ""
            Return .Name & " can't reach hex " & Trim(Str(target.x)) & "," & Trim(Str(target.y)) & " for this attack."
        End With
    End Function

    ''' <summary>
    ''' Puts the hex under the pointer in EditObj.MouseOverX, MouseOverY; when that is another hex
    ''' than before, the info bar is refreshed (4, 29).
    ''' </summary>
    Public Overrides Function HandleMouseMove(ByVal x As Integer, ByVal y As Integer) As WindowReturnClass
        Dim tempreturn As New WindowReturnClass
        Dim nr As Integer = SubpartNr(mapid)
        Dim c As Coordinate = SubPartList(nr).ClickMap(x - SubPartX(nr), y - SubPartY(nr))
        If Not c.onmap Then
            c.x = -1
            c.y = -1
        End If
        game.EditObj.MouseOverX = c.x
        game.EditObj.MouseOverY = c.y
        If c.x <> LastOverX Or c.y <> LastOverY Then
            LastOverX = c.x
            LastOverY = c.y
            tempreturn.AddCommand(4, 29)
        End If
        Return tempreturn
    End Function

    ''' <summary>
    ''' One pending edge scroll (EditObj.ScrollDir 1 up, 2 right, 3 down, 4 left) becomes one arrow
    ''' key step. Without one, after round 0, the selected hex is drawn again at
    ''' EditObj.CounterAlpha so it pulses.
    ''' </summary>
    Public Overrides Function HandleTimer() As WindowReturnClass
        Dim tempreturn As New WindowReturnClass
        If game.FormRef.WindowState = FormWindowState.Minimized Then Return tempreturn
        If game.EditObj.ScrollDir = 1 Then
            game.EditObj.ScrollDir = 0
            Return HandleKeyPress(38)
        ElseIf game.EditObj.ScrollDir = 2 Then
            game.EditObj.ScrollDir = 0
            Return HandleKeyPress(39)
        ElseIf game.EditObj.ScrollDir = 3 Then
            game.EditObj.ScrollDir = 0
            Return HandleKeyPress(40)
        ElseIf game.EditObj.ScrollDir = 4 Then
            game.EditObj.ScrollDir = 0
            Return HandleKeyPress(37)
        End If
        If game.Data.Round > 0 And game.SelectX > -1 And game.SelectY > -1 Then
            SubPartList(SubpartNr(mapid)).PaintCoordinate(Nothing, game.SelectX, game.SelectY, game.EditObj.CounterAlpha, 255)
            PaintCurrentBitmap(mapid)
            tempreturn.SetFlag(True)
        End If
        Return tempreturn
    End Function

    ''' <summary>
    ''' The arrow keys (37 left, 38 up, 39 right, 40 down) move the corner one hex. A move that
    ''' would show blank space past the map's right or bottom edge is undone; on looping maps the
    ''' corner wraps around left and right. The picture is shifted and only the new edge drawn.
    ''' </summary>
    Public Overrides Function HandleKeyPress(ByVal nr As Integer) As WindowReturnClass
        Dim tempreturn As New WindowReturnClass
        Dim m As Integer = game.EditObj.MapSelected
        Dim tp3 As Integer = game.CornerX
        Dim tp4 As Integer = game.CornerY
        If nr = 39 Then game.CornerX = game.CornerX + 1
        If nr = 37 And (game.CornerX > 0 Or game.Data.MapObj(m).MapLoop) Then game.CornerX = game.CornerX - 1
        If nr = 40 Then game.CornerY = game.CornerY + 1
        If nr = 38 And game.CornerY > 0 Then game.CornerY = game.CornerY - 1

        ' Hexes that fit in the window, against the columns and rows left from the corner on.
        Dim wdth As Integer = CInt(Int(OwnBitmap.Width / StepX))
        Dim hgt As Integer = CInt(Int(OwnBitmap.Height / HexH))
        Dim fwx As Integer = game.Data.MapObj(m).MapWidth - game.CornerX + 1
        Dim fwy As Integer = game.Data.MapObj(m).MapHeight - game.CornerY + 1
        If nr = 39 And wdth > fwx And Not game.Data.MapObj(m).MapLoop Then game.CornerX = tp3
        If nr = 40 And hgt > fwy Then game.CornerY = tp4
        If game.Data.MapObj(m).MapLoop Then
            If 0 > game.CornerX Then game.CornerX = game.Data.MapObj(m).MapWidth + game.CornerX + 1
            If game.CornerX > game.Data.MapObj(m).MapWidth Then game.CornerX = game.CornerX - (game.Data.MapObj(m).MapWidth + 1)
        End If
        If game.CornerX = tp3 And game.CornerY = tp4 Then Return tempreturn

        Dim part As SubPartClass = SubPartList(SubpartNr(mapid))
        If IsNothing(game.EditObj.EditOverlay) And PaintCornerX = tp3 And PaintCornerY = tp4 Then
            If nr = 39 Then part.ShiftLeft()
            If nr = 37 Then part.ShiftRight()
            If nr = 40 Then part.ShiftUp()
            If nr = 38 Then part.ShiftDown()
            PaintCurrentBitmap(mapid)
            RecordView()
        Else
            PaintMap()
        End If
        tempreturn.SetFlag(True)
        Return tempreturn
    End Function
End Class
