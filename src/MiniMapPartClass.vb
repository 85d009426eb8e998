''' <summary>
''' The whole selected map in small, made by game.CustomBitmapObj.MakeMiniMap and kept in
''' game.EditObj.MiniMap so it is only made again when that bitmap does not fit. A white frame
''' marks the part of the map a linked map view of tviewwidth by tviewheight pixels shows from
''' game.CornerX, CornerY; a click centres that view on the clicked hex.
''' </summary>
Public Class MiniMapPartClass
    Inherits SubPartClass

    Private game As GameClass
    Private AlsoUnits As Boolean
    Private RealHex As Boolean
    Private AlsoShading As Boolean
    Private ViewWidth As Integer
    Private ViewHeight As Integer
    Private Zoom As Integer
    Private HumanPlayer As Integer

    ''' <summary>
    ''' tviewwidth and tviewheight are the pixel size of the linked map view (-1 for the normal map
    ''' window above the 265-pixel bottom panels), tzoom its zoom level; thumanplayer is whose fog
    ''' view is shown (-1 for the regime whose turn it is).
    ''' </summary>
    Public Sub New(ByVal tgame As GameClass, ByVal talsounits As Boolean, ByVal twidth As Integer, ByVal theight As Integer, Optional ByVal trealhex As Boolean = False, Optional ByVal talsoshading As Boolean = True, Optional ByVal tviewwidth As Integer = -1, Optional ByVal tviewheight As Integer = -1, Optional ByVal tzoom As Integer = 0, Optional ByVal thumanplayer As Integer = -1)
        MyBase.New(twidth, theight)
        game = tgame
        AlsoUnits = talsounits
        RealHex = trealhex
        AlsoShading = talsoshading
        ViewWidth = tviewwidth
        ViewHeight = tviewheight
        If ViewWidth = -1 Then ViewWidth = game.ScreenWidth
        If ViewHeight = -1 Then ViewHeight = game.ScreenHeight - 265
        Zoom = tzoom
        HumanPlayer = thumanplayer
    End Sub

    ''' <summary>
    ''' Cell size and offsets MakeMiniMap uses, so the frame and clicks line up with its picture.
    ''' </summary>
    Private Sub GetCell(ByRef cell As Single, ByRef offx As Integer, ByRef offy As Integer)
        Dim w As Integer = OwnBitmap.Width
        Dim h As Integer = OwnBitmap.Height
        Dim usew As Single = w / (game.Data.MapObj(game.EditObj.MapSelected).MapWidth + 1)
        Dim useh As Single = h / (game.Data.MapObj(game.EditObj.MapSelected).MapHeight + 1)
        offx = 0
        offy = 0
        If usew > useh Then
            offx = w / 2 - ((useh / usew) * (w / 2))
            usew = useh
        End If
        If useh > usew Then
            offy = h / 2 - ((usew / useh) * (h / 2))
            useh = usew
        End If
        cell = usew
    End Sub

    ''' <summary>
    ''' Number of hex columns and rows the linked view shows.
    ''' </summary>
    Private Sub GetViewSize(ByRef cols As Integer, ByRef rows As Integer)
        Dim hexw As Integer = 64
        Dim hexh As Integer = 48
        If Zoom = -1 Then
            hexw = 32 : hexh = 24
        ElseIf Zoom > 0 Then
            hexw = 128 : hexh = 96
        End If
        cols = CInt(Int(ViewWidth / (hexw * 53 / 64)))
        rows = CInt(Int(ViewHeight / hexh))
    End Sub

    Public Overrides Function Paint() As Bitmap
        Dim w As Integer = OwnBitmap.Width
        Dim h As Integer = OwnBitmap.Height
        If IsNothing(game.EditObj.MiniMap) OrElse game.EditObj.MiniMap.Width <> w OrElse game.EditObj.MiniMap.Height <> h Then
            game.EditObj.MiniMap = New Bitmap(w, h, Imaging.PixelFormat.Format32bppPArgb)
            game.EditObj.MiniMap.SetResolution(DrawMod.DPIx, DrawMod.DPIy)
            game.CustomBitmapObj.MakeMiniMap(game.EditObj.MiniMap, w, h, AlsoUnits, RealHex, AlsoShading, False, HumanPlayer)
        End If
        Dim g As Graphics = Graphics.FromImage(OwnBitmap)
        g.CompositingMode = Drawing2D.CompositingMode.SourceCopy
        DrawMod.DrawSimple(g, game.EditObj.MiniMap, 0, 0)
        g.CompositingMode = Drawing2D.CompositingMode.SourceOver
        If game.Data.MapObj(game.EditObj.MapSelected).MapWidth > -1 And game.Data.MapObj(game.EditObj.MapSelected).MapHeight > -1 Then
            Dim cell As Single, offx, offy, cols, rows As Integer
            GetCell(cell, offx, offy)
            GetViewSize(cols, rows)
            DrawMod.DrawRectangle(g, offx + CInt(game.CornerX * cell), offy + CInt(game.CornerY * cell), CInt(cols * cell), CInt(rows * cell), 255, 255, 255, 255, 1)
        End If
        g.Dispose()
        Return OwnBitmap
    End Function

    ''' <summary>
    ''' Moves game.CornerX, CornerY so the linked view is centred on the clicked hex, kept inside
    ''' the map. Returns 1, or -1 when there is no map.
    ''' </summary>
    Public Overrides Function Click(ByVal x As Integer, ByVal y As Integer, Optional ByVal b As Integer = 1) As Integer
        Dim mapw As Integer = game.Data.MapObj(game.EditObj.MapSelected).MapWidth
        Dim maph As Integer = game.Data.MapObj(game.EditObj.MapSelected).MapHeight
        If mapw = -1 Or maph = -1 Then Return -1
        Dim cell As Single, offx, offy, cols, rows As Integer
        GetCell(cell, offx, offy)
        GetViewSize(cols, rows)
        Dim hx As Integer = CInt(Int((x - offx) / cell))
        Dim hy As Integer = CInt(Int((y - offy) / cell))
        game.CornerX = hx - CInt(Int(cols / 2))
        game.CornerY = hy - CInt(Int(rows / 2))
        If game.CornerX > mapw + 1 - cols Then game.CornerX = mapw + 1 - cols
        If game.CornerY > maph + 1 - rows Then game.CornerY = maph + 1 - rows
        If game.CornerX < 0 Then game.CornerX = 0
        If game.CornerY < 0 Then game.CornerY = 0
        Return 1
    End Function
End Class
