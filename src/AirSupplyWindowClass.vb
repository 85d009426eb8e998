''' <summary>
''' Lower panel "Air Supply": what the supply rules give the selected HQ by air. Rule 516 disables
''' air supply; otherwise supply flies with movement type rule 857 over rule 858's AP, found as the
''' supply run finds the land reach of an HQ (HandyFunctionsClass.MakeMovePrediction2, with the air
''' theater). The panel tells whether air supply is allowed, how many hexes it reaches and which of
''' the HQ's units lie in reach, and draws the reach on a small map of the whole map.
''' </summary>
Public Class AirSupplyWindowClass
    Inherits PlainPanelWindowClass

    ''' <summary>
    ''' The hexes the selected HQ reaches by air, Nothing when there is no HQ or air supply is off.
    ''' </summary>
    Public Reach As CoordList

    Public Sub New(ByRef tgame As GameClass, ByVal screenbitmap As Bitmap, ByVal sx As Integer, ByVal sy As Integer)
        MyBase.New(tgame, "Air Supply", screenbitmap, sx, sy)
    End Sub

    Protected Overrides Sub DrawLines(ByVal g As Graphics, ByRef ty As Integer)
        Reach = Nothing
        Dim unr As Integer = game.EditObj.UnitSelected
        If unr < 0 Or unr > game.Data.UnitCounter Then
            unr = -1
        ElseIf Not game.Data.UnitObj(unr).IsHQ Or game.Data.UnitObj(unr).Regime <> game.Data.Turn Or game.Data.UnitObj(unr).X < 0 Then
            unr = -1
        End If
        If game.Data.RuleVar(516) > 0 Then
            DrawLine(g, "Air supply is disabled in this scenario (rule 516).", ty)
            Exit Sub
        End If
        Dim mt As Integer = CInt(game.Data.RuleVar(857))
        Dim s As String = "Air supply is allowed: movement type " & Trim(Str(mt))
        If mt >= 0 And mt <= 99 AndAlso Len(game.Data.TempString(mt)) > 0 Then s = s & " (" & game.Data.TempString(mt) & ")"
        DrawLine(g, s & ", reach " & Trim(Str(game.Data.RuleVar(858))) & " AP.", ty)
        If unr = -1 Then
            DrawLine(g, "Select one of your HQs on the map.", ty)
            Exit Sub
        End If
        With game.Data.UnitObj(unr)
            Reach = game.HandyFunctionsObj.MakeMovePrediction2(game.Data.Turn, mt, 2, CInt(game.Data.RuleVar(858)), .X, .Y, .Map, False, False, False, True, False, False, False, False, False, False, False, 0, False, False, False, False, 0, -1, -1, -1, 0, 9999, -1, 0)
            DrawLine(g, "HQ " & .Name & " at " & Trim(Str(.X)) & "," & Trim(Str(.Y)) & " reaches " & Trim(Str(Reach.counter + 1)) & " hexes by air; it holds " & Trim(Str(.Supply)) & " supply.", ty)
        End With
        Dim inreach As String = ""
        Dim outreach As String = ""
        For i As Integer = 0 To game.Data.UnitCounter
            With game.Data.UnitObj(i)
                If .HQ = unr And .X > -1 And .PreDef = -1 Then
                    If Reach.Exists(.X, .Y, .Map) Then inreach = inreach & " " & .Name Else outreach = outreach & " " & .Name
                End If
            End With
        Next
        DrawLine(g, "Its units in reach:" & If(inreach = "", " none", inreach), ty)
        DrawLine(g, "Its units out of reach:" & If(outreach = "", " none", outreach), ty)
        DrawReach(g, unr)
    End Sub

    ''' <summary>
    ''' The map of the HQ in small at the right of the panel: hexes in reach in their owner's
    ''' colour, the others dark, the HQ's hex white.
    ''' </summary>
    Private Sub DrawReach(ByVal g As Graphics, ByVal unr As Integer)
        Dim m As Integer = game.Data.UnitObj(unr).Map
        Dim w As Integer = game.Data.MapObj(m).MapWidth + 1
        Dim h As Integer = game.Data.MapObj(m).MapHeight + 1
        Dim cell As Integer = Math.Max(1, Math.Min(300 \ w, 150 \ h))
        For x As Integer = 0 To w - 1
            For y As Integer = 0 To h - 1
                Dim reg As Integer = game.Data.MapObj(m).HexObj(x, y).Regime
                Dim r, gg, b As Integer
                If Reach.Exists(x, y, m) Then
                    r = 160 : gg = 160 : b = 160
                    If reg > -1 Then r = game.Data.RegimeObj(reg).Red : gg = game.Data.RegimeObj(reg).Green : b = game.Data.RegimeObj(reg).Blue
                Else
                    r = 30 : gg = 30 : b = 30
                End If
                If x = game.Data.UnitObj(unr).X And y = game.Data.UnitObj(unr).Y Then r = 255 : gg = 255 : b = 255
                DrawMod.DrawBlock(g, 700 + x * cell, 40 + y * cell, cell - 1, cell - 1, r, gg, b, 255)
            Next
        Next
    End Sub
End Class
