''' <summary>
''' CustomBitmapClass draws the map, the unit counters, the action cards and the mini map the way
''' the program's windows call it; the art is missing here, so only what the code draws itself shows.
''' </summary>
Public Class DrawingTests
    ''' <summary>True when some pixel of bm in the w by h box at x,y differs from colour c.</summary>
    Private Function Drawn(ByVal bm As Bitmap, ByVal c As Color, ByVal x As Integer, ByVal y As Integer, ByVal w As Integer, ByVal h As Integer) As Boolean
        Dim i, j As Integer
        For i = x To x + w - 1
            For j = y To y + h - 1
                If bm.GetPixel(i, j).ToArgb() <> c.ToArgb() Then Return True
            Next
        Next
        Return False
    End Function

    ''' <summary>
    ''' The map window's view (MapPartClass: 64 by 48 pixel hexes, columns 53 pixels apart) draws
    ''' the counter of the blue unit in hex 2,2 and leaves the empty hex 5,4 black; the unit window
    ''' (PlayExtraWindowClass2) draws the counter onto its picture and the hand card at size 3 (33
    ''' by 46); the pop-up (MessagePopUpScreenClass) gets the 300 by 450 card with its title in white
    ''' at 21,26; the mini map part makes the mini map at its own size.
    ''' </summary>
    <Fact>
    Public Sub WindowsDrawHexesUnitCountersCardsAndMiniMap()
        Dim game As GameClass = TestGame.TwoRegimes()
        game.Data.Turn = 0
        game.CornerX = 0
        game.CornerY = 0
        Dim map As Bitmap = New MapPartClass(640, 480, game).Paint()
        Assert.True(Drawn(map, Color.Black, 106 + 16, 96 + 8, 32, 32))
        Assert.False(Drawn(map, Color.Black, 265 + 8, 192 + 24 + 8, 48, 32))

        Dim bm As New Bitmap(200, 100)
        Dim g As Graphics = Graphics.FromImage(bm)
        game.CustomBitmapObj.DrawUnit(0, True, g, 25, 20, True, -1, -1, -1, False)
        g.Dispose()
        Assert.True(Drawn(bm, Color.FromArgb(0, 0, 0, 0), 25, 20, 40, 40))
        Assert.False(Drawn(bm, Color.FromArgb(0, 0, 0, 0), 120, 0, 80, 100))

        game.Data.AddActionCard()
        game.Data.ActionCardObj(0).Title = "RALLY"
        Assert.Equal(New Size(33, 46), game.CustomBitmapObj.DrawActionCardBradatro(0, -1, 3, False, 0).Size)
        Dim card As Bitmap = game.CustomBitmapObj.DrawActionCard(0, -1, False)
        Assert.Equal(New Size(300, 450), card.Size)
        Assert.True(Drawn(card, Color.FromArgb(0, 0, 0, 0), 21, 26, 60, 20))

        Call New MiniMapPartClass(game, True, 200, 150).Paint()
        Assert.Equal(New Size(200, 150), game.EditObj.MiniMap.Size)
    End Sub

    ''' <summary>
    ''' The mini map (200 by 150 for the 10 by 10 map: 15 pixel cells from x 25, even columns half a
    ''' cell up) marks the blue unit in hex 2,2 with a square of the regime colour darkened by 50
    ''' and outlined in that colour doubled, kept at 255.
    ''' </summary>
    <Fact>
    Public Sub MiniMapMarksTheUnitsInTheirRegimeColour()
        Dim game As GameClass = TestGame.TwoRegimes()
        game.Data.RegimeObj(0).Red = 0
        game.Data.RegimeObj(0).Green = 0
        game.Data.RegimeObj(0).Blue = 200
        Call New MiniMapPartClass(game, True, 200, 150).Paint()
        Dim mm As Bitmap = game.EditObj.MiniMap
        Assert.Equal(Color.FromArgb(255, 0, 0, 150).ToArgb(), mm.GetPixel(62, 30).ToArgb())
        Assert.Equal(Color.FromArgb(255, 0, 0, 255).ToArgb(), mm.GetPixel(58, 26).ToArgb())
    End Sub
End Class
