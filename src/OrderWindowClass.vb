''' <summary>
''' The order bar between the map and the lower panel: the regime whose turn it is, the round
''' and the selected unit. The screen refreshes it on a type 4, data 44 command.
''' </summary>
Public Class OrderWindowClass
    Inherits WindowClass

    Public Sub New(ByRef tgame As GameClass)
        MyBase.New(tgame, tgame.ScreenWidth, 40, -1, -1, True, 120)
        DoRefresh()
    End Sub

    Public Overrides Sub DoRefresh()
        NewBackGroundAndClearAll(OwnBitmap.Width, OwnBitmap.Height)
        Dim g As Graphics = Graphics.FromImage(OwnBitmap)
        Dim f As New Font("Arial", 13, FontStyle.Bold, GraphicsUnit.Pixel)
        If game.Data.Turn > -1 And game.Data.Turn <= game.Data.RegimeCounter Then
            DrawMod.DrawTextColoured(g, game.Data.RegimeObj(game.Data.Turn).Name & "   Round " & Trim(Str(game.Data.Round)), f, 10, 12, Color.White)
        End If
        If game.EditObj.UnitSelected > -1 And game.EditObj.UnitSelected <= game.Data.UnitCounter Then
            DrawMod.DrawTextColoured(g, "Selected: " & game.Data.UnitObj(game.EditObj.UnitSelected).Name, f, 400, 12, Color.White)
        End If
        g.Dispose()
    End Sub
End Class
