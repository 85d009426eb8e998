''' <summary>
''' The mini map blown up over the map slot. A click centres the map view on the clicked hex,
''' closes this window and brings the map back.
''' </summary>
Public Class BigMiniMapWindowClass
    Inherits WindowClass

    Private MiniMapId As Integer

    ''' <summary>
    ''' The window is the screen less tbottom pixels at the bottom and tright pixels at the right.
    ''' </summary>
    Public Sub New(ByRef tgame As GameClass, ByVal tbottom As Integer, ByVal tright As Integer)
        MyBase.New(tgame, tgame.ScreenWidth - tright, tgame.ScreenHeight - tbottom)
        ' The picture kept from an earlier opening may show old owners: it is made afresh.
        game.EditObj.MiniMap = Nothing
        Dim w As Integer = OwnBitmap.Width - 20
        Dim h As Integer = OwnBitmap.Height - 20
        MiniMapId = AddSubPart(New MiniMapPartClass(game, True, w, h, False, True, game.ScreenWidth - 220, game.ScreenHeight - 265, game.EditObj.Zoom, -1), 10, 10, w, h, 0)
    End Sub

    ''' <summary>
    ''' Centres the view on the clicked hex, then removes this window (1, 3), puts the map back
    ''' (2, 12) and refreshes the menu (4, 18), whose Mini Map button then opens it again.
    ''' </summary>
    Public Overrides Function HandleMouseClick(ByVal x As Integer, ByVal y As Integer, ByVal b As Integer) As WindowReturnClass
        Dim tempreturn As New WindowReturnClass
        Dim nr As Integer = SubpartNr(MiniMapId)
        If x > SubPartX(nr) And x < SubPartX(nr) + SubPartW(nr) And y > SubPartY(nr) And y < SubPartY(nr) + SubPartH(nr) Then
            SubPartList(nr).Click(x - SubPartX(nr), y - SubPartY(nr), b)
        End If
        tempreturn.AddCommand(1, 3)
        tempreturn.AddCommand(2, 12)
        tempreturn.AddCommand(4, 18)
        tempreturn.SetFlag(True)
        Return tempreturn
    End Function
End Class
