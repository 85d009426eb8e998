''' <summary>
''' The game's rule helpers, part B: troops, power, staff, averages, combat prognosis and
''' entrenchment.
''' </summary>
Partial Public Class HandyFunctionsClass

    ''' <summary>
    ''' True when type tp (with its own move type, or the given one) can join unit unr: either a
    ''' subformation with the same type, people and move type exists, or a new one can be added.
    ''' HQs take any troops; a line unit takes no second theater that would need carrying.
    ''' </summary>
    Public Function CanAddTroops(ByVal unr As Integer, ByVal tp As Integer, ByVal ppl As Integer, ByVal movetype As Integer) As Boolean
        Dim i, sf As Integer
        If unr < 0 Or unr > game.Data.UnitCounter Or tp < 0 Then Return False
        For i = 0 To game.Data.UnitObj(unr).SFCount
            sf = game.Data.UnitObj(unr).SFList(i)
            If game.Data.SFObj(sf).Type = tp And game.Data.SFObj(sf).People = ppl And game.Data.SFObj(sf).MoveType = movetype Then Return True
        Next
        If game.Data.UnitObj(unr).IsHQ = True Then Return True
        ' A line unit mixing navy with land or air troops needs the navy to carry them, so navy
        ' and non-navy troops only join when the unit is empty or of the same kind.
        If game.Data.UnitObj(unr).SFCount = -1 Then Return True
        If game.Data.SFTypeObj(tp).Theater = 1 Then
            Return HasUnitNavySF(unr) Or (Not HasUnitlandSF(unr))
        End If
        Return True
    End Function

    ''' <summary>
    ''' Adds qty troops of type tp and people ppl to unit unr. Troops merge into a subformation of the
    ''' same type, people and move type, with experience, readiness, AP, morale, entrenchment and
    ''' the modifiers averaged by quantity and EP added. A supplyconsume above -1 is blended into
    ''' the unit's SupplyConsume by power points; -1 leaves it alone.
    ''' </summary>
    Public Sub AddTroops3(ByVal unr As Integer, ByVal tp As Integer, ByVal ppl As Integer, ByVal qty As Integer, ByVal xp As Integer, ByVal rdn As Integer, ByVal ap As Integer, ByVal mor As Integer, ByVal supplyconsume As Integer, ByVal entrench As Integer, ByVal offmod As Integer, ByVal defmod As Integer, ByVal movetype As Integer, ByVal ep As Integer)
        Dim i, sf, found, oldq As Integer
        Dim oldpow, newpow As Single
        If unr < 0 Or tp < 0 Or qty < 1 Then Exit Sub

        If supplyconsume > -1 Then
            oldpow = GetPowerPtsAbsolute(unr, False, True)
            newpow = game.Data.SFTypeObj(tp).PowerPts * qty
            If oldpow + newpow > 0 Then
                game.Data.UnitObj(unr).SupplyConsume = CInt((game.Data.UnitObj(unr).SupplyConsume * oldpow + supplyconsume * newpow) / (oldpow + newpow))
            End If
        End If

        found = -1
        For i = 0 To game.Data.UnitObj(unr).SFCount
            sf = game.Data.UnitObj(unr).SFList(i)
            If game.Data.SFObj(sf).Type = tp And game.Data.SFObj(sf).People = ppl And game.Data.SFObj(sf).MoveType = movetype Then
                found = sf
                Exit For
            End If
        Next
        If found = -1 Then
            found = game.Data.AddSF(unr)
            With game.Data.SFObj(found)
                .Type = tp
                .People = ppl
                .MoveType = movetype
                .Qty = qty
                .Xp = xp
                .Rdn = rdn
                .Ap = ap
                .Mor = mor
                .CurrentEntrench = entrench
                .OffMod = offmod
                .DefMod = defmod
                .EP = ep
            End With
            Exit Sub
        End If
        With game.Data.SFObj(found)
            oldq = .Qty
            .Xp = CInt((.Xp * oldq + xp * qty) / (oldq + qty))
            .Rdn = CInt((.Rdn * oldq + rdn * qty) / (oldq + qty))
            .Ap = CInt((.Ap * oldq + ap * qty) / (oldq + qty))
            .Mor = CInt((.Mor * oldq + mor * qty) / (oldq + qty))
            .CurrentEntrench = CInt((.CurrentEntrench * oldq + entrench * qty) / (oldq + qty))
            .OffMod = CInt((.OffMod * oldq + offmod * qty) / (oldq + qty))
            .DefMod = CInt((.DefMod * oldq + defmod * qty) / (oldq + qty))
            .EP = .EP + ep
            .Qty = oldq + qty
        End With
    End Sub

    ''' <summary>
    ''' Takes qty troops of type tp, people ppl and move type movetype out of unit unr. A
    ''' subformation that reaches 0 is removed from the data.
    ''' </summary>
    Public Sub RemoveTroops(ByVal unr As Integer, ByVal tp As Integer, ByVal ppl As Integer, ByVal qty As Integer, ByVal movetype As Integer)
        Dim i, sf, take As Integer
        If unr < 0 Or qty < 1 Then Exit Sub
        i = game.Data.UnitObj(unr).SFCount
        Do While i >= 0 And qty > 0
            sf = game.Data.UnitObj(unr).SFList(i)
            If game.Data.SFObj(sf).Type = tp And game.Data.SFObj(sf).People = ppl And game.Data.SFObj(sf).MoveType = movetype Then
                take = Math.Min(qty, game.Data.SFObj(sf).Qty)
                game.Data.SFObj(sf).Qty -= take
                qty -= take
                If game.Data.SFObj(sf).Qty < 1 Then game.Data.RemoveSF(sf)
            End If
            i -= 1
        Loop
    End Sub

    ''' <summary>
    ''' Copies unit source into the freshly added unit target: name, HQ status, historical link,
    ''' standing orders, supply and colours. With withsf the subformations are duplicated too.
    ''' Position and the hex lists are left alone.
    ''' </summary>
    Public Sub CopyUnit(ByVal target As Integer, ByVal source As Integer, ByVal withsf As Boolean)
        Dim i, nsf, ssf As Integer
        With game.Data.UnitObj(target)
            .Name = game.Data.UnitObj(source).Name
            .IsHQ = game.Data.UnitObj(source).IsHQ
            .HQ = game.Data.UnitObj(source).HQ
            .Regime = game.Data.UnitObj(source).Regime
            .PreDef = game.Data.UnitObj(source).PreDef
            .Historical = game.Data.UnitObj(source).Historical
            .HistoricalSubPart = game.Data.UnitObj(source).HistoricalSubPart
            .Supply = game.Data.UnitObj(source).Supply
            .SupplyConsume = game.Data.UnitObj(source).SupplyConsume
            .SODefendPercent = game.Data.UnitObj(source).SODefendPercent
            .SOSupReqPercent = game.Data.UnitObj(source).SOSupReqPercent
            .SOInterceptRdnStop = game.Data.UnitObj(source).SOInterceptRdnStop
            .SOReplacementPercent = game.Data.UnitObj(source).SOReplacementPercent
            .Red = game.Data.UnitObj(source).Red
            .Green = game.Data.UnitObj(source).Green
            .Blue = game.Data.UnitObj(source).Blue
            .AIGroup = game.Data.UnitObj(source).AIGroup
            .TempCategory = game.Data.UnitObj(source).TempCategory
            .TempType = game.Data.UnitObj(source).TempType
            .TempTypeRoad = game.Data.UnitObj(source).TempTypeRoad
            .StartPower = game.Data.UnitObj(source).StartPower
        End With
        If withsf Then
            For i = 0 To game.Data.UnitObj(source).SFCount
                ssf = game.Data.UnitObj(source).SFList(i)
                nsf = game.Data.AddSF(target)
                game.Data.SFObj(nsf) = game.Data.SFObj(ssf).Clone()
            Next
        End If
    End Sub

    ''' <summary>
    ''' Index of the template unit whose PreDef equals id, or -1.
    ''' </summary>
    Public Function GetPreDef(ByVal id As Integer) As Integer
        Dim i As Integer
        If id < 0 Then Return -1
        For i = 0 To game.Data.UnitCounter
            If game.Data.UnitObj(i).PreDef = id Then Return i
        Next
        Return -1
    End Function

    ''' <summary>
    ''' Sum over both units of the absolute difference in power points per subformation type,
    ''' so 0 means the unit matches the template.
    ''' </summary>
    Public Function PowerPointsDifferent(ByVal unr As Integer, ByVal unr2 As Integer) As Integer
        Dim pts(game.Data.SFTypeCounter) As Integer
        Dim i, sf, total As Integer
        If unr > -1 Then
            For i = 0 To game.Data.UnitObj(unr).SFCount
                sf = game.Data.UnitObj(unr).SFList(i)
                pts(game.Data.SFObj(sf).Type) += game.Data.SFObj(sf).Qty * game.Data.SFTypeObj(game.Data.SFObj(sf).Type).PowerPts
            Next
        End If
        If unr2 > -1 Then
            For i = 0 To game.Data.UnitObj(unr2).SFCount
                sf = game.Data.UnitObj(unr2).SFList(i)
                pts(game.Data.SFObj(sf).Type) -= game.Data.SFObj(sf).Qty * game.Data.SFTypeObj(game.Data.SFObj(sf).Type).PowerPts
            Next
        End If
        For i = 0 To game.Data.SFTypeCounter
            total += Math.Abs(pts(i))
        Next
        Return total
    End Function

    ''' <summary>
    ''' True when the unit holds a subformation of theater 2 (air). onlyair asks that all its
    ''' subformations are air, withpassengers also looks at units it carries, and ignorecarried
    ''' skips air carried by navy in the same unit.
    ''' </summary>
    Public Function HasUnitAirSF(ByVal unr As Integer, Optional ByVal onlyair As Boolean = False, Optional ByVal withpassengers As Boolean = False, Optional ByVal ignorecarried As Boolean = False) As Boolean
        Dim i, th As Integer
        Dim hasair, hasother As Boolean
        If unr < 0 Then Return False
        For i = 0 To game.Data.UnitObj(unr).SFCount
            th = game.Data.SFTypeObj(game.Data.SFObj(game.Data.UnitObj(unr).SFList(i)).Type).Theater
            If th = 2 Then hasair = True Else hasother = True
        Next
        If ignorecarried And hasair Then
            If HasUnitNavySF(unr) Then hasair = False
        End If
        If withpassengers And Not hasair Then
            For i = 0 To game.Data.UnitObj(unr).PassengerCounter
                If HasUnitAirSF(game.Data.UnitObj(unr).PassengerList(i), onlyair, False, ignorecarried) Then hasair = True
            Next
        End If
        If onlyair And hasother Then Return False
        Return hasair
    End Function

    ''' <summary>
    ''' True when the unit holds a subformation of theater 1 (navy).
    ''' </summary>
    Public Function HasUnitNavySF(ByVal unr As Integer) As Boolean
        Return HasUnitTheater(unr, 1)
    End Function

    ''' <summary>
    ''' True when the unit holds a subformation of theater 0 (land).
    ''' </summary>
    Public Function HasUnitlandSF(ByVal unr As Integer) As Boolean
        Return HasUnitTheater(unr, 0)
    End Function

    Private Function HasUnitTheater(ByVal unr As Integer, ByVal th As Integer) As Boolean
        Dim i As Integer
        If unr < 0 Then Return False
        For i = 0 To game.Data.UnitObj(unr).SFCount
            If game.Data.SFTypeObj(game.Data.SFObj(game.Data.UnitObj(unr).SFList(i)).Type).Theater = th Then Return True
        Next
        Return False
    End Function

    ''' <summary>
    ''' Power points of the unit: Qty times PowerPts per subformation. onlyland counts theater 0
    ''' alone, and withstaff False leaves out staff (StaffPts above 0) subformations.
    ''' </summary>
    Public Function GetPowerPtsAbsolute(ByVal unr As Integer, ByVal onlyland As Boolean, ByVal withstaff As Boolean) As Integer
        Dim i, sf, tp, total As Integer
        If unr < 0 Or unr > game.Data.UnitCounter Then Return 0
        For i = 0 To game.Data.UnitObj(unr).SFCount
            sf = game.Data.UnitObj(unr).SFList(i)
            tp = game.Data.SFObj(sf).Type
            If (Not onlyland Or game.Data.SFTypeObj(tp).Theater = 0) And (withstaff Or game.Data.SFTypeObj(tp).StaffPts < 1) Then
                total += game.Data.SFObj(sf).Qty * game.Data.SFTypeObj(tp).PowerPts
            End If
        Next
        Return total
    End Function

    ''' <summary>
    ''' Power points of the unit's air (theater 2) subformations.
    ''' </summary>
    Public Function GetPowerPtsAbsoluteForAirOnly(ByVal unr As Integer) As Integer
        Dim i, sf, total As Integer
        If unr < 0 Then Return 0
        For i = 0 To game.Data.UnitObj(unr).SFCount
            sf = game.Data.UnitObj(unr).SFList(i)
            If game.Data.SFTypeObj(game.Data.SFObj(sf).Type).Theater = 2 Then total += game.Data.SFObj(sf).Qty * game.Data.SFTypeObj(game.Data.SFObj(sf).Type).PowerPts
        Next
        Return total
    End Function

    ''' <summary>
    ''' Strength shown on a counter for viewer regnr. Power points (onlyland / onlyair select
    ''' theaters, withstaff keeps staff) are weighted by readiness unless absolute is set. With
    ''' partial recon (detail above -1 and no fullrecon) another regime's strength is fuzzed.
    ''' </summary>
    Public Function GetPower(ByVal unr As Integer, ByVal regnr As Integer, ByVal onlyland As Boolean, ByVal onlyair As Boolean, ByVal withstaff As Boolean, ByVal detail As Integer, ByVal fullrecon As Boolean, ByVal absolute As Boolean) As Integer
        Dim i, sf, tp, th As Integer
        Dim total As Single
        If unr < 0 Then Return 0
        For i = 0 To game.Data.UnitObj(unr).SFCount
            sf = game.Data.UnitObj(unr).SFList(i)
            tp = game.Data.SFObj(sf).Type
            th = game.Data.SFTypeObj(tp).Theater
            If (Not onlyland Or th = 0) And (Not onlyair Or th = 2) And (withstaff Or game.Data.SFTypeObj(tp).StaffPts < 1) Then
                If absolute Then
                    total += game.Data.SFObj(sf).Qty * game.Data.SFTypeObj(tp).PowerPts
                Else
                    total += game.Data.SFObj(sf).Qty * game.Data.SFTypeObj(tp).PowerPts * (game.Data.SFObj(sf).Rdn / 100)
                End If
            End If
        Next
        ' Partial recon: as on the unit panel, the figure is scaled by a factor between d and 2 - d,
        ' d being detail over the recon span RuleVar(56) - RuleVar(55), repeatable per unit.
        If detail > -1 And Not fullrecon And game.Data.UnitObj(unr).Regime <> regnr And game.Data.RuleVar(56) > game.Data.RuleVar(55) Then
            Dim d As Single = Math.Max(0, Math.Min(1, detail / (game.Data.RuleVar(56) - game.Data.RuleVar(55))))
            RandomizeForUnit(unr, 0)
            total = Int(total * (VBMath.Rnd() * (1 - d) * 2 + d))
            VBMath.Randomize()
            If total < 1 Then total = 1
        End If
        Return CInt(total)
    End Function

    ''' <summary>
    ''' Power points of all land troops under HQ hq: its own non-staff land troops plus those of
    ''' every unit whose HQ is hq. Staff have to cover these points.
    ''' </summary>
    Public Function GetGroupPowerPoints(ByVal hq As Integer) As Integer
        Dim i, total As Integer
        If hq < 0 Then Return 0
        total = GetPowerPtsAbsolute(hq, True, False)
        For i = 0 To game.Data.UnitCounter
            If game.Data.UnitObj(i).HQ = hq And i <> hq And game.Data.UnitObj(i).PreDef = -1 Then
                total += GetPowerPtsAbsolute(i, True, False)
            End If
        Next
        Return total
    End Function

    ''' <summary>
    ''' Staff points of the unit: Qty times StaffPts of its staff subformations.
    ''' </summary>
    Public Function GetStaffPoints(ByVal unr As Integer) As Integer
        Dim i, sf, total As Integer
        If unr < 0 Then Return 0
        For i = 0 To game.Data.UnitObj(unr).SFCount
            sf = game.Data.UnitObj(unr).SFList(i)
            total += game.Data.SFObj(sf).Qty * game.Data.SFTypeObj(game.Data.SFObj(sf).Type).StaffPts
        Next
        Return total
    End Function

    ''' <summary>
    ''' Staff points HQ hq needs for 100%: its group's power points, at least 1.
    ''' </summary>
    Public Function GetStaffNeeded(ByVal hq As Integer) As Integer
        Return Math.Max(1, GetGroupPowerPoints(hq))
    End Function

    ''' <summary>
    ''' Staff level of HQ hq in percent of what its group needs, with extrastaff staff points and
    ''' extrapower power points added. commander True measures the commander's StaffSize
    ''' (historical entry) instead of the staff troops; without a commander it is 0.
    ''' </summary>
    Public Function GetStaffPercent(ByVal hq As Integer, ByVal commander As Boolean, ByVal extrastaff As Integer, ByVal extrapower As Integer) As Integer
        Dim staff As Integer
        If hq < 0 Then Return 0
        If commander Then
            If game.Data.UnitObj(hq).Historical < 0 Then Return 0
            staff = game.Data.HistoricalUnitObj(game.Data.UnitObj(hq).Historical).StaffSize + extrastaff
        Else
            staff = GetStaffPoints(hq) + extrastaff
        End If
        Return CInt(100 * (staff / Math.Max(1, GetGroupPowerPoints(hq) + extrapower)))
    End Function

    ''' <summary>
    ''' Morale modifier of the commander of HQ hq as a fraction (MoraleMod 20 gives 0.2); 0
    ''' without a historical commander.
    ''' </summary>
    Public Function GetStaffMoraleMod(ByVal hq As Integer) As Single
        If hq < 0 Then Return 0
        If game.Data.UnitObj(hq).Historical < 0 Then Return 0
        Return game.Data.HistoricalUnitObj(game.Data.UnitObj(hq).Historical).MoraleMod / 100
    End Function

    ''' <summary>
    ''' Combat bonus of HQ hq's staff in percent. The base is 100 x RuleVar(140) times the staffing
    ''' ratio (staff points over points needed, capped at 1). The staff bonus is the staff share
    ''' weighted by Xp/100, the type's StaffCombatMod and that ratio; the officer's CombatMod raises
    ''' it by percent, scaled down when his StaffSize is below what the HQ needs.
    ''' </summary>
    Public Function GetStaffCombatMod(ByVal hq As Integer) As Single
        Dim i, sf, tp, needed, staffmod, his As Integer
        Dim ratio, tsum, srdn, staffbonus As Single
        If hq < 0 Then Return 0
        needed = GetStaffNeeded(hq)
        ratio = Math.Min(1, GetStaffPoints(hq) / needed)
        For i = 0 To game.Data.UnitObj(hq).SFCount
            sf = game.Data.UnitObj(hq).SFList(i)
            tp = game.Data.SFObj(sf).Type
            tsum += game.Data.SFTypeObj(tp).StaffPts * game.Data.SFObj(sf).Qty
            srdn += game.Data.SFTypeObj(tp).StaffPts * game.Data.SFObj(sf).Qty * (game.Data.SFObj(sf).Xp / 100) * game.Data.SFTypeObj(tp).StaffCombatMod * ratio
        Next
        If tsum > 0 Then staffbonus = 100 * (srdn / tsum)
        his = game.Data.UnitObj(hq).Historical
        If his > -1 Then
            If game.Data.HistoricalUnitObj(his).StaffSize > 0 Then
                staffmod = CInt(game.Data.HistoricalUnitObj(his).CombatMod * Math.Min(1, game.Data.HistoricalUnitObj(his).StaffSize / needed))
            End If
        End If
        Return 100 * game.Data.RuleVar(140) * ratio + staffbonus * ((100 + staffmod) / 100)
    End Function

    ''' <summary>
    ''' Combat factor in percent (100 = none) a unit gets from its HQ's staff: 100 plus
    ''' GetStaffCombatMod of its HQ (itself when it is an HQ). Callers multiply it with the HQ
    ''' power share.
    ''' </summary>
    Public Function GetCombatImprovePercent(ByVal unr As Integer) As Integer
        Dim hq As Integer
        hq = game.Data.UnitObj(unr).HQ
        If game.Data.UnitObj(unr).IsHQ Then hq = unr
        If hq < 0 Then Return 100
        Return CInt(100 + GetStaffCombatMod(hq))
    End Function

    ''' <summary>
    ''' Production points charged when unit unr switches HQ. mode 1 is the cost for the unit and
    ''' every sub unit of its historical group, mode 0 for the unit alone: RuleVar(47) for an HQ,
    ''' RuleVar(46) for a formation.
    ''' </summary>
    Public Function ExtraHQSwitchPPCost(ByVal unr As Integer, ByVal mode As Integer) As Integer
        Dim i, his, cost As Integer
        cost = UnitSwitchCost(unr)
        his = game.Data.UnitObj(unr).Historical
        If mode = 1 And his > -1 Then
            cost = 0
            For i = 0 To game.Data.UnitCounter
                If game.Data.UnitObj(i).Historical = his And game.Data.UnitObj(i).PreDef = -1 Then cost += UnitSwitchCost(i)
            Next
        End If
        Return cost
    End Function

    Private Function UnitSwitchCost(ByVal unr As Integer) As Integer
        If game.Data.UnitObj(unr).IsHQ Then Return CInt(game.Data.RuleVar(47))
        Return CInt(game.Data.RuleVar(46))
    End Function

    ''' <summary>
    ''' Integrity percentage of StartPower below which the unit can break: 100 minus its average
    ''' morale, so better morale holds on longer.
    ''' </summary>
    Public Function GetBreakPercent(ByVal unr As Integer) As Integer
        Return Math.Max(0, Math.Min(100, 100 - GetAverageMor(unr)))
    End Function

    ''' <summary>
    ''' Quantity-weighted average of one subformation field over the unit; field 0 readiness, 1
    ''' morale, 2 experience, 3 entrenchment. theater -1 counts all, otherwise only that theater.
    ''' </summary>
    Private Function GetAverageField(ByVal unr As Integer, ByVal field As Integer, ByVal theater As Integer) As Integer
        Dim i, sf, q, tot As Integer
        Dim sum As Single
        If unr < 0 Or unr > game.Data.UnitCounter Then Return 0
        For i = 0 To game.Data.UnitObj(unr).SFCount
            sf = game.Data.UnitObj(unr).SFList(i)
            If theater = -1 Or game.Data.SFTypeObj(game.Data.SFObj(sf).Type).Theater = theater Then
                q = game.Data.SFObj(sf).Qty
                tot += q
                Select Case field
                    Case 0 : sum += q * game.Data.SFObj(sf).Rdn
                    Case 1 : sum += q * game.Data.SFObj(sf).Mor
                    Case 2 : sum += q * game.Data.SFObj(sf).Xp
                    Case 3 : sum += q * game.Data.SFObj(sf).CurrentEntrench
                End Select
            End If
        Next
        If tot = 0 Then Return 0
        Return CInt(sum / tot)
    End Function

    ''' <summary>
    ''' Average readiness of the unit's troops.
    ''' </summary>
    Public Function GetAverageRdn(ByVal unr As Integer) As Integer
        Return GetAverageField(unr, 0, -1)
    End Function

    ''' <summary>
    ''' Average morale of the unit's troops.
    ''' </summary>
    Public Function GetAverageMor(ByVal unr As Integer) As Integer
        Return GetAverageField(unr, 1, -1)
    End Function

    ''' <summary>
    ''' Average experience of the unit's troops.
    ''' </summary>
    Public Function GetAverageXp(ByVal unr As Integer) As Integer
        Return GetAverageField(unr, 2, -1)
    End Function

    ''' <summary>
    ''' Average entrenchment of the unit's land troops.
    ''' </summary>
    Public Function GetAverageEntrench(ByVal unr As Integer) As Integer
        Return GetAverageField(unr, 3, 0)
    End Function

    ''' <summary>
    ''' Average readiness of the unit's air troops; withpassengers adds the air troops of units
    ''' it carries.
    ''' </summary>
    Public Function GetAverageAirRdn(ByVal unr As Integer, ByVal withpassengers As Boolean) As Integer
        Dim i, j, sf, p, tot As Integer
        Dim sum As Single
        Dim lst As New UnitList
        lst.add(unr, 0)
        If withpassengers Then
            For i = 0 To game.Data.UnitObj(unr).PassengerCounter
                lst.add(game.Data.UnitObj(unr).PassengerList(i), 0)
            Next
        End If
        For i = 0 To lst.counter
            p = lst.unr(i)
            For j = 0 To game.Data.UnitObj(p).SFCount
                sf = game.Data.UnitObj(p).SFList(j)
                If game.Data.SFTypeObj(game.Data.SFObj(sf).Type).Theater = 2 Then
                    tot += game.Data.SFObj(sf).Qty
                    sum += game.Data.SFObj(sf).Qty * game.Data.SFObj(sf).Rdn
                End If
            Next
        Next
        If tot = 0 Then Return 0
        Return CInt(sum / tot)
    End Function

    ''' <summary>
    ''' Predicted average land entrenchment at the planned hex. stay True: the unit stays, so each
    ''' subformation gains its type's EntrenchPower up to the hex maximum. stay False: it moves to
    ''' TempX/TempY (or its own hex if unset) and starts at that hex's minimum.
    ''' </summary>
    Public Function GetAverageEntrenchPredict(ByVal unr As Integer, ByVal stay As Boolean) As Integer
        Dim i, sf, tp, q, tot, x, y, map, ent As Integer
        Dim sum As Single
        x = game.Data.UnitObj(unr).X
        y = game.Data.UnitObj(unr).Y
        map = game.Data.UnitObj(unr).Map
        If Not stay And game.Data.UnitObj(unr).TempX > -1 Then
            x = game.Data.UnitObj(unr).TempX
            y = game.Data.UnitObj(unr).TempY
        End If
        If x < 0 Then Return 0
        For i = 0 To game.Data.UnitObj(unr).SFCount
            sf = game.Data.UnitObj(unr).SFList(i)
            tp = game.Data.SFObj(sf).Type
            If game.Data.SFTypeObj(tp).Theater = 0 Then
                If stay Then
                    ent = game.Data.SFObj(sf).CurrentEntrench + Int(game.Data.SFTypeObj(tp).EntrenchPower)
                    ent = Math.Max(ent, GetMinimumEntrench(x, y, map, game.Data.SFTypeObj(tp).UnitGroup))
                    ent = Math.Min(ent, GetMaximumEntrench(x, y, map, game.Data.SFTypeObj(tp).UnitGroup))
                Else
                    ent = GetMinimumEntrench(x, y, map, game.Data.SFTypeObj(tp).UnitGroup)
                End If
                q = game.Data.SFObj(sf).Qty
                tot += q
                sum += q * ent
            End If
        Next
        If tot = 0 Then Return 0
        Return CInt(sum / tot)
    End Function

    ''' <summary>
    ''' Entrenchment a unit group gets for free on the hex: the landscape's DefBonus plus that of
    ''' the picture landscape of a location on it. Sea hexes give 0.
    ''' </summary>
    Public Function GetMinimumEntrench(ByVal x As Integer, ByVal y As Integer, ByVal map As Integer, ByVal unitgroup As Integer) As Integer
        Return GetEntrenchBound(x, y, map, unitgroup, False)
    End Function

    ''' <summary>
    ''' Highest entrenchment a unit group can reach on the hex: the landscape's DefBonusMax plus
    ''' that of a location's picture landscape, at most 9999. Sea hexes give 0.
    ''' </summary>
    Public Function GetMaximumEntrench(ByVal x As Integer, ByVal y As Integer, ByVal map As Integer, ByVal unitgroup As Integer) As Integer
        Return Math.Min(9999, GetEntrenchBound(x, y, map, unitgroup, True))
    End Function

    Private Function GetEntrenchBound(ByVal x As Integer, ByVal y As Integer, ByVal map As Integer, ByVal unitgroup As Integer, ByVal max As Boolean) As Integer
        Dim lt, loc, plt As Integer
        Dim v As Single
        If x < 0 Or y < 0 Or map < 0 Or unitgroup < 0 Then Return 0
        lt = game.Data.MapObj(map).HexObj(x, y).LandscapeType
        If game.Data.LandscapeTypeObj(lt).IsSea Then Return 0
        If max Then v = game.Data.LandscapeTypeObj(lt).DefBonusMax(unitgroup) Else v = game.Data.LandscapeTypeObj(lt).DefBonus(unitgroup)
        loc = game.Data.MapObj(map).HexObj(x, y).Location
        If loc > -1 Then
            plt = game.Data.LocTypeObj(game.Data.LocObj(loc).Type).PictureLT
            If plt > -1 Then
                If max Then v += game.Data.LandscapeTypeObj(plt).DefBonusMax(unitgroup) Else v += game.Data.LandscapeTypeObj(plt).DefBonus(unitgroup)
            End If
        End If
        Return CInt(v)
    End Function

    ''' <summary>
    ''' Stack points of the unit's land troops (Qty times PowerPts), counted against the hex
    ''' stack limits of RuleVar(30) and RuleVar(31).
    ''' </summary>
    Public Function GetUnitStackPts(ByVal unr As Integer) As Integer
        Return GetStackPts(unr, 0)
    End Function

    ''' <summary>
    ''' Stack points of the unit's artillery (land troops with ArtRange above 0), counted against
    ''' RuleVar(834).
    ''' </summary>
    Public Function GetUnitartStackPts(ByVal unr As Integer) As Integer
        Return GetStackPts(unr, 1)
    End Function

    ''' <summary>
    ''' Stack points of the unit's air troops, counted against RuleVar(833).
    ''' </summary>
    Public Function GetUnitairStackPts(ByVal unr As Integer) As Integer
        Return GetStackPts(unr, 2)
    End Function

    Private Function GetStackPts(ByVal unr As Integer, ByVal kind As Integer) As Integer
        Dim i, sf, tp, total As Integer
        Dim ok As Boolean
        If unr < 0 Then Return 0
        For i = 0 To game.Data.UnitObj(unr).SFCount
            sf = game.Data.UnitObj(unr).SFList(i)
            tp = game.Data.SFObj(sf).Type
            Select Case kind
                Case 0 : ok = game.Data.SFTypeObj(tp).Theater = 0
                Case 1 : ok = game.Data.SFTypeObj(tp).Theater = 0 And game.Data.SFTypeObj(tp).ArtRange > 0
                Case Else : ok = game.Data.SFTypeObj(tp).Theater = 2
            End Select
            If ok Then total += game.Data.SFObj(sf).Qty * game.Data.SFTypeObj(tp).PowerPts
        Next
        Return total
    End Function

    ''' <summary>
    ''' Stack points regime regnr plans for hex (x, y) on map 0: all its units whose planned
    ''' position TempX/TempY is that hex.
    ''' </summary>
    Public Function GetHexStackPtsPrognosed(ByVal x As Integer, ByVal y As Integer, ByVal regnr As Integer) As Integer
        Dim i, total As Integer
        For i = 0 To game.Data.UnitCounter
            If game.Data.UnitObj(i).PreDef = -1 And game.Data.UnitObj(i).Regime = regnr Then
                If game.Data.UnitObj(i).TempX = x And game.Data.UnitObj(i).TempY = y Then total += GetUnitStackPts(i)
            End If
        Next
        Return total
    End Function

    ''' <summary>
    ''' Hexside directions (0-5) of EditObj.TargetX/TargetY on map 0 from which the units in
    ''' EditObj.TempUnitList attack, using TempX/TempY when prognosis is set and X/Y otherwise.
    ''' </summary>
    Private Function GetAttackSides(ByVal prognosis As Boolean) As Boolean()
        Dim sides(5) As Boolean
        Dim i, k, u, ux, uy As Integer
        Dim c As Coordinate
        If IsNothing(game.EditObj.TempUnitList) Then Return sides
        For k = 1 To 6
            c = HexNeighbour(game.EditObj.TargetX, game.EditObj.TargetY, 0, k)
            If c.onmap Then
                For i = 0 To game.EditObj.TempUnitList.Counter
                    u = game.EditObj.TempUnitList.unr(i)
                    If prognosis Then
                        ux = game.Data.UnitObj(u).TempX
                        uy = game.Data.UnitObj(u).TempY
                    Else
                        ux = game.Data.UnitObj(u).X
                        uy = game.Data.UnitObj(u).Y
                    End If
                    If ux = c.x And uy = c.y Then sides(k - 1) = True
                Next
            End If
        Next
        Return sides
    End Function

    ''' <summary>
    ''' Concentric attack multiplier from the attack sides: 1 for a single side, otherwise 1 plus
    ''' one of RuleVar(132)-(139): two adjacent sides, two apart, three in a row, three spread,
    ''' four in a row, four spread, five and six sides.
    ''' </summary>
    Private Function ConcentricFromSides(ByVal sides As Boolean()) As Single
        Dim n, k, blocks As Integer
        For k = 0 To 5
            If sides(k) Then
                n += 1
                If Not sides((k + 5) Mod 6) Then blocks += 1
            End If
        Next
        Select Case n
            Case 0, 1 : Return 1
            Case 2 : If blocks = 1 Then Return 1 + game.Data.RuleVar(132) Else Return 1 + game.Data.RuleVar(133)
            Case 3 : If blocks = 1 Then Return 1 + game.Data.RuleVar(134) Else Return 1 + game.Data.RuleVar(135)
            Case 4 : If blocks = 1 Then Return 1 + game.Data.RuleVar(136) Else Return 1 + game.Data.RuleVar(137)
            Case 5 : Return 1 + game.Data.RuleVar(138)
            Case Else : Return 1 + game.Data.RuleVar(139)
        End Select
    End Function

    ''' <summary>
    ''' Concentric bonus multiplier for the attack on EditObj.TargetX/TargetY by the units in
    ''' EditObj.TempUnitList from their current hexes.
    ''' </summary>
    Public Function GetConcentricBonus2() As Single
        Return ConcentricFromSides(GetAttackSides(False))
    End Function

    ''' <summary>
    ''' As GetConcentricBonus2, with the attackers at their planned TempX/TempY.
    ''' </summary>
    Public Function GetConcentricBonus2Prognosis() As Single
        Return ConcentricFromSides(GetAttackSides(True))
    End Function

    Private Function MaxStackFromSides(ByVal sides As Boolean()) As Integer
        Dim k, n As Integer
        For k = 0 To 5
            If sides(k) Then n += 1
        Next
        Return CInt(Math.Max(game.Data.RuleVar(30), game.Data.RuleVar(31) * n))
    End Function

    ''' <summary>
    ''' Stack points that may attack EditObj.TargetX/TargetY: RuleVar(31) per attacked hexside,
    ''' at least RuleVar(30), with the attackers of EditObj.TempUnitList at their current hexes.
    ''' </summary>
    Public Function maxAttackStack() As Integer
        Return MaxStackFromSides(GetAttackSides(False))
    End Function

    ''' <summary>
    ''' As maxAttackStack, with the attackers at their planned TempX/TempY.
    ''' </summary>
    Public Function maxAttackStackPrognosis() As Integer
        Return MaxStackFromSides(GetAttackSides(True))
    End Function

    ''' <summary>
    ''' Division bonus in percent: 10 for every other unit of the same historical formation
    ''' (Historical above -1) that fights alongside, taken from the given list of units.
    ''' </summary>
    Private Function DivBonusInList(ByVal unr As Integer, ByVal lst As UnitList) As Integer
        Dim i, n As Integer
        Dim his As Integer = game.Data.UnitObj(unr).Historical
        If his < 0 Then Return 0
        For i = 0 To lst.counter
            If lst.unr(i) <> unr AndAlso game.Data.UnitObj(lst.unr(i)).Historical = his Then n += 1
        Next
        Return 10 * n
    End Function

    ''' <summary>
    ''' Average division bonus in percent of the attackers in EditObj.TempUnitList against hex (x,
    ''' y) on map 0. Only attackers next to the hex count (at their planned TempX/TempY when
    ''' prognosis is 1).
    ''' </summary>
    Public Function GetDivBonusForAttack(ByVal x As Integer, ByVal y As Integer, ByVal prognosis As Integer) As Integer
        Dim lst As New UnitList
        Dim i, u, total, ux, uy As Integer
        If IsNothing(game.EditObj.TempUnitList) Then Return 0
        For i = 0 To game.EditObj.TempUnitList.counter
            u = game.EditObj.TempUnitList.unr(i)
            If prognosis = 1 Then
                ux = game.Data.UnitObj(u).TempX : uy = game.Data.UnitObj(u).TempY
            Else
                ux = game.Data.UnitObj(u).X : uy = game.Data.UnitObj(u).Y
            End If
            If Distance(ux, uy, 0, x, y, 0, 1) = 1 Then lst.add(u, 0)
        Next
        If lst.counter = -1 Then Return 0
        For i = 0 To lst.counter
            total += DivBonusInList(lst.unr(i), lst)
        Next
        Return CInt(total / (lst.counter + 1))
    End Function

    ''' <summary>
    ''' GetDivBonusForAttack with the attackers at their planned TempX/TempY.
    ''' </summary>
    Public Function GetDivBonusForAttackPrognosis(ByVal x As Integer, ByVal y As Integer) As Integer
        Return GetDivBonusForAttack(x, y, 1)
    End Function

    ''' <summary>
    ''' Division bonus in percent of unit unr defending at its planned TempX/TempY (its own hex if
    ''' unset), counting the units of its regime planned for the same hex.
    ''' </summary>
    Public Function GetDivBonusPrognosis(ByVal unr As Integer) As Integer
        Dim lst As New UnitList
        Dim i, x, y As Integer
        x = game.Data.UnitObj(unr).TempX : y = game.Data.UnitObj(unr).TempY
        If x < 0 Then x = game.Data.UnitObj(unr).X : y = game.Data.UnitObj(unr).Y
        For i = 0 To game.Data.UnitCounter
            If game.Data.UnitObj(i).PreDef = -1 And game.Data.UnitObj(i).Regime = game.Data.UnitObj(unr).Regime Then
                If (game.Data.UnitObj(i).TempX = x And game.Data.UnitObj(i).TempY = y) Or (game.Data.UnitObj(i).TempX < 0 And game.Data.UnitObj(i).X = x And game.Data.UnitObj(i).Y = y) Then lst.add(i, 0)
            End If
        Next
        Return DivBonusInList(unr, lst)
    End Function

End Class
