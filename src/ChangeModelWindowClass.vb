''' <summary>
''' Lower panel "Change Model": the troop lines of the selected unit that have a type to upgrade
''' to (UpgradeToo), a quantity and an Upgrade button that swaps that many troops to the new type
''' through ProcessingClass.DoUpgrade, paid in supply from the unit's HQ (the unit itself when it is
''' an HQ) as HandyFunctionsClass.CanUpgradeCost prices it. A refusal is shown on the panel.
''' </summary>
Public Class ChangeModelWindowClass
    Inherits PlainPanelWindowClass

    Private SFListId, QtyId, UpgradeId As Integer
    Private Lines As ListClass
    Private Qty As Integer = 1
    Private Msg As String = ""

    Public Sub New(ByRef tgame As GameClass, ByVal screenbitmap As Bitmap, ByVal sx As Integer, ByVal sy As Integer)
        MyBase.New(tgame, "Change Model", screenbitmap, sx, sy)
        Lines = MakeLines()
        SFListId = AddSubPart(New ListSubPartClass(Lines, 6, 450, 0, game, False, "", False, True, 0, True, 120, False, BackBitmap, 300, 45), 300, 45, 450, 112, 0)
        SubPartList(SubpartNr(SFListId)).Descript = "Troops that can change model"
        QtyId = AddSubPart(New NumberSliderSubPartClass2(game, "Quantity: ", "", 220, 1, 100, 1, False, 1, BackBitmap, 770, 45), 770, 45, 220, 40, 0)
        SubPartList(SubpartNr(QtyId)).Descript = "How many troops"
        UpgradeId = AddSubPart(New TextButtonPartClass("Upgrade", 100, "Upgrade that many troops to the new model", BackBitmap, 770, 95, False, False, 25), 770, 95, 100, 25, 1)
    End Sub

    ''' <summary>The unit's subformations whose type upgrades to another, with the new type.</summary>
    Private Function MakeLines() As ListClass
        Dim rows As New ListClass
        Dim u As Integer = game.EditObj.UnitSelected
        If u < 0 Then Return rows
        If game.Data.UnitObj(u).Regime <> game.Data.Turn Then Return rows
        For i As Integer = 0 To game.Data.UnitObj(u).SFCount
            Dim sf As Integer = game.Data.UnitObj(u).SFList(i)
            Dim too As Integer = game.Data.SFTypeObj(game.Data.SFObj(sf).Type).UpgradeToo
            If too > -1 Then rows.add(Trim(Str(game.Data.SFObj(sf).Qty)) & " " & game.Data.SFTypeObj(game.Data.SFObj(sf).Type).Name, sf, "to " & game.Data.SFTypeObj(too).Name)
        Next
        Return rows
    End Function

    Public Overrides Sub DoRefresh()
        If UpgradeId > 0 Then
            Lines = MakeLines()
            SubPartList(SubpartNr(SFListId)).Refresh(Lines, 0)
        End If
        MyBase.DoRefresh()
    End Sub

    Protected Overrides Sub DrawLines(ByVal g As Graphics, ByRef ty As Integer)
        DrawSelectedUnit(g, ty)
        Dim u As Integer = game.EditObj.UnitSelected
        If u > -1 Then
            Dim hq As Integer = game.Data.UnitObj(u).HQ
            If game.Data.UnitObj(u).IsHQ Then hq = u
            If hq > -1 Then DrawLine(g, "HQ supply: " & Trim(Str(game.Data.UnitObj(hq).Supply)), ty)
            If Lines IsNot Nothing AndAlso Lines.ListCount > -1 Then DrawLine(g, "Cost: " & Trim(Str(game.HandyFunctionsObj.CanUpgradeCost(Lines.ListData(0), u, 1))) & " supply a troop", ty)
        End If
        If Len(Msg) > 0 Then DrawMod.DrawTextColoured(g, Msg, New Font("Arial", 13, FontStyle.Regular, GraphicsUnit.Pixel), 770, 130, Color.White)
    End Sub

    ''' <summary>
    ''' The quantity follows the slider; Upgrade changes up to that many troops of the picked line
    ''' when their new type is researched and the HQ holds the supply.
    ''' </summary>
    Public Overrides Function HandleMouseClick(ByVal x As Integer, ByVal y As Integer, ByVal b As Integer) As WindowReturnClass
        Dim part As Integer = ClickedPart(x, y)
        If part = QtyId Then
            Dim n As Integer = SubpartNr(QtyId)
            Qty = SubPartList(n).Click(x - SubPartX(n), y - SubPartY(n), b)
            SubPartFlag(n) = True
            Dim r As New WindowReturnClass
            r.SetFlag(True)
            Return r
        End If
        Dim tempreturn As WindowReturnClass = MyBase.HandleMouseClick(x, y, b)
        If tempreturn.Counter > -1 Or part <> UpgradeId Then Return tempreturn
        Dim u As Integer = game.EditObj.UnitSelected
        If Lines.ListCount < 0 Then
            Msg = "No troops of the selected unit can change model."
        Else
            Dim sf As Integer = SubPartList(SubpartNr(SFListId)).GetSelect()
            Dim q As Integer = Math.Min(Qty, game.Data.SFObj(sf).Qty)
            Dim hq As Integer = game.Data.UnitObj(u).HQ
            If game.Data.UnitObj(u).IsHQ Then hq = u
            If Not game.HandyFunctionsObj.CanUpgrade(sf, u, True) Then
                Msg = "The new model is not researched."
            ElseIf hq < 0 Then
                Msg = "The unit has no HQ to pay."
            ElseIf game.Data.UnitObj(hq).Supply < game.HandyFunctionsObj.CanUpgradeCost(sf, u, q) Then
                Msg = "Not enough supply in the HQ."
            Else
                Dim tname As String = game.Data.SFTypeObj(game.Data.SFTypeObj(game.Data.SFObj(sf).Type).UpgradeToo).Name
                Dim r As OrderResult = game.ProcessingObj.DoUpgrade(u, sf, q, hq)
                If r.OK Then Msg = Trim(Str(q)) & " upgraded to " & tname & "." Else Msg = r.ErrorString
                tempreturn.AddCommand(4, 12)
                tempreturn.AddCommand(4, 44)
            End If
        End If
        DoRefresh()
        tempreturn.SetFlag(True)
        Return tempreturn
    End Function
End Class
