''' <summary>
''' Lower panel "Build": the location types the selected unit may build on the selected hex, each
''' with its costs or the reason it can't be built there, and a Build button that calls
''' ProcessingClass.Build. A refusal is shown on the panel.
''' </summary>
Public Class BuildWindowClass
    Inherits PlainPanelWindowClass

    Private TypeListId, BuildId As Integer
    Private Types As ListClass
    Private Msg As String = ""

    Public Sub New(ByRef tgame As GameClass, ByVal screenbitmap As Bitmap, ByVal sx As Integer, ByVal sy As Integer)
        MyBase.New(tgame, "Build", screenbitmap, sx, sy)
        Types = MakeTypes()
        TypeListId = AddSubPart(New ListSubPartClass(Types, 6, 600, 0, game, False, "", False, True, 0, True, 300, False, BackBitmap, 20, 65), 20, 65, 600, 112, 0)
        SubPartList(SubpartNr(TypeListId)).Descript = "Location types"
        BuildId = AddSubPart(New TextButtonPartClass("Build", 100, "Build the chosen location type here", BackBitmap, 640, 65, False, False, 25), 640, 65, 100, 25, 1)
        DoRefresh()
    End Sub

    ''' <summary>Every buildable location type; the value column holds its costs or why not.</summary>
    Private Function MakeTypes() As ListClass
        Dim rows As New ListClass
        For lt As Integer = 0 To game.Data.LocTypeCounter
            If game.Data.LocTypeObj(lt).Buildable Then
                Dim why As String = WhyNot(lt)
                If why = "" Then why = Trim(Str(game.Data.LocTypeObj(lt).PPCost)) & " PP, " & Trim(Str(game.Data.LocTypeObj(lt).EPCost)) & " EP"
                rows.add(game.Data.LocTypeObj(lt).Name, lt, why)
            End If
        Next
        Return rows
    End Function

    ''' <summary>
    ''' Why the selected unit can't build type lt on the selected hex, "" when it can: the unit
    ''' must be the regime's and stand on an own hex without a location; the hex's build ground,
    ''' the distances to other locations, the area slot, the regime's points, slots and research
    ''' must suit the type, as the AI's site search (AutoFindLocationForLocType) and its build
    ''' decision check them.
    ''' </summary>
    Private Function WhyNot(ByVal lt As Integer) As String
        Dim u As Integer = game.EditObj.UnitSelected
        If u < 0 Then Return "No unit selected."
        Dim m As Integer = game.EditObj.MapSelected
        Dim x As Integer = game.SelectX, y As Integer = game.SelectY
        Dim reg As Integer = game.Data.Turn
        If game.Data.UnitObj(u).Regime <> reg Then Return "Not your unit."
        If game.Data.UnitObj(u).X <> x Or game.Data.UnitObj(u).Y <> y Or game.Data.UnitObj(u).Map <> m Then Return "The unit is not on the selected hex."
        With game.Data.LocTypeObj(lt)
            If game.Data.MapObj(m).HexObj(x, y).Regime <> reg Then Return "Not your hex."
            If game.Data.MapObj(m).HexObj(x, y).Location > -1 Then Return "There is a location here."
            If Not .BuildgroundType(game.Data.LandscapeTypeObj(game.Data.MapObj(m).HexObj(x, y).LandscapeType).BuildGround) Then Return "Can't be built on this ground."
            If .IsPort And Not game.HandyFunctionsObj.IsHexNextToSea(x, y, m) Then Return "Must be next to the sea."
            For l As Integer = 0 To game.Data.LocCounter
                Dim d As Integer = .MinDistance(game.Data.LocTypeObj(game.Data.LocObj(l).Type).LocTypeGroup)
                If d > -1 And game.Data.LocObj(l).Map = m AndAlso game.HandyFunctionsObj.Distance(x, y, m, game.Data.LocObj(l).X, game.Data.LocObj(l).Y, m, 9999) < d Then Return "Too close to " & game.Data.LocObj(l).Name & "."
            Next
            If .SlotType > -1 AndAlso game.Data.MapObj(m).HexObj(x, y).AreaCode(.SlotType) <> .SlotValue Then Return "Not in the right area."
            If game.Data.RegimeObj(reg).ResPts < .PPCost Then Return "Not enough PP (" & Trim(Str(.PPCost)) & ")."
            For k As Integer = 0 To 4
                If .VarType(k) > -1 AndAlso game.Data.RegimeObj(reg).RegimeSlot(.VarType(k)) < .VarQty(k) Then Return "Not enough " & game.Data.RegimeSlotName(.VarType(k)) & "."
                If .Research(k) > -1 AndAlso Not game.Data.RegimeObj(reg).ResField(.Research(k)) Then Return "Needs " & game.Data.ResearchObj(.Research(k)).Name & "."
            Next
        End With
        Return ""
    End Function

    Public Overrides Sub DoRefresh()
        If BuildId > 0 Then
            Types = MakeTypes()
            SubPartList(SubpartNr(TypeListId)).Refresh(Types, 0)
        End If
        MyBase.DoRefresh()
    End Sub

    Protected Overrides Sub DrawLines(ByVal g As Graphics, ByRef ty As Integer)
        DrawSelectedHex(g, ty)
        Dim f As New Font("Arial", 13, FontStyle.Regular, GraphicsUnit.Pixel)
        If game.EditObj.UnitSelected > -1 Then DrawMod.DrawTextColoured(g, "Builder: " & game.Data.UnitObj(game.EditObj.UnitSelected).Name, f, 640, 100, Color.White)
        DrawMod.DrawTextColoured(g, "PP: " & Trim(Str(game.Data.RegimeObj(game.Data.Turn).ResPts)), f, 640, 120, Color.White)
        If Len(Msg) > 0 Then DrawMod.DrawTextColoured(g, Msg, f, 640, 145, Color.White)
    End Sub

    ''' <summary>Build builds the picked type when WhyNot has nothing against it.</summary>
    Public Overrides Function HandleMouseClick(ByVal x As Integer, ByVal y As Integer, ByVal b As Integer) As WindowReturnClass
        Dim tempreturn As WindowReturnClass = MyBase.HandleMouseClick(x, y, b)
        If tempreturn.Counter > -1 Or ClickedPart(x, y) <> BuildId Then Return tempreturn
        If Types.ListCount < 0 Then
            Msg = "Nothing can be built."
        Else
            Dim lt As Integer = SubPartList(SubpartNr(TypeListId)).GetSelect()
            Msg = WhyNot(lt)
            If Msg = "" Then
                Dim r As OrderResult = game.ProcessingObj.Build(game.EditObj.UnitSelected, game.SelectX, game.SelectY, game.EditObj.MapSelected, lt)
                If r.OK Then Msg = game.Data.LocTypeObj(lt).Name & " built." Else Msg = r.ErrorString
                tempreturn.AddCommand(4, 12)
                tempreturn.AddCommand(4, 44)
            End If
        End If
        DoRefresh()
        tempreturn.SetFlag(True)
        Return tempreturn
    End Function
End Class
