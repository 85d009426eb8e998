''' <summary>
''' Lower panel "Production": the four production lines of the own location on the selected hex,
''' each with its share and the prognosis of LocationProductionPrognosis, the items
''' HandyFunctionsClass.CanProduceItem allows there, and the regime's HQs, one of which receives
''' the output (SetProdHq). Set line puts the chosen item on the chosen line, Clear line stops it;
''' the set lines share the production evenly.
''' </summary>
Public Class ProdWindowClass
    Inherits PlainPanelWindowClass

    Private LineListId, ItemListId, HqListId, SetId, ClearId, HqId As Integer
    Private LineList, ItemList, HqList As ListClass
    Private Msg As String = ""

    ''' <summary>
    ''' tlist1 to tlist3 are the list positions PlayScreenClass keeps in EditObj (-1 for none): the
    ''' chosen line, item row and HQ row, kept there so the CameFrom 25 arrival opens on them.
    ''' </summary>
    Public Sub New(ByRef tgame As GameClass, ByVal screenbitmap As Bitmap, ByVal sx As Integer, ByVal sy As Integer, ByVal tlist1 As Integer, ByVal tlist2 As Integer, ByVal tlist3 As Integer)
        MyBase.New(tgame, "Production", screenbitmap, sx, sy)
        MakeLists()
        LineListId = AddSubPart(New ListSubPartClass(LineList, 3, 330, Math.Max(tlist1, 0), game, False, "", False, True, 0, True, 90, False, BackBitmap, 20, 65), 20, 65, 330, 64, 0)
        ItemListId = AddSubPart(New ListSubPartClass(ItemList, 6, 250, Math.Max(tlist2, 0), game, False, "", False, True, 0, True, 60, False, BackBitmap, 370, 65), 370, 65, 250, 112, 0)
        HqListId = AddSubPart(New ListSubPartClass(HqList, 6, 200, Math.Max(tlist3, 0), game, False, "", False, True, 0, False, 50, False, BackBitmap, 640, 65), 640, 65, 200, 112, 0)
        SubPartList(SubpartNr(LineListId)).Descript = "Production lines"
        SubPartList(SubpartNr(ItemListId)).Descript = "Items this location can produce"
        SubPartList(SubpartNr(HqListId)).Descript = "Your HQs"
        SetId = AddSubPart(New TextButtonPartClass("Set line", 100, "Produce the chosen item on the chosen line", BackBitmap, 20, 140, False, False, 25), 20, 140, 100, 25, 1)
        ClearId = AddSubPart(New TextButtonPartClass("Clear line", 100, "Stop the chosen line", BackBitmap, 130, 140, False, False, 25), 130, 140, 100, 25, 1)
        HqId = AddSubPart(New TextButtonPartClass("Set HQ", 100, "Send the output to the chosen HQ", BackBitmap, 860, 65, False, False, 25), 860, 65, 100, 25, 1)
        game.ProcessingObj.LocationProductionPrognosis()
        DoRefresh()
    End Sub

    ''' <summary>The own location on the selected hex, -1 for none.</summary>
    Private Function Loc() As Integer
        If game.SelectX < 0 Or game.SelectY < 0 Then Return -1
        With game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY)
            If .Regime <> game.Data.Turn Then Return -1
            Return .Location
        End With
    End Function

    ''' <summary>Fills the three lists from the game data.</summary>
    Private Sub MakeLists()
        Dim l As Integer = Loc()
        LineList = New ListClass
        ItemList = New ListClass
        HqList = New ListClass
        If l = -1 Then Exit Sub
        With game.Data.LocObj(l)
            For i As Integer = 0 To 3
                If .Production(i) > -1 Then
                    LineList.add(Trim(Str(i + 1)) & ": " & game.Data.ItemTypeObj(.Production(i)).Name & " " & Trim(Str(.ProdPercent(i))) & "%", i, "-> " & Trim(Str(.TempProdPredict(i))))
                Else
                    LineList.add(Trim(Str(i + 1)) & ": (empty)", i)
                End If
            Next
        End With
        For i As Integer = 0 To game.Data.ItemTypeCounter
            If game.HandyFunctionsObj.CanProduceItem(l, game.Data.Turn, i, -1, False, True).result Then ItemList.add(game.Data.ItemTypeObj(i).Name, i, Trim(Str(game.Data.ItemTypeObj(i).ProdWeight)))
        Next
        For i As Integer = 0 To game.Data.UnitCounter
            With game.Data.UnitObj(i)
                If .IsHQ And .Regime = game.Data.Turn And .PreDef = -1 And .X > -1 Then HqList.add(.Name, i)
            End With
        Next
    End Sub

    Public Overrides Sub DoRefresh()
        If HqId > 0 Then
            MakeLists()
            SubPartList(SubpartNr(LineListId)).Refresh(LineList, Selected(LineListId, LineList))
            SubPartList(SubpartNr(ItemListId)).Refresh(ItemList, Selected(ItemListId, ItemList))
            SubPartList(SubpartNr(HqListId)).Refresh(HqList, Selected(HqListId, HqList))
        End If
        MyBase.DoRefresh()
    End Sub

    ''' <summary>Row of list id that is picked now, kept within the new rows (0 when empty).</summary>
    Private Function Selected(ByVal id As Integer, ByVal rows As ListClass) As Integer
        Dim r As Integer = 0
        If id = LineListId Then r = game.EditObj.TempProdList1
        If id = ItemListId Then r = game.EditObj.TempProdList2
        If id = HqListId Then r = game.EditObj.TempProdList3
        If r > rows.ListCount Then r = rows.ListCount
        If r < 0 Then r = 0
        Return r
    End Function

    Protected Overrides Sub DrawLines(ByVal g As Graphics, ByRef ty As Integer)
        Dim l As Integer = Loc()
        If l = -1 Then
            DrawLine(g, "Select a hex with a location of your own.", ty)
            Exit Sub
        End If
        Dim s As String = game.Data.LocObj(l).Name & "  (" & game.Data.LocTypeObj(game.Data.LocObj(l).Type).Name & ", " & Trim(Str(game.Data.LocTypeObj(game.Data.LocObj(l).Type).MaxProd)) & " production points)   HQ: "
        If game.Data.LocObj(l).HQ > -1 Then s = s & game.Data.UnitObj(game.Data.LocObj(l).HQ).Name Else s = s & "none"
        DrawLine(g, s, ty)
        If Len(Msg) > 0 Then DrawMod.DrawTextColoured(g, Msg, New Font("Arial", 13, FontStyle.Regular, GraphicsUnit.Pixel), 20, 175, Color.White)
    End Sub

    ''' <summary>The value of the row picked in a list, -1 when the list is empty.</summary>
    Private Function Pick(ByVal id As Integer, ByVal rows As ListClass) As Integer
        If rows.ListCount < 0 Then Return -1
        Return SubPartList(SubpartNr(id)).GetSelect()
    End Function

    ''' <summary>Remembers the picked row of each list in EditObj for the next opening.</summary>
    Private Sub KeepRows()
        For Each id As Integer In New Integer() {LineListId, ItemListId, HqListId}
            Dim rows As ListClass = If(id = LineListId, LineList, If(id = ItemListId, ItemList, HqList))
            Dim v As Integer = Pick(id, rows)
            For r As Integer = 0 To rows.ListCount
                If rows.ListData(r) = v Then
                    If id = LineListId Then game.EditObj.TempProdList1 = r
                    If id = ItemListId Then game.EditObj.TempProdList2 = r
                    If id = HqListId Then game.EditObj.TempProdList3 = r
                End If
            Next
        Next
    End Sub

    ''' <summary>
    ''' Set line, Clear line and Set HQ change the location, then the prognosis and the panel are
    ''' made afresh, and the production overview with them when it is over the map.
    ''' </summary>
    Public Overrides Function HandleMouseClick(ByVal x As Integer, ByVal y As Integer, ByVal b As Integer) As WindowReturnClass
        Dim tempreturn As WindowReturnClass = MyBase.HandleMouseClick(x, y, b)
        If tempreturn.Counter > -1 Then Return tempreturn
        Dim part As Integer = ClickedPart(x, y)
        Dim l As Integer = Loc()
        KeepRows()
        If l = -1 Or (part <> SetId And part <> ClearId And part <> HqId) Then Return tempreturn
        Dim line As Integer = Pick(LineListId, LineList)
        Msg = ""
        If part = SetId Then
            Dim item As Integer = Pick(ItemListId, ItemList)
            If item = -1 Then
                Msg = "This location can produce nothing."
            Else
                game.Data.LocObj(l).Production(line) = item
            End If
        ElseIf part = ClearId Then
            game.Data.LocObj(l).Production(line) = -1
        Else
            Dim hq As Integer = Pick(HqListId, HqList)
            If hq = -1 Then
                Msg = "You have no HQ."
            Else
                Dim r As OrderResult = game.ProcessingObj.SetProdHq(l, hq)
                If Not r.OK Then Msg = r.ErrorString
            End If
        End If
        ShareLines(l)
        game.ProcessingObj.LocationProductionPrognosis()
        DoRefresh()
        If game.EditObj.ProdFlap Then tempreturn.AddCommand(4, 52)
        tempreturn.AddCommand(4, 44)
        tempreturn.SetFlag(True)
        Return tempreturn
    End Function

    ''' <summary>The lines in use share 100 percent evenly, the first taking what is left over.</summary>
    Private Sub ShareLines(ByVal l As Integer)
        Dim n As Integer = 0
        With game.Data.LocObj(l)
            For i As Integer = 0 To 3
                If .Production(i) > -1 Then n += 1
            Next
            Dim first As Boolean = True
            For i As Integer = 0 To 3
                .ProdPercent(i) = 0
                If .Production(i) > -1 Then
                    .ProdPercent(i) = 100 \ n
                    If first Then .ProdPercent(i) += 100 Mod n
                    first = False
                End If
            Next
        End With
    End Sub
End Class
