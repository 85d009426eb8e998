''' <summary>
''' A line of text on a transparent twidth by theight part, optionally over a sprite, over a
''' progress bar, outlined, highlighted or framed.
''' </summary>
Public Class TextPartClass
    Inherits SubPartClass

    Private OwnText As String
    Private OwnFont As Font
    Private Center As Boolean
    Private BackSprite As Integer
    Private Outline As Boolean
    Private Highlight As Boolean
    Private Percent As Integer
    Private Frame As Boolean

    ''' <summary>
    ''' tcenter centres the text; tbacksprite (-1 none) is drawn behind it; toutline draws it
    ''' outlined; thighlight draws it yellow instead of white; tpercent (-1 none) fills that
    ''' percentage of the part as a bar behind the text; tframe draws a border.
    ''' </summary>
    Public Sub New(ByVal ttext As String, ByVal tfont As Font, ByVal twidth As Integer, ByVal theight As Integer, ByVal tcenter As Boolean, Optional ByVal tbacksprite As Integer = -1, Optional ByVal tDescript As String = "", Optional ByVal toutline As Boolean = False, Optional ByVal thighlight As Boolean = False, Optional ByVal tpercent As Integer = -1, Optional ByVal tframe As Boolean = False)
        MyBase.New(twidth, theight)
        OwnText = ttext
        OwnFont = tfont
        Center = tcenter
        BackSprite = tbacksprite
        Descript = tDescript
        Outline = toutline
        Highlight = thighlight
        Percent = tpercent
        Frame = tframe
    End Sub

    Public Overrides Function Paint() As Bitmap
        Dim w As Integer = OwnBitmap.Width
        Dim h As Integer = OwnBitmap.Height
        Dim g As Graphics = Graphics.FromImage(OwnBitmap)
        g.Clear(Color.Transparent)
        If BackSprite > -1 Then DrawMod.DrawSimple(g, BitmapStore.GetBitmap(BackSprite, 0), 0, 0)
        If Percent > -1 Then
            DrawMod.DrawBlock(g, 0, 0, w, h, 0, 0, 0, 120)
            DrawMod.DrawBlock(g, 0, 0, CInt(w * Math.Min(100, Percent) / 100), h, 0, 120, 0, 160)
        End If
        Dim sz As SizeF = g.MeasureString(OwnText, OwnFont)
        Dim tx As Integer = 0
        If Center Then tx = CInt((w - sz.Width) / 2)
        Dim ty As Integer = CInt((h - sz.Height) / 2)
        If ty < 0 Then ty = 0
        Dim col As Color = Color.White
        If Highlight Then col = Color.Yellow
        If Outline Then
            DrawMod.DrawTextColouredOutline(g, OwnText, OwnFont, tx, ty, col, False)
        Else
            DrawMod.DrawTextColoured(g, OwnText, OwnFont, tx, ty, col)
        End If
        If Frame Then DrawMod.DrawRectangle(g, 0, 0, w - 1, h - 1, 200, 200, 200, 255, 1)
        g.Dispose()
        Return OwnBitmap
    End Function
End Class
