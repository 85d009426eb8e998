''' <summary>
''' Lower panel "Transfer": the troop lines and the supply of the unit giving (EditObj.OrderUnit of
''' a transfer order, 9) in a list, the quantity to give on a slider and a Transfer button that
''' hands them to the receiving unit picked on the map (EditObj.OrderTarget) through
''' ProcessingClass.DoTransfer. Close puts the unit panel back in its place.
''' </summary>
Public Class TransferWindowClass
    Inherits PlainPanelWindowClass

    ''' <summary>Giving and receiving unit, -1 when no transfer order was pending.</summary>
    Private Giver As Integer = -1
    Private Receiver As Integer = -1
    ''' <summary>The line picked in the list: a sub-formation number, -2 for supply, -1 none.</summary>
    Private Line As Integer = -1
    Private Qty As Integer
    Private Message As String = ""
    Private ListId, SliderId, TransferId As Integer

    Public Sub New(ByRef tgame As GameClass, ByVal screenbitmap As Bitmap, ByVal sx As Integer, ByVal sy As Integer)
        MyBase.New(tgame, "Transfer", screenbitmap, sx, sy)
        If game.EditObj.OrderType = 9 Then
            Giver = game.EditObj.OrderUnit
            Receiver = game.EditObj.OrderTarget
        End If
        ListId = AddSubPart(New ListSubPartClass(Lines(), 5, 300, -1, game, False, "Troops", True, True, 0, True, 60, True, OwnBitmap, 400, 30), 400, 30, 300, 128, 0)
        TransferId = AddSubPart(New TextButtonPartClass("Transfer", 120, "Give the quantity of the picked line to the receiving unit", OwnBitmap, 730, 130), 730, 130, 120, 35, 1)
        NewSlider()
        DoRefresh()
    End Sub

    ''' <summary>
    ''' The giver's troop lines (type and quantity) and its supply, each with its line number.
    ''' </summary>
    Private Function Lines() As ListClass
        Dim l As New ListClass
        If Giver = -1 Then Return l
        With game.Data.UnitObj(Giver)
            For i As Integer = 0 To .SFCount
                l.add(game.Data.SFTypeObj(game.Data.SFObj(.SFList(i)).Type).Name, .SFList(i), Trim(Str(game.Data.SFObj(.SFList(i)).Qty)))
            Next
            l.add("Supply", -2, Trim(Str(.Supply)))
        End With
        Return l
    End Function

    ''' <summary>
    ''' How much of the picked line the giver holds.
    ''' </summary>
    Private Function Available() As Integer
        If Line = -2 Then Return game.Data.UnitObj(Giver).Supply
        If Line > -1 Then Return game.Data.SFObj(Line).Qty
        Return 0
    End Function

    ''' <summary>
    ''' A fresh quantity slider from 0 to what the picked line holds.
    ''' </summary>
    Private Sub NewSlider()
        If SliderId > 0 Then RemoveSubPart(SliderId)
        Qty = 0
        SliderId = AddSubPart(New NumberSliderSubPartClass2(game, "Quantity: ", "", 300, 0, Math.Max(1, Available()), 0, False, 1, OwnBitmap, 400, 158), 400, 158, 300, 40, 0)
    End Sub

    Protected Overrides Sub DrawLines(ByVal g As Graphics, ByRef ty As Integer)
        If Giver = -1 Then
            DrawLine(g, "Give a unit the Transfer order and click the receiving unit on the map.", ty)
            Exit Sub
        End If
        DrawLine(g, "From: " & game.Data.UnitObj(Giver).Name, ty)
        DrawLine(g, "To: " & game.Data.UnitObj(Receiver).Name, ty)
        DrawLine(g, Message, ty)
    End Sub

    ''' <summary>
    ''' A line picked in the list gets a new slider; the slider keeps the quantity; Transfer checks
    ''' that the line and quantity are there to give, calls DoTransfer and shows the lines again.
    ''' The map (4, 12), the order bar (4, 44) and this panel are refreshed after a transfer.
    ''' </summary>
    Public Overrides Function HandleMouseClick(ByVal x As Integer, ByVal y As Integer, ByVal b As Integer) As WindowReturnClass
        Dim tempreturn As New WindowReturnClass
        Dim id As Integer = ClickedPart(x, y)
        Dim nr As Integer = SubpartNr(id)
        If id = ListId Then
            Dim v As Integer = SubPartList(nr).Click(x - SubPartX(nr), y - SubPartY(nr), b)
            If v <> -1 Then
                Line = v
                NewSlider()
            End If
        ElseIf id = SliderId Then
            Qty = SubPartList(nr).Click(x - SubPartX(nr), y - SubPartY(nr), b)
            SubPartFlag(nr) = True
            tempreturn.SetFlag(True)
            Return tempreturn
        ElseIf id = TransferId Then
            If Giver = -1 Then
                Message = "There is no receiving unit."
            ElseIf Line = -1 Then
                Message = "Pick a line to transfer."
            ElseIf Qty < 1 Or Qty > Available() Then
                Message = "Nothing to transfer: the quantity must be 1 to " & Trim(Str(Available())) & "."
            Else
                Dim theater As Integer = 0
                If Line > -1 Then theater = game.Data.SFTypeObj(game.Data.SFObj(Line).Type).Theater
                game.ProcessingObj.DoTransfer(Giver, Receiver, theater, Line, Qty)
                Message = Trim(Str(Qty)) & " transferred to " & game.Data.UnitObj(Receiver).Name & "."
                Line = -1
                SubPartList(SubpartNr(ListId)).Refresh(Lines(), -1)
                NewSlider()
                OrderWindowClass.ClearOrder(game)
                tempreturn.AddCommand(4, 12)
                tempreturn.AddCommand(4, 44)
            End If
        Else
            Return MyBase.HandleMouseClick(x, y, b)
        End If
        DoRefresh()
        tempreturn.SetFlag(True)
        Return tempreturn
    End Function

    ''' <summary>
    ''' A drag on the slider ends: it keeps the quantity it settled on.
    ''' </summary>
    Public Overrides Function HandleMouseUp(ByVal x As Integer, ByVal y As Integer) As WindowReturnClass
        Dim nr As Integer = SubpartNr(SliderId)
        If nr > -1 AndAlso SubPartList(nr).Scroller Then
            Dim v As Integer = SubPartList(nr).HandleMouseUp(x - SubPartX(nr), y - SubPartY(nr))
            If v > -1 Then Qty = v
        End If
        Return MyBase.HandleMouseUp(x, y)
    End Function
End Class
