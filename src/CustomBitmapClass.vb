Option Strict Off
Option Explicit On

Imports System.Drawing
Imports System.Math
Imports System.Drawing.Graphics
Imports System.Drawing.Bitmap
Imports System.Drawing.Color

Partial Public Class CustomBitmapClass


    ''' <summary>
    ''' Game whose Data tables (action cards, slots, regimes, units, hexes) and card, frame and NATO
    ''' art the card drawing reads.
    ''' </summary>
    Private game As GameClass
    Private g2 As Graphics
    Private g3 As Graphics
    Private tmpbmp2 As Bitmap
    Private tmpbmp2b As Bitmap
    Private tmpbmp3 As Bitmap

    Public stdFont1 As Font
    Public stdFont2 As Font
    Public Stdfont3 As Font
    Public Stdfont4 As Font

    Public Sub New(ByVal tgame As GameClass)

        game = tgame
        ' Scratch bitmaps, each made transparent for opaque magenta: tmpbmp2 is 38x38, tmpbmp2b
        ' 76x76 and tmpbmp3 64x48; g2 draws onto tmpbmp2 and g3 onto tmpbmp3.
        tmpbmp2 = New Bitmap(38, 38, Imaging.PixelFormat.Format32bppPArgb)
        tmpbmp2.SetResolution(DPIx, DPIy)
        tmpbmp2.MakeTransparent(FromArgb(255, 255, 0, 255))

        tmpbmp2b = New Bitmap(76, 76, Imaging.PixelFormat.Format32bppPArgb)
        tmpbmp2b.SetResolution(DPIx, DPIy)
        tmpbmp2b.MakeTransparent(FromArgb(255, 255, 0, 255))

        g2 = Graphics.FromImage(tmpbmp2)

        tmpbmp3 = New Bitmap(64, 48, Imaging.PixelFormat.Format32bppPArgb)
        tmpbmp3.SetResolution(DPIx, DPIy)
        tmpbmp3.MakeTransparent(FromArgb(255, 255, 0, 255))

        g3 = Graphics.FromImage(tmpbmp3)

        ' All four fonts are sized in pixels, so their drawn size does not change with the
        ' DPIx/DPIy resolution given to the bitmaps.
        stdFont1 = New Font("Arial", 11, FontStyle.Bold, GraphicsUnit.Pixel)
        stdFont2 = New Font("Arial", 9, FontStyle.Regular, GraphicsUnit.Pixel)
        Stdfont3 = New Font("Arial", 16, FontStyle.Bold, GraphicsUnit.Pixel)
        Stdfont4 = New Font("Arial", 14, FontStyle.Bold, GraphicsUnit.Pixel)

    End Sub

    ''' <summary>
    ''' Builds a new bitmap for action card nr, 300x450 by default or a 40x60 thumbnail when small
    ''' is True, and returns it to the caller; the title, cost and description text are drawn only
    ''' on the full size card.
    ''' </summary>
    Public Function DrawActionCard(ByVal nr As Integer, Optional ByVal roundnr As Integer = -1, Optional ByVal small As Boolean = False) As Bitmap

        Dim resultimg As Bitmap
        If small = False Then
            resultimg = New Bitmap(300, 450, Imaging.PixelFormat.Format32bppPArgb)
        Else
            resultimg = New Bitmap(40, 60, Imaging.PixelFormat.Format32bppPArgb)
        End If
        resultimg.SetResolution(DPIx, DPIy)
        Dim g As Graphics = Graphics.FromImage(resultimg)
        ' The colour scheme picks the background: 0 or below gives CARD1, 1 to 3 give CARD2 to
        ' CARD4, and 4 or any higher value gives CARD5, so a scheme of 7 still draws CARD5.
        If small = False Then
            If game.Data.ActionCardObj(nr).ColorScheme <= 0 Then
                DrawSimple(g, game.CARD1, 0, 0)
            ElseIf game.Data.ActionCardObj(nr).ColorScheme = 1 Then
                DrawSimple(g, game.CARD2, 0, 0)
            ElseIf game.Data.ActionCardObj(nr).ColorScheme = 2 Then
                DrawSimple(g, game.CARD3, 0, 0)
            ElseIf game.Data.ActionCardObj(nr).ColorScheme = 3 Then
                DrawSimple(g, game.CARD4, 0, 0)
            ElseIf game.Data.ActionCardObj(nr).ColorScheme = 4 Then
                DrawSimple(g, game.CARD5, 0, 0)
            Else
                DrawSimple(g, game.CARD5, 0, 0)
            End If
        Else
            ' Same background choice as the full card, but scaled down to fill the whole 40x60
            ' thumbnail.
            If game.Data.ActionCardObj(nr).ColorScheme <= 0 Then
                DrawScaled(g, game.CARD1, 0, 0, 40, 60, False)
            ElseIf game.Data.ActionCardObj(nr).ColorScheme = 1 Then
                DrawScaled(g, game.CARD2, 0, 0, 40, 60, False)
            ElseIf game.Data.ActionCardObj(nr).ColorScheme = 2 Then
                DrawScaled(g, game.CARD3, 0, 0, 40, 60, False)
            ElseIf game.Data.ActionCardObj(nr).ColorScheme = 3 Then
                DrawScaled(g, game.CARD4, 0, 0, 40, 60, False)
            ElseIf game.Data.ActionCardObj(nr).ColorScheme = 4 Then
                DrawScaled(g, game.CARD5, 0, 0, 40, 60, False)
            Else
                DrawScaled(g, game.CARD5, 0, 0, 40, 60, False)
            End If
        End If
        ' An EventPicNr of -1 or below means the card has no picture; in the thumbnail that also
        ' skips the fixed marks drawn below.
        If game.Data.ActionCardObj(nr).EventPicNr > -1 Then
            If small = False Then
                ' The event picture is scaled into a 260x194 box at 17,66 first, so that the frame
                ' drawn next at the same origin lies on top of it.
                DrawScaled(g, BitmapStore.GetBitmap(game.Data.EventPicNr(game.Data.ActionCardObj(nr).EventPicNr), 0), 17, 66, 260, 194, False)
                DrawSimple(g, BitmapStore.GetBitmap(game.ACTIONFRAME, 0), 17, 66)
            Else
                ' In the thumbnail a NATO symbol, when the card has one, replaces the event
                ' picture in the 34x22 box.
                If game.Data.ActionCardObj(nr).Nato > -1 Then
                    DrawScaled(g, BitmapStore.GetBitmap(game.NATO(game.Data.ActionCardObj(nr).Nato), 0), 3, 11, 34, 22, False)
                Else
                    DrawScaled(g, BitmapStore.GetBitmap(game.Data.EventPicNr(game.Data.ActionCardObj(nr).EventPicNr), 0), 3, 11, 34, 22, False)
                End If
                ' The thumbnail draws no real text; these fixed rectangles are drawn instead, one
                ' white and three black.
                DrawRectangle(g, 4, 4, 12, 1, 255, 255, 255, 255, 1)
                DrawRectangle(g, 4, 37, 29, 1, 0, 0, 0, 255, 1)
                DrawRectangle(g, 4, 41, 27, 1, 0, 0, 0, 255, 1)
                DrawRectangle(g, 4, 45, 14, 1, 0, 0, 0, 255, 1)
            End If
        End If
        If small = False Then
            Dim sizef As SizeF
            Dim fontsize As Integer
            sizef = New SizeF
            ' Tries title sizes from 14 down to 7 pixels and keeps the first whose measured width
            ' is at most 250; if the title measures 270 at 14 and 245 at 13, it is drawn at 13. If
            ' no size fits, the For loop leaves fontsize at 6 and that size is used.
            For fontsize = 14 To 7 Step -1
                Using measurefont As New Font("Arial Black", fontsize, FontStyle.Regular, GraphicsUnit.Pixel)
                    sizef = g.MeasureString(game.Data.ActionCardObj(nr).Title, measurefont)
                End Using
                If sizef.Width <= 250 Then
                    Exit For
                End If
            Next fontsize
            Using titlefont As New Font("Arial Black", fontsize, FontStyle.Regular, GraphicsUnit.Pixel)
                DrawTextColoured(g, game.Data.ActionCardObj(nr).Title, titlefont, 21, 26, White)
            End Using
            Dim textstr As String
            ' Str puts a leading space before a non-negative number, so Trim(Str(5)) gives "5"; a
            ' cost of -1 is shown as N/A instead.
            textstr = Trim(Str(game.Data.ActionCardObj(nr).PPCost))
            If game.Data.ActionCardObj(nr).PPCost = -1 Then
                textstr = "N/A"
            End If
            Using costfont As New Font("Arial Black", 22, FontStyle.Bold, GraphicsUnit.Pixel)
                DrawTextColoured(g, textstr, costfont, 223, 26, White)
            End Using
            Dim tmptext As String
            tmptext = game.Data.ActionCardObj(nr).Text
            Dim tmptext2 As String
            tmptext2 = tmptext


            'Calculating variable texts

            Dim retstr As String
            Dim start As Integer
            Dim en As Integer
            Dim tmpstr As String
            Dim tmpstr2 As String
            Dim varnr As Integer

            Dim m As Integer
            Dim regimevarnr As Integer

            Dim tmp As Integer
            tmp = 1
            ' Repeats passes until one makes no replacement; each pass replaces only the first
            ' occurrence of each numeric tag, so a text with three gamevar tags needs three
            ' passes. A tag is left as it is when the first closing tag of its kind comes before
            ' its first opening tag, or when a regimevar has no comma.
            Do While tmp = 1
                tmp = 0

                start = InStr(tmptext2, "[gamevar]", CompareMethod.Binary)
                If start > 0 Then
                    en = InStr(tmptext2, "[/gamevar]", CompareMethod.Binary)
                    If en > start And en > 0 Then
                        ' For "[gamevar]3[/gamevar]" at the start of the text, start is 1 and en
                        ' is 11, so the one character from position 10, "3", is read; Val gives 0
                        ' for text that is not a number.
                        tmpstr = Mid(tmptext2, start + Len("[gamevar]"), en - (start + Len("[gamevar]")))
                        varnr = CInt(Val(tmpstr))
                        tmpstr = Trim(Str(game.Data.GameSlot(varnr)))
                        ' Splices the value in place of the whole tag, from the opening bracket to
                        ' the end of the closing tag.
                        retstr = Left(tmptext2, start - 1) & tmpstr & Mid(tmptext2, en + Len("[/gamevar]"))
                        tmptext2 = retstr
                        tmp = 1
                    End If
                End If

                start = InStr(tmptext2, "[tempvar]", CompareMethod.Binary)
                If start > 0 Then
                    en = InStr(tmptext2, "[/tempvar]", CompareMethod.Binary)
                    If en > start And en > 0 Then
                        tmpstr = Mid(tmptext2, start + Len("[tempvar]"), en - (start + Len("[tempvar]")))
                        varnr = CInt(Val(tmpstr))
                        tmpstr = Trim(Str(game.Data.TempVar(varnr)))
                        retstr = Left(tmptext2, start - 1) & tmpstr & Mid(tmptext2, en + Len("[/tempvar]"))
                        tmptext2 = retstr
                        tmp = 1
                    End If
                End If

                start = InStr(tmptext2, "[regimevar]", CompareMethod.Binary)
                If start > 0 Then
                    en = InStr(tmptext2, "[/regimevar]", CompareMethod.Binary)
                    If en > start And en > 0 Then
                        ' The content is "regime,slot": "2,5" reads RegimeSlot(5) of RegimeObj(2).
                        tmpstr = Mid(tmptext2, start + Len("[regimevar]"), en - (start + Len("[regimevar]")))
                        m = InStr(tmpstr, ",", CompareMethod.Binary)
                        If m > 0 Then
                            tmpstr2 = Left(tmpstr, m - 1)
                            varnr = CInt(Val(tmpstr2))
                            tmpstr2 = Mid(tmpstr, m + 1)
                            regimevarnr = CInt(Val(tmpstr2))
                            tmpstr = Trim(Str(game.Data.RegimeObj(varnr).RegimeSlot(regimevarnr)))
                            retstr = Left(tmptext2, start - 1) & tmpstr & Mid(tmptext2, en + Len("[/regimevar]"))
                            tmptext2 = retstr
                            tmp = 1
                        End If
                    End If
                End If

            Loop
            tmp = 1
            ' Name tags are handled only after every numeric tag is gone, so a numeric tag inside
            ' a name tag is already replaced by its value;
            ' "[unitname][gamevar]4[/gamevar][/unitname]" names the unit whose index is held in
            ' game slot 4.
            Do While tmp = 1
                tmp = 0


                start = InStr(tmptext2, "[regimename]", CompareMethod.Binary)
                If start > 0 Then
                    en = InStr(tmptext2, "[/regimename]", CompareMethod.Binary)
                    If en > start And en > 0 Then
                        tmpstr = Mid(tmptext2, start + Len("[regimename]"), en - (start + Len("[regimename]")))
                        varnr = CInt(Val(tmpstr))
                        ' Inserts the name text as stored, with no Trim, unlike the numeric values
                        ' above.
                        tmpstr = game.Data.RegimeObj(varnr).Name
                        retstr = Left(tmptext2, start - 1) & tmpstr & Mid(tmptext2, en + Len("[/regimename]"))
                        tmptext2 = retstr
                        tmp = 1
                    End If
                End If

                start = InStr(tmptext2, "[unitname]", CompareMethod.Binary)
                If start > 0 Then
                    en = InStr(tmptext2, "[/unitname]", CompareMethod.Binary)
                    If en > start And en > 0 Then
                        tmpstr = Mid(tmptext2, start + Len("[unitname]"), en - (start + Len("[unitname]")))
                        varnr = CInt(Val(tmpstr))
                        tmpstr = game.Data.UnitObj(varnr).Name
                        retstr = Left(tmptext2, start - 1) & tmpstr & Mid(tmptext2, en + Len("[/unitname]"))
                        tmptext2 = retstr
                        tmp = 1
                    End If
                End If

                start = InStr(tmptext2, "[hexname]", CompareMethod.Binary)
                If start > 0 Then
                    en = InStr(tmptext2, "[/hexname]", CompareMethod.Binary)
                    If en > start And en > 0 Then
                        tmpstr = Mid(tmptext2, start + Len("[hexname]"), en - (start + Len("[hexname]")))
                        ' Like regimevar, the content needs two numbers split at the first comma,
                        ' passed in that order to GetHexName with 0 as the third argument; without
                        ' a comma the tag stays in the text.
                        m = InStr(tmpstr, ",", CompareMethod.Binary)
                        If m > 0 Then
                            tmpstr2 = Left(tmpstr, m - 1)
                            varnr = CInt(Val(tmpstr2))
                            tmpstr2 = Mid(tmpstr, m + 1)
                            regimevarnr = CInt(Val(tmpstr2))
                            tmpstr = game.HandyFunctionsObj.GetHexName(varnr, regimevarnr, 0)
                            retstr = Left(tmptext2, start - 1) & tmpstr & Mid(tmptext2, en + Len("[/hexname]"))
                            tmptext2 = retstr
                            tmp = 1
                        End If
                    End If
                End If

            Loop
            Dim temptextarea As TextAreaClass
            Dim temptext As String
            temptext = tmptext2
            ' Longer descriptions get smaller type: under 75 characters 24 px, under 125 20 px,
            ' under 200 15 px, otherwise 13 px, and the argument after the colour drops from 26 to
            ' 20 to 16 with the font; a 150 character text uses 15 px with 20.
            If Len(temptext) < 75 Then
                temptextarea = New TextAreaClass(game, 282, 10, New Font("Times New Roman", 24, FontStyle.Regular, GraphicsUnit.Pixel), "", False, temptext, Black, 0, 26, resultimg, 15, 275, False, True, 0, False)
            ElseIf Len(temptext) < 125 Then

                temptextarea = New TextAreaClass(game, 282, 10, New Font("Times New Roman", 20, FontStyle.Regular, GraphicsUnit.Pixel), "", False, temptext, Black, 0, 26, resultimg, 15, 275, False, True, 0, False)
            ElseIf Len(temptext) < 200 Then

                temptextarea = New TextAreaClass(game, 282, 10, New Font("Times New Roman", 15, FontStyle.Regular, GraphicsUnit.Pixel), "", False, temptext, Black, 0, 20, resultimg, 15, 275, False, True, 0, False)
            Else
                temptextarea = New TextAreaClass(game, 282, 10, New Font("Times New Roman", 13, FontStyle.Regular, GraphicsUnit.Pixel), "", False, temptext, Black, 0, 16, resultimg, 15, 275, False, True, 0, False)
            End If
            Dim tmpbmp As Bitmap
            ' The text area paints its own bitmap, which is then drawn at 15,275, the same
            ' position given to its constructor.
            tmpbmp = temptextarea.Paint
            DrawSimple(g, tmpbmp, 15, 275)
        End If
        ' The Graphics is released and its local reference cleared; the finished bitmap goes back to
        ' the caller.
        g.Dispose()
        g = Nothing
        DrawActionCard = resultimg
    End Function

End Class
