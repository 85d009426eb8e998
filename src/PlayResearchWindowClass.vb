''' <summary>
''' Research, 1024 by 768 over the middle of the screen: the research points of the regime whose
''' turn it is and every research field with its cost and whether the regime has it, a list to pick
''' one and a Buy button that calls ProcessingClass.BuyResearch. A refusal is shown on the panel.
''' The play screen gives clicks to the map, menu and order bar first, which lie over all but the
''' panel's lowest 90 pixels, so the list, Buy and the panel's Close sit there; the fields are
''' also drawn above them.
''' </summary>
Public Class PlayResearchWindowClass
    Inherits PlainPanelWindowClass

    Private FieldListId, BuyId As Integer
    Private Fields As ListClass
    Private Msg As String = ""

    Public Sub New(ByRef tgame As GameClass)
        MyBase.New(tgame, "Research", Nothing, -1, -1, 1024, 768, 200, True)
        Fields = MakeFields()
        FieldListId = AddSubPart(New ListSubPartClass(Fields, 4, 600, 0, game, False, "", False, True, 0, True, 200, False, BackBitmap, 20, 680), 20, 680, 600, 80, 0)
        SubPartList(SubpartNr(FieldListId)).Descript = "Research fields"
        BuyId = AddSubPart(New TextButtonPartClass("Buy", 120, "Buy the chosen research field", BackBitmap, 650, 680, False, False, 25), 650, 680, 120, 25, 1)
        RemoveSubPart(CloseId)
        CloseId = AddSubPart(New TextButtonPartClass("Close", 120, "Close this panel", BackBitmap, 650, 715, False, False, 25), 650, 715, 120, 25, 1)
    End Sub

    ''' <summary>The regime's people, whose group prices research (0 when it has none).</summary>
    Private Function People() As Integer
        Return Math.Max(0, game.Data.RegimeObj(game.Data.Turn).People)
    End Function

    ''' <summary>Every field with its price, as BuyResearch works it out, and whether it is had.</summary>
    Private Function MakeFields() As ListClass
        Dim rows As New ListClass
        Dim reg As Integer = game.Data.Turn
        For i As Integer = 0 To game.Data.ResearchCounter
            Dim cost As Integer = Int(game.Data.ResearchObj(i).PointCost(game.Data.PeopleObj(People()).PeopleGroup) * game.Data.ResCostMod)
            Dim s As String = Trim(Str(cost)) & If(game.Data.ResearchObj(i).CostType = -1, " PP", " " & game.Data.RegimeSlotName(game.Data.ResearchObj(i).CostType))
            If game.Data.RegimeObj(reg).ResField(i) Then s = "researched"
            rows.add(game.Data.ResearchObj(i).Name, i, s)
        Next
        Return rows
    End Function

    Public Overrides Sub DoRefresh()
        If BuyId > 0 Then
            Fields = MakeFields()
            SubPartList(SubpartNr(FieldListId)).Refresh(Fields, Math.Max(0, Math.Min(game.EditObj.TempProdList1, Fields.ListCount)))
        End If
        MyBase.DoRefresh()
    End Sub

    ''' <summary>
    ''' The points, then the fields in two columns of up to 38 lines, white when researched; fields
    ''' that do not fit are left out.
    ''' </summary>
    Protected Overrides Sub DrawLines(ByVal g As Graphics, ByRef ty As Integer)
        Dim f As New Font("Arial", 13, FontStyle.Regular, GraphicsUnit.Pixel)
        Dim reg As Integer = game.Data.Turn
        DrawLine(g, "Research points: " & Trim(Str(game.Data.RegimeObj(reg).ResPts)), ty)
        For i As Integer = 0 To Math.Min(game.Data.ResearchCounter, 75)
            Dim col As Color = Color.Gray
            If game.Data.RegimeObj(reg).ResField(i) Then col = Color.White
            DrawMod.DrawTextColoured(g, game.Data.ResearchObj(i).Name, f, 20 + (i \ 38) * 500, 70 + (i Mod 38) * 16, col)
        Next
        If Len(Msg) > 0 Then DrawMod.DrawTextColoured(g, Msg, f, 790, 685, Color.White)
    End Sub

    ''' <summary>
    ''' Buy buys the picked field unless the regime has it already or BuyResearch refuses.
    ''' </summary>
    Public Overrides Function HandleMouseClick(ByVal x As Integer, ByVal y As Integer, ByVal b As Integer) As WindowReturnClass
        Dim tempreturn As WindowReturnClass = MyBase.HandleMouseClick(x, y, b)
        If tempreturn.Counter > -1 Or Fields.ListCount < 0 Then Return tempreturn
        Dim f As Integer = SubPartList(SubpartNr(FieldListId)).GetSelect()
        game.EditObj.TempProdList1 = f
        If ClickedPart(x, y) <> BuyId Then Return tempreturn
        If game.Data.RegimeObj(game.Data.Turn).ResField(f) Then
            Msg = "You have " & game.Data.ResearchObj(f).Name & " already."
        Else
            Dim r As OrderResult = game.ProcessingObj.BuyResearch(People(), game.Data.Turn, f)
            If r.OK Then Msg = game.Data.ResearchObj(f).Name & " researched." Else Msg = r.ErrorString
            If r.OK Then tempreturn.AddCommand(4, 44)
        End If
        DoRefresh()
        tempreturn.SetFlag(True)
        Return tempreturn
    End Function
End Class
