''' <summary>
''' Lower panel "Officer Pool": shows the officers waiting in the pool of the regime whose turn it
''' is. A click anywhere on it closes it, and the screen puts the unit panel back in its place.
''' </summary>
Public Class OfficerPoolWindowClass
    Inherits PlainPanelWindowClass

    Public Sub New(ByRef tgame As GameClass, ByVal screenbitmap As Bitmap, ByVal sx As Integer, ByVal sy As Integer)
        MyBase.New(tgame, "Officer Pool", screenbitmap, sx, sy)
    End Sub

    Protected Overrides Sub DrawLines(ByVal g As Graphics, ByRef ty As Integer)
        Dim n As Integer = 0
        For i As Integer = 0 To game.Data.HistoricalUnitCounter
            With game.Data.HistoricalUnitObj(i)
                If .Pool And .TempRegime = game.Data.Turn And Len(.CommanderName) > 0 Then
                    n = n + 1
                    If ty < OwnBitmap.Height - 16 Then DrawLine(g, .CommanderName, ty)
                End If
            End With
        Next
        If n = 0 Then DrawLine(g, "No officers in the pool.", ty)
    End Sub
End Class
