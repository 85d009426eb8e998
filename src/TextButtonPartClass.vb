''' <summary>
''' A push button showing a line of text. It sits on a patch copied once from the window
''' background, draws a dark frame with the text centred in it, and a lighter frame while the
''' pointer is over it. An inactive button shows grey text and ignores clicks.
''' </summary>
Public Class TextButtonPartClass
    Inherits SubPartClass

    Private ButtonText As String
    Private OwnFont As Font
    Private Inactive As Boolean
    Private Red As Boolean
    Private BradatroStyle As Boolean
    Private BradatroText As Boolean
    ''' <summary>
    ''' Crop of the window background under the button, Nothing when none was given.
    ''' </summary>
    Private backbitmap As Bitmap

    ''' <summary>
    ''' ttext on a twidth by theight button; tbackbitmap at bbx,bby is the background under it.
    ''' tinactive greys it out, tred tints it red, tfont (or Arial bold of tfontsize pixels) is the
    ''' text font, tBradatro gives the gradient look in the game's colours and tBradatroText draws
    ''' the text in that style.
    ''' </summary>
    Public Sub New(ByVal ttext As String, ByVal twidth As Integer, Optional ByVal tDescript As String = "", Optional ByRef tbackbitmap As Bitmap = Nothing, Optional ByVal bbx As Integer = -1, Optional ByVal bby As Integer = -1, Optional ByVal tinactive As Boolean = False, Optional ByVal tred As Boolean = False, Optional ByVal theight As Integer = 35, Optional ByVal tfontsize As Integer = 13, Optional ByVal tfont As Font = Nothing, Optional ByVal tBradatro As Boolean = False, Optional ByVal tBradatroText As Boolean = False)
        MyBase.New(twidth, theight)
        ButtonText = ttext
        Descript = tDescript
        Inactive = tinactive
        Red = tred
        BradatroStyle = tBradatro
        BradatroText = tBradatroText
        If IsNothing(tfont) Then
            OwnFont = New Font("Arial", tfontsize, FontStyle.Bold, GraphicsUnit.Pixel)
        Else
            OwnFont = tfont
        End If
        If Not IsNothing(tbackbitmap) Then
            backbitmap = New Bitmap(OwnBitmap.Width, OwnBitmap.Height, Imaging.PixelFormat.Format32bppPArgb)
            backbitmap.SetResolution(DrawMod.DPIx, DrawMod.DPIy)
            Dim g As Graphics = Graphics.FromImage(backbitmap)
            g.CompositingMode = Drawing2D.CompositingMode.SourceCopy
            g.DrawImage(tbackbitmap, New Rectangle(0, 0, OwnBitmap.Width, OwnBitmap.Height), New Rectangle(bbx, bby, OwnBitmap.Width, OwnBitmap.Height), GraphicsUnit.Pixel)
            g.Dispose()
        End If
    End Sub

    Public Overrides Function Paint() As Bitmap
        DrawButton(False)
        Return OwnBitmap
    End Function

    Public Overrides Function PaintOverlay() As Bitmap
        DrawButton(Not Inactive)
        Return OwnBitmap
    End Function

    Private Sub DrawButton(ByVal lit As Boolean)
        Dim w As Integer = OwnBitmap.Width
        Dim h As Integer = OwnBitmap.Height
        Dim g As Graphics = Graphics.FromImage(OwnBitmap)
        g.CompositingMode = Drawing2D.CompositingMode.SourceCopy
        If IsNothing(backbitmap) Then
            g.Clear(Color.Transparent)
        Else
            DrawMod.DrawSimple(g, backbitmap, 0, 0)
        End If
        g.CompositingMode = Drawing2D.CompositingMode.SourceOver
        Dim fillalpha As Integer = 170
        If lit Then fillalpha = 230
        If BradatroStyle Then
            Dim c1 As Color = DrawMod.TGame.BradatroCol1
            Dim c2 As Color = DrawMod.TGame.BradatroCol2
            DrawMod.DrawBlockGradient2(g, 1, 1, w - 2, h - 2, Color.FromArgb(fillalpha, c1.R, c1.G, c1.B), Color.FromArgb(fillalpha, c2.R, c2.G, c2.B))
        ElseIf Red Then
            DrawMod.DrawBlock(g, 1, 1, w - 2, h - 2, 110, 20, 20, fillalpha)
        Else
            DrawMod.DrawBlock(g, 1, 1, w - 2, h - 2, 30, 30, 30, fillalpha)
        End If
        If lit Then
            DrawMod.DrawRectangle(g, 0, 0, w - 1, h - 1, 255, 255, 255, 255, 1)
        Else
            DrawMod.DrawRectangle(g, 0, 0, w - 1, h - 1, 150, 150, 150, 255, 1)
        End If
        Dim sz As SizeF = g.MeasureString(ButtonText, OwnFont)
        Dim tx As Integer = CInt((w - sz.Width) / 2)
        Dim ty As Integer = CInt((h - sz.Height) / 2)
        Dim col As Color = Color.White
        If Inactive Then col = Color.Gray
        If BradatroText Then
            DrawMod.DrawTextColouredBradatro(g, ButtonText, OwnFont, tx, ty, col, False)
        Else
            DrawMod.DrawTextColoured(g, ButtonText, OwnFont, tx, ty, col)
        End If
        g.Dispose()
    End Sub

    ''' <summary>
    ''' Returns 1 for a press, -1 when the button is inactive.
    ''' </summary>
    Public Overrides Function Click(ByVal x As Integer, ByVal y As Integer, Optional ByVal b As Integer = 1) As Integer
        If Inactive Then Return -1
        Return 1
    End Function
End Class
