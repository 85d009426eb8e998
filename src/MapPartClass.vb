''' <summary>
''' A view of the selected map (game.EditObj.MapSelected) from the corner game.CornerX, CornerY,
''' drawn hex by hex with game.CustomBitmapObj.DrawHex. Hexes sit in columns spaced 53/64 of a
''' hex apart, odd columns half a hex lower. Maps that loop wrap around left and right.
''' </summary>
Public Class MapPartClass
    Inherits SubPartClass

    Private game As GameClass
    Private InfoMode As Boolean
    Private Zoom As Integer
    ''' <summary>
    ''' Hex size and column step at this zoom: 64x48 at 0, 32x24 at -1, 128x96 above 0.
    ''' </summary>
    Private HexW As Integer
    Private HexH As Integer
    Private StepX As Integer

    ''' <summary>
    ''' tinfomode draws the hexes in DrawHex's info mode.
    ''' </summary>
    Public Sub New(ByVal twidth As Integer, ByVal theight As Integer, ByVal tgame As GameClass, Optional ByVal tinfomode As Boolean = False, Optional ByVal tzoom As Integer = 0)
        MyBase.New(twidth, theight)
        game = tgame
        InfoMode = tinfomode
        Zoom = tzoom
        HexW = 64 : HexH = 48
        If Zoom = -1 Then
            HexW = 32 : HexH = 24
        ElseIf Zoom > 0 Then
            HexW = 128 : HexH = 96
        End If
        StepX = CInt(HexW * 53 / 64)
    End Sub

    ''' <summary>
    ''' Map column shown at view column col, or -1 beyond the map's edge.
    ''' </summary>
    Private Function ColumnAt(ByVal col As Integer) As Integer
        Dim m As Integer = game.EditObj.MapSelected
        Dim cx As Integer = game.CornerX + col
        If game.Data.MapObj(m).MapLoop Then
            If cx > game.Data.MapObj(m).MapWidth Then cx = cx - (game.Data.MapObj(m).MapWidth + 1)
            If cx < 0 Then cx = cx + game.Data.MapObj(m).MapWidth + 1
        End If
        If cx < 0 Or cx > game.Data.MapObj(m).MapWidth Then Return -1
        Return cx
    End Function

    ''' <summary>
    ''' View column of map column cx, -1 when it is not in view.
    ''' </summary>
    Private Function ViewColumn(ByVal cx As Integer) As Integer
        Dim m As Integer = game.EditObj.MapSelected
        Dim col As Integer = cx - game.CornerX
        If game.Data.MapObj(m).MapLoop And col < 0 Then col = col + game.Data.MapObj(m).MapWidth + 1
        If col < 0 Or col * StepX > OwnBitmap.Width Then Return -1
        Return col
    End Function

    ''' <summary>
    ''' Draws the view columns col1 to col2 and rows row1 to row2 (view numbering) onto g.
    ''' </summary>
    Private Sub PaintArea(ByVal g As Graphics, ByVal col1 As Integer, ByVal col2 As Integer, ByVal row1 As Integer, ByVal row2 As Integer)
        Dim m As Integer = game.EditObj.MapSelected
        For col As Integer = col1 To col2
            Dim cx As Integer = ColumnAt(col)
            If cx > -1 Then
                For row As Integer = row1 To row2
                    Dim cy As Integer = game.CornerY + row
                    If cy >= 0 And cy <= game.Data.MapObj(m).MapHeight Then
                        Dim py As Integer = row * HexH
                        If cx Mod 2 > 0 Then py = py + HexH / 2
                        game.CustomBitmapObj.DrawHex(cx, cy, m, InfoMode, False, False, g, col * StepX, py, 255, Zoom)
                    End If
                Next
            End If
        Next
    End Sub

    Private Function LastCol() As Integer
        Return CInt(Int(OwnBitmap.Width / StepX)) + 1
    End Function

    Private Function LastRow() As Integer
        Return CInt(Int(OwnBitmap.Height / HexH)) + 1
    End Function

    Public Overrides Function Paint() As Bitmap
        Dim g As Graphics = Graphics.FromImage(OwnBitmap)
        g.Clear(Color.Black)
        PaintArea(g, 0, LastCol(), -1, LastRow())
        g.Dispose()
        Return OwnBitmap
    End Function

    ''' <summary>
    ''' Moves the picture by dx,dy pixels, leaving black where nothing was.
    ''' </summary>
    Private Function MoveImage(ByVal dx As Integer, ByVal dy As Integer) As Graphics
        Dim old As New Bitmap(OwnBitmap)
        Dim g As Graphics = Graphics.FromImage(OwnBitmap)
        g.Clear(Color.Black)
        DrawMod.DrawSimple(g, old, dx, dy)
        old.Dispose()
        Return g
    End Function

    ''' <summary>
    ''' The corner moved one column right: the picture moves left and the right edge is drawn.
    ''' </summary>
    Public Overrides Sub ShiftLeft()
        Dim g As Graphics = MoveImage(-StepX, 0)
        PaintArea(g, LastCol() - 2, LastCol(), -1, LastRow())
        g.Dispose()
    End Sub

    Public Overrides Sub ShiftRight()
        Dim g As Graphics = MoveImage(StepX, 0)
        PaintArea(g, 0, 1, -1, LastRow())
        g.Dispose()
    End Sub

    ''' <summary>
    ''' The corner moved one row down: the picture moves up and the bottom edge is drawn.
    ''' </summary>
    Public Overrides Sub ShiftUp()
        Dim g As Graphics = MoveImage(0, -HexH)
        PaintArea(g, 0, LastCol(), LastRow() - 2, LastRow())
        g.Dispose()
    End Sub

    Public Overrides Sub ShiftDown()
        Dim g As Graphics = MoveImage(0, HexH)
        PaintArea(g, 0, LastCol(), -1, 1)
        g.Dispose()
    End Sub

    ''' <summary>
    ''' The hex under pixel x,y; onmap is False outside the map.
    ''' </summary>
    Public Overrides Function ClickMap(ByVal x As Integer, ByVal y As Integer) As Coordinate
        Dim c As New Coordinate
        c.map = game.EditObj.MapSelected
        c.onmap = False
        Dim col As Integer = CInt(Int(x / StepX))
        Dim cx As Integer = ColumnAt(col)
        If cx = -1 Then Return c
        Dim yy As Integer = y
        If cx Mod 2 > 0 Then yy = yy - HexH / 2
        Dim cy As Integer = game.CornerY + CInt(Math.Floor(yy / HexH))
        If cy < 0 Or cy > game.Data.MapObj(c.map).MapHeight Then Return c
        c.x = cx
        c.y = cy
        c.onmap = True
        Return c
    End Function

    ''' <summary>
    ''' Draws the one hex cx,cy again (on g, or on the part's own picture when g is Nothing), the
    ''' selected hex at counteralpha, the whole hex at alpha.
    ''' </summary>
    Public Overrides Sub PaintCoordinate(ByVal g As Graphics, ByVal cx As Integer, ByVal cy As Integer, Optional ByVal counteralpha As Integer = 255, Optional ByVal alpha As Integer = 255)
        Dim m As Integer = game.EditObj.MapSelected
        If cx < 0 Or cy < 0 Then Exit Sub
        Dim col As Integer = ViewColumn(cx)
        If col = -1 Then Exit Sub
        Dim py As Integer = (cy - game.CornerY) * HexH
        If cx Mod 2 > 0 Then py = py + HexH / 2
        Dim owng As Boolean = IsNothing(g)
        If owng Then g = Graphics.FromImage(OwnBitmap)
        If alpha >= 255 Then
            game.CustomBitmapObj.DrawHex(cx, cy, m, InfoMode, False, False, g, col * StepX, py, counteralpha, Zoom)
        Else
            Dim bm As Bitmap = game.CustomBitmapObj.DrawHex(cx, cy, m, InfoMode, False, False, Nothing, 0, 0, counteralpha, Zoom)
            DrawMod.Draw(g, bm, col * StepX, py, 0, 0, 0, alpha / 255)
        End If
        If owng Then g.Dispose()
    End Sub
End Class
