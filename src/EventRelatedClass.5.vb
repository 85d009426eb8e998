Partial Public Class EventRelatedClass
    ''' <summary>
    ''' Resolves dat1 through GetHistoricalUnitByID to a historical-unit index. It then scans units
    ''' from index 0 and returns the first real unit (PreDef = -1) tied to that historical unit, or
    ''' -1 when there is none. dat2, dat3 and y2 are not read; every query function here uses the
    ''' same four-argument shape.
    ''' </summary>
    Public Function CheckFirstUnitWithHistoricalNr(ByVal dat1 As Integer, ByVal dat2 As Integer, ByVal dat3 As Integer, ByVal y2 As Integer) As Integer
        Dim g, hist As Integer
        hist = game.HandyFunctionsObj.GetHistoricalUnitByID(dat1)
        If hist = -1 Then Return -1
        For g = 0 To game.Data.UnitCounter
            If game.Data.UnitObj(g).PreDef = -1 And game.Data.UnitObj(g).Historical = hist Then
                Return g
            End If
        Next
        Return -1
    End Function
    ''' <summary>
    ''' Looks up the hex at (dat1, dat2) on the event map and returns the Type of the location
    ''' there, or -1 when the hex has no location (Location is -1).
    ''' </summary>
    Public Function CheckLocTypeXY(ByVal dat1 As Integer, ByVal dat2 As Integer, ByVal dat3 As Integer, ByVal y2 As Integer) As Integer
        If game.Data.MapObj(game.EditObj.EventMap).HexObj(dat1, dat2).Location > -1 Then
            Return game.Data.LocObj(game.Data.MapObj(game.EditObj.EventMap).HexObj(dat1, dat2).Location).Type
        End If
        Return -1

    End Function
    ''' <summary>
    ''' Same lookup as CheckLocTypeXY, but a hex without a location yields 0 rather than -1, so a
    ''' script cannot tell an empty hex from a location with zero structural points.
    ''' </summary>
    Public Function CheckStrucPtsXY(ByVal dat1 As Integer, ByVal dat2 As Integer, ByVal dat3 As Integer, ByVal y2 As Integer) As Integer
        If game.Data.MapObj(game.EditObj.EventMap).HexObj(dat1, dat2).Location > -1 Then
            Return game.Data.LocObj(game.Data.MapObj(game.EditObj.EventMap).HexObj(dat1, dat2).Location).StructuralPts
        End If
        Return 0
    End Function
    ''' <summary>
    ''' Finds the commander HQ of regime reg nearest to (x, y) on the event map. A unit qualifies
    ''' only if it is real (PreDef = -1), is an HQ, is linked to a historical unit, and that record
    ''' has a non-empty CommanderName. Returns the unit index, or -1 when no unit qualifies.
    ''' </summary>
    Public Function CheckClosestCommanderUnit(ByVal x As Integer, ByVal y As Integer, ByVal reg As Integer, ByVal y2 As Integer) As Integer
        Dim g, dis, cl_dis, cl_unit As Integer
        cl_dis = 9999
        cl_unit = -1
        For g = 0 To game.Data.UnitCounter
            ' AndAlso keeps the order meaningful: Historical > -1 is tested before
            ' HistoricalUnitObj is indexed with it.
            If game.Data.UnitObj(g).Regime = reg AndAlso game.Data.UnitObj(g).PreDef = -1 AndAlso game.Data.UnitObj(g).IsHQ AndAlso game.Data.UnitObj(g).Historical > -1 AndAlso Len(game.Data.HistoricalUnitObj(game.Data.UnitObj(g).Historical).CommanderName) > 0 Then
                ' Distance runs from the unit's own map and position to the target on the event
                ' map, with 9999 passed as the limit argument.
                dis = game.HandyFunctionsObj.Distance(game.Data.UnitObj(g).X, game.Data.UnitObj(g).Y, game.Data.UnitObj(g).Map, x, y, game.EditObj.EventMap, 9999)
                ' Strict less-than keeps the lowest-indexed unit on ties. Because cl_dis starts at
                ' 9999, a unit at distance 9999 or more is never picked.
                If dis < cl_dis Then
                    cl_dis = dis
                    cl_unit = g
                End If
            End If
        Next
        Return cl_unit
    End Function
    ''' <summary>
    ''' Reads one cell of the string list whose ID is id. Row and column are checked against Length
    ''' and Width inclusively, so valid indices run 0..Length and 0..Width; anything outside returns
    ''' an empty string.
    ''' </summary>
    Public Function CheckStringlist(ByVal id As Integer, ByVal row As Integer, ByVal col As Integer, ByVal y2 As Integer) As String
        Dim nr As Integer
        nr = game.HandyFunctionsObj.GetStringListByID(id)
        If nr > -1 Then
            If game.Data.StringListObj(nr).Length < row Or row < 0 Then Return ""
            If game.Data.StringListObj(nr).Width < col Or col < 0 Then Return ""
        Else
            Return ""
        End If
        ' A cell that was never filled is written back as an empty string, so this read also
        ' changes the stored list and later reads see "" instead of Nothing.
        If IsNothing(game.Data.StringListObj(nr).Data(row, col)) Then game.Data.StringListObj(nr).Data(row, col) = ""
        Return game.Data.StringListObj(nr).Data(row, col)
    End Function
    ''' <summary>
    ''' Replaces every occurrence of s2 in s1 with s3 using String.Replace; y2 is not read.
    ''' </summary>
    Public Function CheckStringReplace(ByVal s1 As String, ByVal s2 As String, ByVal s3 As String, ByVal y2 As Integer) As String
        Return s1.Replace(s2, s3)
    End Function
    ''' <summary>
    ''' Returns slot dat2 of regime dat1's RegimeSlot with no range check, so callers must pass
    ''' valid regime and slot indices.
    ''' </summary>
    Public Function CheckRegimeVar(ByVal dat1 As Integer, ByVal dat2 As Integer, ByVal dat3 As Integer, ByVal y2 As Integer) As Integer
        Return game.Data.RegimeObj(dat1).RegimeSlot(dat2)
    End Function
    ''' <summary>
    ''' Returns one of the three temporary variables of the historical unit tied to unit dat1,
    ''' chosen by dat2 = 1, 2 or 3. A unit without a historical link, or any other dat2, returns -1,
    ''' which looks the same as a stored -1.
    ''' </summary>
    Public Function CheckCommanderTempVar(ByVal dat1 As Integer, ByVal dat2 As Integer, ByVal dat3 As Integer, ByVal y2 As Integer) As Integer
        Dim hist As Integer
        hist = game.Data.UnitObj(dat1).Historical
        If hist = -1 Then Return -1
        If dat2 = 1 Then
            Return game.Data.HistoricalUnitObj(hist).TempVar1
        ElseIf dat2 = 2 Then
            Return game.Data.HistoricalUnitObj(hist).TempVar2
        ElseIf dat2 = 3 Then
            Return game.Data.HistoricalUnitObj(hist).TempVar3
        End If
        Return -1
    End Function
    ''' <summary>
    ''' Description text of the unit's historical record; empty string when the unit has none.
    ''' </summary>
    Public Function CheckCommanderDescript(ByVal dat1 As Integer, ByVal dat2 As Integer, ByVal dat3 As Integer, ByVal y2 As Integer) As String
        Dim hist As Integer
        hist = game.Data.UnitObj(dat1).Historical
        If hist = -1 Then Return ""
        Return game.Data.HistoricalUnitObj(hist).Descript
    End Function

    ''' <summary>
    ''' Commander experience from the unit's historical record, or -1 when the unit has no
    ''' historical link.
    ''' </summary>
    Public Function CheckCommanderXP(ByVal dat1 As Integer, ByVal dat2 As Integer, ByVal dat3 As Integer, ByVal y2 As Integer) As Integer
        Dim hist As Integer
        hist = game.Data.UnitObj(dat1).Historical
        If hist = -1 Then Return -1
        Return game.Data.HistoricalUnitObj(hist).Xp
    End Function
    ''' <summary>
    ''' Length of the string list with the given ID, or -1 when no list has that ID. CheckStringlist
    ''' accepts a row equal to Length, so this value is the highest readable row index.
    ''' </summary>
    Public Function CheckStringListRows(ByVal id As Integer, ByVal dat2 As Integer, ByVal dat3 As Integer, ByVal y2 As Integer) As Integer
        Dim nr As Integer
        nr = game.HandyFunctionsObj.GetStringListByID(id)
        If nr > -1 Then
            Return game.Data.StringListObj(nr).Length
        End If
        Return -1
    End Function
    ''' <summary>
    ''' Width of the list, or -1 for an unknown ID; CheckStringlist accepts it as the highest column
    ''' index.
    ''' </summary>
    Public Function CheckStringListCols(ByVal id As Integer, ByVal dat2 As Integer, ByVal dat3 As Integer, ByVal y2 As Integer) As Integer
        Dim nr As Integer
        nr = game.HandyFunctionsObj.GetStringListByID(id)
        If nr > -1 Then
            Return game.Data.StringListObj(nr).Width
        End If
        Return -1
    End Function
    ''' <summary>
    ''' Ignores its id argument and returns the ID of the string list stored at the highest index,
    ''' StringListCounter. Returns -1 when the counter is -1, which is when the list collection is
    ''' empty.
    ''' </summary>
    Public Function CheckStringListLastID(ByVal id As Integer, ByVal dat2 As Integer, ByVal dat3 As Integer, ByVal y2 As Integer) As Integer
        Dim nr As Integer
        nr = game.Data.StringListCounter
        If nr > -1 Then
            Return game.Data.StringListObj(nr).ID
        End If
        Return -1
    End Function
    ''' <summary>
    ''' Average readiness of unit id as computed by GetAverageRdn; the other arguments are not read.
    ''' </summary>
    Public Function CheckUnitRdn(ByVal id As Integer, ByVal dat2 As Integer, ByVal dat3 As Integer, ByVal y2 As Integer) As Integer
        Return game.HandyFunctionsObj.GetAverageRdn(id)
    End Function
    Public Function CheckUnitmor(ByVal id As Integer, ByVal dat2 As Integer, ByVal dat3 As Integer, ByVal y2 As Integer) As Integer
        Return game.HandyFunctionsObj.GetAverageMor(id)
    End Function
    ''' <summary>
    ''' Totals the Qty of unit id's subformations, filtered by unit group (dat2) and by subformation
    ''' type index (dat3); -1 means no filter for either. For example, two subformations of type 5
    ''' with Qty 10 and 3 give 13 for dat2 = -1, dat3 = 5. The loop runs 0 To SFCount inclusive, so
    ''' SFCount is the last valid index.
    ''' </summary>
    Public Function CheckUnitSFType(ByVal id As Integer, ByVal dat2 As Integer, ByVal dat3 As Integer, ByVal y2 As Integer) As Integer
        Dim counter, sfid, sftid, qty As Integer
        qty = 0
        For counter = 0 To game.Data.UnitObj(id).SFCount
            sfid = game.Data.UnitObj(id).SFList(counter)
            sftid = game.Data.SFObj(sfid).Type
            If (game.Data.SFTypeObj(sftid).UnitGroup = dat2 Or dat2 = -1) AndAlso (sftid = dat3 Or dat3 = -1) Then
                qty += game.Data.SFObj(sfid).Qty
            End If
        Next
        Return qty
    End Function
    ''' <summary>
    ''' Supplies a Windows line break so scripts can build multi-line text.
    ''' </summary>
    Public Function ReturnCRLF(ByVal id As Integer, ByVal dat2 As Integer, ByVal dat3 As Integer, ByVal y2 As Integer) As String
        Return vbCrLf
    End Function
    Public Function CheckUnitName(ByVal id As Integer, ByVal dat2 As Integer, ByVal dat3 As Integer, ByVal y2 As Integer) As String
        Return game.Data.UnitObj(id).Name
    End Function
    ''' <summary>
    ''' Power-weighted average morale of all real units of regime reg; each unit's average morale is
    ''' weighted by its absolute power points. For example, morale 80 at 100 pp and morale 50 at 300
    ''' pp give 23000 / 400 = 57.5. Returns 0 when the regime's units have no power.
    ''' </summary>
    Public Function CheckRegimeUnitsMorale(ByVal reg As Integer, ByVal dat2 As Integer, ByVal dat3 As Integer, ByVal y2 As Integer) As Integer
        Dim g As Integer
        Dim sum, unitpp As Integer
        sum = 0
        unitpp = 0
        For g = 0 To game.Data.UnitCounter
            If game.Data.UnitObj(g).Regime = reg And game.Data.UnitObj(g).PreDef = -1 Then
                sum += game.HandyFunctionsObj.GetAverageMor(g) * game.HandyFunctionsObj.GetPowerPtsAbsolute(g, False, True)
                unitpp += game.HandyFunctionsObj.GetPowerPtsAbsolute(g, False, True)
            End If
        Next
        If unitpp > 0 Then
            ' sum / unitpp is a Double division, and converting it to the Integer result rounds
            ' half to even, so 57.5 becomes 58.
            Return sum / unitpp
        End If
        Return 0
    End Function
    ''' <summary>
    ''' Same weighting as CheckRegimeUnitsMorale, applied to average experience from GetAverageXp.
    ''' </summary>
    Public Function CheckRegimeUnitsExperience(ByVal reg As Integer, ByVal dat2 As Integer, ByVal dat3 As Integer, ByVal y2 As Integer) As Integer
        Dim g As Integer
        Dim sum, unitpp As Integer
        sum = 0
        unitpp = 0
        For g = 0 To game.Data.UnitCounter
            If game.Data.UnitObj(g).Regime = reg And game.Data.UnitObj(g).PreDef = -1 Then
                sum += game.HandyFunctionsObj.GetAverageXp(g) * game.HandyFunctionsObj.GetPowerPtsAbsolute(g, False, True)
                unitpp += game.HandyFunctionsObj.GetPowerPtsAbsolute(g, False, True)
            End If
        Next
        If unitpp > 0 Then
            Return sum / unitpp
        End If
        Return 0
    End Function
    ''' <summary>
    ''' Returns the index of the first unit whose PreDef equals predef, or -1. Real units carry
    ''' PreDef = -1, so passing -1 returns the first real unit.
    ''' </summary>
    Public Function CheckPreDef(ByVal predef As Integer, ByVal dat2 As Integer, ByVal dat3 As Integer, ByVal y2 As Integer) As Integer
        Dim g As Integer
        For g = 0 To game.Data.UnitCounter
            If game.Data.UnitObj(g).PreDef = predef Then
                Return g
            End If
        Next
        Return -1
    End Function
    ''' <summary>
    ''' Despite the parameter name, the value is passed to GetPowerPtsAbsolute as a unit index, with
    ''' the same flags the regime averages use.
    ''' </summary>
    Public Function CheckUnitPower(ByVal predef As Integer, ByVal dat2 As Integer, ByVal dat3 As Integer, ByVal y2 As Integer) As Integer
        Return game.HandyFunctionsObj.GetPowerPtsAbsolute(predef, False, True)
    End Function
    ''' <summary>
    ''' Reads the hex at (x, y) on the event map, unlike Checkhexvp, which reads the selected map.
    ''' </summary>
    Public Function CheckSpecialType(ByVal x As Integer, ByVal y As Integer, ByVal dat3 As Integer, ByVal y2 As Integer) As Integer
        Return game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).SpecialType
    End Function
    Public Function CheckSpecialsprite(ByVal x As Integer, ByVal y As Integer, ByVal dat3 As Integer, ByVal y2 As Integer) As Integer
        Return game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).SpecialSprite
    End Function
    ''' <summary>
    ''' Converts the unit's TempUnitSelectable flag to 1 or 0 for script use.
    ''' </summary>
    Public Function CheckUnitSelectable(ByVal x As Integer, ByVal y As Integer, ByVal dat3 As Integer, ByVal y2 As Integer) As Integer
        If game.Data.UnitObj(x).TempUnitSelectable Then Return 1
        Return 0
    End Function

    ''' <summary>
    ''' Returns the distance from (x, y) to the nearest qualifying hex on the selected map, or 9999
    ''' when none qualifies. A hex qualifies if a regime hostile to the current one holds it and
    ''' either the current regime's AIVP entry or the hex VP is at least aivp. Only distances up to
    ''' maxdis are kept.
    ''' </summary>
    Public Function CheckDistanceClosestEnemyHex(ByVal aivp As Integer, ByVal x As Integer, ByVal y As Integer, ByVal maxdis As Integer) As Integer
        Dim hx, hy, dis, x1, x2, y1, y2, classdis As Integer
        classdis = 9999
        ' maxdis = -1 widens the scan to the whole map. Otherwise a square box reaching maxdis + 1
        ' hexes each way is scanned; x = 10, maxdis = 3 scans columns 6 to 14.
        If maxdis = -1 Then
            x1 = 0
            y1 = 0
            x2 = game.Data.MapObj(game.EditObj.MapSelected).MapWidth
            y2 = game.Data.MapObj(game.EditObj.MapSelected).MapHeight
        Else
            x1 = x - (maxdis + 1)
            x2 = x + (maxdis + 1)
            y1 = y - (maxdis + 1)
            y2 = y + (maxdis + 1)
        End If
        For hx = x1 To x2
            For hy = y1 To y2
                ' Box cells that fall off the map are skipped; valid indices run 0..MapWidth and
                ' 0..MapHeight inclusive.
                If hx >= 0 And hx <= game.Data.MapObj(game.EditObj.MapSelected).MapWidth AndAlso hy >= 0 And hy <= game.Data.MapObj(game.EditObj.MapSelected).MapHeight Then
                    ' Either the current regime's AI value grid or the hex's own VP may meet the
                    ' threshold.
                    If game.Data.RegimeObj(game.Data.Turn).AIVP(game.EditObj.MapSelected).Value(hx, hy) >= aivp Or game.Data.MapObj(game.EditObj.MapSelected).HexObj(hx, hy).VP >= aivp Then
                        If game.HandyFunctionsObj.IsHostileNotSelf(game.Data.Turn, game.Data.MapObj(game.EditObj.MapSelected).HexObj(hx, hy).Regime) Then
                            dis = game.HandyFunctionsObj.Distance(x, y, game.EditObj.MapSelected, hx, hy, game.EditObj.MapSelected, 9999)
                            ' Keeps only hexes within maxdis while tracking the smallest distance
                            ' seen.
                            If (dis <= maxdis Or maxdis = -1) AndAlso dis < classdis Then
                                classdis = dis
                            End If
                        End If
                    End If
                End If
            Next
        Next
        Return classdis
    End Function


    ''' <summary>
    ''' Sums hostile power around (x, y) on the selected map, scaled down by distance. It scans the
    ''' same box as CheckDistanceClosestEnemyHex (the whole map for maxdis = -1), over hexes owned
    ''' by a regime hostile to the current one.
    ''' </summary>
    Public Function CheckEnemyTroopsCloseBy(ByVal maxdis As Integer, ByVal x As Integer, ByVal y As Integer, ByVal dismod As Integer) As Integer
        Dim hx, hy, dis, x1, x2, y1, y2, unit, counter, pp, total As Integer
        If maxdis = -1 Then
            x1 = 0
            y1 = 0
            x2 = game.Data.MapObj(game.EditObj.MapSelected).MapWidth
            y2 = game.Data.MapObj(game.EditObj.MapSelected).MapHeight
        Else
            x1 = x - (maxdis + 1)
            x2 = x + (maxdis + 1)
            y1 = y - (maxdis + 1)
            y2 = y + (maxdis + 1)
        End If
        For hx = x1 To x2
            For hy = y1 To y2
                If hx >= 0 And hx <= game.Data.MapObj(game.EditObj.MapSelected).MapWidth AndAlso hy >= 0 And hy <= game.Data.MapObj(game.EditObj.MapSelected).MapHeight Then
                    If game.HandyFunctionsObj.IsHostileNotSelf(game.Data.Turn, game.Data.MapObj(game.EditObj.MapSelected).HexObj(hx, hy).Regime) Then
                        'get unit
                        pp = 0
                        For counter = 0 To game.Data.MapObj(game.EditObj.MapSelected).HexObj(hx, hy).UnitCounter
                            unit = game.Data.MapObj(game.EditObj.MapSelected).HexObj(hx, hy).UnitList(counter)
                            pp += game.HandyFunctionsObj.GetPowerPtsAbsolute(unit, True, True)
                        Next
                        dis = game.HandyFunctionsObj.Distance(x, y, game.EditObj.MapSelected, hx, hy, game.EditObj.MapSelected, 9999)
                        ' Each hostile hex within maxdis with positive power adds pp divided by
                        ' distance × dismod, truncated by Int. For example, pp 600 at distance 2
                        ' with dismod 3 adds Int(600 / 6) = 100. A scaled distance of 0 (the hex
                        ' itself, or dismod 0) adds pp undivided.
                        If (dis <= maxdis Or maxdis = -1) And pp > 0 Then
                            dis *= dismod
                            If dis > 0 Then
                                pp = Int(pp / dis)
                            End If
                            ' total starts at the Integer default of 0.
                            total += pp
                        End If
                    End If
                End If
            Next
        Next
        Return total
    End Function
    ''' <summary>
    ''' Returns the subformation type's DefPower field.
    ''' </summary>
    Public Function CheckSFTypeAllHP(ByVal nr As Integer, ByVal y As Integer, ByVal dat3 As Integer, ByVal y2 As Integer) As Integer
        Return game.Data.SFTypeObj(nr).DefPower
    End Function


    ''' <summary>
    ''' dat = 1 returns the type's attack power against target tar; dat = 2 returns AttackPowerDef
    ''' for tar. Any other dat reaches End Function without a Return, so the Integer default 0 comes
    ''' back.
    ''' </summary>
    Public Function CheckSFTypePower(ByVal nr As Integer, ByVal tar As Integer, ByVal dat As Integer, ByVal y2 As Integer) As Integer
        If dat = 1 Then
            Return game.Data.SFTypeObj(nr).AttackPower(tar)
        ElseIf dat = 2 Then
            Return game.Data.SFTypeObj(nr).AttackPowerDef(tar)
        End If
    End Function
    ''' <summary>
    ''' Description text of subformation type nr; tar and dat are not read.
    ''' </summary>
    Public Function CheckSFTypedescription(ByVal nr As Integer, ByVal tar As Integer, ByVal dat As Integer, ByVal y2 As Integer) As String
        Return game.Data.SFTypeObj(nr).Description
    End Function
    ''' <summary>
    ''' Returns entry tar of the type's LogoString array.
    ''' </summary>
    Public Function CheckSFTypelogo(ByVal nr As Integer, ByVal tar As Integer, ByVal dat As Integer, ByVal y2 As Integer) As String
        Return game.Data.SFTypeObj(nr).LogoString(tar)
    End Function
    Public Function CheckSFTypeMark(ByVal nr As Integer, ByVal y As Integer, ByVal dat3 As Integer, ByVal y2 As Integer) As Integer
        Return game.Data.SFTypeObj(nr).ModelMark
    End Function
    ''' <summary>
    ''' Like CheckSFTypePower: dat 1 gives HitPoints(tar), dat 2 gives HitPointsDef(tar), and any
    ''' other value gives 0.
    ''' </summary>
    Public Function CheckSFTypeHP(ByVal nr As Integer, ByVal tar As Integer, ByVal dat As Integer, ByVal y2 As Integer) As Integer
        If dat = 1 Then
            Return game.Data.SFTypeObj(nr).HitPoints(tar)
        ElseIf dat = 2 Then
            Return game.Data.SFTypeObj(nr).HitPointsDef(tar)
        End If
    End Function
    Public Function CheckSFTypeMoveType(ByVal nr As Integer, ByVal tar As Integer, ByVal dat As Integer, ByVal y2 As Integer) As Integer
        Return game.Data.SFTypeObj(nr).MoveType
    End Function
    Public Function CheckSFTypeMoveRedux(ByVal nr As Integer, ByVal tar As Integer, ByVal dat As Integer, ByVal y2 As Integer) As Integer
        Return game.Data.SFTypeObj(nr).MoveRedux
    End Function
    Public Function CheckSFTypeModelLastState(ByVal nr As Integer, ByVal tar As Integer, ByVal dat As Integer, ByVal y2 As Integer) As Integer
        Return game.Data.SFTypeObj(nr).ModelLastState(tar)
    End Function
    ''' <summary>
    ''' tar = 0 returns the item type's ProdWeight. tar 1 to 5 returns RegimeSlotsCostQty at index
    ''' tar - 1, so tar = 3 reads index 2. Anything else gives -1.
    ''' </summary>
    Public Function CheckItemTypeCost(ByVal nr As Integer, ByVal tar As Integer, ByVal dat As Integer, ByVal y2 As Integer) As Integer
        If tar = 0 Then
            Return game.Data.ItemTypeObj(nr).ProdWeight
        ElseIf tar > 0 And tar < 6 Then
            Return game.Data.ItemTypeObj(nr).RegimeSlotsCostQty(tar - 1)
        End If
        Return -1
    End Function
    ''' <summary>
    ''' tar = 1 selects fuel used for moving; every other value, not just 2, selects fuel used for
    ''' attacking.
    ''' </summary>
    Public Function CheckSFTypeFuelUse(ByVal nr As Integer, ByVal tar As Integer, ByVal dat As Integer, ByVal y2 As Integer) As Integer
        If tar = 1 Then
            Return game.Data.SFTypeObj(nr).FuelForMove
        Else
            Return game.Data.SFTypeObj(nr).FuelForAttack
        End If
    End Function
    ''' <summary>
    ''' Reads global game slot nr directly; the index is not range-checked.
    ''' </summary>
    Public Function CheckGameVar(ByVal nr As Integer, ByVal tar As Integer, ByVal dat As Integer, ByVal y2 As Integer) As Integer
        Return game.Data.GameSlot(nr)
    End Function
    ''' <summary>
    ''' Reads entry nr of the game data's TempVar array.
    ''' </summary>
    Public Function CheckTempVar(ByVal nr As Integer, ByVal tar As Integer, ByVal dat As Integer, ByVal y2 As Integer) As Integer
        Return game.Data.TempVar(nr)
    End Function
    Public Function CheckRegimePeople(ByVal nr As Integer, ByVal tar As Integer, ByVal dat As Integer, ByVal y2 As Integer) As Integer
        Return game.Data.RegimeObj(nr).People
    End Function
    ''' <summary>
    ''' Entry var of the subformation type's SFTypeVar array.
    ''' </summary>
    Public Function CheckSFTypeVar(ByVal nr As Integer, ByVal var As Integer, ByVal dat As Integer, ByVal y2 As Integer) As Integer
        Return game.Data.SFTypeObj(nr).SFTypeVar(var)
    End Function
    ''' <summary>
    ''' Returns the type's ModelItemType; var is not read.
    ''' </summary>
    Public Function CheckSFTypeItem(ByVal nr As Integer, ByVal var As Integer, ByVal dat As Integer, ByVal y2 As Integer) As Integer
        Return game.Data.SFTypeObj(nr).ModelItemType
    End Function
    ''' <summary>
    ''' Hex VP at (nr, var) on the selected map, not the event map used by the other hex queries.
    ''' </summary>
    Public Function Checkhexvp(ByVal nr As Integer, ByVal var As Integer, ByVal dat As Integer, ByVal y2 As Integer) As Integer
        Return game.Data.MapObj(game.EditObj.MapSelected).HexObj(nr, var).VP
    End Function
    ''' <summary>
    ''' Returns entry too of regime from's RegimeOffer array.
    ''' </summary>
    Public Function CheckDipOffer(ByVal from As Integer, ByVal too As Integer, ByVal dat As Integer, ByVal y2 As Integer) As Integer
        Return game.Data.RegimeObj(from).RegimeOffer(too)
    End Function
    ''' <summary>
    ''' Reads production data of the location under the editor's selected area hex (AreaX, AreaY) on
    ''' map 0. what = 0 gives Production, 1 gives ProdPercent and 2 gives ProdPointRemainder, each
    ''' for slot 0 to 3. Any other input, a hex with no location, or a negative area coordinate
    ''' falls through without a Return and yields 0.
    ''' </summary>
    Public Function CheckProduction(ByVal slot As Integer, ByVal what As Integer, ByVal dat As Integer, ByVal y2 As Integer) As Integer
        Dim loc As Integer
        If game.EditObj.AreaX > -1 And game.EditObj.AreaY > -1 Then
            loc = game.Data.MapObj(0).HexObj(game.EditObj.AreaX, game.EditObj.AreaY).Location
            If loc > -1 Then
                If what = 0 And slot >= 0 And slot <= 3 Then
                    Return game.Data.LocObj(loc).Production(slot)
                ElseIf what = 1 And slot >= 0 And slot <= 3 Then
                    Return game.Data.LocObj(loc).ProdPercent(slot)
                ElseIf what = 2 And slot >= 0 And slot <= 3 Then
                    Return game.Data.LocObj(loc).ProdPointRemainder(slot)
                End If
            End If
        End If
    End Function
    ''' <summary>
    ''' Returns the ID, not the index, of the first area whose Slot and Code both match; -1 when
    ''' none does.
    ''' </summary>
    Public Function CheckDefinedArea(ByVal slot As Integer, ByVal code As Integer, ByVal dat As Integer, ByVal y2 As Integer) As Integer
        Dim a As Integer
        For a = 0 To game.Data.AreaCounter
            If game.Data.AreaObj(a).Slot = slot And game.Data.AreaObj(a).Code = code Then
                Return game.Data.AreaObj(a).ID
            End If
        Next
        Return -1
    End Function
    ''' <summary>
    ''' People count of the location at (x, y) on the event map, or -1 when the hex has none.
    ''' </summary>
    Public Function CheckHexPeople(ByVal x As Integer, ByVal y As Integer, ByVal dat As Integer, ByVal y2 As Integer) As Integer
        Dim loc As Integer
        loc = game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).Location
        If loc = -1 Then Return -1
        Return game.Data.LocObj(loc).People
    End Function
    ''' <summary>
    ''' Counts regimes with an index above the current turn's regime that are not asleep; with Turn
    ''' = 2 and RegimeCounter = 5 it checks regimes 3, 4 and 5. All arguments are ignored.
    ''' </summary>
    Public Function CheckNonSleepReg(ByVal x As Integer, ByVal y As Integer, ByVal dat As Integer, ByVal y2 As Integer) As Integer
        Dim a, r As Integer
        r = 0
        For a = game.Data.Turn + 1 To game.Data.RegimeCounter
            If game.Data.RegimeObj(a).Sleep = False Then
                r += 1
            End If
        Next
        Return r
    End Function
    ''' <summary>
    ''' Returns x as a percentage of y, treating y = 0 as 1 so there is no division by zero. The
    ''' Double quotient is rounded half to even when assigned to r: x = 1, y = 8 gives 12.5 → 12,
    ''' while x = 3, y = 8 gives 37.5 → 38.
    ''' </summary>
    Public Function CheckCalcPercent(ByVal x As Integer, ByVal y As Integer, ByVal dat As Integer, ByVal y2 As Integer) As Integer
        Dim r As Integer
        If y = 0 Then y = 1
        r = (x * 100) / y
        Return r
    End Function
    ''' <summary>
    ''' Highest location index, so loops over locations run 0 To this value.
    ''' </summary>
    Public Function CheckLocCounter(ByVal x As Integer, ByVal y As Integer, ByVal dat As Integer, ByVal y2 As Integer) As Integer
        Return game.Data.LocCounter
    End Function
    ''' <summary>
    ''' X coordinate of location x; CheckLocY gives its Y.
    ''' </summary>
    Public Function CheckLocX(ByVal x As Integer, ByVal y As Integer, ByVal dat As Integer, ByVal y2 As Integer) As Integer
        Return game.Data.LocObj(x).X
    End Function
    Public Function CheckLocY(ByVal x As Integer, ByVal y As Integer, ByVal dat As Integer, ByVal y2 As Integer) As Integer
        Return game.Data.LocObj(x).Y
    End Function
    ''' <summary>
    ''' Estimates enemy strength around location loc for the current regime. A movement prediction
    ''' seeds two grids, which then grow ring by ring up to dist2 steps: MainConstantinoplePath over
    ''' land hexes only, Unitinhex across any hex. Units of other regimes in the land-grown area add
    ''' all their subformations, while units reached only by the other grid add just types with
    ''' Theater &gt; 0. A negative aigroup weighs plain power; 0 to 49 weighs by that AI role score.
    ''' </summary>
    Public Function CheckAIGetEnemyStrength(ByVal loc As Integer, ByVal aigroup As Integer, ByVal dist As Integer, ByVal dist2 As Integer) As Integer
        Dim unit, sf, sfid, sftid, p, dis As Integer
        Dim d As Integer
        Dim x, y As Integer
        Dim lastdis, a, done As Integer
        Dim Unitinhex(,) As Integer
        Dim nb As Coordinate
        x = game.Data.LocObj(loc).X
        y = game.Data.LocObj(loc).Y
        ' The seeding loop reads game.EditObj.TempValue(0) right after this call, so the call must
        ' stay before it; dist is passed as one of its arguments.
        DrawMod.TGame.HandyFunctionsObj.MakeMovePrediction2(game.Data.Turn, game.Data.RuleVar(0), 0, game.Data.RuleVar(78), x, y, 0, False, True, False, False, True, True, True, False, False, False, False, 0, False, False, False, False, -1, -1, -1, -1, 0, dist, -1, 0)
        dis = 0
        ' Both grids are sized MapWidth + 1 by MapHeight + 1, since Visual Basic array bounds are
        ' inclusive. Each cell holds 0 for an unreached hex or a ring number from 1 up.
        Unitinhex = New Integer(game.Data.MapObj(0).MapWidth, game.Data.MapObj(0).MapHeight) {}
        Dim MainConstantinoplePath(game.Data.MapObj(0).MapWidth, game.Data.MapObj(0).MapHeight) As Integer
        a = 0
        done = 0
        ' dist2 caps how many rings each grid grows beyond its seeds.
        lastdis = dist2
        'unitinhex setup
        For x = 0 To game.Data.MapObj(0).MapWidth
            For y = 0 To game.Data.MapObj(0).MapHeight
                Unitinhex(x, y) = 0
                MainConstantinoplePath(x, y) = 0
                ' A hex whose predicted value is below 9999 becomes a seed (ring 1) in both grids.
                If game.EditObj.TempValue(0).Value(x, y) < 9999 Then
                    Unitinhex(x, y) = 1
                    MainConstantinoplePath(x, y) = 1
                End If
                ' A dist of 999 or more seeds every hex, so the whole map is counted and the ring
                ' growth finds nothing to add.
                If dist >= 999 Then
                    Unitinhex(x, y) = 1
                    MainConstantinoplePath(x, y) = 1
                End If
            Next
        Next
        'get base setup (main constantinople)
        done = 1
        a = 0
        ' Each pass scans the whole map for hexes of ring a and marks their unmarked land
        ' neighbours as ring a + 1. The loop stops when a pass adds nothing or a exceeds lastdis,
        ' so labels reach at most dist2 + 1. With dist2 = 2, seeds label ring 2, ring 2 labels
        ' ring 3, and the pass with a = 3 adds none.
        Do While done = 1
            done = 0
            a += 1
            If a <= lastdis Then
                For x = 0 To game.Data.MapObj(0).MapWidth
                    For y = 0 To game.Data.MapObj(0).MapHeight
                        If MainConstantinoplePath(x, y) = a Then
                            'get neighbours closer
                            For d = 1 To 6
                                nb = game.HandyFunctionsObj.HexNeighbour(x, y, 0, d)
                                If nb.onmap = True Then
                                    ' Sea hexes are never added here, so this grid grows only
                                    ' across land.
                                    If game.Data.LandscapeTypeObj(game.Data.MapObj(0).HexObj(nb.x, nb.y).LandscapeType).IsSea = False Then
                                        If MainConstantinoplePath(nb.x, nb.y) = 0 Then
                                            MainConstantinoplePath(nb.x, nb.y) = a + 1
                                            done = 1
                                        End If
                                    End If
                                End If
                            Next
                        End If
                    Next
                Next
            End If
        Loop
        'get Unitinhex setup
        done = 1
        a = 0
        ' Same ring growth as above but without the sea test, so this grid reaches every hex
        ' within the ring limit, sea included.
        Do While done = 1
            done = 0
            a += 1
            If a <= lastdis Then
                For x = 0 To game.Data.MapObj(0).MapWidth
                    For y = 0 To game.Data.MapObj(0).MapHeight
                        If Unitinhex(x, y) = a Then
                            'get neighbours closer
                            For d = 1 To 6
                                nb = game.HandyFunctionsObj.HexNeighbour(x, y, 0, d)
                                If nb.onmap = True Then
                                    If Unitinhex(nb.x, nb.y) = 0 Then
                                        Unitinhex(nb.x, nb.y) = a + 1
                                        done = 1
                                    End If
                                End If
                            Next
                        End If
                    Next
                Next
            End If
        Loop
        ' An aigroup above 49 gives 0 before any unit is read, so AIRoleScore is only ever indexed
        ' with 0 to 49.
        If aigroup > 49 Then Return 0
        For x = 0 To game.Data.MapObj(0).MapWidth
            For y = 0 To game.Data.MapObj(0).MapHeight
                ' A hex counted in the land grid takes this branch and is skipped by the ElseIf,
                ' so no hex is counted twice.
                If MainConstantinoplePath(x, y) > 0 Then
                    For p = 0 To game.Data.MapObj(0).HexObj(x, y).UnitCounter
                        unit = game.Data.MapObj(0).HexObj(x, y).UnitList(p)
                        ' Every unit not owned by the current regime is examined; the relation
                        ' checks below decide how much it adds.
                        If game.Data.UnitObj(unit).Regime <> game.Data.Turn Then
                            For sf = 0 To game.Data.UnitObj(unit).SFCount
                                sfid = game.Data.UnitObj(unit).SFList(sf)
                                sftid = game.Data.SFObj(sfid).Type
                                d = 0
                                ' A negative aigroup takes PowerPts × Qty. Otherwise the type's
                                ' AIRoleScore for that group acts as a percentage, so PowerPts 4,
                                ' Qty 10 and score 50 give 20; a score of 0 or less adds nothing.
                                If aigroup < 0 Then
                                    d = game.Data.SFTypeObj(sftid).PowerPts * game.Data.SFObj(sfid).Qty
                                ElseIf game.Data.SFTypeObj(sftid).AIRoleScore(aigroup) > 0 Then
                                    ' The Double product is rounded to Integer on assignment to d.
                                    d = game.Data.SFTypeObj(sftid).PowerPts * game.Data.SFObj(sfid).Qty * (game.Data.SFTypeObj(sftid).AIRoleScore(aigroup) / 100)
                                End If
                                ' A relation value of 2 with the unit's regime zeroes its
                                ' contribution; a value of 1 scales it by RuleVar(246).
                                If game.Data.RegimeObj(game.Data.Turn).RegimeRel(game.Data.UnitObj(unit).Regime) = 2 Then
                                    d = 0
                                ElseIf game.Data.RegimeObj(game.Data.Turn).RegimeRel(game.Data.UnitObj(unit).Regime) = 1 Then
                                    d = d * game.Data.RuleVar(246)
                                End If
                                ' When RuleVar(263) is below 1, units of sleeping regimes add
                                ' nothing.
                                If game.Data.RuleVar(263) < 1 And game.Data.RegimeObj(game.Data.UnitObj(unit).Regime).Sleep = True Then d = 0
                                dis += d
                            Next
                        End If
                    Next
                ElseIf Unitinhex(x, y) > 0 Then
                    For p = 0 To game.Data.MapObj(0).HexObj(x, y).UnitCounter
                        unit = game.Data.MapObj(0).HexObj(x, y).UnitList(p)
                        If game.Data.UnitObj(unit).Regime <> game.Data.Turn Then
                            For sf = 0 To game.Data.UnitObj(unit).SFCount
                                sfid = game.Data.UnitObj(unit).SFList(sf)
                                sftid = game.Data.SFObj(sfid).Type
                                ' Outside the land grid, only subformation types with Theater
                                ' above 0 count.
                                If game.Data.SFTypeObj(sftid).Theater > 0 Then
                                    d = 0
                                    If aigroup < 0 Then
                                        d += game.Data.SFTypeObj(sftid).PowerPts * game.Data.SFObj(sfid).Qty
                                    ElseIf game.Data.SFTypeObj(sftid).AIRoleScore(aigroup) > 0 Then
                                        ' CInt rounds the same way as the implicit conversion in
                                        ' the land branch.
                                        d += CInt(game.Data.SFTypeObj(sftid).PowerPts * game.Data.SFObj(sfid).Qty * (game.Data.SFTypeObj(sftid).AIRoleScore(aigroup) / 100))
                                    End If
                                    If game.Data.RegimeObj(game.Data.Turn).RegimeRel(game.Data.UnitObj(unit).Regime) = 2 Then
                                        d = 0
                                    ElseIf game.Data.RegimeObj(game.Data.Turn).RegimeRel(game.Data.UnitObj(unit).Regime) = 1 Then
                                        d = d * game.Data.RuleVar(246)
                                    End If
                                    If game.Data.RuleVar(263) < 1 And game.Data.RegimeObj(game.Data.UnitObj(unit).Regime).Sleep = True Then d = 0
                                    dis += d
                                End If
                            Next
                        End If
                    Next
                End If
            Next
        Next
        ' The variable dis holds the summed strength, not a distance.
        Return dis
    End Function

    ''' <summary>
    ''' Power-weighted average entrenchment of non-current-regime subformations in the land-grown
    ''' area around location loc. It uses the same prediction, seeding, ring growth and weights as
    ''' CheckAIGetEnemyStrength. Each subformation's weight d multiplies its CurrentEntrench, and
    ''' the sum is divided by the total weight.
    ''' </summary>
    Public Function CheckAIGetEnemyEntrench(ByVal loc As Integer, ByVal aigroup As Integer, ByVal dist As Integer, ByVal dist2 As Integer) As Integer
        Dim unit, sf, sfid, sftid, p, totaldis As Integer
        Dim d As Integer
        Dim x, y, total As Integer
        Dim lastdis, a, done As Integer
        Dim Unitinhex(,) As Integer
        Dim nb As Coordinate
        x = game.Data.LocObj(loc).X
        y = game.Data.LocObj(loc).Y
        total = 0
        ' As in CheckAIGetEnemyStrength, the seeding loop reads game.EditObj.TempValue(0) after
        ' this call, so the call must come first.
        DrawMod.TGame.HandyFunctionsObj.MakeMovePrediction2(game.Data.Turn, game.Data.RuleVar(0), 0, game.Data.RuleVar(78), x, y, 0, False, True, False, False, True, True, True, False, False, False, False, 0, False, False, False, False, -1, -1, -1, -1, 0, dist, -1, 0)
        Unitinhex = New Integer(game.Data.MapObj(0).MapWidth, game.Data.MapObj(0).MapHeight) {}
        Dim MainConstantinoplePath(game.Data.MapObj(0).MapWidth, game.Data.MapObj(0).MapHeight) As Integer
        a = 0
        done = 0
        lastdis = dist2
        'unitinhex setup
        For x = 0 To game.Data.MapObj(0).MapWidth
            For y = 0 To game.Data.MapObj(0).MapHeight
                Unitinhex(x, y) = 0
                MainConstantinoplePath(x, y) = 0
                If game.EditObj.TempValue(0).Value(x, y) < 9999 Then
                    Unitinhex(x, y) = 1
                    MainConstantinoplePath(x, y) = 1
                End If
                If dist >= 999 Then
                    Unitinhex(x, y) = 1
                    MainConstantinoplePath(x, y) = 1
                End If
            Next
        Next
        'get base setup (main constantinople)
        done = 1
        a = 0
        ' Land-only ring growth, identical to the strength estimate's, bounded by dist2.
        Do While done = 1
            done = 0
            a += 1
            If a <= lastdis Then
                For x = 0 To game.Data.MapObj(0).MapWidth
                    For y = 0 To game.Data.MapObj(0).MapHeight
                        If MainConstantinoplePath(x, y) = a Then
                            'get neighbours closer
                            For d = 1 To 6
                                nb = game.HandyFunctionsObj.HexNeighbour(x, y, 0, d)
                                If nb.onmap = True Then
                                    If game.Data.LandscapeTypeObj(game.Data.MapObj(0).HexObj(nb.x, nb.y).LandscapeType).IsSea = False Then
                                        If MainConstantinoplePath(nb.x, nb.y) = 0 Then
                                            MainConstantinoplePath(nb.x, nb.y) = a + 1
                                            done = 1
                                        End If
                                    End If
                                End If
                            Next
                        End If
                    Next
                Next
            End If
        Loop
        'get Unitinhex setup
        done = 1
        a = 0
        Do While done = 1
            done = 0
            a += 1
            If a <= lastdis Then
                For x = 0 To game.Data.MapObj(0).MapWidth
                    For y = 0 To game.Data.MapObj(0).MapHeight
                        If Unitinhex(x, y) = a Then
                            'get neighbours closer
                            For d = 1 To 6
                                nb = game.HandyFunctionsObj.HexNeighbour(x, y, 0, d)
                                If nb.onmap = True Then
                                    If Unitinhex(nb.x, nb.y) = 0 Then
                                        Unitinhex(nb.x, nb.y) = a + 1
                                        done = 1
                                    End If
                                End If
                            Next
                        End If
                    Next
                Next
            End If
        Loop
        ' An aigroup above 49 returns 0 before AIRoleScore is ever indexed.
        If aigroup > 49 Then Return 0
        For x = 0 To game.Data.MapObj(0).MapWidth
            For y = 0 To game.Data.MapObj(0).MapHeight
                ' Only hexes of the land grid are summed here; subformations whose weight was
                ' zeroed add to neither total.
                If MainConstantinoplePath(x, y) > 0 Then
                    For p = 0 To game.Data.MapObj(0).HexObj(x, y).UnitCounter
                        unit = game.Data.MapObj(0).HexObj(x, y).UnitList(p)
                        If game.Data.UnitObj(unit).Regime <> game.Data.Turn Then
                            For sf = 0 To game.Data.UnitObj(unit).SFCount
                                sfid = game.Data.UnitObj(unit).SFList(sf)
                                sftid = game.Data.SFObj(sfid).Type
                                d = 0
                                If aigroup < 0 Then
                                    d = game.Data.SFTypeObj(sftid).PowerPts * game.Data.SFObj(sfid).Qty
                                ElseIf game.Data.SFTypeObj(sftid).AIRoleScore(aigroup) > 0 Then
                                    d = game.Data.SFTypeObj(sftid).PowerPts * game.Data.SFObj(sfid).Qty * (game.Data.SFTypeObj(sftid).AIRoleScore(aigroup) / 100)
                                End If
                                If game.Data.RegimeObj(game.Data.Turn).RegimeRel(game.Data.UnitObj(unit).Regime) = 2 Then
                                    d = 0
                                ElseIf game.Data.RegimeObj(game.Data.Turn).RegimeRel(game.Data.UnitObj(unit).Regime) = 1 Then
                                    d = d * game.Data.RuleVar(246)
                                End If
                                If game.Data.RuleVar(263) < 1 And game.Data.RegimeObj(game.Data.UnitObj(unit).Regime).Sleep = True Then d = 0
                                total += d
                                ' totaldis starts at the Integer default of 0 and accumulates
                                ' weight × entrenchment.
                                totaldis += d * game.Data.SFObj(sfid).CurrentEntrench
                            Next
                        End If
                    Next
                End If
            Next
        Next
        ' Weighted mean: weights 20 and 60 with entrenchment 50 and 10 give (1000 + 600) / 80 =
        ' 20. With no weight the result is 0 rather than a division by zero.
        If total > 0 Then
            Return totaldis / total
        End If
        Return 0
    End Function
End Class
