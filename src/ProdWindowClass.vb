''' <summary>
''' Lower panel "Production": shows the production lines of the location on the selected hex. A
''' click anywhere on it closes it, and the screen puts the unit panel back in its place.
''' </summary>
Public Class ProdWindowClass
    Inherits PlainPanelWindowClass

    ''' <summary>
    ''' tlist1 to tlist3 are the list positions PlayScreenClass keeps in EditObj (-1 for none); this
    ''' plain panel has no lists to put them in.
    ''' </summary>
    Public Sub New(ByRef tgame As GameClass, ByVal screenbitmap As Bitmap, ByVal sx As Integer, ByVal sy As Integer, ByVal tlist1 As Integer, ByVal tlist2 As Integer, ByVal tlist3 As Integer)
        MyBase.New(tgame, "Production", screenbitmap, sx, sy)
    End Sub

    Protected Overrides Sub DrawLines(ByVal g As Graphics, ByRef ty As Integer)
        Dim m As Integer = game.EditObj.MapSelected
        Dim loc As Integer = -1
        If game.SelectX > -1 And game.SelectY > -1 Then loc = game.Data.MapObj(m).HexObj(game.SelectX, game.SelectY).Location
        If loc > -1 Then
            DrawLine(g, game.Data.LocObj(loc).Name, ty)
            For i As Integer = 0 To 3
                If game.Data.LocObj(loc).Production(i) > -1 Then
                    DrawLine(g, game.Data.ItemTypeObj(game.Data.LocObj(loc).Production(i)).Name & " " & Trim(Str(game.Data.LocObj(loc).ProdPercent(i))) & "%", ty)
                End If
            Next
        Else
            DrawLine(g, "No location selected.", ty)
        End If
    End Sub
End Class
