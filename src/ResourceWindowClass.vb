''' <summary>
''' The resource bar across the top: the regime whose turn it is, the round and its production
''' points and the regime variables the scenario shows (RegimeSlotShow). The screen refreshes it on a
''' type 4, data 66 command.
''' </summary>
Public Class ResourceWindowClass
    Inherits WindowClass

    ''' <summary>
    ''' The line last drawn.
    ''' </summary>
    Public Text As String = ""

    Public Sub New(ByRef tgame As GameClass)
        MyBase.New(tgame, tgame.ScreenWidth - 220, 20)
        DoRefresh()
    End Sub

    Public Overrides Sub DoRefresh()
        NewBackGroundAndClearAll(OwnBitmap.Width, OwnBitmap.Height)
        If game.Data.Turn < 0 Or game.Data.Turn > game.Data.RegimeCounter Then Exit Sub
        Dim s As String = game.Data.RegimeObj(game.Data.Turn).Name & "   Round " & Trim(Str(game.Data.Round)) & "   Production points: " & Trim(Str(game.Data.RegimeObj(game.Data.Turn).ResPts))
        ' The regime variables the scenario marks to be shown are its resources.
        For i As Integer = 0 To game.Data.RegimeSlotShow.GetUpperBound(0)
            If game.Data.RegimeSlotShow(i) Then s = s & "   " & game.Data.RegimeSlotName(i) & ": " & Trim(Str(game.Data.RegimeObj(game.Data.Turn).RegimeSlot(i)))
        Next
        Text = s
        Dim g As Graphics = Graphics.FromImage(OwnBitmap)
        DrawMod.DrawTextColoured(g, s, New Font("Arial", 12, FontStyle.Bold, GraphicsUnit.Pixel), 5, 3, Color.White)
        g.Dispose()
    End Sub
End Class
