''' <summary>
''' Lower panel "New Unit" from a template: the historical templates (models, with no ModelMaster)
''' and a button that puts a new formation of the chosen one on the selected own hex through
''' ProcessingClass.AddNewUnitBasedOnHistorical, paid as that routine charges (a new formation
''' pays nothing; only switching an existing unit to a template costs its PP). Each new unit gets
''' the troops of its slot's predefined unit. A refusal is shown on the panel.
''' </summary>
Public Class NewUnit2WindowClass
    Inherits PlainPanelWindowClass

    Private HisListId, MakeId As Integer
    Private Templates As ListClass
    Private Msg As String = ""

    Public Sub New(ByRef tgame As GameClass, ByVal screenbitmap As Bitmap, ByVal sx As Integer, ByVal sy As Integer)
        MyBase.New(tgame, "New Unit", screenbitmap, sx, sy)
        Templates = New ListClass
        For i As Integer = 0 To game.Data.HistoricalUnitCounter
            With game.Data.HistoricalUnitObj(i)
                Dim parts As Integer = 0
                For c As Integer = 0 To 9
                    If .SubParts(c) > -1 Then parts += 1
                Next
                If .ModelMaster = -1 And parts > 0 Then Templates.add(.Name, i, Trim(Str(parts)) & " units")
            End With
        Next
        HisListId = AddSubPart(New ListSubPartClass(Templates, 6, 350, 0, game, False, "", False, True, 0, True, 80, False, BackBitmap, 400, 45), 400, 45, 350, 112, 0)
        SubPartList(SubpartNr(HisListId)).Descript = "Templates"
        MakeId = AddSubPart(New TextButtonPartClass("Create", 100, "Create a unit from the chosen template on the selected hex", BackBitmap, 770, 45, False, False, 25), 770, 45, 100, 25, 1)
    End Sub

    Protected Overrides Sub DrawLines(ByVal g As Graphics, ByRef ty As Integer)
        DrawSelectedHex(g, ty)
        If Len(Msg) > 0 Then DrawMod.DrawTextColoured(g, Msg, New Font("Arial", 13, FontStyle.Regular, GraphicsUnit.Pixel), 400, 165, Color.White)
    End Sub

    Public Overrides Function HandleMouseClick(ByVal x As Integer, ByVal y As Integer, ByVal b As Integer) As WindowReturnClass
        Dim tempreturn As WindowReturnClass = MyBase.HandleMouseClick(x, y, b)
        If tempreturn.Counter > -1 Or ClickedPart(x, y) <> MakeId Then Return tempreturn
        Dim m As Integer = game.EditObj.MapSelected
        If Templates.ListCount < 0 Then
            Msg = "There are no templates."
        ElseIf game.SelectX < 0 Or game.SelectY < 0 OrElse game.Data.MapObj(m).HexObj(game.SelectX, game.SelectY).Regime <> game.Data.Turn Then
            Msg = "Select a hex of your own."
        Else
            Dim his As Integer = SubPartList(SubpartNr(HisListId)).GetSelect()
            Dim first As Integer = game.Data.UnitCounter + 1
            game.ProcessingObj.AddNewUnitBasedOnHistorical(game.SelectX, game.SelectY, m, game.Data.Turn, his)
            For u As Integer = first To game.Data.UnitCounter
                Dim pre As Integer = game.HandyFunctionsObj.GetPreDef(game.Data.HistoricalUnitObj(game.Data.UnitObj(u).Historical).SubParts(game.Data.UnitObj(u).HistoricalSubPart))
                If pre > -1 Then
                    For k As Integer = 0 To game.Data.UnitObj(pre).SFCount
                        With game.Data.SFObj(game.Data.UnitObj(pre).SFList(k))
                            game.HandyFunctionsObj.AddTroops3(u, .Type, .People, .Qty, .Xp, .Rdn, .Ap, .Mor, -1, .CurrentEntrench, .OffMod, .DefMod, .MoveType, .EP)
                        End With
                    Next
                End If
            Next
            If game.Data.UnitCounter >= first Then
                Msg = game.Data.UnitObj(first).Name & " is ready."
                game.EditObj.UnitSelected = first
            End If
            tempreturn.AddCommand(4, 12)
            tempreturn.AddCommand(4, 44)
        End If
        DoRefresh()
        tempreturn.SetFlag(True)
        Return tempreturn
    End Function
End Class
