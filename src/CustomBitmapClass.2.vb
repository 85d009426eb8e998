Option Strict Off
Option Explicit On

Partial Public Class CustomBitmapClass
    ''' <summary>
    ''' Builds a new bitmap for action card nr: frame, picture, text and cost, in that order, so
    ''' later layers paint over earlier ones. A size of 1 gives the large card, 2 the medium card,
    ''' and any other value the small 33x46 card. Shaded darkens the medium and small cards, and
    ''' Percent is printed only on the small card when it is above zero.
    ''' </summary>
    Public Function DrawActionCardBradatro(ByVal nr As Integer, Optional ByVal roundnr As Integer = -1, Optional ByVal size As Integer = 1, Optional ByVal Shaded As Boolean = False, Optional ByVal Percent As Integer = 0) As Bitmap
        'used for action & tech cards

        Dim bm As Bitmap
        ' The size also picks which frame set (A, B or C) is drawn below. A size other than 1, 2
        ' or 3 still gets the small bitmap and the C frame, but no text, blocks or shading.
        If size = 1 Then
            bm = New Bitmap(190, 266, System.Drawing.Imaging.PixelFormat.Format32bppPArgb)
        ElseIf size = 2 Then
            bm = New Bitmap(105, 147, System.Drawing.Imaging.PixelFormat.Format32bppPArgb)
        Else
            bm = New Bitmap(33, 46, System.Drawing.Imaging.PixelFormat.Format32bppPArgb)
        End If
        ' Matching the bitmap's resolution to DrawMod's DPI values keeps MeasureString widths in
        ' line with the pixels DrawMod draws.
        bm.SetResolution(DrawMod.DPIx, DrawMod.DPIy)
        Dim gr As Graphics = Graphics.FromImage(bm)
        Dim cardtext As String
        Dim loopnr As Integer
        Dim repl1 As String
        Dim repl2 As String
        Dim tagStart As Integer
        Dim tagEnd As Integer
        Dim tmpInt As Integer
        Dim nr1 As Integer
        Dim nr2 As Integer
        Dim col As Color

        ' Every branch here gives white, so the title and the small card's colour bar come out
        ' white whatever the scheme.
        If game.Data.ActionCardObj(nr).ColorScheme <= 0 Then
            col = Color.White
        ElseIf game.Data.ActionCardObj(nr).ColorScheme = 1 Then
            col = Color.White
        ElseIf game.Data.ActionCardObj(nr).ColorScheme = 2 Then
            col = Color.White
        ElseIf game.Data.ActionCardObj(nr).ColorScheme = 3 Then
            col = Color.White
        ElseIf game.Data.ActionCardObj(nr).ColorScheme = 4 Then
            col = Color.White
        Else
            col = Color.White
        End If

        Select Case size
            Case 1
                ' Scheme 0 or less uses frame 1, schemes 1 to 4 use frames 2 to 5, and anything
                ' above 4 reuses frame 5.
                If game.Data.ActionCardObj(nr).ColorScheme <= 0 Then
                    DrawMod.DrawSimple(gr, BitmapStore.GetBitmap(game.MARCCARD1A, 0), 0, 0)
                ElseIf game.Data.ActionCardObj(nr).ColorScheme = 1 Then
                    DrawMod.DrawSimple(gr, BitmapStore.GetBitmap(game.MARCCARD2A, 0), 0, 0)
                ElseIf game.Data.ActionCardObj(nr).ColorScheme = 2 Then
                    DrawMod.DrawSimple(gr, BitmapStore.GetBitmap(game.MARCCARD3A, 0), 0, 0)
                ElseIf game.Data.ActionCardObj(nr).ColorScheme = 3 Then
                    DrawMod.DrawSimple(gr, BitmapStore.GetBitmap(game.MARCCARD4A, 0), 0, 0)
                ElseIf game.Data.ActionCardObj(nr).ColorScheme = 4 Then
                    DrawMod.DrawSimple(gr, BitmapStore.GetBitmap(game.MARCCARD5A, 0), 0, 0)
                Else
                    DrawMod.DrawSimple(gr, BitmapStore.GetBitmap(game.MARCCARD5A, 0), 0, 0)
                End If
            Case 2
                If game.Data.ActionCardObj(nr).ColorScheme <= 0 Then
                    DrawMod.DrawSimple(gr, BitmapStore.GetBitmap(game.MARCCARD1B, 0), 0, 0)
                ElseIf game.Data.ActionCardObj(nr).ColorScheme = 1 Then
                    DrawMod.DrawSimple(gr, BitmapStore.GetBitmap(game.MARCCARD2B, 0), 0, 0)
                ElseIf game.Data.ActionCardObj(nr).ColorScheme = 2 Then
                    DrawMod.DrawSimple(gr, BitmapStore.GetBitmap(game.MARCCARD3B, 0), 0, 0)
                ElseIf game.Data.ActionCardObj(nr).ColorScheme = 3 Then
                    DrawMod.DrawSimple(gr, BitmapStore.GetBitmap(game.MARCCARD4B, 0), 0, 0)
                ElseIf game.Data.ActionCardObj(nr).ColorScheme = 4 Then
                    DrawMod.DrawSimple(gr, BitmapStore.GetBitmap(game.MARCCARD5B, 0), 0, 0)
                Else
                    DrawMod.DrawSimple(gr, BitmapStore.GetBitmap(game.MARCCARD5B, 0), 0, 0)
                End If
            Case Else
                If game.Data.ActionCardObj(nr).ColorScheme <= 0 Then
                    DrawMod.DrawSimple(gr, BitmapStore.GetBitmap(game.MARCCARD1C, 0), 0, 0)
                ElseIf game.Data.ActionCardObj(nr).ColorScheme = 1 Then
                    DrawMod.DrawSimple(gr, BitmapStore.GetBitmap(game.MARCCARD2C, 0), 0, 0)
                ElseIf game.Data.ActionCardObj(nr).ColorScheme = 2 Then
                    DrawMod.DrawSimple(gr, BitmapStore.GetBitmap(game.MARCCARD3C, 0), 0, 0)
                ElseIf game.Data.ActionCardObj(nr).ColorScheme = 3 Then
                    DrawMod.DrawSimple(gr, BitmapStore.GetBitmap(game.MARCCARD4C, 0), 0, 0)
                ElseIf game.Data.ActionCardObj(nr).ColorScheme = 4 Then
                    DrawMod.DrawSimple(gr, BitmapStore.GetBitmap(game.MARCCARD5C, 0), 0, 0)
                Else
                    DrawMod.DrawSimple(gr, BitmapStore.GetBitmap(game.MARCCARD5C, 0), 0, 0)
                End If
        End Select

        ' An EventPicNr of -1 means no picture. The index is mapped through game.Data.EventPicNr
        ' to a bitmap store index before drawing.
        If game.Data.ActionCardObj(nr).EventPicNr > -1 Then
            If size = 1 Then
                DrawMod.DrawScaled(gr, BitmapStore.GetBitmap(game.Data.EventPicNr(game.Data.ActionCardObj(nr).EventPicNr), 0), 8, 37, 165, 76, False)
            ElseIf size = 2 Then
                DrawMod.DrawScaled(gr, BitmapStore.GetBitmap(game.Data.EventPicNr(game.Data.ActionCardObj(nr).EventPicNr), 0), 4, 21, 92, 41, False)
            Else
                ' On the small card a unit symbol replaces the event picture when Nato is set.
                ' This happens only inside the EventPicNr check, so a card without an event
                ' picture shows no symbol either.
                If game.Data.ActionCardObj(nr).Nato > -1 Then
                    DrawMod.DrawScaled(gr, BitmapStore.GetBitmap(game.NATO(game.Data.ActionCardObj(nr).Nato), 0), 1, 6, 29, 14, False)
                Else
                    DrawMod.DrawScaled(gr, BitmapStore.GetBitmap(game.Data.EventPicNr(game.Data.ActionCardObj(nr).EventPicNr), 0), 1, 6, 29, 14, False)
                End If
            End If
        End If


        ' The first loop resolves the numeric tags (game, temp and regime variables) before the
        ' name tags are handled. A name tag can therefore take its index from a numeric tag, as in
        ' [unitname][gamevar]3[/gamevar][/unitname].
        cardtext = game.Data.ActionCardObj(nr).Text
        loopnr = 1
        ' Each pass replaces at most the first tag of each kind and sets loopnr when anything
        ' changed. The loop ends after a pass that changes nothing.
        Do While loopnr = 1
            loopnr = 0
            'replace [gamevar][/gamevar] tags
            tagStart = InStr(cardtext, "[gamevar]")
            If tagStart > 0 Then
                tagEnd = InStr(cardtext, "[/gamevar]")
                ' The closing tag is searched from the start of the text, so it must be the first
                ' of its kind. If a stray closing tag comes before the opening one, the tag stays
                ' in the text.
                If tagEnd > tagStart And tagEnd > 0 Then
                    ' Example: in "Gain [gamevar]7[/gamevar] PP", tagStart is 6, the number starts
                    ' at 15 and tagEnd is 16, so one character, "7", is taken.
                    repl1 = Mid(cardtext, tagStart + Len("[gamevar]"), tagEnd - (tagStart + Len("[gamevar]")))
                    ' Val reads the leading number and gives 0 for text that is not numeric, so a
                    ' bad tag reads slot 0.
                    tmpInt = Val(repl1)
                    ' Str puts a leading space before non-negative numbers, and Trim removes it.
                    repl2 = Trim(Str(game.Data.GameSlot(tmpInt)))
                    cardtext = Left(cardtext, tagStart - 1) + repl2 + Mid(cardtext, tagEnd + Len("[/gamevar]"))
                    loopnr = 1
                End If
            End If
            'replace [tempvar][/tempvar] tags
            tagStart = InStr(cardtext, "[tempvar]")
            If tagStart > 0 Then
                tagEnd = InStr(cardtext, "[/tempvar]")
                If tagEnd > tagStart And tagEnd > 0 Then
                    repl1 = Mid(cardtext, tagStart + Len("[tempvar]"), tagEnd - (tagStart + Len("[tempvar]")))
                    tmpInt = Val(repl1)
                    repl2 = Trim(Str(game.Data.TempVar(tmpInt)))
                    cardtext = Left(cardtext, tagStart - 1) + repl2 + Mid(cardtext, tagEnd + Len("[/tempvar]"))
                    loopnr = 1
                End If
            End If
            'replace [regimevar][/regimevar] tags
            tagStart = InStr(cardtext, "[regimevar]")
            If tagStart > 0 Then
                tagEnd = InStr(cardtext, "[/regimevar]")
                If tagEnd > tagStart And tagEnd > 0 Then
                    repl1 = Mid(cardtext, tagStart + Len("[regimevar]"), tagEnd - (tagStart + Len("[regimevar]")))
                    ' A regime variable needs "regime,slot". For "2,5", RegimeObj(2).RegimeSlot(5)
                    ' is used. Without a comma the tag is left as is and does not keep the loop
                    ' running.
                    tmpInt = InStr(repl1, ",")
                    If tmpInt > 0 Then
                        repl2 = Left(repl1, tmpInt - 1)
                        nr1 = Val(repl2)
                        repl2 = Mid(repl1, tmpInt + 1)
                        nr2 = Val(repl2)
                        repl2 = Trim(Str(game.Data.RegimeObj(nr1).RegimeSlot(nr2)))
                        cardtext = Left(cardtext, tagStart - 1) + repl2 + Mid(cardtext, tagEnd + Len("[/regimevar]"))
                        loopnr = 1
                    End If
                End If
            End If
        Loop
        'replace other tags
        loopnr = 1
        Do While loopnr = 1
            loopnr = 0
            'replace [regimename][/regimename] tags
            tagStart = InStr(cardtext, "[regimename]")
            ' Replaced by the name of RegimeObj at the tag's index.
            If tagStart > 0 Then
                tagEnd = InStr(cardtext, "[/regimename]")
                If tagEnd > tagStart And tagEnd > 0 Then
                    repl1 = Mid(cardtext, tagStart + Len("[regimename]"), tagEnd - (tagStart + Len("[regimename]")))
                    nr1 = Val(repl1)
                    repl2 = game.Data.RegimeObj(nr1).Name
                    cardtext = Left(cardtext, tagStart - 1) + repl2 + Mid(cardtext, tagEnd + Len("[/regimename]"))
                    loopnr = 1
                End If
            End If
            'replace [unitname][/unitname] tags
            tagStart = InStr(cardtext, "[unitname]")
            ' Replaced by the name of UnitObj at the tag's index.
            If tagStart > 0 Then
                tagEnd = InStr(cardtext, "[/unitname]")
                If tagEnd > tagStart And tagEnd > 0 Then
                    repl1 = Mid(cardtext, tagStart + Len("[unitname]"), tagEnd - (tagStart + Len("[unitname]")))
                    nr1 = Val(repl1)
                    repl2 = game.Data.UnitObj(nr1).Name
                    cardtext = Left(cardtext, tagStart - 1) + repl2 + Mid(cardtext, tagEnd + Len("[/unitname]"))
                    loopnr = 1
                End If
            End If
            'replace [hexname][/hexname] tags
            tagStart = InStr(cardtext, "[hexname]")
            If tagStart > 0 Then
                tagEnd = InStr(cardtext, "[/hexname]")
                If tagEnd > tagStart And tagEnd > 0 Then
                    repl1 = Mid(cardtext, tagStart + Len("[hexname]"), tagEnd - (tagStart + Len("[hexname]")))
                    ' A hex name also needs two numbers split at the comma, which are passed in
                    ' order to GetHexName. Without a comma the tag stays in the text.
                    tmpInt = InStr(repl1, ",")
                    If tmpInt > 0 Then
                        repl2 = Left(repl1, tmpInt - 1)
                        nr1 = Val(repl2)
                        repl2 = Mid(repl1, tmpInt + 1)
                        nr2 = Val(repl2)
                        repl2 = game.HandyFunctionsObj.GetHexName(nr1, nr2, 0)
                        cardtext = Left(cardtext, tagStart - 1) + repl2 + Mid(cardtext, tagEnd + Len("[/hexname]"))
                        loopnr = 1
                    End If
                End If
            End If
        Loop
        If size = 1 Then
            Dim pos As Integer
            Dim size2 As SizeF
            size2 = New SizeF
            ' The title is drawn in capitals. Its centre sits at x = 92: with a 60-pixel width,
            ' pos = 4 + 88 - 30 = 62. The half width is a Single and is rounded to a whole pixel
            ' when assigned to the Integer.
            repl1 = UCase(game.Data.ActionCardObj(nr).Title)
            size2 = gr.MeasureString(repl1, game.BradatroFont7)
            pos = 4 + (88 - (size2.Width / 2))
            DrawMod.DrawTextColouredBradatro(gr, repl1, game.BradatroFont7, pos, 13, col, False)

            ' A cost of -1 shows "N/A", 0 shows "FREE", and any other value shows the number. The
            ' text is centred on x = 91 in the cost box.
            repl1 = Trim(Str((game.Data.ActionCardObj(nr).PPCost)))
            If game.Data.ActionCardObj(nr).PPCost = -1 Then repl1 = "N/A"
            If game.Data.ActionCardObj(nr).PPCost = 0 Then repl1 = "FREE"
            size2 = gr.MeasureString(repl1, game.BradatroFont5)
            pos = 72 + (19 - (size2.Width / 2))
            DrawMod.DrawTextColoured(gr, repl1, game.BradatroFont5, pos, 111, Color.White)

            repl1 = cardtext
            ' The text area is painted into its own bitmap, which is then drawn at the same offset
            ' (-5, 130) that was given to the constructor.
            Dim TextArea As TextAreaClass = New TextAreaClass(game, 200, 8, game.BradatroFont8c, "", False, repl1, Color.Black, 0, 13, bm, -5, 130, True, True, 0, True)
            Dim bm2 As Bitmap = TextArea.Paint()
            DrawMod.DrawSimple(gr, bm2, -5, 130)

        ElseIf size = 2 Then
            ' The medium card shows the whole body text in capitals, unlike the large card.
            cardtext = UCase(cardtext)

            Dim size2 As SizeF
            size2 = New SizeF
            Dim pos As Integer
            repl1 = UCase(game.Data.ActionCardObj(nr).Title)
            size2 = gr.MeasureString(repl1, game.BradatroFont9)
            ' The title is centred on x = 49, and the cost below is centred on x = 50.
            pos = 3 + (46 - (size2.Width / 2))
            DrawMod.DrawTextColouredBradatro(gr, repl1, game.BradatroFont9, pos, 8, col, False)

            repl1 = Trim(Str((game.Data.ActionCardObj(nr).PPCost)))
            If game.Data.ActionCardObj(nr).PPCost = -1 Then repl1 = "N/A"
            If game.Data.ActionCardObj(nr).PPCost = 0 Then repl1 = "FREE"
            size2 = gr.MeasureString(repl1, game.BradatroFont9)
            pos = 39 + (11 - (size2.Width / 2))
            DrawMod.DrawTextColoured(gr, repl1, game.BradatroFont9, pos, 59, Color.White)

            repl1 = cardtext
            Dim TextArea As TextAreaClass = New TextAreaClass(game, 136, 6, game.BradatroFont11, "", False, repl1, Color.Black, 0, 10, bm, -13, 68, True, True, 0, True)
            Dim bm2 As Bitmap = TextArea.Paint()
            DrawMod.DrawSimple(gr, bm2, -13, 68)
            ' Shading darkens the card with a black gradient that runs from alpha 100 to alpha
            ' 200. It is applied last so that it covers the text and picture as well.
            If Shaded = True Then
                DrawMod.DrawBlockGradient2(gr, 0, 0, 100, 145, Color.FromArgb(100, 0, 0, 0), Color.FromArgb(200, 0, 0, 0))
            End If
        ElseIf size = 3 Then
            ' The small card draws only shaded bars and a bar in the title colour, with no title,
            ' cost or card text.
            DrawMod.DrawBlock(gr, 3, 25, 25, 1, 0, 0, 0, 195)
            DrawMod.DrawBlock(gr, 3, 29, 18, 1, 0, 0, 0, 185)
            DrawMod.DrawBlock(gr, 3, 3, 16, 1, col.R, col.G, col.B, 200)
            If Percent > 0 Then
                ' The percentage is drawn in black over the lower bar.
                DrawMod.DrawTextColoured(gr, Trim(Str(Percent)) & "%", game.BradatroFont9, 3, 31, Color.Black)
            End If
            If Shaded = True Then
                DrawMod.DrawBlockGradient2(gr, 0, 0, 33, 46, Color.FromArgb(100, 0, 0, 0), Color.FromArgb(200, 0, 0, 0))
            End If
        End If

        ' The drawing surface is released here. The bitmap built above is returned to the caller,
        ' who owns it from then on.
        gr.Dispose()
        gr = Nothing
        DrawActionCardBradatro = bm
    End Function
End Class
