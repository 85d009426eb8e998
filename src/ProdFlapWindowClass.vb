''' <summary>
''' Production overview over the map slot: every location of the regime whose turn it is with its
''' production lines. A click closes it and puts the map and the main menu back.
''' </summary>
Public Class ProdFlapWindowClass
    Inherits PlainPanelWindowClass

    ''' <summary>
    ''' The window is full width and the screen height less tbottom; screenbitmap at sx,sy is the
    ''' background under it. tlist1 to tlist3 are the list positions PlayScreenClass keeps (-1 for
    ''' none); this plain overview has no lists to put them in.
    ''' </summary>
    Public Sub New(ByRef tgame As GameClass, ByVal tbottom As Integer, ByVal screenbitmap As Bitmap, ByVal sx As Integer, ByVal sy As Integer, ByVal tlist1 As Integer, ByVal tlist2 As Integer, ByVal tlist3 As Integer)
        MyBase.New(tgame, "Production", screenbitmap, sx, sy, tgame.ScreenWidth, tgame.ScreenHeight - tbottom)
    End Sub

    ''' <summary>
    ''' One line per location owned by the regime: name, then each production line with its
    ''' percentage; lines that do not fit are left out.
    ''' </summary>
    Protected Overrides Sub DrawLines(ByVal g As Graphics, ByRef ty As Integer)
        For i As Integer = 0 To game.Data.LocCounter
            If ty > OwnBitmap.Height - 16 Then Exit For
            With game.Data.LocObj(i)
                If game.Data.MapObj(.Map).HexObj(.X, .Y).Regime = game.Data.Turn Then
                    Dim s As String = .Name & ":"
                    For k As Integer = 0 To 3
                        If .Production(k) > -1 Then s = s & "  " & game.Data.ItemTypeObj(.Production(k)).Name & " " & Trim(Str(.ProdPercent(k))) & "%"
                    Next
                    DrawLine(g, s, ty)
                End If
            End With
        Next
    End Sub

    ''' <summary>
    ''' Clears EditObj.ProdFlap, removes this window (1, 3), puts the map back (2, 12) and puts the
    ''' main menu back once (1, 2 then 2, 18), as the flap layout may have been built without it.
    ''' </summary>
    Public Overrides Function HandleMouseClick(ByVal x As Integer, ByVal y As Integer, ByVal b As Integer) As WindowReturnClass
        Dim tempreturn As New WindowReturnClass
        game.EditObj.ProdFlap = False
        tempreturn.AddCommand(1, 3)
        tempreturn.AddCommand(2, 12)
        tempreturn.AddCommand(1, 2)
        tempreturn.AddCommand(2, 18)
        tempreturn.SetFlag(True)
        Return tempreturn
    End Function
End Class
