''' <summary>
''' Lower panel "Build": shows the selected hex, where a location would be built. A click anywhere
''' on it closes it, and the screen puts the unit panel back in its place.
''' </summary>
Public Class BuildWindowClass
    Inherits PlainPanelWindowClass

    Public Sub New(ByRef tgame As GameClass, ByVal screenbitmap As Bitmap, ByVal sx As Integer, ByVal sy As Integer)
        MyBase.New(tgame, "Build", screenbitmap, sx, sy)
    End Sub

    Protected Overrides Sub DrawLines(ByVal g As Graphics, ByRef ty As Integer)
        DrawSelectedHex(g, ty)
    End Sub
End Class
