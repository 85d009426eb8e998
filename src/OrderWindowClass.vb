''' <summary>
''' The order bar between the map and the bottom bar: the regime whose turn it is, the round and
''' the selected unit, and a square button (BradatroButtonPartClass, the order's name as its
''' tooltip and beside it) for each order the selected own unit can give. An order button sets
''' EditObj.OrderType and OrderUnit; the map (MapWindowClass) carries the order out on the next
''' click. The screen refreshes the bar on a type 4, data 44 command.
''' </summary>
Public Class OrderWindowClass
    Inherits WindowClass

    ''' <summary>
    ''' The buttons now on the bar: their sub-part ids and what each does, an OrderType that picks
    ''' its target on the map (1 move; 2, 11, 12, 14 the attack types CombatClass takes; 9 transfer
    ''' to a unit; 35 strategic transfer, 19 paradrop, 33 unload, 48 road and 49 bridge blowing to a
    ''' hex; 3 a new HQ) or one of the codes below for orders carried out at once.
    ''' </summary>
    Private OrderId() As Integer
    Private OrderCode() As Integer
    Private OrderCounter As Integer = -1
    Private Const DETAILS As Integer = -1
    Private Const CANCEL As Integer = -2
    Private Const ATTACK As Integer = -3
    Private Const LOAD As Integer = -4
    Private Const MAKEHQ As Integer = -5
    Private Const DISBAND As Integer = -6
    Private Const DISBANDUNIT As Integer = -7
    Private Const BLOWLOC As Integer = -8
    Private Const REPAIRLOC As Integer = -9
    Private Labels As Boolean
    ''' <summary>
    ''' Selected unit and order type the bar was last drawn for.
    ''' </summary>
    Private DrawnUnit, DrawnOrder As Integer

    Public Sub New(ByRef tgame As GameClass)
        MyBase.New(tgame, tgame.ScreenWidth, 23, -1, -1, True, 120)
        DoRefresh()
    End Sub

    ''' <summary>
    ''' Draws the bar afresh and puts up the buttons that fit the selected unit and the pending
    ''' order: with no order, those the unit can give, and Details; with an order, Cancel, and
    ''' Attack once a target and attackers are picked. The names stand beside the buttons while
    ''' they all fit.
    ''' </summary>
    Public Overrides Sub DoRefresh()
        Dim unr As Integer = game.EditObj.UnitSelected
        DrawnUnit = unr
        DrawnOrder = game.EditObj.OrderType
        Dim f As New Font("Arial", 13, FontStyle.Bold, GraphicsUnit.Pixel)
        Labels = True
        Do
            For i As Integer = 0 To OrderCounter
                RemoveSubPart(OrderId(i))
            Next
            OrderCounter = -1
            NewBackGroundAndClearAll(OwnBitmap.Width, OwnBitmap.Height)
            Dim g As Graphics = Graphics.FromImage(OwnBitmap)
            If game.Data.Turn > -1 And game.Data.Turn <= game.Data.RegimeCounter Then
                DrawMod.DrawTextColoured(g, game.Data.RegimeObj(game.Data.Turn).Name & "   Round " & Trim(Str(game.Data.Round)), f, 10, 4, Color.White)
            End If
            If unr > -1 And unr <= game.Data.UnitCounter Then
                DrawMod.DrawTextColoured(g, "Selected: " & game.Data.UnitObj(unr).Name, f, 200, 4, Color.White)
            End If
            Dim x As Integer = AddOrders(g, unr)
            g.Dispose()
            If x <= OwnBitmap.Width Or Not Labels Then Exit Do
            Labels = False
        Loop
    End Sub

    ''' <summary>
    ''' A tick draws the bar again when another unit was selected, or the order changed, where
    ''' the bar was not told (the bottom bar selects units without refreshing it).
    ''' </summary>
    Public Overrides Function HandleTimer() As WindowReturnClass
        Dim tempreturn As New WindowReturnClass
        If DrawnUnit <> game.EditObj.UnitSelected Or DrawnOrder <> game.EditObj.OrderType Then
            DoRefresh()
            tempreturn.SetFlag(True)
        End If
        Return tempreturn
    End Function

    ''' <summary>
    ''' Puts up the buttons (see DoRefresh) from x 400 on and returns where they end.
    ''' </summary>
    Private Function AddOrders(ByVal g As Graphics, ByVal unr As Integer) As Integer
        Dim x As Integer = 400
        If game.EditObj.OrderType <> 0 Then
            If game.EditObj.TargetX > -1 And game.EditObj.TempUnitList.counter > -1 Then AddOrder(g, x, ATTACK, game.ATTACK1, "Attack")
            AddOrder(g, x, CANCEL, game.ICONEN1, "Cancel")
            Return x
        End If
        If unr < 0 Or unr > game.Data.UnitCounter Or game.Data.Round < 1 Then Return x
        If game.Data.UnitObj(unr).Regime <> game.Data.Turn Or game.Data.UnitObj(unr).X < 0 Then Return x
        With game.HandyFunctionsObj
            Dim u As UnitClass = game.Data.UnitObj(unr)
            AddOrder(g, x, 1, game.ICONAP1, "Move")
            If .HasUnitlandSF(unr) Then AddOrder(g, x, 2, game.ATTACK0, "Land attack")
            If .GetMaxArtRange(unr, 0) > 0 Then AddOrder(g, x, 11, game.ATTACKART, "Artillery")
            If .HasUnitNavySF(unr) Then AddOrder(g, x, 12, game.ATTACKAMPH, "Naval attack")
            If .HasUnitAirSF(unr) Then AddOrder(g, x, 14, game.ATTACKAIR, "Air strike")
            If u.SFCount > -1 Or u.Supply > 0 Then AddOrder(g, x, 9, game.ICONSU1, "Transfer")
            If u.HQ > -1 Then AddOrder(g, x, 35, game.ICONMO1, "Strategic")
            If Transport(unr, 0) > -1 Then AddOrder(g, x, LOAD, game.ICONIN1, "Load")
            If u.PassengerCounter > -1 Then AddOrder(g, x, 33, game.ICONIN1, "Unload")
            If .HasUnitlandSF(unr) And Transport(unr, 2) > -1 Then AddOrder(g, x, 19, game.ATTACKPARADROP, "Paradrop")
            AddOrder(g, x, 3, game.ICONRD1, "Set HQ")
            If Not u.IsHQ Then AddOrder(g, x, MAKEHQ, game.ICONRD2, "Make HQ")
            If u.SFCount > -1 Then AddOrder(g, x, DISBAND, game.ICONEN2, "Disband troops")
            AddOrder(g, x, DISBANDUNIT, game.ICONEN2, "Disband unit")
            If .GetUnitEP(unr) > 0 Then AddOrder(g, x, 48, game.ICONEX1, "Road")
            If .GetBlowBridgePts(unr) > 0 And .HasHexBridge(u.X, u.Y, u.Map) Then AddOrder(g, x, 49, game.ICONEX2, "Blow bridge")
            Dim loc As Integer = game.Data.MapObj(u.Map).HexObj(u.X, u.Y).Location
            If loc > -1 Then
                If .GetBlowBridgePts(unr) > 0 Then AddOrder(g, x, BLOWLOC, game.ICONEX2, "Blow location")
                If .GetUnitEP(unr) > 0 And game.Data.LocObj(loc).StructuralPts < game.Data.LocTypeObj(game.Data.LocObj(loc).Type).StructuralPts Then AddOrder(g, x, REPAIRLOC, game.ICONEX1, "Repair location")
            End If
        End With
        AddOrder(g, x, DETAILS, game.ICONIN1, "Details")
        Return x
    End Function

    ''' <summary>
    ''' Adds the button of order code with sprite icon and its name at x, and moves x on.
    ''' </summary>
    Private Sub AddOrder(ByVal g As Graphics, ByRef x As Integer, ByVal code As Integer, ByVal icon As Integer, ByVal name As String)
        OrderCounter += 1
        ReDim Preserve OrderId(OrderCounter)
        ReDim Preserve OrderCode(OrderCounter)
        OrderCode(OrderCounter) = code
        OrderId(OrderCounter) = AddSubPart(New BradatroButtonPartClass(icon, 0, name, OwnBitmap, x, 1, 0, 20), x, 1, 20, 20, 1)
        x += 24
        If Labels Then
            Dim f As New Font("Arial", 11, FontStyle.Regular, GraphicsUnit.Pixel)
            DrawMod.DrawTextColoured(g, name, f, x - 1, 5, Color.White)
            x += 6 + CInt(g.MeasureString(name, f).Width)
        End If
    End Sub

    ''' <summary>
    ''' Another own unit on unit unr's hex that can carry it: troops of theater 0 to 2 (only air
    ''' for theater 2) with carry capacity left for unr's weight. -1 when there is none.
    ''' </summary>
    Public Shared Function Transport(ByVal game As GameClass, ByVal unr As Integer, ByVal mintheater As Integer) As Integer
        Dim i, t, th As Integer
        With game.Data.UnitObj(unr)
            For i = 0 To game.Data.MapObj(.Map).HexObj(.X, .Y).UnitCounter
                t = game.Data.MapObj(.Map).HexObj(.X, .Y).UnitList(i)
                If t <> unr And game.Data.UnitObj(t).Regime = .Regime Then
                    For th = mintheater To 2
                        If game.HandyFunctionsObj.GetCarryCapPts(t, th) > 0 And game.HandyFunctionsObj.GetUnitCarryCap(t, th, True) >= game.HandyFunctionsObj.GetUnitWeight(unr, True) Then Return t
                    Next
                End If
            Next
        End With
        Return -1
    End Function

    Private Function Transport(ByVal unr As Integer, ByVal mintheater As Integer) As Integer
        Return Transport(game, unr, mintheater)
    End Function

    ''' <summary>
    ''' Drops the pending order: no order type, unit, target or attackers.
    ''' </summary>
    Public Shared Sub ClearOrder(ByVal game As GameClass)
        game.EditObj.OrderType = 0
        game.EditObj.OrderUnit = -1
        game.EditObj.OrderTarget = -1
        game.EditObj.TargetX = -1
        game.EditObj.TargetY = -1
        game.EditObj.TempUnitList = New UnitList
    End Sub

    ''' <summary>
    ''' An order button. Move predicts the unit's reach (its hexes and attack marks show on the
    ''' map), an attack starts an empty attacker list for the map to fill, and the other orders
    ''' that pick their target on the map mark the hexes they may pick: the strategic transfer the
    ''' hexes its HQ reaches, the paradrop those its aircraft reach, unloading the unit's hex and
    ''' neighbours, roads the neighbours the unit may build to (InfraHexHighlight), bridge blowing
    ''' the neighbours across a bridge. Details shows the bottom bar's details tab, or the usual
    ''' tabs again when it shows, Cancel drops the order, Attack fights the battle as the AI does and goes
    ''' to the combat screen (5), and loading, making an HQ, disbanding and blowing or repairing the
    ''' location are carried out at once through their ProcessingClass routines, their answer going
    ''' to EditObj.FeedBackString. The map (4, 12), this bar (4, 44), the bottom bar (4, 20) and the
    ''' info bar (4, 29) are refreshed.
    ''' </summary>
    Public Overrides Function HandleMouseClick(ByVal x As Integer, ByVal y As Integer, ByVal b As Integer) As WindowReturnClass
        Dim tempreturn As New WindowReturnClass
        Dim i, code, unr, d As Integer
        Dim c As Coordinate
        For i = 0 To SubPartCounter
            If x > SubPartX(i) And x < SubPartX(i) + SubPartW(i) And y > SubPartY(i) And y < SubPartY(i) + SubPartH(i) Then
                code = OrderCode(Array.IndexOf(OrderId, SubPartID(i)))
                unr = game.EditObj.UnitSelected
                game.EditObj.FeedBackString = ""
                Select Case code
                    Case DETAILS
                        ' Details again gives the bottom bar its usual tabs back, as when it is built.
                        If game.EditObj.SetViewMode = 1 Then
                            game.EditObj.SetViewMode = 0
                            game.EditObj.SetViewMode3 = False
                        Else
                            game.EditObj.SetViewMode = 1
                        End If
                    Case CANCEL
                        ClearOrder(game)
                    Case ATTACK
                        Dim target As New Coordinate
                        target.x = game.EditObj.TargetX
                        target.y = game.EditObj.TargetY
                        target.map = game.EditObj.MapSelected
                        target.onmap = True
                        game.TempCombat = New CombatClass(game)
                        game.TempCombat.Init(target, 1, game.EditObj.TempUnitList, game.EditObj.OrderType)
                        game.TempCombat.DoBattle()
                        game.TempCombat.EndBattle()
                        ClearOrder(game)
                        tempreturn.AddCommand(3, 5)
                        Return tempreturn
                    Case LOAD
                        Dim t As Integer = Transport(unr, 0)
                        game.ProcessingObj.LoadUnit(unr, t)
                        game.EditObj.FeedBackString = game.Data.UnitObj(unr).Name & " is aboard " & game.Data.UnitObj(t).Name & "."
                        game.EditObj.UnitSelected = t
                    Case MAKEHQ
                        game.ProcessingObj.DoMakeHQ(unr)
                        game.EditObj.FeedBackString = game.Data.UnitObj(unr).Name & " is an HQ now."
                    Case DISBAND
                        If game.EditObj.SFSelected > -1 And game.EditObj.SFSelected <= game.Data.UnitObj(unr).SFCount Then
                            game.EditObj.FeedBackString = game.ProcessingObj.DoDisband(unr, game.Data.UnitObj(unr).SFList(game.EditObj.SFSelected)).ErrorString
                            game.EditObj.SFSelected = -1
                        Else
                            game.EditObj.FeedBackString = "Pick the troops to disband in the bottom bar first."
                        End If
                    Case DISBANDUNIT
                        game.ProcessingObj.DoDisbandUnit(unr)
                        game.EditObj.UnitSelected = -1
                    Case BLOWLOC
                        With game.Data.UnitObj(unr)
                            game.ProcessingObj.BlowLocation(unr, .X, .Y, .Map)
                        End With
                    Case REPAIRLOC
                        With game.Data.UnitObj(unr)
                            game.ProcessingObj.RepairLocation(unr, .X, .Y, .Map)
                        End With
                    Case Else
                        ClearOrder(game)
                        game.EditObj.OrderType = code
                        game.EditObj.OrderUnit = unr
                        With game.Data.UnitObj(unr)
                            Select Case code
                                Case 1
                                    game.HandyFunctionsObj.MakeMovePrediction(unr, .X, .Y, .Map, True, False, False, False, False, 0, False, True, False, False, False, False, False, -1)
                                Case 35
                                    game.EditObj.OrderTarget = .HQ
                                    ' From where DoStrategicTransfer predicts: the HQ in its old style (RuleVar 350 at 0), else the unit.
                                    Dim origin As UnitClass = game.Data.UnitObj(If(game.Data.RuleVar(350) = 0, .HQ, unr))
                                    game.HandyFunctionsObj.MakeMovePrediction2(.Regime, game.Data.RuleVar(0), 0, game.Data.RuleVar(78), origin.X, origin.Y, origin.Map, True, True, False, True, False, False, False, False, False, False, False, 0, False, False, False, False, -1, -1, -1, -1, 0, 9999, -1, 0)
                                Case 19
                                    game.EditObj.OrderTarget = Transport(unr, 2)
                                    With game.Data.UnitObj(game.EditObj.OrderTarget)
                                        game.HandyFunctionsObj.MakeMovePrediction(game.EditObj.OrderTarget, .X, .Y, .Map, False, False, True, True, False, 0, False, False, False, False, False, False, False, -1)
                                    End With
                                Case 48
                                    game.HandyFunctionsObj.InfraHexHighlight(.X, .Y, .Map, unr)
                                Case 33, 49
                                    game.HandyFunctionsObj.RedimTempValue(99999)
                                    If code = 33 Then game.EditObj.TempValue(.Map).Value(.X, .Y) = 0
                                    For d = 1 To 6
                                        c = game.HandyFunctionsObj.HexNeighbourSameMap(.X, .Y, .Map, d)
                                        If c.onmap And (code <> 49 OrElse game.Data.MapObj(.Map).HexObj(.X, .Y).Bridge(d - 1)) Then game.EditObj.TempValue(c.map).Value(c.x, c.y) = 0
                                    Next
                            End Select
                        End With
                End Select
                tempreturn.AddCommand(4, 12)
                tempreturn.AddCommand(4, 44)
                tempreturn.AddCommand(4, 20)
                tempreturn.AddCommand(4, 29)
                tempreturn.SetFlag(True)
                Return tempreturn
            End If
        Next
        Return tempreturn
    End Function
End Class
