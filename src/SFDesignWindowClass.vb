''' <summary>
''' Lower panel "Design": shows the subformation types of the scenario. A click anywhere on it
''' closes it, and the screen puts the unit panel back in its place.
''' </summary>
Public Class SFDesignWindowClass
    Inherits PlainPanelWindowClass

    ''' <summary>
    ''' tlist1 and tlist2 are the list positions PlayScreenClass keeps in EditObj (-1 for none);
    ''' this plain panel has no lists to put them in.
    ''' </summary>
    Public Sub New(ByRef tgame As GameClass, ByVal screenbitmap As Bitmap, ByVal sx As Integer, ByVal sy As Integer, ByVal tlist1 As Integer, ByVal tlist2 As Integer)
        MyBase.New(tgame, "Design", screenbitmap, sx, sy)
    End Sub

    Protected Overrides Sub DrawLines(ByVal g As Graphics, ByRef ty As Integer)
        For i As Integer = 0 To game.Data.SFTypeCounter
            If ty < OwnBitmap.Height - 16 Then DrawLine(g, game.Data.SFTypeObj(i).Name, ty)
        Next
    End Sub
End Class
