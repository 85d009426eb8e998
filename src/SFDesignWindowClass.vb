''' <summary>
''' Lower panel "Design": the troop types the regime can design from (base types) and its own
''' models, with the cost of each design step: a new model of a base type (MakeNewSFTypeModel), an
''' improvement of a model (MakeSFTypeModelImprovement) or its upgrade to the next mark
''' (MakeSFTypeModelUpgrade). The panel works out the costs and levels those routines charge
''' (SFTypeClass.TempNewCost and the others) from the research: a new model and an upgrade cost the
''' UpgradeCost of the regime's research fields tied to the type (ModelResearch), each such field a
''' level; an improvement the UpgradeCost of the researched fields it brings in. The cost is paid
''' in research points, or in regime slot ModelCostType. A refusal is shown on the panel.
''' </summary>
Public Class SFDesignWindowClass
    Inherits PlainPanelWindowClass

    Private TypeListId, NewId, ImproveId, UpgradeId As Integer
    Private Types As ListClass
    Private Msg As String = ""

    ''' <summary>
    ''' tlist1 is the row of the type list to show picked (-1 for none), as PlayScreenClass keeps it
    ''' in EditObj.TempProdList1 for the CameFrom 65 arrival; tlist2 is not used.
    ''' </summary>
    Public Sub New(ByRef tgame As GameClass, ByVal screenbitmap As Bitmap, ByVal sx As Integer, ByVal sy As Integer, ByVal tlist1 As Integer, ByVal tlist2 As Integer)
        MyBase.New(tgame, "Design", screenbitmap, sx, sy)
        Types = MakeTypes()
        TypeListId = AddSubPart(New ListSubPartClass(Types, 6, 600, Math.Min(Math.Max(tlist1, 0), Math.Max(Types.ListCount, 0)), game, False, "", False, True, 0, True, 330, False, BackBitmap, 20, 65), 20, 65, 600, 112, 0)
        SubPartList(SubpartNr(TypeListId)).Descript = "Troop types"
        NewId = AddSubPart(New TextButtonPartClass("New model", 110, "A new model of the chosen base type", BackBitmap, 640, 65, False, False, 25), 640, 65, 110, 25, 1)
        ImproveId = AddSubPart(New TextButtonPartClass("Improve", 110, "An improved version of the chosen model", BackBitmap, 640, 95, False, False, 25), 640, 95, 110, 25, 1)
        UpgradeId = AddSubPart(New TextButtonPartClass("Upgrade", 110, "The next mark of the chosen model", BackBitmap, 640, 125, False, False, 25), 640, 125, 110, 25, 1)
    End Sub

    ''' <summary>Base types (new model) and the regime's models, ModelID above 0 (improve, upgrade), with costs.</summary>
    Private Function MakeTypes() As ListClass
        Dim rows As New ListClass
        For t As Integer = 0 To game.Data.SFTypeCounter
            SetCosts(t)
            With game.Data.SFTypeObj(t)
                If .ModelIsBase Then rows.add(.Name & " (base)", t, "new model: " & Trim(Str(.TempNewCost)) & " " & Pool(t))
                If .ModelID > 0 And .ModelRegime = game.Data.Turn Then rows.add(.Name, t, "improve: " & Trim(Str(.TempImproveCost)) & ", upgrade: " & Trim(Str(.TempUpgradeCost)) & " " & Pool(t))
            End With
        Next
        Return rows
    End Function

    ''' <summary>Name of the points type t's design steps are paid in.</summary>
    Private Function Pool(ByVal t As Integer) As String
        If game.Data.SFTypeObj(t).ModelCostType = -1 Then Return "PP"
        Return game.Data.RegimeSlotName(game.Data.SFTypeObj(t).ModelCostType)
    End Function

    ''' <summary>The points the regime has of the kind type t's design steps are paid in.</summary>
    Private Function Have(ByVal t As Integer) As Integer
        If game.Data.SFTypeObj(t).ModelCostType = -1 Then Return game.Data.RegimeObj(game.Data.Turn).ResPts
        Return game.Data.RegimeObj(game.Data.Turn).RegimeSlot(game.Data.SFTypeObj(t).ModelCostType)
    End Function

    ''' <summary>Sets the Temp* costs and levels of type t for the regime whose turn it is.</summary>
    Private Sub SetCosts(ByVal t As Integer)
        Dim reg As Integer = game.Data.Turn
        With game.Data.SFTypeObj(t)
            Dim levels As Integer = 0, cost As Integer = 0, improve As Integer = 0
            For k As Integer = 0 To 9
                Dim f As Integer = .ModelResearch(k)
                If f > -1 And f <= game.Data.ResearchCounter AndAlso game.Data.RegimeObj(reg).ResField(f) Then
                    levels += 1
                    cost += Math.Max(0, game.Data.ResearchObj(f).UpgradeCost)
                End If
            Next
            For f As Integer = 0 To game.Data.ResearchCounter
                If .ModelLastState(f) = 0 And .ModelImproveEvent(f) > 0 AndAlso game.Data.RegimeObj(reg).ResField(f) Then improve += Math.Max(0, game.Data.ResearchObj(f).UpgradeCost)
            Next
            .TempNewLevels = levels
            .TempUpgradeLevels = levels
            .TempNewCost = cost
            .TempUpgradeCost = cost
            .TempImproveCost = improve
        End With
    End Sub

    Public Overrides Sub DoRefresh()
        If UpgradeId > 0 Then
            Types = MakeTypes()
            SubPartList(SubpartNr(TypeListId)).Refresh(Types, Math.Min(Math.Max(game.EditObj.TempProdList1, 0), Math.Max(Types.ListCount, 0)))
        End If
        MyBase.DoRefresh()
    End Sub

    Protected Overrides Sub DrawLines(ByVal g As Graphics, ByRef ty As Integer)
        DrawLine(g, "Research points: " & Trim(Str(game.Data.RegimeObj(game.Data.Turn).ResPts)), ty)
        If Len(Msg) > 0 Then DrawMod.DrawTextColoured(g, Msg, New Font("Arial", 13, FontStyle.Regular, GraphicsUnit.Pixel), 640, 160, Color.White)
    End Sub

    ''' <summary>
    ''' New model, Improve and Upgrade run their routine on the picked type when it is of the right
    ''' kind and the regime can pay; the new model joins the list.
    ''' </summary>
    Public Overrides Function HandleMouseClick(ByVal x As Integer, ByVal y As Integer, ByVal b As Integer) As WindowReturnClass
        Dim tempreturn As WindowReturnClass = MyBase.HandleMouseClick(x, y, b)
        Dim part As Integer = ClickedPart(x, y)
        If tempreturn.Counter > -1 Or Types.ListCount < 0 Then Return tempreturn
        Dim t As Integer = SubPartList(SubpartNr(TypeListId)).GetSelect()
        For r As Integer = 0 To Types.ListCount
            If Types.ListData(r) = t Then game.EditObj.TempProdList1 = r
        Next
        If part <> NewId And part <> ImproveId And part <> UpgradeId Then Return tempreturn
        SetCosts(t)
        Dim before As Integer = game.Data.SFTypeCounter
        With game.Data.SFTypeObj(t)
            If part = NewId Then
                If Not .ModelIsBase Then
                    Msg = "New models are made from a base type."
                ElseIf game.HandyFunctionsObj.GetStringListByID(.ModelNameList) = -1 Then
                    Msg = "This type has no model names."
                ElseIf Have(t) < .TempNewCost Then
                    Msg = "Not enough " & Pool(t) & "."
                Else
                    game.ProcessingObj.MakeNewSFTypeModel(t)
                End If
            ElseIf Not (.ModelID > 0 And .ModelRegime = game.Data.Turn) Then
                Msg = "Only your own models can be improved or upgraded."
            ElseIf Have(t) < If(part = ImproveId, .TempImproveCost, .TempUpgradeCost) Then
                Msg = "Not enough " & Pool(t) & "."
            ElseIf part = ImproveId Then
                game.ProcessingObj.MakeSFTypeModelImprovement(t)
            Else
                game.ProcessingObj.MakeSFTypeModelUpgrade(t)
            End If
        End With
        If game.Data.SFTypeCounter > before Then Msg = game.Data.SFTypeObj(game.Data.SFTypeCounter).Name & " designed."
        DoRefresh()
        tempreturn.SetFlag(True)
        Return tempreturn
    End Function
End Class
