''' <summary>
''' The controls in a window, driven the way the screens drive them: the window's own mouse
''' handlers, and the control's Click where a window reads its value (as HistoryWindowClass does).
''' </summary>
Public Class ControlTests

    Private Shared Function Pixel(ByVal w As WindowClass, ByVal x As Integer, ByVal y As Integer) As Color
        Return w.Paint().GetPixel(x, y)
    End Function

    <Fact>
    Public Sub ListScrollsByArrowAndDragAndSelectsARow()
        Dim game As GameClass = TestGame.Start()
        Dim items As New ListClass
        For i As Integer = 0 To 19
            items.add("Item " & i, 100 + i)
        Next
        Dim w As New WindowClass(game, 400, 300)
        ' Six rows under a header, 180 wide, as the history screen builds its map list.
        Dim list As New ListSubPartClass(items, 6, 180, -1, game, False, "Maps", True, True, 0, False, 50, True, w.OwnBitmap, 10, 10)
        w.AddSubPart(list, 10, 10, 180, 144, 0)
        w.Paint()
        ' The down arrow row (the ninth, below the seven item rows) scrolls one item.
        Assert.True(w.HandleMouseClick(60, 10 + 8 * 16 + 5, 1).Flag)
        Assert.Equal(1, list.TopItem)
        w.HandleMouseUp(60, 10 + 8 * 16 + 5)
        ' A press low on the scroller strip jumps there; dragging up follows the pointer.
        w.HandleMouseClick(10 + 170, 10 + 120, 1)
        Assert.Equal(13, list.TopItem)
        Assert.True(w.HandleMouseMove(10 + 170, 10 + 40).Flag)
        Assert.Equal(1, list.TopItem)
        w.HandleMouseUp(10 + 170, 10 + 40)
        Assert.False(w.HandleMouseMove(10 + 170, 10 + 120).Flag)
        Assert.Equal(1, list.TopItem)
        ' The second item row now shows item 2: a click selects it and the list gives its data.
        Assert.Equal(102, list.Click(50, 2 * 16 + 5))
        Assert.Equal(102, list.GetSelect())
        ' Painted, the selected row is lit green and the others are not.
        Dim lit As Color = Pixel(w, 10 + 140, 10 + 2 * 16 + 8)
        Dim other As Color = Pixel(w, 10 + 140, 10 + 4 * 16 + 8)
        Assert.True(lit.G > 60 And lit.G > lit.R + 40, lit.ToString())
        Assert.True(other.G < 30, other.ToString())
    End Sub

    <Fact>
    Public Sub SliderStepsJumpsDragsAndClamps()
        Dim game As GameClass = TestGame.Start()
        Dim w As New WindowClass(game, 400, 300)
        ' The history screen's step slider: 180 wide, 0 to 10, at 3.
        Dim slider As New NumberSliderSubPartClass2(game, "Step", " of 10", 180, 0, 10, 3, False, 1, w.OwnBitmap, 5, 50)
        w.AddSubPart(slider, 5, 50, 180, 40, 0)
        w.Paint()
        Assert.Equal(4, slider.Click(150, 30))
        Assert.Equal(10, slider.Click(170, 30))
        Assert.Equal(10, slider.Click(150, 30))
        Assert.Equal(9, slider.Click(30, 30))
        Assert.Equal(0, slider.Click(10, 30))
        ' The label band above the buttons does nothing.
        Assert.Equal(0, slider.Click(150, 10))
        ' A press on the track jumps to its place; dragging and letting go settle the value.
        Assert.Equal(4, slider.Click(84, 30))
        Assert.True(slider.MouseMove(129, 30))
        Assert.Equal(7, slider.HandleMouseUp(105, 30))
        Assert.Equal(-1, slider.HandleMouseUp(129, 30))
        Assert.False(slider.MouseMove(129, 30))
        ' Through the window a press on the track is a drag the release ends.
        Assert.True(w.HandleMouseClick(5 + 84, 50 + 30, 1).Flag)
        Assert.True(w.HandleMouseUp(5 + 129, 50 + 30).Flag)
        Assert.Equal(9, slider.Click(30, 30))
        ' Painted: a black label band over the blue button row.
        Assert.Equal(Color.FromArgb(255, 0, 0, 0), Pixel(w, 5 + 170, 50 + 3))
        Assert.Equal(Color.FromArgb(255, 50, 70, 125), Pixel(w, 5 + 60, 50 + 35))
    End Sub

    <Fact>
    Public Sub ButtonLightsUnderThePointerAnswersAClickAndGivesItsTip()
        Dim game As GameClass = TestGame.Start()
        ' The first screen's menu window and its Start button.
        Dim w As New WindowClass(game, 300, 225, -1, -1, True, 200, True, "Main Menu")
        Dim button As New TextButtonPartClass("Start Game", 200, "Play the current scenario [S]", w.OwnBitmap, 50, 55)
        Dim off As New TextButtonPartClass("Quit", 200, "", w.OwnBitmap, 50, 165, tinactive:=True)
        w.AddSubPart(button, 50, 55, 200, 35, 1)
        w.AddSubPart(off, 50, 165, 200, 35, 1)
        Assert.Equal(150, CInt(Pixel(w, 50, 55).R))
        ' Under the pointer the frame is lit; leaving the button puts it out again.
        Dim moved As WindowReturnClass = w.HandleMouseMove(150, 70)
        Assert.True(moved.Flag And moved.Overlay)
        Assert.Equal(255, CInt(Pixel(w, 50, 55).R))
        Assert.True(w.HandleMouseMove(10, 10).Flag)
        Assert.Equal(150, CInt(Pixel(w, 50, 55).R))
        ' An inactive button never lights.
        w.HandleMouseMove(150, 180)
        Assert.Equal(150, CInt(Pixel(w, 50, 165).R))
        ' A click is answered, by the inactive button with -1.
        Assert.True(w.HandleMouseClick(150, 70, 1).Flag)
        Assert.Equal(1, button.Click(100, 17))
        Assert.Equal(-1, off.Click(100, 17))
        Assert.False(w.HandleMouseClick(20, 20, 1).Flag)
        w.HandleToolTip(150, 70)
        Assert.Equal("Play the current scenario [S]", game.EditObj.TipText)
    End Sub
End Class
