''' <summary>
''' The resource bar across the top: the regime whose turn it is, the round and its production
''' points. The screen refreshes it on a type 4, data 66 command.
''' </summary>
Public Class ResourceWindowClass
    Inherits WindowClass

    Public Sub New(ByRef tgame As GameClass)
        MyBase.New(tgame, tgame.ScreenWidth - 220, 20)
        DoRefresh()
    End Sub

    Public Overrides Sub DoRefresh()
        NewBackGroundAndClearAll(OwnBitmap.Width, OwnBitmap.Height)
        If game.Data.Turn < 0 Or game.Data.Turn > game.Data.RegimeCounter Then Exit Sub
        Dim s As String = game.Data.RegimeObj(game.Data.Turn).Name & "   Round " & Trim(Str(game.Data.Round)) & "   Production points: " & Trim(Str(game.Data.RegimeObj(game.Data.Turn).ResPts))
        Dim g As Graphics = Graphics.FromImage(OwnBitmap)
        DrawMod.DrawTextColoured(g, s, New Font("Arial", 12, FontStyle.Bold, GraphicsUnit.Pixel), 5, 3, Color.White)
        g.Dispose()
    End Sub
End Class
