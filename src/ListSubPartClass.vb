''' <summary>
''' A list view that paints into the inherited OwnBitmap as a column of 16-pixel rows, with an
''' optional header and up-arrow row above the items and a down-arrow row below them. TopItem and
''' ListSelect are indices into ListObj. Paint only reads them, while Refresh, Click, MouseMove,
''' ShiftUp and ShiftDown change them and clamp TopItem. A 20-pixel scroller strip on the right is
''' reserved only when ListObj holds more entries than ListSize.
''' </summary>
Public Class ListSubPartClass : Inherits SubPartClass
  ''' <summary>
  ''' ListSize + 1 item rows are drawn, showing items TopItem through TopItem + ListSize.
  ''' </summary>
  Private ListSize As Integer
  ''' <summary>
  ''' Index into ListObj of the highlighted row; Paint draws no highlight while it is below zero.
  ''' </summary>
  Private ListSelect As Integer
  ''' <summary>
  ''' Index of the item shown in the first item row, kept at zero or above by every method here.
  ''' </summary>
  Public TopItem As Integer
  Private ListObj As ListClass
  Private OwnFont As Font
  Private ownfont2 As Font
  ''' <summary>
  ''' Row height in pixels. The base constructor call and the row division in Click and MouseMove
  ''' use the literal 16, so they must change together with this constant.
  ''' </summary>
  Const ItemSize As Integer = 16
  Private ItemFontOffset As Integer = 3
  ''' <summary>
  ''' Left margin for row text; the Bradatro style widens it to 10.
  ''' </summary>
  Private LeftTextOffset As Integer = 5
  Private Width As Integer
  Private Height As Integer
  Private game As GameClass
  Private Header As String
  Private HeaderCenter As Boolean
  Private Highlight As Boolean
  Private ShowPair As Boolean
  Private ValueWidth As Integer
  Private DoTopAndBottom As Boolean
  ''' <summary>
  ''' Private copy of the part of the caller's background that lies under this control, redrawn by
  ''' Paint as the backdrop on every call.
  ''' </summary>
  Private backbitmap As Bitmap
  ''' <summary>
  ''' Set to 1 by a press on the scroller strip so MouseMove can drag the list; item clicks,
  ''' arrow-row clicks and mouse-up reset it to 0.
  ''' </summary>
  Private clickscroll As Integer
  Private BradatroStyle As Boolean
  ''' <summary>
  ''' Swaps in a new list and selection, and keeps the old header when theader is empty. The upper
  ''' clamp runs before the zero clamp, so a list shorter than ListSize ends with TopItem 0:
  ''' ListCount 5 and ListSize 10 give a bound of -5, which is then raised to 0.
  ''' </summary>
  Public Overrides Sub Refresh(ByVal tListObj As ListClass, ByVal tlistselect As Integer, Optional ByVal theader As String = "")
    ListObj = tListObj
    ListSelect = tlistselect
    If Len(theader) > 0 Then
      Header = theader
    End If
    If TopItem > ListObj.ListCount - ListSize Then TopItem = ListObj.ListCount - ListSize
    If 0 > TopItem Then TopItem = 0
    Clear()
  End Sub
      ''' <summary>
      ''' The base bitmap is sized for ListSize + 3 rows (header, items, footer). For example,
      ''' tlistsize 10 gives 208 pixels, or 176 after the Resize when tdotopandbottom is False.
      ''' </summary>
      Public Sub New(ByVal tListobj As ListClass, ByVal tlistsize As Integer, ByVal twidth As Integer, ByVal tlistselect As Integer, ByVal tgame As GameClass, Optional ByVal systemfont As Boolean = False, Optional ByVal tHeader As String = "", Optional ByVal tHeaderCenter As Boolean = True, Optional ByVal tHighlight As Boolean = True, Optional ByVal tTop As Integer = 0, Optional ByVal tShowPair As Boolean = False, Optional ByVal tValueWidth As Integer = 50, Optional ByVal tdotopandbottom As Boolean = True, Optional ByRef tbackbitmap As Bitmap = Nothing, Optional ByVal bbx As Integer = -1, Optional ByVal bby As Integer = -1, Optional ByVal tBradatroStyle As Boolean = False)
        MyBase.New(twidth, (tlistsize + 3) * 16)
        If tdotopandbottom = False Then
            Resize(twidth, (tlistsize + 1) * ItemSize)
        End If
        BradatroStyle = tBradatroStyle
        If BradatroStyle Then
            ItemFontOffset = 3
            LeftTextOffset = 10
        End If
        ShowPair = tShowPair
        ValueWidth = tValueWidth
        DoTopAndBottom = tdotopandbottom
        ' Copies an OwnBitmap-sized rectangle that starts at (bbx, bby) in tbackbitmap. SourceCopy
        ' makes the copied pixels, alpha included, replace the target rather than blend into it.
        If Not IsNothing(tbackbitmap) Then
            backbitmap = New Bitmap(OwnBitmap.Width, OwnBitmap.Height, Imaging.PixelFormat.Format32bppPArgb)
      backbitmap.SetResolution(DrawMod.DPIx, DrawMod.DPIy)
      Dim gr As Graphics = Graphics.FromImage(backbitmap)
      gr.CompositingMode = Drawing2D.CompositingMode.SourceCopy
      gr.DrawImage(tbackbitmap, New Rectangle(0, 0, OwnBitmap.Width, OwnBitmap.Height), New Rectangle(bbx, bby, OwnBitmap.Width, OwnBitmap.Height), GraphicsUnit.Pixel)
      gr.CompositingMode = Drawing2D.CompositingMode.SourceOver
      gr.Dispose()
    End If
        Width = twidth
        ' Height follows the same row arithmetic as the bitmap size, so Paint's layout matches the
        ' surface it draws on.
        Height = (tlistsize + 3) * ItemSize
        If DoTopAndBottom = False Then
            Height = (tlistsize + 1) * ItemSize
        End If
        ListSize = tlistsize
        ListSelect = tlistselect
        ListObj = tListobj
        MouseOver = True
        clickscroll = 0
        Highlight = tHighlight
        TopItem = tTop
        HeaderCenter = tHeaderCenter
        game = tgame
        If Len(tHeader) > 0 Then
            Header = tHeader
        End If
        ' A tTop of 0 centres the selection: ListSelect 12 with ListSize 10 gives TopItem 7. Only
        ' the lower bound is applied here.
        If tTop = 0 Then
            TopItem = ListSelect - Int(ListSize / 2)
            If TopItem < 0 Then TopItem = 0
        End If
        ' The Bradatro style takes the game's font and leaves ownfont2 unset; ownfont2 is read only
        ' by the header code in the classic branch.
        If BradatroStyle Then
            OwnFont = game.BradatroFont5
      Else
            If systemfont = False Then
                OwnFont = New Font("Arial", 12, FontStyle.Regular, GraphicsUnit.Pixel)
                ownfont2 = New Font("Arial", 11, FontStyle.Regular, GraphicsUnit.Pixel)
                Else
                OwnFont = New Font("Courier New", 12, FontStyle.Regular, GraphicsUnit.Pixel)
                ownfont2 = New Font("Courier New", 11, FontStyle.Regular, GraphicsUnit.Pixel)
            End If
        End If
    End Sub
  ''' <summary>
  ''' Redraws the whole bitmap on each call and returns OwnBitmap. The order is backdrop, then each
  ''' row's highlight and text, then the slider, then the outline or frame, so later layers sit on
  ''' top.
  ''' </summary>
  Public Overrides Function Paint() As Bitmap
    Dim colour1 As Color = Color.FromArgb(0, 255, 255, 255)
    Dim colour3 As Color = Color.FromArgb(0, 255, 255, 255)
    Dim colour4 As Color = Color.FromArgb(255, 255, 255, 255)
    Dim colour5 As Color = Color.FromArgb(255, 255, 255, 255)
    Dim colour2 As Color = Color.FromArgb(255, 255, 255, 255)
    Dim gr As Graphics = Graphics.FromImage(OwnBitmap)
    ' When every item fits, the view is pinned to the first item whatever TopItem held.
    If ListSize >= ListObj.ListCount Then
      TopItem = 0
    End If
    ' Without a background copy the surface is cleared to transparent. Otherwise the copy is
    ' written with SourceCopy so the previous frame's pixels are fully replaced.
    If IsNothing(backbitmap) Then
            gr.Clear(Color.Transparent)
        Else
      gr.CompositingMode = Drawing2D.CompositingMode.SourceCopy
      DrawSimple(gr, backbitmap, 0, 0)
            gr.CompositingMode = Drawing2D.CompositingMode.SourceOver
    End If
        Dim leftoff As Integer
        Dim yval As Integer
        Dim rightscroller As Integer
        Dim startoffset As Integer
        Dim listoffset As Integer
    Dim ypos As Single
    Dim listheight, leftblnkhght, listblnkpos As Integer
    Dim pib As Bitmap
    ' With top and bottom rows the Bradatro style paints no gradient fill here; its look comes from
    ' the frame drawn at the end.
    If BradatroStyle Then
      If DoTopAndBottom = True Then
      Else
        DrawBlockGradient2(gr, 0, 0, Width, Height, game.BradatroCol1, game.BradatroCol2)
      End If
      ' Width reserved for the scroller strip, or 0 when every item fits; highlights and value
      ' columns end at Width - rightscroller.
      rightscroller = 20
      If ListSize >= ListObj.ListCount Then
        rightscroller = 0
      End If
      ' With top and bottom rows the loop runs ListSize + 3 times to cover header, item rows and
      ' footer. Row leftoff shows item TopItem + leftoff - listoffset, so row 1 shows TopItem.
      startoffset = 2
      listoffset = 1
      If DoTopAndBottom = False Then
        startoffset = 0
        listoffset = 0
      End If
      leftoff = -1
      For yval = TopItem To TopItem + ListSize + startoffset
        leftoff += 1
        ' The footer row gets no highlight.
        If leftoff = ListSize + 2 And DoTopAndBottom = True Then
        ElseIf (((leftoff + 10) Mod 2) = 0) Then
          ' A row is highlighted only when its item index equals ListSelect, the selection is not
          ' negative and Highlight is on.
          If ListSelect = (yval - listoffset) And ListSelect > -1 And Highlight = True Then
            DrawBlockGradient2(gr, 0, ItemSize * leftoff, Width - rightscroller, ItemSize, Color.FromArgb(175, 0, 255, 0), Color.FromArgb(50, 0, 255, 0))
          End If
        Else
          If ListSelect = (yval - listoffset) And ListSelect > -1 And Highlight = True Then
            DrawBlockGradient2(gr, 0, ItemSize * leftoff, Width - rightscroller, ItemSize, Color.FromArgb(175, 0, 255, 0), Color.FromArgb(50, 0, 255, 0))
          End If
        End If
        ' The range check covers row 0. With top and bottom rows, row 0 computes index TopItem -
        ' 1, which would be -1 when TopItem is 0.
        If (yval - listoffset) <= ListObj.ListCount And (yval - listoffset) >= 0 Then
          If (ShowPair = False) Then
            ' A negative ListColor draws the name in white; any other value draws it in green.
            If ListObj.ListColor(yval - listoffset) < 0 Then
              DrawTextColouredBradatro(gr, ListObj.ListName(yval - listoffset), game.BradatroFont5, LeftTextOffset, ItemSize * leftoff + ItemFontOffset, Color.White, False)
            Else
              DrawTextColouredBradatro(gr, ListObj.ListName(yval - listoffset), game.BradatroFont5, LeftTextOffset, ItemSize * leftoff + ItemFontOffset, Color.FromArgb(255, 0, 150, 0), False)
            End If
          Else
            DrawTextColouredBradatro(gr, ListObj.ListName(yval - listoffset), OwnFont, LeftTextOffset, ItemSize * leftoff + ItemFontOffset, Color.White, False)
            ' The number of value columns is set by the last non-empty value, checked from
            ' ListValue4 down to ListValue2. With Width 200, rightscroller 20 and ValueWidth 80,
            ' four columns start at x 103, 123, 143 and 163.
            If ListObj.ListValue4(yval - listoffset) <> "" Then
              DrawTextColouredBradatro(gr, ListObj.ListValue(yval - listoffset), OwnFont, Width - rightscroller - (ValueWidth - 3), ItemSize * leftoff + ItemFontOffset, Color.White, False)
              DrawTextColouredBradatro(gr, ListObj.ListValue2(yval - listoffset), OwnFont, Width - rightscroller - ((ValueWidth * 0.75) - 3), ItemSize * leftoff + ItemFontOffset, Color.White, False)
              DrawTextColouredBradatro(gr, ListObj.ListValue3(yval - listoffset), OwnFont, Width - rightscroller - ((ValueWidth * 0.5) - 3), ItemSize * leftoff + ItemFontOffset, Color.White, False)
              DrawTextColouredBradatro(gr, ListObj.ListValue4(yval - listoffset), OwnFont, Width - rightscroller - ((ValueWidth * 0.25) - 3), ItemSize * leftoff + ItemFontOffset, Color.White, False)
            ElseIf ListObj.ListValue3(yval - listoffset) <> "" Then
              DrawTextColouredBradatro(gr, ListObj.ListValue(yval - listoffset), OwnFont, Width - rightscroller - (ValueWidth - 3), ItemSize * leftoff + ItemFontOffset, Color.White, False)
              DrawTextColouredBradatro(gr, ListObj.ListValue2(yval - listoffset), OwnFont, Width - rightscroller - ((ValueWidth * 0.66) - 3), ItemSize * leftoff + ItemFontOffset, Color.White, False)
              DrawTextColouredBradatro(gr, ListObj.ListValue3(yval - listoffset), OwnFont, Width - rightscroller - ((ValueWidth * 0.33) - 3), ItemSize * leftoff + ItemFontOffset, Color.White, False)
            ElseIf ListObj.ListValue2(yval - listoffset) <> "" Then
              DrawTextColouredBradatro(gr, ListObj.ListValue(yval - listoffset), OwnFont, Width - rightscroller - (ValueWidth - 3), ItemSize * leftoff + ItemFontOffset, Color.White, False)
              DrawTextColouredBradatro(gr, ListObj.ListValue2(yval - listoffset), OwnFont, Width - rightscroller - ((ValueWidth / 2) - 3), ItemSize * leftoff + ItemFontOffset, Color.White, False)
            Else
              DrawTextColouredBradatro(gr, ListObj.ListValue(yval - listoffset), OwnFont, Width - rightscroller - (ValueWidth - 3), ItemSize * leftoff + ItemFontOffset, Color.White, False)
            End If
            ' In pair mode a separator is drawn along the top edge of every row except the first
            ' one drawn.
            If (yval - listoffset <= ListObj.ListCount And yval > TopItem) Then
              drawLine(gr, 0, ItemSize * leftoff, Width, ItemSize * leftoff, game.BradatroCol2.R, game.BradatroCol2.G, game.BradatroCol2.B, game.BradatroCol2.A, 1)
            Else
              yval = yval
            End If
          End If
        End If
      Next
    Else
      ' The translucent black fill (alpha 166) covers only the item rows when header and footer
      ' rows exist, leaving those two rows on the backdrop.
      If DoTopAndBottom = True Then
        DrawBlock(gr, 0, ItemSize, Width, Height - (ItemSize * 2), 0, 0, 0, 166)
      Else
        DrawBlock(gr, 0, 0, Width, Height, 0, 0, 0, 166)
      End If
    rightscroller = 20
    If ListSize >= ListObj.ListCount Then
      rightscroller = 0
    End If
    startoffset = 2
    listoffset = 1
    If DoTopAndBottom = False Then
      startoffset = 0
      listoffset = 0
    End If
    leftoff = -1
    For yval = TopItem To TopItem + ListSize + startoffset
      leftoff += 1
      If leftoff = ListSize + 2 And DoTopAndBottom = True Then
      ElseIf (((leftoff + 10) Mod 2) = 0) Then
        If ListSelect = (yval - listoffset) And ListSelect > -1 And Highlight = True Then
            DrawBlockGradient2(gr, 0, ItemSize * leftoff, Width - rightscroller, ItemSize, Color.FromArgb(175, 0, 255, 0), Color.FromArgb(50, 0, 255, 0))
        End If
      Else
        If ListSelect = (yval - listoffset) And ListSelect > -1 And Highlight = True Then
            DrawBlockGradient2(gr, 0, ItemSize * leftoff, Width - rightscroller, ItemSize, Color.FromArgb(175, 0, 255, 0), Color.FromArgb(50, 0, 255, 0))
        End If
      End If
      ' The centred header x is Width / 2 minus half the measured text width: a width of 200 and
      ' text 60 pixels wide give 70.
      If leftoff = 0 And DoTopAndBottom = True Then
        If Len(Header) > 0 Then
          Dim thesize As SizeF = gr.MeasureString(Header, ownfont2)
          If HeaderCenter Then
            DrawText(gr, Header, ownfont2, CInt(((Width / 2) - (thesize.Width / 2))), ItemSize * leftoff + ItemFontOffset - 1)
          Else
            DrawText(gr, Header, ownfont2, LeftTextOffset, ItemSize * leftoff + ItemFontOffset - 1)
          End If
        End If
        ' The up arrow appears only when items lie above the view, and the LISTBLOCK image
        ' replaces it at the top. Neither is drawn without a scroller strip.
        If TopItem > 0 Then
          If rightscroller > 0 Then
            pib = BitmapStore.GetBitmap(game.LISTUP, 0)
            DrawSimple(gr, pib, Width - 20, 3)
          End If
        Else
          If rightscroller > 0 Then
            pib = BitmapStore.GetBitmap(game.LISTBLOCK, 0)
            DrawSimple(gr, pib, Width - 20, 3)
          End If
        End If
      ElseIf leftoff = ListSize + 2 And DoTopAndBottom = True Then
        ' The footer mirrors the header: LISTDOWN is drawn while TopItem + ListSize is below
        ' ListCount, LISTBLOCK otherwise.
        If TopItem + ListSize >= ListObj.ListCount Then
          If rightscroller > 0 Then
            pib = BitmapStore.GetBitmap(game.LISTBLOCK, 0)
            DrawSimple(gr, pib, Width - 20, ItemSize * leftoff + 3)
          End If
        Else
          If rightscroller > 0 Then
            pib = BitmapStore.GetBitmap(game.LISTDOWN, 0)
            DrawSimple(gr, pib, Width - 20, ItemSize * leftoff + 3)
          End If
        End If
      Else
        ' Only the upper bound is checked. With top and bottom rows, row 0 takes the header
        ' branch, and without them listoffset is 0, so the index is never below TopItem.
        If (yval - listoffset) <= ListObj.ListCount Then
          If (ShowPair = False) Then
            If ListObj.ListColor(yval - listoffset) < 0 Then
              DrawText(gr, ListObj.ListName(yval - listoffset), OwnFont, LeftTextOffset, ItemSize * leftoff + ItemFontOffset)
            Else
              DrawTextColoured(gr, ListObj.ListName(yval - listoffset), OwnFont, LeftTextOffset, ItemSize * leftoff + ItemFontOffset, Color.FromArgb(255, 0, 150, 0))
            End If
          Else
            ' Pair rows get a white outline (colour3's RGB at full alpha) that stops 21 pixels
            ' short of the right edge when the scroller strip is present.
            If ListSize < ListObj.ListCount Then
                DrawRectangle(gr, 0, ItemSize * leftoff, Width - 21, ItemSize, colour3.R, colour3.G, colour3.B, 255, 1)
            Else
                DrawRectangle(gr, 0, ItemSize * leftoff, Width - 1, ItemSize, colour3.R, colour3.G, colour3.B, 255, 1)
            End If
            DrawText(gr, ListObj.ListName(yval - listoffset), OwnFont, LeftTextOffset, ItemSize * leftoff + ItemFontOffset)
            If ListObj.ListValue4(yval - listoffset) <> "" Then
              DrawText(gr, ListObj.ListValue(yval - listoffset), OwnFont, Width - rightscroller - (ValueWidth - 3), ItemSize * leftoff + ItemFontOffset)
              DrawText(gr, ListObj.ListValue2(yval - listoffset), OwnFont, Width - rightscroller - ((ValueWidth * 0.75) - 3), ItemSize * leftoff + ItemFontOffset)
              DrawText(gr, ListObj.ListValue3(yval - listoffset), OwnFont, Width - rightscroller - ((ValueWidth * 0.5) - 3), ItemSize * leftoff + ItemFontOffset)
              DrawText(gr, ListObj.ListValue4(yval - listoffset), OwnFont, Width - rightscroller - ((ValueWidth * 0.25) - 3), ItemSize * leftoff + ItemFontOffset)
            ElseIf ListObj.ListValue3(yval - listoffset) <> "" Then
              DrawText(gr, ListObj.ListValue(yval - listoffset), OwnFont, Width - rightscroller - (ValueWidth - 3), ItemSize * leftoff + ItemFontOffset)
              DrawText(gr, ListObj.ListValue2(yval - listoffset), OwnFont, Width - rightscroller - ((ValueWidth * 0.66) - 3), ItemSize * leftoff + ItemFontOffset)
              DrawText(gr, ListObj.ListValue3(yval - listoffset), OwnFont, Width - rightscroller - ((ValueWidth * 0.33) - 3), ItemSize * leftoff + ItemFontOffset)
            ElseIf ListObj.ListValue2(yval - listoffset) <> "" Then
              DrawText(gr, ListObj.ListValue(yval - listoffset), OwnFont, Width - rightscroller - (ValueWidth - 3), ItemSize * leftoff + ItemFontOffset)
              DrawText(gr, ListObj.ListValue2(yval - listoffset), OwnFont, Width - rightscroller - ((ValueWidth / 2) - 3), ItemSize * leftoff + ItemFontOffset)
            Else
              DrawText(gr, ListObj.ListValue(yval - listoffset), OwnFont, Width - rightscroller - (ValueWidth - 3), ItemSize * leftoff + ItemFontOffset)
            End If
          End If
        End If
      End If
    Next
  End If
        ' The slider track spans the item rows. The thumb's length is the visible fraction and its
        ' offset is TopItem's fraction, both capped at 1. With ListSize 10, ListCount 40 and
        ' TopItem 20, the track is 176, the thumb 44 and its top at 88, moved down to 104 below
        ' the header row.
        leftblnkhght = (ListSize + 1) * ItemSize
        If ListObj.ListCount > 0 Then
            ypos = ListSize / ListObj.ListCount
        Else
            ypos = 1
        End If
        If ypos > 1 Then ypos = 1
        listheight = Int(leftblnkhght * ypos)
        If ListObj.ListCount > 0 Then
            ypos = TopItem / ListObj.ListCount
        Else
            ypos = 0
        End If
        If ypos > 1 Then ypos = 1
        listblnkpos = Int(leftblnkhght * ypos)
        If DoTopAndBottom Then
            listblnkpos += ItemSize
        End If
        If leftblnkhght < 5 Then leftblnkhght = 5
        ' Shortens the thumb so it cannot run past the bottom of the track.
        If listblnkpos + listheight > leftblnkhght + ItemSize Then listheight = leftblnkhght + ItemSize - listblnkpos
        If ListSize < ListObj.ListCount Then
            Dim sx As Integer = Width - 18
            Dim sy As Integer = listblnkpos + 3
            Dim sw As Integer = ItemSize
            Dim sh As Integer = listheight - 2
            ' The classic thumb is built from SLIDER1 in three slices: an 8-pixel top cap, a
            ' stretched middle and an 8-pixel bottom cap.
            If Not BradatroStyle Then
                pib = BitmapStore.GetBitmap(DrawMod.TGame.SLIDER1, 0)
                DrawSimplePart2(gr, pib, New Rectangle(0, 8, 28, 12), New Rectangle(sx, sy + 8, sw, sh - ItemSize))
                pib = BitmapStore.GetBitmap(DrawMod.TGame.SLIDER1, 0)
                DrawSimplePart2(gr, pib, New Rectangle(0, 0, 28, 8), New Rectangle(sx, sy, sw, 8))
                pib = BitmapStore.GetBitmap(DrawMod.TGame.SLIDER1, 0)
                DrawSimplePart2(gr, pib, New Rectangle(0, 28, 28, 8), New Rectangle(sx, sy + sh - 8, 28, 8))
            Else
                ' The Bradatro style first stretches LISTBACK over the full height as the track,
                ' with 2-pixel caps. It then draws the LISTBLOCK thumb the same way at the slider
                ' position.
                pib = BitmapStore.GetBitmap(DrawMod.TGame.LISTBACK, 0)
                DrawSimplePart2(gr, pib, New Rectangle(0, 2, 20, 6), New Rectangle(sx, 2, 20, Height - 4))
                pib = BitmapStore.GetBitmap(DrawMod.TGame.LISTBACK, 0)
                DrawSimplePart2(gr, pib, New Rectangle(0, 0, 20, 2), New Rectangle(sx, 0, 20, 2))
                pib = BitmapStore.GetBitmap(DrawMod.TGame.LISTBACK, 0)
                DrawSimplePart2(gr, pib, New Rectangle(0, 8, 20, 2), New Rectangle(sx, Height - 2, 20, 2))
                pib = BitmapStore.GetBitmap(DrawMod.TGame.LISTBLOCK, 0)
                DrawSimplePart2(gr, pib, New Rectangle(0, 2, 20, 6), New Rectangle(sx, sy + 2, sw, sh - 2))
                pib = BitmapStore.GetBitmap(DrawMod.TGame.LISTBLOCK, 0)
                DrawSimplePart2(gr, pib, New Rectangle(0, 0, 20, 2), New Rectangle(sx, sy, sw, 2))
                pib = BitmapStore.GetBitmap(DrawMod.TGame.LISTBLOCK, 0)
                DrawSimplePart2(gr, pib, New Rectangle(0, 8, 20, 2), New Rectangle(sx, sy + sh - 2, sw, 2))
            End If
        End If
    ' The white outline around the item area narrows by 21 pixels when the scroller strip is
    ' present, matching the row outlines.
    If Not BradatroStyle Then
      If DoTopAndBottom = True Then
        If ListSize < ListObj.ListCount Then
                DrawRectangle(gr, 0, ItemSize, Width - 21, Height - (ItemSize * 2), 255, 255, 255, 255, 1)
            Else
                DrawRectangle(gr, 0, ItemSize, Width - 1, Height - (ItemSize * 2), 255, 255, 255, 255, 1)
            End If
        Else
        If ListSize < ListObj.ListCount Then
                DrawRectangle(gr, 0, 0, Width - 21, Height - 1, 255, 255, 255, 255, 1)
            Else
                DrawRectangle(gr, 0, 0, Width - 1, Height - 1, 255, 255, 255, 255, 1)
            End If
        End If
    End If
    If BradatroStyle = True Then
      DrawFrame(OwnBitmap, backbitmap, gr, 0, 0, Width, Height, -1, -1)
    End If
    gr.Dispose()
    Return OwnBitmap
  End Function
  ''' <summary>
  ''' Moves the view and the selection down together. TopItem is clamped into 0 to ListCount -
  ''' ListSize and ListSelect into 0 to ListCount; the zero clamps run last, so they win when the
  ''' list is shorter than ListSize.
  ''' </summary>
  Public Overrides Sub ShiftDown()
    TopItem += 1
    ListSelect += 1
    If TopItem > ListObj.ListCount - ListSize Then TopItem = ListObj.ListCount - ListSize
    If ListSelect > ListObj.ListCount Then ListSelect = ListObj.ListCount
    If 0 > TopItem Then TopItem = 0
    If 0 > ListSelect Then ListSelect = 0
  End Sub
  ''' <summary>
  ''' The same clamps as ShiftDown, so at the top of the list both values stay at 0.
  ''' </summary>
  Public Overrides Sub ShiftUp()
    TopItem -= 1
    ListSelect -= 1
    If TopItem > ListObj.ListCount - ListSize Then TopItem = ListObj.ListCount - ListSize
    If ListSelect > ListObj.ListCount Then ListSelect = ListObj.ListCount
    If 0 > TopItem Then TopItem = 0
    If 0 > ListSelect Then ListSelect = 0
  End Sub
  ''' <summary>
  ''' Returns the ListData entry of the selected row rather than the row index.
  ''' </summary>
  Public Overrides Function GetSelect() As Integer
    Return ListObj.ListData(ListSelect)
  End Function
  ''' <summary>
  ''' Converts pixel y to a row with Int(y / 16). Item rows select and return their ListData; the
  ''' scroller strip, arrow rows and any other row return -1.
  ''' </summary>
  Public Overrides Function Click(ByVal x As Integer, ByVal y As Integer, Optional ByVal b As Integer = 1) As Integer
    Dim startoffset, listoffset, listpoint, rightscroller As Integer
    Dim draggoint As Integer = y
        y = Int(y / 16)
    Dim ypos As Single
    Dim leftblnkhght As Integer
        ' Scroller is set on every click, so HandleMouseUp reports 1 after any click, not only
        ' after a slider drag.
        Scroller = True
    leftblnkhght = 0
        startoffset = 2
    listoffset = 1
    If DoTopAndBottom = False Then
      startoffset = 1
      leftblnkhght = -1
      listoffset = 0
    End If
    rightscroller = 20
    If ListSize >= ListObj.ListCount Then
      rightscroller = 0
    End If
    ' The item band covers rows 1 to ListSize + 1 with top and bottom rows, and rows 0 to ListSize
    ' without them. In the second case leftblnkhght serves as the lower bound of -1.
    If y > leftblnkhght And y < ListSize + startoffset Then
      If (x <= Width - rightscroller) Then
        y -= listoffset
        y += TopItem
        clickscroll = 0
        ' A row past ListCount returns -1 and leaves the selection unchanged.
        If y > ListObj.ListCount Then
          Return -1
        Else
          ListSelect = y
          Return ListObj.ListData(ListSelect)
        End If
      Else
        'Scroller
        clickscroll = 1
        ' Maps the press height on the track to a list position and centres the view on it. With
        ' ListSize 10 and ListCount 40, a press at y 104 becomes 88, then 0.5, then 20, and
        ' TopItem becomes 15.
        leftblnkhght = (ListSize + 1) * ItemSize
        If (DoTopAndBottom = True) Then
          draggoint -= ItemSize
        End If
        If draggoint < 1 Then draggoint = 1
        ypos = draggoint / leftblnkhght
        listpoint = CInt(ypos * ListObj.ListCount)
        listpoint = CInt(listpoint - ListSize / 2)
        If 0 > listpoint Then listpoint = 0
        TopItem = listpoint
        If TopItem > ListObj.ListCount - ListSize Then TopItem = ListObj.ListCount - ListSize
        If 0 > TopItem Then TopItem = 0
        Return -1
      End If
    ElseIf y = 0 And DoTopAndBottom Then
      TopItem -= 1
      clickscroll = 0
      If 0 > TopItem Then TopItem = 0
      Return -1
    ElseIf y = ListSize + 2 And DoTopAndBottom Then
      TopItem += 1
      clickscroll = 0
      If TopItem > ListObj.ListCount - ListSize Then TopItem = ListObj.ListCount - ListSize
      If 0 > TopItem Then TopItem = 0
      Return -1
    Else
      Return -1
    End If
  End Function
  ''' <summary>
  ''' Ends a scroller press and returns 1 if one was active, clearing both flags; otherwise returns
  ''' -1.
  ''' </summary>
  Public Overrides Function HandleMouseUp(ByVal x As Integer, ByVal y As Integer) As Integer
    If clickscroll = 1 Or Scroller Then
      clickscroll = 0
      Scroller = False
      Return 1
    Else
      Return -1
    End If
  End Function
  ''' <summary>
  ''' While a scroller press is active and the pointer stays over the item rows, it recomputes
  ''' TopItem the same way Click does and returns True. Otherwise it changes nothing and returns
  ''' False.
  ''' </summary>
  Public Overrides Function MouseMove(ByVal x As Integer, ByVal y As Integer) As Boolean
    Dim startoffset, listoffset, listpoint, rightscroller As Integer
    Dim draggoint As Integer = y
        y = Int(y / 16)
    Dim ypos As Single
    Dim leftblnkhght As Integer
    leftblnkhght = 0
    startoffset = 2
    listoffset = 1
    If DoTopAndBottom = False Then
      startoffset = 1
      leftblnkhght = -1
      listoffset = 0
    End If
    rightscroller = 20
    If ListSize >= ListObj.ListCount Then
      rightscroller = 0
    End If
    ' clickscroll is only set by Click, so moves without a prior press on the scroller strip never
    ' scroll.
    If y > leftblnkhght And y < ListSize + startoffset And clickscroll = 1 Then
      leftblnkhght = (ListSize + 1) * ItemSize
      If (DoTopAndBottom = True) Then
        draggoint -= ItemSize
      End If
      If draggoint < 1 Then draggoint = 1
      ypos = draggoint / leftblnkhght
      listpoint = CInt(ypos * ListObj.ListCount)
      listpoint = CInt(listpoint - ListSize / 2)
      If 0 > listpoint Then listpoint = 0
      TopItem = listpoint
      If TopItem > ListObj.ListCount - ListSize Then TopItem = ListObj.ListCount - ListSize
      If 0 > TopItem Then TopItem = 0
      Return True
    End If
    Return False
  End Function
End Class
