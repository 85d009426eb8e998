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
    ''' The buttons now on the bar: their sub-part ids and what each does, an OrderType (1 move; 2,
    ''' 11, 12, 14 the attack types CombatClass takes) or one of the codes below.
    ''' </summary>
    Private OrderId() As Integer
    Private OrderCode() As Integer
    Private OrderCounter As Integer = -1
    Private Const DETAILS As Integer = -1
    Private Const CANCEL As Integer = -2
    Private Const ATTACK As Integer = -3

    Public Sub New(ByRef tgame As GameClass)
        MyBase.New(tgame, tgame.ScreenWidth, 23, -1, -1, True, 120)
        DoRefresh()
    End Sub

    ''' <summary>
    ''' Draws the bar afresh and puts up the buttons that fit the selected unit and the pending
    ''' order: with no order, Move and the attacks its troops can make, and Details; with an order,
    ''' Cancel, and Attack once a target and attackers are picked.
    ''' </summary>
    Public Overrides Sub DoRefresh()
        For i As Integer = 0 To OrderCounter
            RemoveSubPart(OrderId(i))
        Next
        OrderCounter = -1
        NewBackGroundAndClearAll(OwnBitmap.Width, OwnBitmap.Height)
        Dim g As Graphics = Graphics.FromImage(OwnBitmap)
        Dim f As New Font("Arial", 13, FontStyle.Bold, GraphicsUnit.Pixel)
        If game.Data.Turn > -1 And game.Data.Turn <= game.Data.RegimeCounter Then
            DrawMod.DrawTextColoured(g, game.Data.RegimeObj(game.Data.Turn).Name & "   Round " & Trim(Str(game.Data.Round)), f, 10, 4, Color.White)
        End If
        Dim unr As Integer = game.EditObj.UnitSelected
        If unr > -1 And unr <= game.Data.UnitCounter Then
            DrawMod.DrawTextColoured(g, "Selected: " & game.Data.UnitObj(unr).Name, f, 220, 4, Color.White)
        End If
        Dim x As Integer = 440
        With game.HandyFunctionsObj
            If game.EditObj.OrderType = 0 Then
                If unr > -1 And unr <= game.Data.UnitCounter And game.Data.Round > 0 AndAlso game.Data.UnitObj(unr).Regime = game.Data.Turn Then
                    AddOrder(g, x, 1, game.ICONAP1, "Move")
                    If .HasUnitlandSF(unr) Then AddOrder(g, x, 2, game.ATTACK0, "Land attack")
                    If .GetMaxArtRange(unr, 0) > 0 Then AddOrder(g, x, 11, game.ATTACKART, "Artillery")
                    If .HasUnitNavySF(unr) Then AddOrder(g, x, 12, game.ATTACKAMPH, "Naval attack")
                    If .HasUnitAirSF(unr) Then AddOrder(g, x, 14, game.ATTACKAIR, "Air strike")
                    AddOrder(g, x, DETAILS, game.ICONIN1, "Details")
                End If
            Else
                If game.EditObj.TargetX > -1 And game.EditObj.TempUnitList.counter > -1 Then AddOrder(g, x, ATTACK, game.ATTACK1, "Attack")
                AddOrder(g, x, CANCEL, game.ICONEN1, "Cancel")
            End If
        End With
        g.Dispose()
    End Sub

    ''' <summary>
    ''' Adds the button of order code with sprite icon and its name at x, and moves x on.
    ''' </summary>
    Private Sub AddOrder(ByVal g As Graphics, ByRef x As Integer, ByVal code As Integer, ByVal icon As Integer, ByVal name As String)
        OrderCounter += 1
        ReDim Preserve OrderId(OrderCounter)
        ReDim Preserve OrderCode(OrderCounter)
        OrderCode(OrderCounter) = code
        OrderId(OrderCounter) = AddSubPart(New BradatroButtonPartClass(icon, 0, name, OwnBitmap, x, 1, 0, 20), x, 1, 20, 20, 1)
        DrawMod.DrawTextColoured(g, name, New Font("Arial", 11, FontStyle.Regular, GraphicsUnit.Pixel), x + 23, 5, Color.White)
        x += 30 + CInt(g.MeasureString(name, New Font("Arial", 11, FontStyle.Regular, GraphicsUnit.Pixel)).Width)
    End Sub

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
    ''' An order button: Move predicts the unit's reach (its hexes and attack marks show on the
    ''' map), an attack starts an empty attacker list for the map to fill, Details shows the bottom
    ''' bar's details tab, Cancel drops the order, and Attack fights the battle as the AI does and
    ''' goes to the combat screen (5). The map (4, 12), this bar (4, 44) and the bottom bar (4, 20)
    ''' are refreshed.
    ''' </summary>
    Public Overrides Function HandleMouseClick(ByVal x As Integer, ByVal y As Integer, ByVal b As Integer) As WindowReturnClass
        Dim tempreturn As New WindowReturnClass
        Dim i, code, unr As Integer
        For i = 0 To SubPartCounter
            If x > SubPartX(i) And x < SubPartX(i) + SubPartW(i) And y > SubPartY(i) And y < SubPartY(i) + SubPartH(i) Then
                code = OrderCode(Array.IndexOf(OrderId, SubPartID(i)))
                unr = game.EditObj.UnitSelected
                game.EditObj.FeedBackString = ""
                Select Case code
                    Case DETAILS
                        game.EditObj.SetViewMode = 1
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
                    Case Else
                        ClearOrder(game)
                        game.EditObj.OrderType = code
                        game.EditObj.OrderUnit = unr
                        If code = 1 Then
                            With game.Data.UnitObj(unr)
                                game.HandyFunctionsObj.MakeMovePrediction(unr, .X, .Y, .Map, True, False, False, False, False, 0, False, True, False, False, False, False, False, -1)
                            End With
                        End If
                End Select
                tempreturn.AddCommand(4, 12)
                tempreturn.AddCommand(4, 44)
                tempreturn.AddCommand(4, 20)
                tempreturn.SetFlag(True)
                Return tempreturn
            End If
        Next
        Return tempreturn
    End Function
End Class
