''' <summary>
''' Production overview over the map slot: every location of the regime whose turn it is with its
''' production lines. A click on a location selects its hex and opens its production below
''' (PlayScreenClass's CameFrom 25 arrival, with the flap kept); Close puts the map and the main
''' menu back.
''' </summary>
Public Class ProdFlapWindowClass
    Inherits PlainPanelWindowClass

    Private LocListId As Integer

    ''' <summary>
    ''' The window is full width and the screen height less tbottom; screenbitmap at sx,sy is the
    ''' background under it. tlist1 is the row to show first (-1 for none); tlist2 and tlist3 are
    ''' not used by the overview.
    ''' </summary>
    Public Sub New(ByRef tgame As GameClass, ByVal tbottom As Integer, ByVal screenbitmap As Bitmap, ByVal sx As Integer, ByVal sy As Integer, ByVal tlist1 As Integer, ByVal tlist2 As Integer, ByVal tlist3 As Integer)
        MyBase.New(tgame, "Production", screenbitmap, sx, sy, tgame.ScreenWidth, tgame.ScreenHeight - tbottom)
        Dim rows As Integer = Math.Max(1, (OwnBitmap.Height - 60) \ 16 - 1)
        LocListId = AddSubPart(New ListSubPartClass(Locations(), rows - 1, OwnBitmap.Width - 40, Math.Max(tlist1, 0), game, False, "", False, True, 0, False, 50, False, BackBitmap, 20, 45), 20, 45, OwnBitmap.Width - 40, rows * 16, 0)
        SubPartList(SubpartNr(LocListId)).Descript = "Your locations: click one to set its production"
    End Sub

    ''' <summary>
    ''' One row per location owned by the regime: name, then each production line with its
    ''' percentage; the row's value is the location number.
    ''' </summary>
    Private Function Locations() As ListClass
        Dim rows As New ListClass
        For i As Integer = 0 To game.Data.LocCounter
            With game.Data.LocObj(i)
                If game.Data.MapObj(.Map).HexObj(.X, .Y).Regime = game.Data.Turn Then
                    Dim s As String = .Name & " (" & Trim(Str(.X)) & "," & Trim(Str(.Y)) & "):"
                    For k As Integer = 0 To 3
                        If .Production(k) > -1 Then s = s & "  " & game.Data.ItemTypeObj(.Production(k)).Name & " " & Trim(Str(.ProdPercent(k))) & "%"
                    Next
                    rows.add(s, i)
                End If
            End With
        Next
        Return rows
    End Function

    Public Overrides Sub DoRefresh()
        If LocListId > 0 Then SubPartList(SubpartNr(LocListId)).Refresh(Locations(), -1)
        MyBase.DoRefresh()
    End Sub

    ''' <summary>
    ''' A location's row selects its hex (SelectX/Y and OrderX/Y) and rebuilds the play screen
    ''' with CameFrom 25 (3, 3): its production opens at the bottom with the flap kept over the
    ''' map. Close clears EditObj.ProdFlap, removes this window (1, 3), puts the map back (2, 12)
    ''' and puts the main menu back once (1, 2 then 2, 18), as the flap layout may have been built
    ''' without it.
    ''' </summary>
    Public Overrides Function HandleMouseClick(ByVal x As Integer, ByVal y As Integer, ByVal b As Integer) As WindowReturnClass
        Dim tempreturn As New WindowReturnClass
        If ClickedPart(x, y) = LocListId Then
            Dim n As Integer = SubpartNr(LocListId)
            Dim l As Integer = SubPartList(n).Click(x - SubPartX(n), y - SubPartY(n), b)
            SubPartFlag(n) = True
            tempreturn.SetFlag(True)
            If l > -1 Then
                game.SelectX = game.Data.LocObj(l).X
                game.SelectY = game.Data.LocObj(l).Y
                game.EditObj.MapSelected = game.Data.LocObj(l).Map
                game.EditObj.OrderX = game.SelectX
                game.EditObj.OrderY = game.SelectY
                game.EditObj.CameFrom = 25
                tempreturn.AddCommand(3, 3)
            End If
            Return tempreturn
        End If
        tempreturn = MyBase.HandleMouseClick(x, y, b)
        If tempreturn.Counter = -1 Then Return tempreturn
        tempreturn = New WindowReturnClass
        game.EditObj.ProdFlap = False
        tempreturn.AddCommand(1, 3)
        tempreturn.AddCommand(2, 12)
        tempreturn.AddCommand(1, 2)
        tempreturn.AddCommand(2, 18)
        tempreturn.SetFlag(True)
        Return tempreturn
    End Function
End Class
