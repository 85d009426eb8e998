Partial Public Class EventRelatedClass

    ''' <summary>
    ''' Puts historical unit his (an ID) on hex x, y of the event map for the regime that owns that
    ''' hex (or the historical unit's TempRegime on an unowned hex). A model (a historical unit with
    ''' filled SubParts and no ModelMaster of its own) first gets a new instance through
    ''' AddNewUnitBasedOnHistorical; a unit that is not a model is put on the map itself. One unit
    ''' is added per filled SubParts slot that has no unit yet, copied from that slot's predefined
    ''' unit by ExecAddUnit.
    ''' With dispersion above 0 each unit lands on a random hex within that distance that has the
    ''' same land or sea type and the same owner as x, y.
    ''' </summary>
    Public Sub ExecAddHistoricalUnit(ByVal x As Integer, ByVal y As Integer, ByVal his As Integer, ByVal dispersion As Integer, ByVal datastring As String)
        Dim hnr, inst, reg, c, i, tries, px, py, nx, ny, newunr As Integer
        Dim hasparts As Boolean
        Dim map As Integer = game.EditObj.EventMap
        Dim prevhis As Integer

        hnr = game.HandyFunctionsObj.GetHistoricalUnitByID(his)
        If hnr = -1 Then Exit Sub
        reg = game.Data.MapObj(map).HexObj(x, y).Regime
        If reg = -1 Then reg = game.Data.HistoricalUnitObj(hnr).TempRegime
        If reg = -1 Then Exit Sub

        For c = 0 To 9
            If game.Data.HistoricalUnitObj(hnr).SubParts(c) > -1 Then hasparts = True
        Next
        If Not hasparts Then Exit Sub

        inst = hnr
        If game.Data.HistoricalUnitObj(hnr).ModelMaster = -1 Then
            ' A model: a named instance is made (template only, no units, no PP charge).
            game.ProcessingObj.AddNewUnitBasedOnHistorical(x, y, map, reg, hnr, -1, -1, True)
            inst = game.Data.HistoricalUnitCounter
        End If
        game.Data.HistoricalUnitObj(inst).TempRegime = reg
        game.Data.HistoricalUnitObj(inst).Pool = False

        prevhis = game.EditObj.TempHisUnit
        For c = 0 To 9
            If game.Data.HistoricalUnitObj(inst).SubParts(c) > -1 And Not HasSubPartUnit(inst, c) Then
                px = x
                py = y
                If dispersion > 0 Then
                    For tries = 1 To 50
                        nx = x - dispersion + CInt(Int(Rnd() * (2 * dispersion + 1)))
                        ny = y - dispersion + CInt(Int(Rnd() * (2 * dispersion + 1)))
                        If nx >= 0 And ny >= 0 And nx <= game.Data.MapObj(map).MapWidth And ny <= game.Data.MapObj(map).MapHeight Then
                            If game.HandyFunctionsObj.Distance(x, y, map, nx, ny, map, 9999) <= dispersion Then
                                If game.Data.LandscapeTypeObj(game.Data.MapObj(map).HexObj(nx, ny).LandscapeType).IsSea = game.Data.LandscapeTypeObj(game.Data.MapObj(map).HexObj(x, y).LandscapeType).IsSea And game.Data.MapObj(map).HexObj(nx, ny).Regime = game.Data.MapObj(map).HexObj(x, y).Regime Then
                                    px = nx
                                    py = ny
                                    Exit For
                                End If
                            End If
                        End If
                    Next
                End If
                game.EditObj.TempHisUnit = inst
                newunr = game.Data.UnitCounter + 1
                ExecAddUnit(game.Data.HistoricalUnitObj(inst).SubParts(c), px, py, reg, "")
                If newunr <= game.Data.UnitCounter Then
                    If game.Data.UnitObj(newunr).Historical = inst Then game.Data.UnitObj(newunr).HistoricalSubPart = c
                End If
            End If
        Next
        game.EditObj.TempHisUnit = prevhis

        ' The historical unit's other units are put under its own HQ unit, when it has one.
        For i = 0 To game.Data.UnitCounter
            If game.Data.UnitObj(i).Historical = inst And game.Data.UnitObj(i).PreDef = -1 And game.Data.UnitObj(i).IsHQ Then
                For c = 0 To game.Data.UnitCounter
                    If c <> i And game.Data.UnitObj(c).Historical = inst And game.Data.UnitObj(c).PreDef = -1 And game.Data.UnitObj(c).IsHQ = False Then game.Data.UnitObj(c).HQ = i
                Next
                Exit For
            End If
        Next
    End Sub

    ''' <summary>True when a unit (not predefined) of historical unit his already fills SubParts slot c.</summary>
    Private Function HasSubPartUnit(ByVal his As Integer, ByVal c As Integer) As Boolean
        Dim i As Integer
        For i = 0 To game.Data.UnitCounter
            If game.Data.UnitObj(i).Historical = his And game.Data.UnitObj(i).PreDef = -1 And game.Data.UnitObj(i).HistoricalSubPart = c Then Return True
        Next
        Return False
    End Function

    ''' <summary>
    ''' Sets the game date so that the current round falls on day dat1, month dat2, year dat3:
    ''' StartData becomes that date less the (Round - 1) rounds already played (a month per round
    ''' when AlternateRound is 31, else AlternateRound days per round; none without a calendar).
    ''' </summary>
    Public Sub ExecChangeDate(ByVal dat1 As Integer, ByVal dat2 As Integer, ByVal dat3 As Integer, ByVal dat4 As Integer, ByVal datastring As String)
        Dim newdate As New Date
        newdate = newdate.AddYears(dat3 - 1)
        newdate = newdate.AddMonths(dat2 - 1)
        newdate = newdate.AddDays(dat1 - 1)
        If game.Data.Round > 1 Then
            If game.Data.AlternateRound = 31 Then
                newdate = newdate.AddMonths(-(game.Data.Round - 1))
            ElseIf game.Data.AlternateRound > 0 Then
                newdate = newdate.AddDays(-(game.Data.Round - 1) * game.Data.AlternateRound)
            End If
        End If
        game.Data.StartData = newdate
    End Sub

    ''' <summary>
    ''' Removes every unit (not predefined) assigned to historical unit dat1 (an ID), from the top
    ''' of the unit list down, writing a history entry for each map hex a unit left.
    ''' </summary>
    Public Sub ExecRemoveHistoricalUnit(ByVal dat1 As Integer, ByVal dat2 As Integer, ByVal dat3 As Integer, ByVal dat4 As Integer, ByVal datastring As String)
        Dim hnr, i, tx, ty, tm As Integer
        hnr = game.HandyFunctionsObj.GetHistoricalUnitByID(dat1)
        If hnr = -1 Then Exit Sub
        For i = game.Data.UnitCounter To 0 Step -1
            If game.Data.UnitObj(i).Historical = hnr And game.Data.UnitObj(i).PreDef = -1 Then
                tx = game.Data.UnitObj(i).X
                ty = game.Data.UnitObj(i).Y
                tm = game.Data.UnitObj(i).Map
                game.Data.RemoveUnit(i, game)
                If tx > -1 And ty > -1 Then
                    game.HandyFunctionsObj.HistoryAddHex(tx, ty, tm, game.Data.Turn, -1, -1, -1, Nothing, -1, "", -1)
                End If
            End If
        Next
    End Sub
End Class
