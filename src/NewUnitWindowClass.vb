''' <summary>
''' Lower panel "New Unit": a new empty unit or HQ of the regime on the selected own hex, made by
''' ProcessingClass.NewUnit, which charges rule 46 (unit) or 47 (HQ) PP after round 0. A refusal is
''' shown on the panel.
''' </summary>
Public Class NewUnitWindowClass
    Inherits PlainPanelWindowClass

    Private UnitId, HqId As Integer
    Private Msg As String = ""

    Public Sub New(ByRef tgame As GameClass, ByVal screenbitmap As Bitmap, ByVal sx As Integer, ByVal sy As Integer)
        MyBase.New(tgame, "New Unit", screenbitmap, sx, sy)
        UnitId = AddSubPart(New TextButtonPartClass("New unit", 120, "Make a new unit on the selected hex", BackBitmap, 400, 65, False, False, 25), 400, 65, 120, 25, 1)
        HqId = AddSubPart(New TextButtonPartClass("New HQ", 120, "Make a new HQ on the selected hex", BackBitmap, 400, 100, False, False, 25), 400, 100, 120, 25, 1)
    End Sub

    Protected Overrides Sub DrawLines(ByVal g As Graphics, ByRef ty As Integer)
        DrawSelectedHex(g, ty)
        Dim f As New Font("Arial", 13, FontStyle.Regular, GraphicsUnit.Pixel)
        DrawMod.DrawTextColoured(g, Trim(Str(game.Data.RuleVar(46))) & " PP", f, 530, 70, Color.White)
        DrawMod.DrawTextColoured(g, Trim(Str(game.Data.RuleVar(47))) & " PP", f, 530, 105, Color.White)
        DrawMod.DrawTextColoured(g, "You have " & Trim(Str(game.Data.RegimeObj(game.Data.Turn).ResPts)) & " PP", f, 400, 135, Color.White)
        If Len(Msg) > 0 Then DrawMod.DrawTextColoured(g, Msg, f, 400, 160, Color.White)
    End Sub

    ''' <summary>
    ''' New unit and New HQ put a unit of the regime on the selected hex when the regime owns it and
    ''' has the PP NewUnit charges; the new unit becomes the selected one.
    ''' </summary>
    Public Overrides Function HandleMouseClick(ByVal x As Integer, ByVal y As Integer, ByVal b As Integer) As WindowReturnClass
        Dim tempreturn As WindowReturnClass = MyBase.HandleMouseClick(x, y, b)
        Dim part As Integer = ClickedPart(x, y)
        If tempreturn.Counter > -1 Or (part <> UnitId And part <> HqId) Then Return tempreturn
        Dim m As Integer = game.EditObj.MapSelected
        If game.SelectX < 0 Or game.SelectY < 0 OrElse game.Data.MapObj(m).HexObj(game.SelectX, game.SelectY).Regime <> game.Data.Turn Then
            Msg = "Select a hex of your own."
        ElseIf game.Data.Round <> 0 And game.Data.RegimeObj(game.Data.Turn).ResPts < game.Data.RuleVar(If(part = HqId, 47, 46)) Then
            Msg = "Not enough PP (" & Trim(Str(game.Data.RuleVar(If(part = HqId, 47, 46)))) & ")."
        Else
            Dim r As OrderResult = game.ProcessingObj.NewUnit(game.SelectX, game.SelectY, m, part = HqId, game.Data.Turn)
            If r.OK Then
                Msg = game.Data.UnitObj(r.Data).Name & " is ready."
                game.EditObj.UnitSelected = r.Data
                tempreturn.AddCommand(4, 12)
                tempreturn.AddCommand(4, 44)
            Else
                Msg = r.ErrorString
            End If
        End If
        DoRefresh()
        tempreturn.SetFlag(True)
        Return tempreturn
    End Function
End Class
