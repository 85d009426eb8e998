''' <summary>
''' A block of text wrapped to twidth and shown tlines lines of tlineheight pixels at a time,
''' starting at line ttopline, on a patch of the caller's background.
''' </summary>
Public Class TextAreaClass2
    Inherits SubPartClass

    Private game As GameClass
    Private OwnFont As Font
    Private OwnText As String
    Private Lines As Integer
    Private LineHeight As Integer
    Private BradatroText As Boolean
    Private BlackText As Boolean
    Private TopLine As Integer
    Private Center As Boolean
    Private backbitmap As Bitmap

    ''' <summary>
    ''' tbackbitmap at bbx,bby is the background under the area. tBradatro draws the text in the
    ''' game's own text style, tblack draws it black instead of white, tcenter centres each line.
    ''' </summary>
    Public Sub New(ByVal tgame As GameClass, ByVal twidth As Integer, ByVal tlines As Integer, ByVal tfont As Font, ByVal ttext As String, ByVal tlineheight As Integer, Optional ByRef tbackbitmap As Bitmap = Nothing, Optional ByVal bbx As Integer = -1, Optional ByVal bby As Integer = -1, Optional ByVal tBradatro As Boolean = False, Optional ByVal tblack As Boolean = False, Optional ByVal ttopline As Integer = 0, Optional ByVal tcenter As Boolean = False)
        MyBase.New(twidth, tlines * tlineheight)
        game = tgame
        OwnFont = tfont
        OwnText = ttext
        Lines = tlines
        LineHeight = tlineheight
        BradatroText = tBradatro
        BlackText = tblack
        TopLine = ttopline
        Center = tcenter
        If Not IsNothing(tbackbitmap) Then
            backbitmap = New Bitmap(OwnBitmap.Width, OwnBitmap.Height, Imaging.PixelFormat.Format32bppPArgb)
            backbitmap.SetResolution(DrawMod.DPIx, DrawMod.DPIy)
            Dim g As Graphics = Graphics.FromImage(backbitmap)
            g.CompositingMode = Drawing2D.CompositingMode.SourceCopy
            g.DrawImage(tbackbitmap, New Rectangle(0, 0, OwnBitmap.Width, OwnBitmap.Height), New Rectangle(bbx, bby, OwnBitmap.Width, OwnBitmap.Height), GraphicsUnit.Pixel)
            g.Dispose()
        End If
    End Sub

    ''' <summary>
    ''' Splits the text at line breaks and then between words so that no line is wider than the
    ''' area.
    ''' </summary>
    Private Function WrapText(ByVal g As Graphics) As String()
        Dim result(-1) As String
        Dim cnt As Integer = -1
        ' String.Replace, not VB's Replace, which gives Nothing for an empty text.
        Dim paragraphs() As String = ("" & OwnText).Replace(vbCrLf, vbLf).Split(vbLf)
        For Each para As String In paragraphs
            Dim words() As String = para.Split(" "c)
            Dim cur As String = ""
            For Each word As String In words
                Dim tryline As String = cur
                If Len(tryline) > 0 Then tryline = tryline & " "
                tryline = tryline & word
                If Len(cur) > 0 And g.MeasureString(tryline, OwnFont).Width > OwnBitmap.Width Then
                    cnt = cnt + 1
                    ReDim Preserve result(cnt)
                    result(cnt) = cur
                    cur = word
                Else
                    cur = tryline
                End If
            Next
            cnt = cnt + 1
            ReDim Preserve result(cnt)
            result(cnt) = cur
        Next
        Return result
    End Function

    Public Overrides Function Paint() As Bitmap
        Dim g As Graphics = Graphics.FromImage(OwnBitmap)
        g.CompositingMode = Drawing2D.CompositingMode.SourceCopy
        If IsNothing(backbitmap) Then
            g.Clear(Color.Transparent)
        Else
            DrawMod.DrawSimple(g, backbitmap, 0, 0)
        End If
        g.CompositingMode = Drawing2D.CompositingMode.SourceOver
        Dim col As Color = Color.White
        If BlackText Then col = Color.Black
        Dim txtlines() As String = WrapText(g)
        For i As Integer = 0 To Lines - 1
            Dim nr As Integer = TopLine + i
            If nr > txtlines.GetUpperBound(0) Then Exit For
            Dim tx As Integer = 0
            If Center Then tx = CInt((OwnBitmap.Width - g.MeasureString(txtlines(nr), OwnFont).Width) / 2)
            If BradatroText Then
                DrawMod.DrawTextColouredBradatro(g, txtlines(nr), OwnFont, tx, i * LineHeight, col, False)
            Else
                DrawMod.DrawTextColoured(g, txtlines(nr), OwnFont, tx, i * LineHeight, col)
            End If
        Next
        g.Dispose()
        Return OwnBitmap
    End Function
End Class
