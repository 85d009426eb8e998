Imports irrklang
''' <summary>
''' Composes a square button image from a backdrop patch, a frame bitmap and an icon bitmap, all
''' drawn into the inherited OwnBitmap. The constructor optionally crops a patch out of a larger
''' backdrop once and keeps it. Paint and PaintOverlay then layer that patch, then a frame
''' picked by otherback, then the icon looked up by OwnBitmapNr, using plain or tinted drawing
''' according to colorized. The two methods differ only in using the plain or the "b" frame
''' bitmaps. Both write into the same OwnBitmap and return it.
''' </summary>
Public Class BradatroButtonPartClass
    Inherits SubPartClass

    ''' <summary>
    ''' Id handed to BitmapStore.GetBitmap for the icon layer; the same icon is used in both
    ''' states.
    ''' </summary>
    Private OwnBitmapNr As Integer
    ''' <summary>
    ''' Any value other than 0 or 1 skips both the frame and the icon, so only the backdrop
    ''' patch (if any) is drawn.
    ''' </summary>
    Private colorized As Integer ' 0=noc 1=colorize
    ''' <summary>
    ''' Private crop of the backdrop, sized to OwnBitmap; it stays Nothing when no backdrop is
    ''' given, and then no patch is drawn.
    ''' </summary>
    Private backbitmap As Bitmap
    ''' <summary>
    ''' Picks the frame: 0 uses BUTTONMARC1 with the icon inset at 2,2, and 1 to 4 use MARCBACK1
    ''' to MARCBACK4 with the icon at 0,0. Any other value draws neither frame nor icon.
    ''' </summary>
    Private otherback As Integer
    ''' <summary>
    ''' MyBase.New must run first because the crop below reads OwnBitmap.Width and Height. tsize
    ''' gives both sides of the button.
    ''' </summary>
    Public Sub New(ByVal tbmpnr As Integer, Optional ByVal tcolorized As Integer = 0, Optional ByVal tDescript As String = "", Optional ByRef tBackbitmap As Bitmap = Nothing, Optional ByVal bbx As Integer = -1, Optional ByVal bby As Integer = -1, Optional ByVal totherback As Integer = 0, Optional ByVal tsize As Integer = 35)
        MyBase.New(tsize, tsize)
        Me.OwnBitmapNr = tbmpnr
        Me.colorized = tcolorized
        Me.Descript = tDescript
        Me.otherback = totherback
        If Not IsNothing(tBackbitmap) Then
            ' The crop is taken once here, so later repaints do not read the source backdrop
            ' again. Its resolution is set to DPIx and DPIy.
            backbitmap = New Bitmap(OwnBitmap.Width, OwnBitmap.Height, Imaging.PixelFormat.Format32bppPArgb)
            backbitmap.SetResolution(DPIx, DPIy)
            With Graphics.FromImage(backbitmap)
                ' SourceCopy makes the copied pixels, alpha included, replace the new bitmap's
                ' content rather than blend into it. Example: with bbx=100, bby=40 and a 35 by
                ' 35 OwnBitmap, backdrop pixels x 100..134 and y 40..74 land at 0..34 and
                ' 0..34.
                .CompositingMode = Drawing2D.CompositingMode.SourceCopy
                .DrawImage(tBackbitmap, New Rectangle(0, 0, OwnBitmap.Width, OwnBitmap.Height), New Rectangle(bbx, bby, OwnBitmap.Width, OwnBitmap.Height), GraphicsUnit.Pixel)
                .CompositingMode = Drawing2D.CompositingMode.SourceOver
                .Dispose()
            End With
        End If
    End Sub

    ''' <summary>
    ''' Draws the normal state into OwnBitmap in place. Without a backdrop patch, the layers
    ''' blend over whatever OwnBitmap already held from an earlier paint.
    ''' </summary>
    Public Overrides Function Paint() As Bitmap
        Dim g As Graphics
        Dim bm As Bitmap
        g = Graphics.FromImage(OwnBitmap)
        If Not IsNothing(backbitmap) Then
            ' Copying rather than blending lets the patch wipe the previous frame and icon,
            ' transparent pixels included, so each repaint starts from the same base.
            ' Switching back to SourceOver lets the frame and icon blend over it.
            g.CompositingMode = Drawing2D.CompositingMode.SourceCopy
            DrawSimple(g, backbitmap, 0, 0)
            g.CompositingMode = Drawing2D.CompositingMode.SourceOver
        End If
        If colorized = 0 Then
            If otherback = 0 Then
                ' Layer order matters: the frame goes first and the icon on top, so swapping
                ' them would hide the icon.
                bm = BitmapStore.GetBitmap(TGame.BUTTONMARC1, 0)
                DrawSimple(g, bm, 0, 0)
                bm = BitmapStore.GetBitmap(OwnBitmapNr, 0)
                DrawSimple(g, bm, 2, 2)
            ElseIf otherback = 1 Then
                bm = BitmapStore.GetBitmap(TGame.MARCBACK1, 0)
                DrawSimple(g, bm, 0, 0)
                bm = BitmapStore.GetBitmap(OwnBitmapNr, 0)
                DrawSimple(g, bm, 0, 0)
            ElseIf otherback = 2 Then
                bm = BitmapStore.GetBitmap(TGame.MARCBACK2, 0)
                DrawSimple(g, bm, 0, 0)
                bm = BitmapStore.GetBitmap(OwnBitmapNr, 0)
                DrawSimple(g, bm, 0, 0)
            ElseIf otherback = 3 Then
                bm = BitmapStore.GetBitmap(TGame.MARCBACK3, 0)
                DrawSimple(g, bm, 0, 0)
                bm = BitmapStore.GetBitmap(OwnBitmapNr, 0)
                DrawSimple(g, bm, 0, 0)
            ElseIf otherback = 4 Then
                bm = BitmapStore.GetBitmap(TGame.MARCBACK4, 0)
                DrawSimple(g, bm, 0, 0)
                bm = BitmapStore.GetBitmap(OwnBitmapNr, 0)
                DrawSimple(g, bm, 0, 0)
            End If

        ElseIf colorized = 1 Then
            If otherback = 0 Then
                bm = BitmapStore.GetBitmap(TGame.BUTTONMARC1, 0)
                ' Same layers and offsets as the plain branch, but drawn through Draw, passing
                ' 0.2 as the last argument for the frame and 0.4 for the icon.
                Draw(g, bm, 0, 0, 0, 0, 0, 0.2)
                bm = BitmapStore.GetBitmap(OwnBitmapNr, 0)
                Draw(g, bm, 2, 2, 0, 0, 0, 0.4)
            ElseIf otherback = 1 Then
                bm = BitmapStore.GetBitmap(TGame.MARCBACK1, 0)
                Draw(g, bm, 0, 0, 0, 0, 0, 0.2)
                bm = BitmapStore.GetBitmap(OwnBitmapNr, 0)
                Draw(g, bm, 0, 0, 0, 0, 0, 0.4)
            ElseIf otherback = 2 Then
                bm = BitmapStore.GetBitmap(TGame.MARCBACK2, 0)
                Draw(g, bm, 0, 0, 0, 0, 0, 0.2)
                bm = BitmapStore.GetBitmap(OwnBitmapNr, 0)
                Draw(g, bm, 0, 0, 0, 0, 0, 0.4)
            ElseIf otherback = 3 Then
                bm = BitmapStore.GetBitmap(TGame.MARCBACK3, 0)
                Draw(g, bm, 0, 0, 0, 0, 0, 0.2)
                bm = BitmapStore.GetBitmap(OwnBitmapNr, 0)
                Draw(g, bm, 0, 0, 0, 0, 0, 0.4)
            ElseIf otherback = 4 Then
                bm = BitmapStore.GetBitmap(TGame.MARCBACK4, 0)
                Draw(g, bm, 0, 0, 0, 0, 0, 0.2)
                bm = BitmapStore.GetBitmap(OwnBitmapNr, 0)
                Draw(g, bm, 0, 0, 0, 0, 0, 0.4)
            End If
        End If
        g.Dispose()
        Return OwnBitmap
    End Function
    ''' <summary>
    ''' Highlighted counterpart of Paint with the same branching on colorized and otherback;
    ''' only the frame ids change to their "b" variants. With a backdrop patch, calling it fully
    ''' replaces what Paint drew, since both share OwnBitmap.
    ''' </summary>
    Public Overrides Function PaintOverlay() As Bitmap
        Dim g As Graphics
        Dim bm As Bitmap
        g = Graphics.FromImage(OwnBitmap)
        If Not IsNothing(backbitmap) Then
            g.CompositingMode = Drawing2D.CompositingMode.SourceCopy
            DrawSimple(g, backbitmap, 0, 0)
            g.CompositingMode = Drawing2D.CompositingMode.SourceOver
        End If
        If colorized = 0 Then
            If otherback = 0 Then
                ' Only this frame id differs from Paint; the icon and its 2,2 inset stay the
                ' same.
                bm = BitmapStore.GetBitmap(TGame.BUTTONMARC1b, 0)
                DrawSimple(g, bm, 0, 0)
                bm = BitmapStore.GetBitmap(OwnBitmapNr, 0)
                DrawSimple(g, bm, 2, 2)
            ElseIf otherback = 1 Then
                bm = BitmapStore.GetBitmap(TGame.MARCBACK1b, 0)
                DrawSimple(g, bm, 0, 0)
                bm = BitmapStore.GetBitmap(OwnBitmapNr, 0)
                DrawSimple(g, bm, 0, 0)
            ElseIf otherback = 2 Then
                bm = BitmapStore.GetBitmap(TGame.MARCBACK2b, 0)
                DrawSimple(g, bm, 0, 0)
                bm = BitmapStore.GetBitmap(OwnBitmapNr, 0)
                DrawSimple(g, bm, 0, 0)
            ElseIf otherback = 3 Then
                bm = BitmapStore.GetBitmap(TGame.MARCBACK3b, 0)
                DrawSimple(g, bm, 0, 0)
                bm = BitmapStore.GetBitmap(OwnBitmapNr, 0)
                DrawSimple(g, bm, 0, 0)
            ElseIf otherback = 4 Then
                bm = BitmapStore.GetBitmap(TGame.MARCBACK4b, 0)
                DrawSimple(g, bm, 0, 0)
                bm = BitmapStore.GetBitmap(OwnBitmapNr, 0)
                DrawSimple(g, bm, 0, 0)
            End If

        ElseIf colorized = 1 Then
            If otherback = 0 Then
                ' Same tint values as Paint's colorized branch, 0.2 for the frame and 0.4 for
                ' the icon.
                bm = BitmapStore.GetBitmap(TGame.BUTTONMARC1b, 0)
                Draw(g, bm, 0, 0, 0, 0, 0, 0.2)
                bm = BitmapStore.GetBitmap(OwnBitmapNr, 0)
                Draw(g, bm, 2, 2, 0, 0, 0, 0.4)
            ElseIf otherback = 1 Then
                bm = BitmapStore.GetBitmap(TGame.MARCBACK1b, 0)
                Draw(g, bm, 0, 0, 0, 0, 0, 0.2)
                bm = BitmapStore.GetBitmap(OwnBitmapNr, 0)
                Draw(g, bm, 0, 0, 0, 0, 0, 0.4)
            ElseIf otherback = 2 Then
                bm = BitmapStore.GetBitmap(TGame.MARCBACK2b, 0)
                Draw(g, bm, 0, 0, 0, 0, 0, 0.2)
                bm = BitmapStore.GetBitmap(OwnBitmapNr, 0)
                Draw(g, bm, 0, 0, 0, 0, 0, 0.4)
            ElseIf otherback = 3 Then
                bm = BitmapStore.GetBitmap(TGame.MARCBACK3b, 0)
                Draw(g, bm, 0, 0, 0, 0, 0, 0.2)
                bm = BitmapStore.GetBitmap(OwnBitmapNr, 0)
                Draw(g, bm, 0, 0, 0, 0, 0, 0.4)
            ElseIf otherback = 4 Then
                bm = BitmapStore.GetBitmap(TGame.MARCBACK4b, 0)
                Draw(g, bm, 0, 0, 0, 0, 0, 0.2)
                bm = BitmapStore.GetBitmap(OwnBitmapNr, 0)
                Draw(g, bm, 0, 0, 0, 0, 0, 0.4)
            End If
        End If

        ' Returns the same OwnBitmap object that Paint returns, so anyone holding an earlier
        ' result now sees the highlighted image.
        g.Dispose()
        Return OwnBitmap
    End Function
End Class
