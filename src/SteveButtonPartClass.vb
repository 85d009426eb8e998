''' <summary>
''' A picture button: sprite tbmpnr from BitmapStore (or a ready bitmap) on a patch of the window
''' background, with a white frame while the pointer is over it.
''' </summary>
Public Class SteveButtonPartClass
    Inherits SubPartClass

    Private OwnBitmapNr As Integer
    ''' <summary>
    ''' Picture drawn instead of the sprite when given.
    ''' </summary>
    Private Picture As Bitmap
    Private backbitmap As Bitmap

    ''' <summary>
    ''' The button takes the picture's size; tbackbitmap at bbx,bby is the background under it.
    ''' </summary>
    Public Sub New(ByVal tbmpnr As Integer, Optional ByVal tpicture As Bitmap = Nothing, Optional ByVal tDescript As String = "", Optional ByRef tbackbitmap As Bitmap = Nothing, Optional ByVal bbx As Integer = -1, Optional ByVal bby As Integer = -1)
        MyBase.New(1, 1)
        OwnBitmapNr = tbmpnr
        Picture = tpicture
        Descript = tDescript
        If IsNothing(Picture) Then Picture = BitmapStore.GetBitmap(OwnBitmapNr, 0)
        Resize(Picture.Width, Picture.Height)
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
        DrawButton(True)
        Return OwnBitmap
    End Function

    Private Sub DrawButton(ByVal lit As Boolean)
        Dim g As Graphics = Graphics.FromImage(OwnBitmap)
        g.CompositingMode = Drawing2D.CompositingMode.SourceCopy
        If IsNothing(backbitmap) Then
            g.Clear(Color.Transparent)
        Else
            DrawMod.DrawSimple(g, backbitmap, 0, 0)
        End If
        g.CompositingMode = Drawing2D.CompositingMode.SourceOver
        DrawMod.DrawSimple(g, Picture, 0, 0)
        If lit Then DrawMod.DrawRectangle(g, 0, 0, OwnBitmap.Width - 1, OwnBitmap.Height - 1, 255, 255, 255, 255, 1)
        g.Dispose()
    End Sub

    ''' <summary>
    ''' Returns 1 for a press.
    ''' </summary>
    Public Overrides Function Click(ByVal x As Integer, ByVal y As Integer, Optional ByVal b As Integer = 1) As Integer
        Return 1
    End Function
End Class
