Imports System.Drawing.Drawing2D
Imports System.Drawing.Imaging

''' <summary>
''' GDI+ drawing helpers used by every screen and bitmap builder, plus the few values the whole
''' program shares: the hub (TGame), the chosen mod file, the screen DPI, the mouse state and the
''' one random number generator.
''' </summary>
Public Module DrawMod
    ''' <summary>The one GameClass; set by GameClass.New and again by Form1.</summary>
    Public TGame As GameClass
    ''' <summary>Mod settings file relative to the program folder, set by Form1.Startup.</summary>
    Public ModFile As String = "defaultmod.txt"
    ''' <summary>Resolution given to new bitmaps; 96 until Form1 reads the window's own.</summary>
    Public DPIx As Single = 96
    Public DPIy As Single = 96
    Public MouseClicked As Boolean
    ''' <summary>The game's shared random number generator.</summary>
    Public RandyNumber As New Random()

    ''' <summary>
    ''' Draws the bitmap at x,y in its own size.
    ''' </summary>
    Public Sub DrawSimple(ByVal g As Graphics, ByVal bmp As Bitmap, ByVal x As Integer, ByVal y As Integer)
        If IsNothing(bmp) Then Exit Sub
        g.DrawImage(bmp, New Rectangle(x, y, bmp.Width, bmp.Height), 0, 0, bmp.Width, bmp.Height, GraphicsUnit.Pixel)
    End Sub

    ''' <summary>
    ''' Copies the part of the bitmap inside rect to the same place (used to repaint a clip area).
    ''' </summary>
    Public Sub DrawSimplePart(ByVal g As Graphics, ByVal bmp As Bitmap, ByVal rect As Rectangle)
        If IsNothing(bmp) Then Exit Sub
        g.DrawImage(bmp, rect, rect, GraphicsUnit.Pixel)
    End Sub

    ''' <summary>
    ''' Draws the source rectangle of the bitmap into the destination rectangle.
    ''' </summary>
    Public Sub DrawSimplePart2(ByVal g As Graphics, ByVal bmp As Bitmap, ByVal srcrect As Rectangle, ByVal destrect As Rectangle)
        If IsNothing(bmp) Then Exit Sub
        g.DrawImage(bmp, destrect, srcrect, GraphicsUnit.Pixel)
    End Sub

    ''' <summary>
    ''' Draws the whole bitmap stretched to w x h at x,y; smooth picks high quality interpolation.
    ''' </summary>
    Public Sub DrawScaled(ByVal g As Graphics, ByVal bmp As Bitmap, ByVal x As Integer, ByVal y As Integer, ByVal w As Integer, ByVal h As Integer, Optional ByVal smooth As Boolean = False)
        If IsNothing(bmp) Then Exit Sub
        Dim oldmode As InterpolationMode = g.InterpolationMode
        If smooth Then g.InterpolationMode = InterpolationMode.HighQualityBicubic
        g.DrawImage(bmp, New Rectangle(x, y, w, h), 0, 0, bmp.Width, bmp.Height, GraphicsUnit.Pixel)
        g.InterpolationMode = oldmode
    End Sub

    ''' <summary>
    ''' Draws the bitmap at x,y through a colour matrix: r, gg and b are added to the red, green and
    ''' blue channels (-1 .. 1, so -1 + c/256 tints a white sprite to c) and alpha scales its opacity.
    ''' </summary>
    Public Sub Draw(ByVal g As Graphics, ByVal bmp As Bitmap, ByVal x As Integer, ByVal y As Integer, ByVal r As Single, ByVal gg As Single, ByVal b As Single, ByVal alpha As Single)
        If IsNothing(bmp) Then Exit Sub
        Dim cm As New ColorMatrix()
        cm.Matrix00 = 1
        cm.Matrix11 = 1
        cm.Matrix22 = 1
        cm.Matrix33 = alpha
        cm.Matrix44 = 1
        cm.Matrix40 = r
        cm.Matrix41 = gg
        cm.Matrix42 = b
        Dim ia As New ImageAttributes()
        ia.SetColorMatrix(cm, ColorMatrixFlag.Default, ColorAdjustType.Bitmap)
        g.DrawImage(bmp, New Rectangle(x, y, bmp.Width, bmp.Height), 0, 0, bmp.Width, bmp.Height, GraphicsUnit.Pixel, ia)
        ia.Dispose()
    End Sub

    ''' <summary>
    ''' Fills the whole graphics with one colour.
    ''' </summary>
    Public Sub Clear(ByVal g As Graphics, ByVal r As Integer, ByVal gg As Integer, ByVal b As Integer, ByVal a As Integer)
        g.Clear(Color.FromArgb(a, r, gg, b))
    End Sub

    ''' <summary>
    ''' Fills a rectangle with one colour (alpha 255 unless given).
    ''' </summary>
    Public Sub DrawBlock(ByVal g As Graphics, ByVal x As Integer, ByVal y As Integer, ByVal w As Integer, ByVal h As Integer, ByVal r As Integer, ByVal gg As Integer, ByVal b As Integer, Optional ByVal a As Integer = 255)
        Using br As New SolidBrush(Color.FromArgb(a, r, gg, b))
            g.FillRectangle(br, x, y, w, h)
        End Using
    End Sub

    ''' <summary>
    ''' Fills a rectangle with a colour running from col1 at the left to col2 at the right.
    ''' </summary>
    Public Sub DrawBlockGradient(ByVal g As Graphics, ByVal x As Integer, ByVal y As Integer, ByVal w As Integer, ByVal h As Integer, ByVal col1 As Color, ByVal col2 As Color)
        If w < 1 Or h < 1 Then Exit Sub
        Using br As New LinearGradientBrush(New Rectangle(x, y, w, h), col1, col2, LinearGradientMode.Horizontal)
            g.FillRectangle(br, x, y, w, h)
        End Using
    End Sub

    ''' <summary>
    ''' Fills a rectangle with a colour running from col1 at the top to col2 at the bottom.
    ''' </summary>
    Public Sub DrawBlockGradient2(ByVal g As Graphics, ByVal x As Integer, ByVal y As Integer, ByVal w As Integer, ByVal h As Integer, ByVal col1 As Color, ByVal col2 As Color)
        If w < 1 Or h < 1 Then Exit Sub
        Using br As New LinearGradientBrush(New Rectangle(x, y, w, h), col1, col2, LinearGradientMode.Vertical)
            g.FillRectangle(br, x, y, w, h)
        End Using
    End Sub

    ''' <summary>
    ''' Draws the outline of a rectangle with a pen of the given width. Channels above 255 count as
    ''' 255 (the mini map outlines units in the regime colour doubled).
    ''' </summary>
    Public Sub DrawRectangle(ByVal g As Graphics, ByVal x As Integer, ByVal y As Integer, ByVal w As Integer, ByVal h As Integer, ByVal r As Integer, ByVal gg As Integer, ByVal b As Integer, ByVal a As Integer, Optional ByVal thickness As Integer = 1)
        Using p As New Pen(Color.FromArgb(a, Math.Min(255, r), Math.Min(255, gg), Math.Min(255, b)), thickness)
            g.DrawRectangle(p, x, y, w, h)
        End Using
    End Sub

    ''' <summary>
    ''' Draws a line from x1,y1 to x2,y2 with a pen of the given width.
    ''' </summary>
    Public Sub drawLine(ByVal g As Graphics, ByVal x1 As Integer, ByVal y1 As Integer, ByVal x2 As Integer, ByVal y2 As Integer, ByVal r As Integer, ByVal gg As Integer, ByVal b As Integer, ByVal a As Integer, Optional ByVal thickness As Integer = 1)
        Using p As New Pen(Color.FromArgb(a, r, gg, b), thickness)
            g.DrawLine(p, x1, y1, x2, y2)
        End Using
    End Sub

    ''' <summary>
    ''' Draws a bevelled frame around the rectangle: light on the top and left, dark on the bottom
    ''' and right. The corner pixels outside the bevel are restored from backbitmap into ownbitmap.
    ''' lightalpha and darkalpha give the edges' opacity; -1 means opaque.
    ''' </summary>
    Public Sub DrawFrame(ByVal ownbitmap As Bitmap, ByVal backbitmap As Bitmap, ByVal g As Graphics, ByVal x As Integer, ByVal y As Integer, ByVal w As Integer, ByVal h As Integer, ByVal lightalpha As Integer, ByVal darkalpha As Integer)
        If lightalpha < 0 Then lightalpha = 255
        If darkalpha < 0 Then darkalpha = 255
        If Not IsNothing(backbitmap) And Not IsNothing(ownbitmap) Then
            Dim rect As Rectangle
            For Each rect In New Rectangle() {New Rectangle(x - 2, y - 2, 2, 2), New Rectangle(x + w, y - 2, 2, 2), New Rectangle(x - 2, y + h, 2, 2), New Rectangle(x + w, y + h, 2, 2)}
                If rect.X >= 0 And rect.Y >= 0 And rect.Right <= Math.Min(backbitmap.Width, ownbitmap.Width) And rect.Bottom <= Math.Min(backbitmap.Height, ownbitmap.Height) Then
                    g.DrawImage(backbitmap, rect, rect, GraphicsUnit.Pixel)
                End If
            Next
        End If
        Using light As New Pen(Color.FromArgb(lightalpha, 210, 200, 170), 2), dark As New Pen(Color.FromArgb(darkalpha, 40, 30, 20), 2)
            g.DrawLine(light, x - 1, y - 1, x + w, y - 1)
            g.DrawLine(light, x - 1, y - 1, x - 1, y + h)
            g.DrawLine(dark, x - 1, y + h, x + w + 1, y + h)
            g.DrawLine(dark, x + w, y - 1, x + w, y + h + 1)
        End Using
    End Sub

    ''' <summary>
    ''' Fills a panel area with a dark brown leather tone that shades towards its lower edge, with a
    ''' darker rim.
    ''' </summary>
    Public Sub DrawLeather(ByVal g As Graphics, ByVal x As Integer, ByVal y As Integer, ByVal w As Integer, ByVal h As Integer)
        DrawBlockGradient2(g, x, y, w, h, Color.FromArgb(255, 96, 64, 40), Color.FromArgb(255, 60, 38, 22))
        DrawRectangle(g, x, y, w - 1, h - 1, 40, 24, 12, 255, 2)
    End Sub

    ''' <summary>
    ''' Draws the commander portrait of historical unit hisnr scaled into the rectangle, with a
    ''' black border. With no portrait the rectangle is filled dark.
    ''' </summary>
    Public Sub DrawOfficer(ByVal g As Graphics, ByVal hisnr As Integer, ByVal x As Integer, ByVal y As Integer, ByVal w As Integer, ByVal h As Integer)
        If hisnr > -1 AndAlso TGame.Data.HistoricalUnitObj(hisnr).CommanderSpriteID > -1 Then
            DrawScaled(g, BitmapStore.GetBitmap(TGame.Data.HistoricalUnitObj(hisnr).CommanderSpriteID, 0), x, y, w, h, True)
        Else
            DrawBlock(g, x, y, w, h, 30, 30, 30, 255)
        End If
        DrawRectangle(g, x, y, w, h, 0, 0, 0, 255, 1)
    End Sub

    ''' <summary>
    ''' Writes text in white at x,y.
    ''' </summary>
    Public Sub DrawText(ByVal g As Graphics, ByVal s As String, ByVal f As Font, ByVal x As Integer, ByVal y As Integer)
        DrawTextColoured(g, s, f, x, y, Color.White)
    End Sub

    ''' <summary>
    ''' Writes text in the given colour at x,y.
    ''' </summary>
    Public Sub DrawTextColoured(ByVal g As Graphics, ByVal s As String, ByVal f As Font, ByVal x As Integer, ByVal y As Integer, ByVal c As Color)
        If IsNothing(s) Or IsNothing(f) Then Exit Sub
        Using br As New SolidBrush(c)
            g.TextRenderingHint = Drawing.Text.TextRenderingHint.AntiAlias
            g.DrawString(s, f, br, x, y)
        End Using
    End Sub

    ''' <summary>
    ''' Writes panel text in the given colour; with shadow a black copy is drawn one pixel down
    ''' and right first.
    ''' </summary>
    Public Sub DrawTextColouredBradatro(ByVal g As Graphics, ByVal s As String, ByVal f As Font, ByVal x As Integer, ByVal y As Integer, ByVal c As Color, ByVal shadow As Boolean)
        If shadow Then DrawTextColoured(g, s, f, x + 1, y + 1, Color.FromArgb(c.A, 0, 0, 0))
        DrawTextColoured(g, s, f, x, y, c)
    End Sub

    ''' <summary>
    ''' Writes the small text on unit counters: crisp (no anti-aliasing) so it stays readable at
    ''' counter size; with shadow a black copy is drawn one pixel down and right first.
    ''' </summary>
    Public Sub DrawTextColouredBradatroCounter(ByVal g As Graphics, ByVal s As String, ByVal f As Font, ByVal x As Integer, ByVal y As Integer, ByVal c As Color, ByVal shadow As Boolean)
        If IsNothing(s) Or IsNothing(f) Then Exit Sub
        Dim oldhint As Drawing.Text.TextRenderingHint = g.TextRenderingHint
        g.TextRenderingHint = Drawing.Text.TextRenderingHint.SingleBitPerPixelGridFit
        If shadow Then
            Using br As New SolidBrush(Color.FromArgb(c.A, 0, 0, 0))
                g.DrawString(s, f, br, x + 1, y + 1)
            End Using
        End If
        Using br As New SolidBrush(c)
            g.DrawString(s, f, br, x, y)
        End Using
        g.TextRenderingHint = oldhint
    End Sub

    ''' <summary>
    ''' Writes text in the given colour over a black outline; thick draws the outline on all eight
    ''' sides, otherwise only on the four straight ones.
    ''' </summary>
    Public Sub DrawTextColouredOutline(ByVal g As Graphics, ByVal s As String, ByVal f As Font, ByVal x As Integer, ByVal y As Integer, ByVal c As Color, Optional ByVal thick As Boolean = True)
        Dim dx, dy As Integer
        For dx = -1 To 1
            For dy = -1 To 1
                If dx <> 0 Or dy <> 0 Then
                    If thick Or dx = 0 Or dy = 0 Then DrawTextColoured(g, s, f, x + dx, y + dy, Color.FromArgb(c.A, 0, 0, 0))
                End If
            Next
        Next
        DrawTextColoured(g, s, f, x, y, c)
    End Sub

    ''' <summary>
    ''' Writes white text with a black outline.
    ''' </summary>
    Public Sub DrawTextOutline(ByVal g As Graphics, ByVal s As String, ByVal f As Font, ByVal x As Integer, ByVal y As Integer)
        DrawTextColouredOutline(g, s, f, x, y, Color.White, True)
    End Sub

    ''' <summary>
    ''' Writes white text running top to bottom from x,y.
    ''' </summary>
    Public Sub DrawTextVert(ByVal g As Graphics, ByVal s As String, ByVal f As Font, ByVal x As Integer, ByVal y As Integer)
        If IsNothing(s) Or IsNothing(f) Then Exit Sub
        ' Turned a quarter clockwise about x,y, so the tops of the letters face right and the
        ' text runs down from y, taking the text's height to the right of x.
        Dim oldstate As Drawing2D.GraphicsState = g.Save()
        g.TranslateTransform(x + g.MeasureString(s, f).Height, y)
        g.RotateTransform(90)
        Using br As New SolidBrush(Color.White)
            g.DrawString(s, f, br, 0, 0)
        End Using
        g.Restore(oldstate)
    End Sub
End Module
