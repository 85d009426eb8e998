''' <summary>
''' Lower panel "Strategic Transfer": shows the selected unit, which would be moved strategically. A
''' click anywhere on it closes it, and the screen puts the unit panel back in its place.
''' </summary>
Public Class StrategicWindowClass
    Inherits PlainPanelWindowClass

    Public Sub New(ByRef tgame As GameClass, ByVal screenbitmap As Bitmap, ByVal sx As Integer, ByVal sy As Integer)
        MyBase.New(tgame, "Strategic Transfer", screenbitmap, sx, sy)
    End Sub

    Protected Overrides Sub DrawLines(ByVal g As Graphics, ByRef ty As Integer)
        DrawSelectedUnit(g, ty)
    End Sub
End Class
