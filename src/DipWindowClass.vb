''' <summary>
''' Lower panel "Diplomacy": shows the relation of the regime whose turn it is with every other
''' regime. A click anywhere on it closes it, and the screen puts the unit panel back in its place.
''' </summary>
Public Class DipWindowClass
    Inherits PlainPanelWindowClass

    Public Sub New(ByRef tgame As GameClass, ByVal screenbitmap As Bitmap, ByVal sx As Integer, ByVal sy As Integer)
        MyBase.New(tgame, "Diplomacy", screenbitmap, sx, sy)
    End Sub

    Protected Overrides Sub DrawLines(ByVal g As Graphics, ByRef ty As Integer)
        For i As Integer = 0 To game.Data.RegimeCounter
            If i <> game.Data.Turn And ty < OwnBitmap.Height - 16 Then
                Dim rel As String = "war"
                If game.Data.RegimeObj(game.Data.Turn).RegimeRel(i) = 1 Then rel = "peace"
                If game.Data.RegimeObj(game.Data.Turn).RegimeRel(i) = 2 Then rel = "allied"
                DrawLine(g, game.Data.RegimeObj(i).Name & ": " & rel, ty)
            End If
        Next
    End Sub
End Class
