Public Class NumberSliderSubPartClass2 : Inherits SubPartClass
    ''' <summary>
    ''' Font for the value label; the constructor picks it from the flags.
    ''' </summary>
    Dim OwnFont As Font
    Dim Width As Integer
    Dim prefix As String
    Dim suffix As String
    Dim minval As Integer
    Dim maxval As Integer
    ''' <summary>
    ''' Current value, kept between minval and maxval after each click, drag or release, and shown
    ''' in the label.
    ''' </summary>
    Dim curval As Integer
    Dim smallchange As Integer
    Dim game As GameClass
    Dim bx As Integer
    Dim by As Integer
    Dim backbitmap As Bitmap
    ''' <summary>
    ''' Set to 1 only when a click lands on the track, so MouseMove follows the pointer and
    ''' HandleMouseUp settles the value; any other click sets it back to 0.
    ''' </summary>
    Dim clickscroll As Integer
    Dim Bradatro As Boolean

    Public Sub New(ByVal tgame As GameClass, ByVal tprefix As String, ByVal tsuffix As String, ByVal twidth As Integer, ByVal tminval As Integer, ByVal tmaxval As Integer, ByVal startval As Integer, Optional ByVal systemfont As Boolean = False, Optional ByVal tsmallchange As Integer = 1, Optional ByRef tbackbitmap As Bitmap = Nothing, Optional ByVal bbx As Integer = -1, Optional ByVal bby As Integer = -1, Optional ByVal tBradatro As Boolean = False)
        ' The part is always 40 pixels high: a 20-pixel label band on top and a 20-pixel row of
        ' buttons and track below.
        MyBase.New(twidth, 40)
        Width = twidth
        prefix = tprefix
        minval = tminval
        maxval = tmaxval
        curval = startval
        suffix = tsuffix
        Bradatro = tBradatro
        If IsNothing(tbackbitmap) = False Then
            ' Copies the patch of tbackbitmap at (bbx, bby), the same size as this part, once.
            ' SourceCopy replaces alpha instead of blending, so Paint can later restore the
            ' background exactly.
            backbitmap = New Bitmap(OwnBitmap.Width, OwnBitmap.Height, Imaging.PixelFormat.Format32bppPArgb)
            backbitmap.SetResolution(DPIx, DPIy)
            Dim g As Graphics = Graphics.FromImage(backbitmap)
            g.CompositingMode = Drawing2D.CompositingMode.SourceCopy
            g.DrawImage(tbackbitmap, New Rectangle(0, 0, OwnBitmap.Width, OwnBitmap.Height), New Rectangle(bbx, bby, OwnBitmap.Width, OwnBitmap.Height), GraphicsUnit.Pixel)
            g.CompositingMode = Drawing2D.CompositingMode.SourceOver
            g.Dispose()
        End If
        bx = bbx
        by = bby
        smallchange = tsmallchange
        game = tgame
        ' tBradatro takes priority over systemfont.
        If tBradatro = True Then
            OwnFont = game.BradatroFont7
        ElseIf systemfont = False Then
            OwnFont = New Font("Times New Roman", 13, FontStyle.Regular, GraphicsUnit.Pixel)
        Else
            OwnFont = New Font("Courier New", 12, FontStyle.Regular, GraphicsUnit.Pixel)
        End If
    End Sub
    Public Overrides Function Paint() As Bitmap
        Dim g As Graphics = Graphics.FromImage(OwnBitmap)
        ' Restoring the saved background first clears the thumb and label from the previous frame
        ' before the new ones are drawn.
        If IsNothing(backbitmap) = False Then
            g.CompositingMode = Drawing2D.CompositingMode.SourceCopy
            DrawMod.DrawSimple(g, backbitmap, 0, 0)
            g.CompositingMode = Drawing2D.CompositingMode.SourceOver
        End If
        DrawMod.DrawBlock(g, 0, 0, Width, 20, 0, 0, 0)
        DrawMod.DrawBlock(g, 0, 20, Width, 20, 50, 70, 125)

        Dim pos As Integer
        ' The track starts at x = 40. With Width 291, PosWidth is 200.
        Dim PosWidth As Integer = Width - 91
        If maxval > 0 Then
            ' For example, curval 50 and maxval 100 give pos 100. After subtracting 11 below, the
            ' thumb is drawn at x 129. Any maxval of zero or less pins the thumb to the far end.
            pos = Int(curval / maxval * PosWidth)
        Else
            pos = PosWidth
        End If
        pos -= 11
        If pos < 0 Then
            pos = 0
        End If
        DrawMod.DrawSimple(g, BitmapStore.GetBitmap(game.VSLIDER), 40 + pos, 20)
        DrawMod.DrawSimple(g, BitmapStore.GetBitmap(game.BUTTONLEFT), 20, 20)
        DrawMod.DrawSimple(g, BitmapStore.GetBitmap(game.BUTTONRIGHT), Width - 40, 20)
        DrawMod.DrawSimple(g, BitmapStore.GetBitmap(game.BUTTONLEFT2), 0, 20)
        DrawMod.DrawSimple(g, BitmapStore.GetBitmap(game.BUTTONRIGHT2), Width - 20, 20)
        If Bradatro = True Then
            ' Str puts a leading space before non-negative numbers. In this branch the text is
            ' uppercased and centred by its measured width.
            Dim stemp As String = UCase(prefix & Str(curval) & suffix)
            Dim sz As New SizeF
            sz = g.MeasureString(stemp, OwnFont)
            DrawMod.DrawText(g, stemp, OwnFont, (Width - sz.Width) / 2, 2)
        Else
            DrawMod.DrawText(g, prefix & Str(curval) & suffix, OwnFont, 2, 4)
        End If
        g.Dispose()
        Return OwnBitmap
    End Function
    Public Overrides Function HandleMouseUp(ByVal x As Integer, ByVal y As Integer) As Integer
        ' Finishes a drag begun on the track. Otherwise it returns -1 and leaves curval alone.
        If Scroller = True Or clickscroll = 1 Then
            ' This is the inverse of the Paint mapping and ignores minval except through clamping.
            ' With Width 291, maxval 100 and x 140: 100 / 200 * 100 = 50. With smallchange 5, a
            ' result of 52 would snap down to 50. Only a positive remainder triggers the snap.
            curval = Int((x - 40) / (Width - 91) * maxval)
            If curval Mod smallchange > 0 Then curval -= (curval Mod smallchange)
            If curval < minval Then curval = minval
            If curval > maxval Then curval = maxval
            Scroller = False
            clickscroll = 0
            Return curval
        End If
        Return -1
    End Function
    Public Overrides Function MouseMove(ByVal x As Integer, ByVal y As Integer) As Boolean
        If clickscroll = 1 Then
            clickscroll = 1
            ' Same mapping and snapping as on release, so the label follows the pointer while
            ' dragging.
            curval = Int((x - 40) / (Width - 91) * maxval)
            If curval Mod smallchange > 0 Then curval -= (curval Mod smallchange)
            If curval < minval Then curval = minval
            If curval > maxval Then curval = maxval
            Return True
        End If
        Return False
    End Function
    ''' <summary>
    ''' Only y &gt; 20 (the button row) does anything. The zones from left to right are: large step
    ''' down (0–19), small step down (20–39), track, small step up, and large step up (last 20
    ''' pixels).
    ''' </summary>
    Public Overrides Function Click(ByVal x As Integer, ByVal y As Integer, Optional ByVal b As Integer = 1) As Integer
        clickscroll = 0
        If y > 20 Then
            If x < 20 Then
                ' Only button 1 changes the value. Other buttons just pass through the clamps.
                If b = 1 Then curval -= smallchange * 10
                If minval > curval Then curval = minval
            ElseIf x < 40 Then
                If b = 1 Then curval -= smallchange
                If minval > curval Then curval = minval
            ElseIf x > Width - 40 And x <= Width - 20 Then
                If b = 1 Then curval += smallchange
                If curval > maxval Then curval = maxval
            ElseIf x > Width - 20 Then
                If b = 1 Then curval += smallchange * 10
                If curval > maxval Then curval = maxval
            Else
                clickscroll = 1
                ' Scroller is inherited. Setting it together with clickscroll makes the drag path
                ' in MouseMove and HandleMouseUp active.
                Scroller = True
                curval = Int((x - 40) / (Width - 91) * maxval)
                If curval Mod smallchange > 0 Then curval -= (curval Mod smallchange)
            End If
        End If
        ' This final clamp covers the track jump, which is not clamped inside its own branch.
        If curval < minval Then curval = minval
        If curval > maxval Then curval = maxval
        Return curval
    End Function
End Class
