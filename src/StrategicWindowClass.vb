''' <summary>
''' Lower panel "Strategic Transfer": the unit of a strategic transfer order (35, EditObj.OrderUnit),
''' its HQ that carries it (OrderTarget) with the HQ's land transport capacity, the target hex
''' picked on the map (TargetX, TargetY) and what the move costs there, and a Transfer button that
''' moves the unit through ProcessingClass.DoStrategicTransfer when the HQ can carry it. Close puts
''' the unit panel back in its place.
''' </summary>
Public Class StrategicWindowClass
    Inherits PlainPanelWindowClass

    Private TransferId As Integer
    Private Message As String = ""

    Public Sub New(ByRef tgame As GameClass, ByVal screenbitmap As Bitmap, ByVal sx As Integer, ByVal sy As Integer)
        MyBase.New(tgame, "Strategic Transfer", screenbitmap, sx, sy)
        TransferId = AddSubPart(New TextButtonPartClass("Transfer", 120, "Move the unit to the target hex", OwnBitmap, 730, 130), 730, 130, 120, 35, 1)
    End Sub

    ''' <summary>
    ''' True while a strategic transfer order with its target hex is pending.
    ''' </summary>
    Private Function Pending() As Boolean
        Return game.EditObj.OrderType = 35 And game.EditObj.TargetX > -1
    End Function

    ''' <summary>
    ''' The capacity the move takes from the HQ, as DoStrategicTransfer charges it: the cost the
    ''' order's prediction left at the target, in the old style (RuleVar 350 at 0) plus that at the
    ''' unit's hex, plus RuleVar(351), times the unit's weight.
    ''' </summary>
    Private Function Cost() As Integer
        Dim c As Integer = game.EditObj.TempValue(game.EditObj.TargetMap).Value(game.EditObj.TargetX, game.EditObj.TargetY)
        With game.Data.UnitObj(game.EditObj.OrderUnit)
            If game.Data.RuleVar(350) = 0 Then c += game.EditObj.TempValue(.Map).Value(.X, .Y)
        End With
        c = CInt(c + game.Data.RuleVar(351))
        Return CInt(Int(c * game.HandyFunctionsObj.GetUnitWeight(game.EditObj.OrderUnit, True)))
    End Function

    Protected Overrides Sub DrawLines(ByVal g As Graphics, ByRef ty As Integer)
        If Not Pending() Then
            DrawLine(g, "Give a unit the Strategic order and click its target hex on the map.", ty)
        Else
            DrawLine(g, "Unit: " & game.Data.UnitObj(game.EditObj.OrderUnit).Name, ty)
            DrawLine(g, "HQ: " & game.Data.UnitObj(game.EditObj.OrderTarget).Name & ", land transport capacity " & Trim(Str(game.Data.UnitObj(game.EditObj.OrderTarget).LandCap)), ty)
            DrawLine(g, "Target: hex " & Trim(Str(game.EditObj.TargetX)) & "," & Trim(Str(game.EditObj.TargetY)) & ", cost " & Trim(Str(Cost())), ty)
        End If
        DrawLine(g, Message, ty)
    End Sub

    ''' <summary>
    ''' Transfer moves the unit when its HQ has the capacity for the cost, ends the order, and
    ''' gives the lower slot back to the unit panel (1, 5 then 2, 20) with the map (4, 12) and the
    ''' order bar (4, 44) refreshed; otherwise the panel says why.
    ''' </summary>
    Public Overrides Function HandleMouseClick(ByVal x As Integer, ByVal y As Integer, ByVal b As Integer) As WindowReturnClass
        If ClickedPart(x, y) <> TransferId Then Return MyBase.HandleMouseClick(x, y, b)
        Dim tempreturn As New WindowReturnClass
        If Not Pending() Then
            Message = "There is no target hex."
        ElseIf Cost() > game.Data.UnitObj(game.EditObj.OrderTarget).LandCap Then
            Message = "The HQ can't carry the unit there: it needs " & Trim(Str(Cost())) & " capacity."
        Else
            game.ProcessingObj.DoStrategicTransfer(game.EditObj.OrderTarget, game.EditObj.OrderUnit, 0, game.EditObj.TargetX, game.EditObj.TargetY, game.EditObj.TargetMap)
            game.EditObj.FeedBackString = game.Data.UnitObj(game.EditObj.OrderUnit).Name & " is moved to hex " & Trim(Str(game.EditObj.TargetX)) & "," & Trim(Str(game.EditObj.TargetY)) & "."
            game.SelectX = game.EditObj.TargetX
            game.SelectY = game.EditObj.TargetY
            OrderWindowClass.ClearOrder(game)
            tempreturn.AddCommand(1, 5)
            tempreturn.AddCommand(2, 20)
            tempreturn.AddCommand(4, 12)
            tempreturn.AddCommand(4, 44)
            tempreturn.AddCommand(4, 29)
        End If
        DoRefresh()
        tempreturn.SetFlag(True)
        Return tempreturn
    End Function
End Class
