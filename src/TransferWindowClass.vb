''' <summary>
''' Lower panel "Transfer": shows the selected unit, whose troops would be transferred. A click
''' anywhere on it closes it, and the screen puts the unit panel back in its place.
''' </summary>
Public Class TransferWindowClass
    Inherits PlainPanelWindowClass

    Public Sub New(ByRef tgame As GameClass, ByVal screenbitmap As Bitmap, ByVal sx As Integer, ByVal sy As Integer)
        MyBase.New(tgame, "Transfer", screenbitmap, sx, sy)
    End Sub

    Protected Overrides Sub DrawLines(ByVal g As Graphics, ByRef ty As Integer)
        DrawSelectedUnit(g, ty)
    End Sub
End Class
