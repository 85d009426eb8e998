Imports VB = Microsoft.VisualBasic
Imports System.Math

Partial Public Class NewAIClass


    Public Sub Screenshot(ByVal typ As Integer, ByVal fileextension As String, ByRef tObj(,) As Integer)
        Dim IODestination As IO.FileStream
        Dim ImageBitmap As System.Drawing.Bitmap
        Dim ImageGraphics As System.Drawing.Graphics


        ' The file is named screenshot_typ<typ>_pl<turn><extension>.jpg. Trim removes the leading
        ' space that Str adds to non-negative numbers.
        Try
            IODestination = New IO.FileStream(game.AppPath & "logs/screenshot_typ" & VB.Trim(Str(typ)) & "_pl" & VB.Trim(Str(game.Data.Turn)) & fileextension & ".jpg", IO.FileMode.Create)
        Catch
            ' If the first name cannot be opened, one retry is made with the suffix "name error".
            ' A failure on that retry is not caught.
            fileextension = "name error"
            IODestination = New IO.FileStream(game.AppPath & "logs/screenshot_typ" & VB.Trim(Str(typ)) & "_pl" & VB.Trim(Str(game.Data.Turn)) & fileextension & ".jpg", IO.FileMode.Create)
        End Try

        ' Hexes are 40 by 32 pixels and columns run from 0 to MapWidth inclusive, with margins
        ' added. A map with MapWidth 10 and MapHeight 8 gives a bitmap of 480 by 324.
        ImageBitmap = New System.Drawing.Bitmap(game.Data.MapObj(0).MapWidth * 40 + 80, game.Data.MapObj(0).MapHeight * 32 + 68, Imaging.PixelFormat.Format24bppRgb)
        ImageBitmap.SetResolution(DrawMod.DPIx, DrawMod.DPIy)
        ImageGraphics = Graphics.FromImage(ImageBitmap)

        ' Only type 1 draws anything. Any other type saves the bitmap untouched, which is all
        ' black.
        If typ = 1 Then
            ' The label sits 10 pixels from the left and 15 pixels above the bottom edge.
            DrawMod.DrawText(ImageGraphics, "SA", New Font("Times New Roman", 11, FontStyle.Bold, GraphicsUnit.Pixel), ROLEARMOUR, ImageBitmap.Height - ROLESTRATEGICBOMBER)
            Screenshotgrid(ImageGraphics)
            Screenshot1(ImageGraphics, tObj)
        End If


        ' The Graphics object is disposed before saving so that all drawing is finished when the
        ' bitmap is encoded.
        If IsNothing(ImageGraphics) = False Then
            ImageGraphics.Dispose()
            ImageGraphics = Nothing
        End If

        ImageBitmap.Save(IODestination, System.Drawing.Imaging.ImageFormat.Jpeg)
        ImageBitmap.Dispose()

        IODestination.Close()

    End Sub


    Public Sub Screenshotgrid(ByRef g As System.Drawing.Graphics)
        Dim x, y As Integer
        Dim DrawHexBitmap As System.Drawing.Bitmap

        For x = 0 To game.Data.MapObj(0).MapWidth
            For y = 0 To game.Data.MapObj(0).MapHeight

                DrawHexBitmap = game.CustomBitmapObj.DrawHex(x, y, 0, False, False, False, Nothing, 0, 0, 255, 0)
                ' Odd columns are drawn 16 pixels lower, half a hex height, so the grid staggers
                ' like hex columns.
                If x = 0 Or (x Mod 2) = 0 Then
                    DrawMod.DrawScaled(g, DrawHexBitmap, x * 40, y * 32, 40, 32, False)
                    DrawMod.DrawRectangle(g, x * 40, y * 32, 40, 32, 255, 255, 255, 255, 1)

                Else
                    DrawMod.DrawScaled(g, DrawHexBitmap, x * 40, y * 32 + 16, 40, 32, False)
                    DrawMod.DrawRectangle(g, x * 40, y * 32 + 16, 40, 32, 255, 255, 255, 255, 1)

                End If
            Next y
        Next x

    End Sub


    Public Sub Screenshot1(ByRef g As System.Drawing.Graphics, ByRef tObj(,) As Integer)
        Dim x, y As Integer
        Dim tdone(game.Data.MapObj(0).MapWidth, game.Data.MapObj(0).MapHeight) As Integer
        Dim tFont As New Font("Times New Roman", 13, FontStyle.Bold, GraphicsUnit.Pixel)

        For x = 0 To game.Data.MapObj(0).MapWidth
            For y = 0 To game.Data.MapObj(0).MapHeight
                ' Cells holding -1 stay blank. Other values are written with the same odd-column
                ' offset as the grid so each number lands on its hex.
                If tObj(x, y) > -1 Then
                    If x = 0 Or (x Mod 2) = 0 Then
                        DrawMod.DrawTextOutline(g, Str(tObj(x, y)), tFont, x * 40 + 2, y * 32 + 2)
                    Else
                        DrawMod.DrawTextOutline(g, Str(tObj(x, y)), tFont, x * 40 + 2, y * 32 + 2 + 16)
                    End If
                End If
            Next y
        Next x
        tFont.Dispose()

    End Sub
    ''' <summary>
    ''' Ends the AI turn. It stores the narrow area map for the current regime, clears the per-hex
    ''' and per-unit temporary AI data, and resets the edit target. It writes both logs last.
    ''' </summary>
    Public Sub CloseAI()
        Dim i, x, y As Integer

        game.Data.RegimeObj(GetGameDataTurn).OldAINarrow(0) = New MapMatrix2(game.Data.MapObj(0).MapWidth, game.Data.MapObj(0).MapHeight)
        For x = 0 To game.Data.MapObj(0).MapWidth
            For y = 0 To game.Data.MapObj(0).MapHeight
                ' With RealAreaCount 12, a hex marked 15 keeps 15 and a hex marked 7 is stored as
                ' 0.
                If AreaMatrixNarrow(x, y) > RealAreaCount Then
                    game.Data.RegimeObj(GetGameDataTurn).OldAINarrow(0).Value(x, y) = AreaMatrixNarrow(x, y)
                Else
                    game.Data.RegimeObj(GetGameDataTurn).OldAINarrow(0).Value(x, y) = 0
                End If

                game.Data.MapObj(0).HexObj(x, y).TempPowerAbove = 0
                game.Data.MapObj(0).HexObj(x, y).TempPowerMulti = 0
            Next y
        Next x

        ' Historical unit temporary values go back to -1, the unset marker, so the next AI run
        ' recomputes them.
        For i = 0 To game.Data.HistoricalUnitCounter
            game.Data.HistoricalUnitObj(i).TempAttack = -1
            game.Data.HistoricalUnitObj(i).TempDefend = -1
            game.Data.HistoricalUnitObj(i).TempStance = -1
        Next i
        For i = 0 To game.Data.UnitCounter
            game.Data.UnitObj(i).TempUnitSelectable = False
        Next i
        game.EditObj.TargetX = -1
        game.EditObj.TargetY = -1
        WriteLog()
        WriteLog2()
    End Sub

    Public Sub AddLog2(ByVal s As String)


        ' The array grows by exactly one slot per call. Entries start at index 1, because
        ' LogCounter2 is incremented before the write.
        LogCounter2 += 1
        ReDim Preserve LogTxt2(LogCounter2)

        LogTxt2(LogCounter2) = s

    End Sub
    Public Sub WriteLog2()
        Dim dout As System.IO.StreamWriter
        Dim sTxt As String
        Dim i As Integer

        Dim CheckDiskSpaceResult As Integer

        CheckDiskSpaceResult = game.HandyFunctionsObj.CheckDiskSpace(Left(game.AppPath, InStr(game.AppPath, ":")))
        ' Only a positive result below 50 stops the write. Zero or negative results let it
        ' continue.
        If CheckDiskSpaceResult > 0 And CheckDiskSpaceResult < STRATEGY_MINIMUMEPATURN Then
            MsgBox("Not of space left to write to disk.")
            Exit Sub
        End If

        ' Overwrites the same file every time it is called.
        dout = System.IO.File.CreateText(game.AppPath & "logs/AItimer.txt")

        For i = 0 To LogCounter2
            sTxt = LogTxt2(i)
            dout.WriteLine(sTxt)
        Next i

        dout.Close()
    End Sub
    ''' <summary>
    ''' Requires LogTxt to be allocated already, since GetUpperBound is called on it. When full, the
    ''' array is grown with 1000 spare slots to avoid a resize on every call.
    ''' </summary>
    Public Sub AddLog(ByVal s As String)
        LogCounter += 1

        If LogTxt.GetUpperBound(0) < LogCounter Then
            ReDim Preserve LogTxt(LogCounter + 1000)
        End If
        LogTxt(LogCounter) = s


    End Sub
    Public Sub WriteLog()
        Dim dout As System.IO.StreamWriter
        Dim sTxt As String
        Dim i As Integer

        Dim CheckDiskSpaceResult As Integer

        CheckDiskSpaceResult = game.HandyFunctionsObj.CheckDiskSpace(Left(game.AppPath, InStr(game.AppPath, ":")))
        If CheckDiskSpaceResult > 0 And CheckDiskSpaceResult < STRATEGY_MINIMUMEPATURN Then
            MsgBox("Not of space left to write to disk.")
            Exit Sub
        End If

        ' Str gives non-negative turns a leading space, so the name reads "AIlog_ 5.txt". Unlike
        ' Screenshot, it is not trimmed.
        dout = System.IO.File.CreateText(game.AppPath & "logs/AIlog_" & Str(game.Data.Turn) & ".txt")

        For i = 0 To LogCounter
            sTxt = LogTxt(i)
            dout.WriteLine(sTxt)
        Next i

        dout.Close()

    End Sub

    ''' <summary>
    ''' True when the hex's area code, in the slot that the area uses, equals that area's code. Area
    ''' -1 always returns False.
    ''' </summary>
    Public Function IsDefinedArea(ByVal ix As Integer, ByVal iy As Integer, ByVal area As Integer) As Boolean

        IsDefinedArea = False

        If area = -1 Then
            Exit Function
        End If
        If game.Data.AreaObj(area).Code = game.Data.MapObj(0).HexObj(ix, iy).AreaCode(game.Data.AreaObj(area).Slot) Then
            IsDefinedArea = True
        End If

    End Function

    ''' <summary>
    ''' Checks the AI's own wide area map rather than the game's area codes. Area -1 always returns
    ''' False.
    ''' </summary>
    Public Function IsAIArea(ByVal ix As Integer, ByVal iy As Integer, ByVal area As Integer) As Boolean

        IsAIArea = False

        If area = -1 Then
            Exit Function
        End If
        If AreaMatrixWide(ix, iy) = area Then
            IsAIArea = True
        End If

    End Function

    ''' <summary>
    ''' For every attacker type i and defender type j it compares damage dealt with damage taken at
    ''' equal cost. The ratio is compressed into the CombatMatrix score.
    ''' </summary>
    Public Sub MakeCombatMatrix()
        Dim i, j, a1, a2, d1, d2, hp1, php1, pp1, pp2, tpp1, tpp2, t1, t2, ttl As Integer
        Dim am1, am2, am3, am4, ttl1, ttl2 As Single
        Dim Theater1, Theater2 As Integer
        Dim debug As Boolean
        debug = False

        If debug = True Then
            LogCounter = -1
            AddLog("COMBATMATRIX")
        End If

        For i = 0 To game.Data.SFTypeCounter
            If debug = True Then
                AddLog("********* " & game.Data.SFTypeObj(i).Name & " VERSUS: ")
            End If

            For j = 0 To game.Data.SFTypeCounter
                ' a1 is i's total attack against j's unit group, and d1 is j's total defensive
                ' return fire against i's group. hp1 and php1 are the matching hit points of i and
                ' of j.
                a1 = game.Data.SFTypeObj(i).AttackPower(game.Data.SFTypeObj(j).UnitGroup)
                a1 = a1 * game.Data.SFTypeObj(i).Attacks

                d1 = game.Data.SFTypeObj(j).AttackPowerDef(game.Data.SFTypeObj(i).UnitGroup)
                d1 = d1 * game.Data.SFTypeObj(j).Attacks


                hp1 = game.Data.SFTypeObj(i).HitPoints(game.Data.SFTypeObj(j).UnitGroup)
                php1 = game.Data.SFTypeObj(j).HitPointsDef(game.Data.SFTypeObj(i).UnitGroup)

                tpp1 = game.Data.SFTypeObj(i).PowerPts
                tpp2 = game.Data.SFTypeObj(j).PowerPts
                ' A power cost of zero is treated as 1, so the ratio below never divides by zero.
                If tpp2 = 0 Then tpp2 = 1
                If tpp1 = 0 Then tpp1 = 1

                ttl1 = 1
                ttl2 = 1

                ' The cheaper side is scaled up to equal cost. With i costing 4 and j costing 2,
                ' j's fire and hit points are doubled and ttl2 becomes 2 units. CInt rounds each
                ' result.
                If tpp1 > tpp2 Then
                    d1 = CInt(d1 * (tpp1 / tpp2))
                    php1 = CInt(php1 * (tpp1 / tpp2))

                    ttl2 = ttl2 * (tpp1 / tpp2)
                ElseIf tpp2 > tpp1 Then
                    a1 = CInt(a1 * (tpp2 / tpp1))
                    hp1 = CInt(hp1 * (tpp2 / tpp1))

                    ttl1 = ttl1 * (tpp2 / tpp1)
                End If

                ' Attacks beyond what the other side can absorb are cut proportionally. For
                ' example, 1 unit with 4 attacks against 2 units that can each be attacked once
                ' keeps 2/4 of a1.
                If (ttl1 * game.Data.SFTypeObj(i).Attacks) > (ttl2 * game.Data.SFTypeObj(j).MaxAttacked) Then
                    a1 = CInt(a1 * ((ttl2 * game.Data.SFTypeObj(j).MaxAttacked) / (ttl1 * game.Data.SFTypeObj(i).Attacks)))
                End If
                If (ttl2 * game.Data.SFTypeObj(j).Attacks) > (ttl1 * game.Data.SFTypeObj(i).MaxAttacked) Then
                    d1 = CInt(d1 * ((ttl1 * game.Data.SFTypeObj(i).MaxAttacked) / (ttl2 * game.Data.SFTypeObj(j).Attacks)))
                End If


                'max(1 attaccante contro 1 difensore)
                am1 = a1 / php1
                ' am1 is i's damage relative to j's hit points, and am2 is the reverse. With a1
                ' 30, php1 10, d1 10 and hp1 20, the values are 3 and 0.5, giving a ratio of 6.
                am2 = d1 / hp1


                If am2 > 0 Then
                    am3 = am1 / am2

                Else
                    ' With no return damage the ratio is set to 25, which the square root turns
                    ' into 5.
                    am3 = 25
                End If


                ' The square root compresses the ratio, so 6 becomes 2.45. Above 5 it is
                ' compressed again: a raw ratio of 36 gives 5 + sqrt(2) = 6.41. Very small results
                ' are raised to the floor of 0.2.
                am3 = CSng(Math.Sqrt(am3))
                If am3 > 5 Then
                    am3 = 5 + CSng(Math.Sqrt(am3 - 4))
                End If
                If am3 < 0.2 Then am3 = 0.2

                Theater1 = game.Data.SFTypeObj(i).Theater
                Theater2 = game.Data.SFTypeObj(j).Theater

                ' Any ground type set against an air type is rated 10, whatever the numbers above.
                If Theater1 = game.TheaterEnum.Ground And Theater2 = game.TheaterEnum.Air Then
                    am3 = 10
                End If

                CombatMatrix(i, j) = am3

                ' When logging is enabled, only pairs in the same theater, or pairs where i can
                ' damage j, are written.
                If Theater1 = Theater2 Or am1 > 0 Then
                    If debug = True Then
                        AddLog(game.Data.SFTypeObj(j).Name & " = " & Str(am3))
                    End If
                End If
            Next j
        Next i

    End Sub

    Public Sub MakeTempMovementTypes()
        Dim t As Integer

        For t = 0 To game.Data.UnitCounter
            MakeTempMovementType(t)
        Next t

    End Sub

    Public Sub MakeTempMovementType(ByVal unr As Integer)
        Dim lowestspeed, thistheater As Integer

        ' Predefined units keep their existing temporary values.
        If game.Data.UnitObj(unr).PreDef > -1 Then
            Exit Sub
        End If

        ' The checks run in order, so a unit with both naval and air subformations counts as
        ' water.
        If game.HandyFunctionsObj.HasUnitNavySF(unr) = True Then
            thistheater = game.TheaterEnum.Water
        ElseIf game.HandyFunctionsObj.HasUnitAirSF(unr, False, False, False) = True Then
            thistheater = game.TheaterEnum.Air
        ElseIf game.HandyFunctionsObj.HasUnitlandSF(unr) = True Then
            thistheater = game.TheaterEnum.Ground
        Else
            thistheater = -1
        End If

        If game.Data.UnitObj(unr).IsHQ = True Then
            thistheater = thistheater
        End If

        ' Units with no matching subformation default to ground.
        If thistheater = -1 Then
            thistheater = game.TheaterEnum.Ground
        End If


        lowestspeed = game.HandyFunctionsObj.GetLowestSpeed(unr, -1, False)
        ' A lowest speed of -1 is stored as 0 in both TempType and TempTypeRoad.
        If lowestspeed = -1 Then lowestspeed = 0
        game.Data.UnitObj(unr).TempType = lowestspeed

        lowestspeed = game.HandyFunctionsObj.GetLowestSpeedOnRoad(unr, -1)
        If lowestspeed = -1 Then lowestspeed = 0
        game.Data.UnitObj(unr).TempTypeRoad = lowestspeed

        game.Data.UnitObj(unr).TempTheater = thistheater

    End Sub

    Public Sub MakeTempCategories()
        Dim i As Integer

        For i = 0 To game.Data.UnitCounter
            'doesn't touch predefined units (forts)
            If game.Data.UnitObj(i).PreDef <> -1 Then
                GoTo nextunit
            End If

            ' The first role above 20 percent wins. A unit that is 30 percent AA and 25 percent
            ' role 8 gets category 2, because role 8 is tested first.
            If GetAIRolePercent(i, 8) > STRATEGY_MOVEDIVIDER Then
                game.Data.UnitObj(i).TempCategory = 2
            ElseIf GetAIRolePercent(i, ROLEAA) > STRATEGY_MOVEDIVIDER Then
                game.Data.UnitObj(i).TempCategory = 5
            ElseIf GetAIRolePercent(i, ROLEFIGHTER) + GetAIRolePercent(i, ROLETACTICALBOMBER) + GetAIRolePercent(i, ROLESTRATEGICBOMBER) > STRATEGY_MOVEDIVIDER Then
                game.Data.UnitObj(i).TempCategory = 3
            ElseIf GetAIRolePercent(i, 5) > STRATEGY_MOVEDIVIDER Then
                game.Data.UnitObj(i).TempCategory = 4
            Else
                ' Units with no role above the threshold fall into category 1.
                game.Data.UnitObj(i).TempCategory = 1
            End If
nextunit:
        Next i
        i = i

    End Sub

End Class
