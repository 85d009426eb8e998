Option Strict Off
Option Explicit On

Imports VB = Microsoft.VisualBasic
Imports System.Drawing.Drawing2D
Partial Public Class CustomBitmapClass
   
    ''' <summary>
    ''' Paints the counter into tmpbmp2 in layers (background, then the unit-type symbol, then the
    ''' strength number) and returns that same bitmap. A force of -9999 leaves only the background.
    ''' </summary>
    Public Function DrawHistoryForce(ByVal regnr As Integer, ByVal force As Integer, ByVal sftype As Integer) As Bitmap
        'Draws the force value on the counter
        Dim textwidth As Integer, isHigh As Boolean
        Dim force2 As Integer
        Dim tSize As New SizeF(0, 0)
        Dim count As Integer
        Dim width As Single
        Dim textpos As Integer
        Dim rectr(0 To 0) As Integer
        ReDim rectr(0 To IIf(game.Data.SFTypeCounter < 101, 100, game.Data.SFTypeCounter))

        ' A new Graphics is wrapped around tmpbmp2 on every call, so tmpbmp2 must already exist.
        ' Each call paints over whatever the previous call left in it.
        g2 = Graphics.FromImage(tmpbmp2)
        'draw the images
        Dim im2Bm As Bitmap
        ' A regnr of -1 means no side, so the shared default counter sprite is used as the
        ' background.
        If regnr = -1 Then
            'no regime
            im2Bm = BitmapStore.GetBitmap(game.DEFAULTCOUNTER, 0)
            DrawSimple(g2, im2Bm, 0, 0)
        Else
            ' The side's background image is built on first use and then reused by later calls.
            If VB.IsNothing(game.Data.RegimeObj(regnr).TempCounter) Then
                game.Data.RegimeObj(regnr).DoTempCounter()
            End If
            If Not isHigh Then
                DrawSimple(g2, game.Data.RegimeObj(regnr).TempCounter, 0, 0)
            Else
                DrawSimple(g2, game.Data.RegimeObj(regnr).TempCounterHigh, 0, 0)
            End If
        End If

        'draw the text
        Dim red2 As Single, green2 As Single, blue2 As Single
        Dim transMatrix As Matrix
        If force <> -9999 Then

            If sftype > -1 Then
                Dim symbolspriteid As Integer = game.Data.SFTypeObj(sftype).SymbolSpriteID

                ' Scans ExtraCode from 0 through ExtraCounter. Every match overwrites
                ' symbolspriteid, so the last match wins: if entries 1 and 3 both equal
                ' ExtraGraphicUse, entry 3's sprite is drawn.
                If regnr > -1 AndAlso game.Data.RegimeObj(regnr).ExtraGraphicUse > -1 Then
                    For count = 0 To game.Data.SFTypeObj(sftype).ExtraCounter
                        If game.Data.SFTypeObj(sftype).ExtraCode(count) = game.Data.RegimeObj(regnr).ExtraGraphicUse Then
                            symbolspriteid = game.Data.SFTypeObj(sftype).ExtraSymbolSpriteID(count)
                        End If
                    Next count
                End If
                If regnr > -1 Then
                    ' Scale and Translate both prepend, so a point is shifted by -38 before it is
                    ' negated, giving x' = 38 - x. A pixel at x = 0 lands at 38 and one at 38
                    ' lands at 0, which mirrors the 38-pixel counter about x = 19.
                    If game.Data.RegimeObj(regnr).Mirror Then
                        transMatrix = New Matrix
                        transMatrix.Scale(-1, 1)
                        transMatrix.Translate(-38, 0)
                        g2.Transform = transMatrix
                    End If

                    ' With SymbolOverrule, every value passed to Draw becomes -1 + 1 = 0.
                    ' Otherwise each colour is scaled by 1/256: Red2 = 128 gives 0.5, so Draw
                    ' receives -0.5.
                    If game.Data.SFTypeObj(sftype).SymbolOverrule Then
                        red2 = 1.0!
                        green2 = 1.0!
                        blue2 = 1.0!
                    Else
                        red2 = game.Data.RegimeObj(regnr).Red2 / 256.0#
                        green2 = game.Data.RegimeObj(regnr).Green2 / 256.0#
                        blue2 = game.Data.RegimeObj(regnr).Blue2 / 256.0#
                    End If

                    Dim im3Bm As Bitmap = BitmapStore.GetBitmap(symbolspriteid, 0)
                    Draw(g2, im3Bm, -3, 0, -1 + red2, -1 + green2, -1 + blue2, 1)
                    ' The transform is cleared before any text is drawn, so the strength number is
                    ' never mirrored.
                    g2.ResetTransform()
                Else
                    Dim im3Bm As Bitmap = BitmapStore.GetBitmap(symbolspriteid, 0)
                    DrawSimple(g2, im3Bm, -3, 0)
                End If
            End If

            ' Only zero or positive strengths are written.
            If force > -1 Then
                If regnr > -1 Then
                    red2 = game.Data.RegimeObj(regnr).Red2
                    green2 = game.Data.RegimeObj(regnr).Green2
                    blue2 = game.Data.RegimeObj(regnr).Blue2
                Else
                    red2 = 255.0!
                    green2 = 255.0!
                    blue2 = 255.0!
                End If
                Dim red As Integer = 0
                Dim green As Integer = 0
                Dim blue As Integer = 0
                ' The outline turns white only when all three channels are below 128. A colour of
                ' (100, 50, 200) keeps a black outline because blue is 200.
                If red2 < 128.0! And green2 < 128.0! And blue2 < 128.0! Then
                    red = 255
                    green = 255
                    blue = 255
                End If
                ' Capping at 9999 keeps the number to at most four digits.
                If force > 9999 Then
                    force = 9999
                End If
                force2 = force
                Using textFont As New Font("Times New Roman", 11, FontStyle.Bold, GraphicsUnit.Pixel)
                    tSize = g2.MeasureString(Trim(Str(force2)), textFont)
                    ' Centres the text on x = 18; assigning to an Integer rounds the result. A width
                    ' of 20 gives 18 - 10 = 8.
                    textwidth = 18 - tSize.Width / 2
                    textpos = textwidth
                    ' The four copies shifted one pixel left, right, up and down form the outline. The
                    ' fifth copy, drawn last at the centre (textpos, 23) in the side's own colour,
                    ' fills it.
                    DrawTextColoured(g2, Trim(Str(force2)), textFont, textpos - 1, 23, Color.FromArgb(255, red, blue, green))
                    DrawTextColoured(g2, Trim(Str(force2)), textFont, textpos + 1, 23, Color.FromArgb(255, red, blue, green))
                    DrawTextColoured(g2, Trim(Str(force2)), textFont, textpos, 22, Color.FromArgb(255, red, blue, green))
                    DrawTextColoured(g2, Trim(Str(force2)), textFont, textpos, 24, Color.FromArgb(255, red, blue, green))
                    DrawTextColoured(g2, Trim(Str(force2)), textFont, textpos, 23, Color.FromArgb(255, CInt(red2), CInt(green2), CInt(blue2)))
                End Using
            End If
        ElseIf regnr > -1 Then
            red2 = game.Data.RegimeObj(regnr).Red2
            green2 = game.Data.RegimeObj(regnr).Green2
            blue2 = game.Data.RegimeObj(regnr).Blue2
            Dim red As Integer = 0
            Dim green As Integer = 0
            Dim blue As Integer = 0
            If red2 < 128.0! And green2 < 128.0! And blue2 < 128.0! Then
                red = 255
                green = 255
                blue = 255
            End If
        Else
            red2 = 255.0!
            green2 = 255.0!
            blue2 = 255.0!
        End If
        g2.Dispose()
        ' Returns the shared field itself, so the caller's bitmap is the one the next call
        ' repaints.
        DrawHistoryForce = tmpbmp2
    End Function
End Class
