''' <summary>
''' The game's rule helpers, part B continued: production, upgrades, capacity, engineering,
''' history records, names, messages and loading.
''' </summary>
Partial Public Class HandyFunctionsClass

    ''' <summary>
    ''' Regime owning the hex of location loc.
    ''' </summary>
    Private Function LocRegime(ByVal loc As Integer) As Integer
        Return game.Data.MapObj(game.Data.LocObj(loc).Map).HexObj(game.Data.LocObj(loc).X, game.Data.LocObj(loc).Y).Regime
    End Function

    ''' <summary>
    ''' Production factor of location loc's people when working for regime regnr: its ProdMod
    ''' for the people group of the regime's people.
    ''' </summary>
    Private Function LocPeopleMod(ByVal loc As Integer, ByVal regnr As Integer) As Single
        Dim ppl As Integer = game.Data.LocObj(loc).People
        If ppl < 0 Or regnr < 0 Then Return 1
        If game.Data.RegimeObj(regnr).People < 0 Then Return 1
        Return game.Data.PeopleObj(ppl).ProdMod(game.Data.PeopleObj(game.Data.RegimeObj(regnr).People).PeopleGroup)
    End Function

    ''' <summary>
    ''' True when location loc has production capacity and its people produce for regime regnr
    ''' (ProdMod above 0).
    ''' </summary>
    Public Function CanLocProduce(ByVal loc As Integer, ByVal regnr As Integer) As Boolean
        If loc < 0 Then Return False
        If game.Data.LocTypeObj(game.Data.LocObj(loc).Type).MaxProd < 1 Then Return False
        Return LocPeopleMod(loc, regnr) > 0
    End Function

    ''' <summary>
    ''' Whether regime regnr may build item type itemnr at location loc: the location must produce
    ''' for the regime, the item must be open to the regime and the people group (ppl, or the
    ''' location's people when -1), its research must be done unless ignoreresearch, and with
    ''' checkblocked an item replaced by a buildable newer item (Blocks) is refused.
    ''' </summary>
    Public Function CanProduceItem(ByVal loc As Integer, ByVal regnr As Integer, ByVal itemnr As Integer, ByVal ppl As Integer, ByVal ignoreresearch As Boolean, ByVal checkblocked As Boolean) As CanProduceItemResult
        Dim r As New CanProduceItemResult
        Dim i As Integer
        r.result = False
        If loc < 0 Or itemnr < 0 Or regnr < 0 Then

            Return r
        End If
        If Not CanLocProduce(loc, regnr) Then

            Return r
        End If
        If game.Data.ItemTypeObj(itemnr).RegimeSpecific > -1 And game.Data.ItemTypeObj(itemnr).RegimeSpecific <> regnr Then

            Return r
        End If
        If ppl = -1 Then ppl = game.Data.LocObj(loc).People
        If ppl > -1 Then
            If game.Data.ItemTypeObj(itemnr).PeopleGroup(game.Data.PeopleObj(ppl).PeopleGroup) = False Then

                Return r
            End If
        End If
        If Not ignoreresearch And Not HasItemResearch(regnr, itemnr) Then

            Return r
        End If
        If checkblocked Then
            For i = 0 To game.Data.ItemTypeCounter
                If i <> itemnr AndAlso game.Data.ItemTypeObj(i).Blocks = itemnr Then
                    If CanProduceItem(loc, regnr, i, ppl, ignoreresearch, False).result Then

                        Return r
                    End If
                End If
            Next
        End If
        r.result = True
        Return r
    End Function

    Private Function HasItemResearch(ByVal regnr As Integer, ByVal itemnr As Integer) As Boolean
        Dim k As Integer
        For k = 0 To 4
            If game.Data.ItemTypeObj(itemnr).ResFieldNeeded(k) > -1 Then
                If game.Data.RegimeObj(regnr).ResField(game.Data.ItemTypeObj(itemnr).ResFieldNeeded(k)) = False Then Return False
            End If
        Next
        Return True
    End Function

    ''' <summary>
    ''' Production points slot of location loc yields this turn: MaxProd times the slot's
    ''' ProdPercent (0-100), scaled by remaining structure, the people's ProdMod for the owner and the
    ''' owner's ProdBonus (extra percent). withremainder adds the slot's saved remainder.
    ''' </summary>
    Public Function GetProdPtsForLoc(ByVal loc As Integer, ByVal slot As Integer, ByVal withremainder As Boolean, Optional ByVal nobonus As Boolean = False) As Integer
        Dim lt, reg As Integer
        Dim pts As Single
        lt = game.Data.LocObj(loc).Type
        reg = LocRegime(loc)
        pts = game.Data.LocTypeObj(lt).MaxProd * (game.Data.LocObj(loc).ProdPercent(slot) / 100)
        If game.Data.LocTypeObj(lt).StructuralPts > 0 Then pts = pts * (game.Data.LocObj(loc).StructuralPts / game.Data.LocTypeObj(lt).StructuralPts)
        pts = pts * LocPeopleMod(loc, reg)
        If Not nobonus And reg > -1 Then
            pts = pts * ((100 + game.Data.RegimeObj(reg).ProdBonus) / 100)
        End If
        If withremainder Then pts += game.Data.LocObj(loc).ProdPointRemainder(slot)
        Return Int(pts)
    End Function

    ''' <summary>
    ''' Estimated output of production slot of location loc. withremainder includes the saved
    ''' remainder, nobonus leaves out the regime's ProdBonus, and points True returns production
    ''' points instead of items. Items are points over ProdWeight, limited by the regime slot
    ''' stock the item costs.
    ''' </summary>
    Public Function GetEstimatedProduction(ByVal slot As Integer, ByVal loc As Integer, ByVal withremainder As Boolean, ByVal nobonus As Boolean, ByVal points As Boolean) As Single
        Dim item, reg, k, cost As Integer
        Dim pts, items As Single
        pts = GetProdPtsForLoc(loc, slot, withremainder, nobonus)
        If points Then Return pts
        item = game.Data.LocObj(loc).Production(slot)
        If item < 0 Then Return 0
        If game.Data.ItemTypeObj(item).ProdWeight > 0 Then items = Int(pts / game.Data.ItemTypeObj(item).ProdWeight) Else items = 0
        reg = LocRegime(loc)
        If reg > -1 Then
            For k = 0 To 4
                cost = game.Data.ItemTypeObj(item).RegimeSlotsCostQty(k)
                If game.Data.ItemTypeObj(item).RegimeSlotsCost(k) > -1 And cost > 0 Then
                    items = Math.Min(items, Int(Math.Max(0, game.Data.RegimeObj(reg).RegimeSlot(game.Data.ItemTypeObj(item).RegimeSlotsCost(k))) / cost))
                End If
            Next
        End If
        Return items
    End Function

    ''' <summary>
    ''' Switches each production slot of location loc to the newest item replacing it (Blocks)
    ''' that the hex owner can build, following the chain of replacements.
    ''' </summary>
    Public Sub UpgradeProduction(ByVal loc As Integer)
        Dim slot, i, reg, item, guard As Integer
        Dim changed As Boolean
        If loc < 0 Then Exit Sub
        reg = LocRegime(loc)
        If reg < 0 Then Exit Sub
        For slot = 0 To 3
            item = game.Data.LocObj(loc).Production(slot)
            guard = 0
            Do While item > -1 And guard <= game.Data.ItemTypeCounter
                changed = False
                For i = 0 To game.Data.ItemTypeCounter
                    If i <> item AndAlso game.Data.ItemTypeObj(i).Blocks = item Then
                        If CanProduceItem(loc, reg, i, -1, False, False).result Then
                            item = i
                            changed = True
                            Exit For
                        End If
                    End If
                Next
                If Not changed Then Exit Do
                guard += 1
            Loop
            game.Data.LocObj(loc).Production(slot) = item
        Next
    End Sub

    ''' <summary>
    ''' True when subformation sfnr of unit unr can be upgraded: its type has an UpgradeToo whose
    ''' item the unit's regime has researched. Unless free, the unit's HQ (or the unit itself when
    ''' it is an HQ) must also hold the supply CanUpgradeCost asks for the whole subformation.
    ''' </summary>
    Public Function CanUpgrade(ByVal sfnr As Integer, ByVal unr As Integer, ByVal free As Boolean) As Boolean
        Dim too, reg, i, hq As Integer
        Dim ok As Boolean
        If sfnr < 0 Or unr < 0 Then Return False
        too = game.Data.SFTypeObj(game.Data.SFObj(sfnr).Type).UpgradeToo
        If too < 0 Or too = game.Data.SFObj(sfnr).Type Then Return False
        reg = game.Data.UnitObj(unr).Regime
        If reg < 0 Then Return False
        For i = 0 To game.Data.ItemTypeCounter
            If game.Data.ItemTypeObj(i).IsSFType = too Then
                If (game.Data.ItemTypeObj(i).RegimeSpecific = -1 Or game.Data.ItemTypeObj(i).RegimeSpecific = reg) AndAlso HasItemResearch(reg, i) Then
                    ok = True
                    Exit For
                End If
            End If
        Next
        If Not ok Then Return False
        If free Then Return True
        hq = game.Data.UnitObj(unr).HQ
        If game.Data.UnitObj(unr).IsHQ Then hq = unr
        If hq < 0 Then Return False
        Return game.Data.UnitObj(hq).Supply >= CanUpgradeCost(sfnr, unr, game.Data.SFObj(sfnr).Qty)
    End Function

    ''' <summary>
    ''' Supply cost of upgrading qty troops of subformation sfnr: the type's UpgradeCost in
    ''' production points per troop, converted at RuleVar(77) production points per supply point.
    ''' </summary>
    Public Function CanUpgradeCost(ByVal sfnr As Integer, ByVal unr As Integer, ByVal qty As Integer) As Integer
        Dim pp As Single
        If sfnr < 0 Or sfnr > game.Data.SFCounter Then Return 0
        pp = game.Data.SFTypeObj(game.Data.SFObj(sfnr).Type).UpgradeCost * qty
        If game.Data.RuleVar(77) > 0 Then Return CInt(Math.Ceiling(pp / game.Data.RuleVar(77)))
        Return CInt(pp)
    End Function

    ''' <summary>
    ''' Sets the transport pools of unit unr from its troops: LandCap from Cap of land types,
    ''' NavyCap from Cap of navy types and AirCap from RailCap of all types (0 with RuleVar(509)).
    ''' </summary>
    Public Sub SetCapForUnit(ByVal unr As Integer)
        Dim i, sf, tp, q, land, navy, rail As Integer
        For i = 0 To game.Data.UnitObj(unr).SFCount
            sf = game.Data.UnitObj(unr).SFList(i)
            tp = game.Data.SFObj(sf).Type
            q = game.Data.SFObj(sf).Qty
            If game.Data.SFTypeObj(tp).Theater = 0 Then land += game.Data.SFTypeObj(tp).Cap * q
            If game.Data.SFTypeObj(tp).Theater = 1 Then navy += game.Data.SFTypeObj(tp).Cap * q
            rail += game.Data.SFTypeObj(tp).RailCap * q
        Next
        If game.Data.RuleVar(509) = 1 Then rail = 0
        game.Data.UnitObj(unr).LandCap = land
        game.Data.UnitObj(unr).NavyCap = navy
        game.Data.UnitObj(unr).AirCap = rail
    End Sub

    ''' <summary>
    ''' Carry capacity of unit unr for theater: Qty times CarryCap of its troops of that theater.
    ''' </summary>
    Public Function GetCarryCapPts(ByVal unr As Integer, ByVal theater As Integer) As Integer
        Dim i, sf, tp, total As Integer
        If unr < 0 Then Return 0
        For i = 0 To game.Data.UnitObj(unr).SFCount
            sf = game.Data.UnitObj(unr).SFList(i)
            tp = game.Data.SFObj(sf).Type
            If game.Data.SFTypeObj(tp).Theater = theater Then total += game.Data.SFObj(sf).Qty * game.Data.SFTypeObj(tp).CarryCap
        Next
        Return total
    End Function

    ''' <summary>
    ''' Carry capacity left in unit unr for theater: GetCarryCapPts minus the weight of its
    ''' non-carrying troops of that theater; withpassengers also takes off the weight of the units
    ''' it carries. Negative when overloaded.
    ''' </summary>
    Public Function GetUnitCarryCap(ByVal unr As Integer, ByVal theater As Integer, ByVal withpassengers As Boolean) As Integer
        Dim i, sf, tp, total As Integer
        If unr < 0 Then Return 0
        total = GetCarryCapPts(unr, theater)
        For i = 0 To game.Data.UnitObj(unr).SFCount
            sf = game.Data.UnitObj(unr).SFList(i)
            tp = game.Data.SFObj(sf).Type
            If game.Data.SFTypeObj(tp).Theater = theater And game.Data.SFTypeObj(tp).CarryCap = 0 Then total -= game.Data.SFObj(sf).Qty * game.Data.SFTypeObj(tp).Weight
        Next
        If withpassengers Then
            For i = 0 To game.Data.UnitObj(unr).PassengerCounter
                total -= CInt(GetUnitWeight(game.Data.UnitObj(unr).PassengerList(i), False))
            Next
        End If
        Return total
    End Function

    ''' <summary>
    ''' Weight of unit unr: Qty times Weight of all its troops; withpassengers adds the units it
    ''' carries.
    ''' </summary>
    Public Function GetUnitWeight(ByVal unr As Integer, ByVal withpassengers As Boolean) As Single
        Dim i, sf As Integer
        Dim total As Single
        If unr < 0 Then Return 0
        For i = 0 To game.Data.UnitObj(unr).SFCount
            sf = game.Data.UnitObj(unr).SFList(i)
            total += game.Data.SFObj(sf).Qty * game.Data.SFTypeObj(game.Data.SFObj(sf).Type).Weight
        Next
        If withpassengers Then
            For i = 0 To game.Data.UnitObj(unr).PassengerCounter
                total += GetUnitWeight(game.Data.UnitObj(unr).PassengerList(i), True)
            Next
        End If
        Return total
    End Function

    ''' <summary>
    ''' People of the unit: that of its strongest subformation by power points; a unit without
    ''' troops (as NewUnit makes it) has its regime's people, -1 when it has no regime.
    ''' </summary>
    Public Function GetUnitPeople(ByVal unr As Integer) As Integer
        Dim i, sf, best, pow, ppl As Integer
        ppl = -1
        best = -1
        If unr < 0 Then Return -1
        For i = 0 To game.Data.UnitObj(unr).SFCount
            sf = game.Data.UnitObj(unr).SFList(i)
            pow = game.Data.SFObj(sf).Qty * game.Data.SFTypeObj(game.Data.SFObj(sf).Type).PowerPts
            If pow > best Then
                best = pow
                ppl = game.Data.SFObj(sf).People
            End If
        Next
        If ppl = -1 And game.Data.UnitObj(unr).Regime > -1 Then ppl = game.Data.RegimeObj(game.Data.UnitObj(unr).Regime).People
        Return ppl
    End Function

    ''' <summary>
    ''' Engineering points the subformation gains per turn at full AP: its type's EP per troop.
    ''' </summary>
    Public Function GetSfEPGrowth(ByVal sfnr As Integer) As Integer
        Return game.Data.SFObj(sfnr).Qty * game.Data.SFTypeObj(game.Data.SFObj(sfnr).Type).EP
    End Function

    ''' <summary>
    ''' Engineering points the unit gains per turn (sum of GetSfEPGrowth).
    ''' </summary>
    Public Function GetUnitEPGrowth(ByVal unr As Integer) As Integer
        Dim i, total As Integer
        For i = 0 To game.Data.UnitObj(unr).SFCount
            total += GetSfEPGrowth(game.Data.UnitObj(unr).SFList(i))
        Next
        Return total
    End Function

    ''' <summary>
    ''' Engineering points the unit has saved (sum of its subformations' EP).
    ''' </summary>
    Public Function GetUnitEP(ByVal unr As Integer) As Integer
        Dim i, total As Integer
        For i = 0 To game.Data.UnitObj(unr).SFCount
            total += game.Data.SFObj(game.Data.UnitObj(unr).SFList(i)).EP
        Next
        Return total
    End Function

    ''' <summary>
    ''' Interdiction losses on a transfer from (x1, y1, map1) to (x2, y2, map2): each troop of unit
    ''' unr (only subformation sfnr when it is above -1) is lost with percent chance. Returns the
    ''' number lost and records the loss in the history at the destination.
    ''' </summary>
    Public Function DoDestroyRandom(ByVal unr As Integer, ByVal sfnr As Integer, ByVal percent As Integer, ByVal x1 As Integer, ByVal y1 As Integer, ByVal map1 As Integer, ByVal x2 As Integer, ByVal y2 As Integer, ByVal map2 As Integer) As Integer
        Dim i, j, sf, lost, killed As Integer
        If unr < 0 Or percent < 1 Then Return 0
        For i = game.Data.UnitObj(unr).SFCount To 0 Step -1
            sf = game.Data.UnitObj(unr).SFList(i)
            If sfnr = -1 Or sf = sfnr Then
                killed = 0
                For j = 1 To game.Data.SFObj(sf).Qty
                    If DrawMod.RandyNumber.Next(0, 100) < percent Then killed += 1
                Next
                If killed > 0 Then
                    game.Data.SFObj(sf).Qty -= killed
                    lost += killed
                    If game.Data.SFObj(sf).Qty < 1 Then game.Data.RemoveSF(sf)
                End If
            End If
        Next
        If lost > 0 And x2 > -1 Then
            HistoryAddHex(x2, y2, map2, game.Data.UnitObj(unr).Regime, -1, -1, -1, Nothing, -1, Str(lost) & " troops lost to interdiction between (" & x1 & "," & y1 & ") and (" & x2 & "," & y2 & ").", -1)
        End If
        Return lost
    End Function

    ''' <summary>
    ''' Destroys transporters (troops with Cap in theater, RailCap for theater 2) of unit unr until
    ''' capacity pts worth is gone, picked at random. Returns the number of transporters lost and
    ''' records the loss in the history at the destination.
    ''' </summary>
    Public Function DoDestroyTransporters(ByVal unr As Integer, ByVal theater As Integer, ByVal pts As Integer, ByVal x1 As Integer, ByVal y1 As Integer, ByVal map1 As Integer, ByVal x2 As Integer, ByVal y2 As Integer, ByVal map2 As Integer) As Integer
        Dim cand() As Integer
        Dim i, n, sf, cap, pick, lost As Integer
        If unr < 0 Or pts < 1 Then Return 0
        Do While pts > 0
            ReDim cand(game.Data.UnitObj(unr).SFCount + 1)
            n = 0
            For i = 0 To game.Data.UnitObj(unr).SFCount
                sf = game.Data.UnitObj(unr).SFList(i)
                If TransportCap(game.Data.SFObj(sf).Type, theater) > 0 Then
                    cand(n) = sf
                    n += 1
                End If
            Next
            If n = 0 Then Exit Do
            pick = cand(DrawMod.RandyNumber.Next(0, n))
            cap = TransportCap(game.Data.SFObj(pick).Type, theater)
            game.Data.SFObj(pick).Qty -= 1
            lost += 1
            pts -= cap
            If game.Data.SFObj(pick).Qty < 1 Then game.Data.RemoveSF(pick)
        Loop
        If lost > 0 And x2 > -1 Then
            HistoryAddHex(x2, y2, map2, game.Data.UnitObj(unr).Regime, -1, -1, -1, Nothing, -1, Str(lost) & " transporters lost to interdiction between (" & x1 & "," & y1 & ") and (" & x2 & "," & y2 & ").", -1)
        End If
        Return lost
    End Function

    Private Function TransportCap(ByVal tp As Integer, ByVal theater As Integer) As Integer
        If theater = 2 Then Return game.Data.SFTypeObj(tp).RailCap
        If game.Data.SFTypeObj(tp).Theater = theater Then Return game.Data.SFTypeObj(tp).Cap
        Return 0
    End Function

    ''' <summary>
    ''' Deals pts structural damage at hex (x, y, map): with doloc to its location (floored at 0,
    ''' invincible types excepted), with dobridge to its bridges, which collapse when pts reach
    ''' the bridge structure of RuleVar(7), unless RuleVar(305) protects them.
    ''' </summary>
    Public Sub DoStrucPtsDammage(ByVal x As Integer, ByVal y As Integer, ByVal map As Integer, ByVal pts As Integer, ByVal doloc As Boolean, ByVal dobridge As Boolean)
        Dim loc, k As Integer
        loc = game.Data.MapObj(map).HexObj(x, y).Location
        If doloc And loc > -1 Then
            If game.Data.LocTypeObj(game.Data.LocObj(loc).Type).Invincible = False Then
                game.Data.LocObj(loc).StructuralPts -= pts
                If game.Data.LocObj(loc).StructuralPts < 0 Then game.Data.LocObj(loc).StructuralPts = 0
            End If
        End If
        If dobridge And game.Data.RuleVar(305) <> 1 And pts >= game.Data.RuleVar(7) Then
            For k = 0 To 5
                game.Data.MapObj(map).HexObj(x, y).Bridge(k) = False
            Next
        End If
    End Sub

    ''' <summary>
    ''' Victory points of regime regnr: the VP of every hex it owns on all maps.
    ''' </summary>
    Public Function GetRegimeVP(ByVal regnr As Integer) As Integer
        Dim m, x, y, total As Integer
        For m = 0 To game.Data.MapCounter
            For x = 0 To game.Data.MapObj(m).MapWidth
                For y = 0 To game.Data.MapObj(m).MapHeight
                    If game.Data.MapObj(m).HexObj(x, y).Regime = regnr Then total += game.Data.MapObj(m).HexObj(x, y).VP
                Next
            Next
        Next
        Return total
    End Function

    ''' <summary>
    ''' Index of the historical unit with this ID, or -1.
    ''' </summary>
    Public Function GetHistoricalUnitByID(ByVal id As Integer) As Integer
        Dim i As Integer
        For i = 0 To game.Data.HistoricalUnitCounter
            If game.Data.HistoricalUnitObj(i).ID = id Then Return i
        Next
        Return -1
    End Function

    ''' <summary>
    ''' First live unit (PreDef -1) linked to historical unit his, or -1.
    ''' </summary>
    Public Function GetUnitByHistorical(ByVal his As Integer) As Integer
        Dim i As Integer
        If his < 0 Then Return -1
        For i = 0 To game.Data.UnitCounter
            If game.Data.UnitObj(i).Historical = his And game.Data.UnitObj(i).PreDef = -1 Then Return i
        Next
        Return -1
    End Function

    ''' <summary>
    ''' Index of the string list with this ID, or -1.
    ''' </summary>
    Public Function GetStringListByID(ByVal id As Integer) As Integer
        Dim i As Integer
        For i = 0 To game.Data.StringListCounter
            If game.Data.StringListObj(i).ID = id Then Return i
        Next
        Return -1
    End Function

    ''' <summary>
    ''' English name of month 1-12.
    ''' </summary>
    Public Function GetMonth(ByVal month As Integer) As String
        Select Case month
            Case 1 : Return "January"
            Case 2 : Return "February"
            Case 3 : Return "March"
            Case 4 : Return "April"
            Case 5 : Return "May"
            Case 6 : Return "June"
            Case 7 : Return "July"
            Case 8 : Return "August"
            Case 9 : Return "September"
            Case 10 : Return "October"
            Case 11 : Return "November"
            Case 12 : Return "December"
        End Select
        Return ""
    End Function

    ''' <summary>
    ''' Roman numeral of nr (1 to 3999); "" for 0 or less.
    ''' </summary>
    Public Function GetRomanNumerical(ByVal nr As Integer) As String
        Dim vals() As Integer = {1000, 900, 500, 400, 100, 90, 50, 40, 10, 9, 5, 4, 1}
        Dim syms() As String = {"M", "CM", "D", "CD", "C", "XC", "L", "XL", "X", "IX", "V", "IV", "I"}
        Dim s As String = ""
        Dim i As Integer
        For i = 0 To 12
            Do While nr >= vals(i)
                s &= syms(i)
                nr -= vals(i)
            Loop
        Next
        Return s
    End Function

    ''' <summary>
    ''' Letter for nr: 1 gives "A", 26 "Z", 27 "AA"; "" for 0 or less.
    ''' </summary>
    Public Function GetAlphabetLetter(ByVal nr As Integer) As String
        Dim s As String = ""
        Do While nr > 0
            s = Chr(65 + (nr - 1) Mod 26) & s
            nr = (nr - 1) \ 26
        Loop
        Return s
    End Function

    ''' <summary>
    ''' Free space in megabytes on the drive root (such as "C:"); -1 when it cannot be read.
    ''' </summary>
    Public Function CheckDiskSpace(ByVal drive As String) As Integer
        Try
            Dim d As New System.IO.DriveInfo(drive)
            Return CInt(Math.Min(Integer.MaxValue, d.AvailableFreeSpace \ (1024L * 1024L)))
        Catch
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Appends message s to every regime's queue with the given pictures and sound.
    ''' </summary>
    Public Sub AddMessageForAll(ByVal s As String, ByVal backpic As Integer, ByVal frontpic As Integer, ByVal wav As String)
        Dim i, j As Integer
        For i = 0 To game.Data.RegimeCounter
            game.Data.RegimeObj(i).MessCounter += 1
            j = game.Data.RegimeObj(i).MessCounter
            ReDim Preserve game.Data.RegimeObj(i).MessString(j)
            ReDim Preserve game.Data.RegimeObj(i).MessBackPic(j)
            ReDim Preserve game.Data.RegimeObj(i).MessFrontPic(j)
            ReDim Preserve game.Data.RegimeObj(i).MessWav(j)
            game.Data.RegimeObj(i).MessString(j) = s
            game.Data.RegimeObj(i).MessBackPic(j) = backpic
            game.Data.RegimeObj(i).MessFrontPic(j) = frontpic
            game.Data.RegimeObj(i).MessWav(j) = wav
        Next
    End Sub

    ''' <summary>
    ''' Removes every copy of action card card from regime regnr's hand.
    ''' </summary>
    Public Sub RemoveAllActionCardofType(ByVal regnr As Integer, ByVal card As Integer)
        Dim i As Integer
        For i = game.Data.RegimeObj(regnr).ActionCardCounter To 0 Step -1
            If game.Data.RegimeObj(regnr).ActionCard(i) = card Then game.Data.RegimeObj(regnr).RemoveActionCard(i)
        Next
    End Sub

    ''' <summary>
    ''' Removes action card card from regime regnr's card history, so it counts as never played.
    ''' </summary>
    Public Sub RemoveHistoryActionCard(ByVal regnr As Integer, ByVal card As Integer)
        Dim i, j As Integer
        With game.Data.RegimeObj(regnr)
            For i = .ActionCardHistoryCounter To 0 Step -1
                If .ActionCardHistory(i) = card Then
                    For j = i To .ActionCardHistoryCounter - 1
                        .ActionCardHistory(j) = .ActionCardHistory(j + 1)
                        .ActionCardHistoryRound(j) = .ActionCardHistoryRound(j + 1)
                    Next
                    .ActionCardHistoryCounter -= 1
                    If .ActionCardHistoryCounter > -1 Then
                        ReDim Preserve .ActionCardHistory(.ActionCardHistoryCounter)
                        ReDim Preserve .ActionCardHistoryRound(.ActionCardHistoryCounter)
                    End If
                End If
            Next
        End With
    End Sub

    ''' <summary>
    ''' Records hex (x, y, map) as it is now in every regime's replay history, under step
    ''' Data.StepNr. regnr is the acting regime (-1: the hex owner). For a unit move (htype 2) unit
    ''' unr is shown on top and entchange is noted in the text. attackdir and attacktype mark a
    ''' battle, wonregime its winner. Regimes that cannot see the hex get owner -2 and no troops.
    ''' </summary>
    Public Sub HistoryAddHex(ByVal x As Integer, ByVal y As Integer, ByVal map As Integer, ByVal regnr As Integer, ByVal htype As Integer, ByVal entchange As Integer, ByVal unr As Integer, ByVal attackdir As Neighbours, ByVal attacktype As Integer, ByVal infostring As String, ByVal wonregime As Integer)
        Dim r, i, u, top, force, sft, best, pow As Integer
        Dim st As HistoryStepClass
        Dim hx As HexClass
        If x < 0 Or y < 0 Or map < 0 Then Exit Sub
        hx = game.Data.MapObj(map).HexObj(x, y)
        If regnr = -1 Then regnr = hx.Regime
        If htype = 2 And entchange <> 0 And Len(infostring) > 0 Then infostring = infostring & " (entrenchment " & Trim(Str(entchange)) & ")"

        ' The shown stack: the moving unit on top when given, else the first unit in the hex.
        top = -1
        If hx.UnitCounter > -1 Then top = hx.UnitList(0)
        If htype = 2 And unr > -1 Then
            For i = 0 To hx.UnitCounter
                If hx.UnitList(i) = unr Then top = unr
            Next
        End If
        force = -1
        sft = -1
        If top > -1 Then
            force = 0
            For i = 0 To hx.UnitCounter
                force += GetPower(hx.UnitList(i), regnr, False, False, True, -1, True, False)
            Next
            best = -1
            For i = 0 To game.Data.UnitObj(top).SFCount
                u = game.Data.UnitObj(top).SFList(i)
                pow = game.Data.SFObj(u).Qty * game.Data.SFTypeObj(game.Data.SFObj(u).Type).PowerPts
                If pow > best Then
                    best = pow
                    sft = game.Data.SFObj(u).Type
                End If
            Next
        End If

        For r = 0 To game.Data.RegimeCounter
            st = New HistoryStepClass
            st.StepNr = game.Data.StepNr
            st.Regime = regnr
            st.X = x
            st.Y = y
            st.Map = map
            st.InfoString = infostring
            st.AttackOtherType = attacktype
            If Not IsNothing(attackdir) Then
                For i = 0 To 5
                    st.AttackDirection(i) = attackdir.data(i)
                Next
            End If
            st.LossCounter = -1
            st.LossRegimeWin = wonregime
            If game.Data.FOWOn = False Or hx.Regime = r Or hx.SeeNow(r) > 0 Then
                st.Ownership = hx.Regime
                st.Force = force
                st.SFType = sft
                If top > -1 Then
                    st.His = game.Data.UnitObj(top).Historical
                    st.Depth = hx.UnitCounter + 1
                Else
                    st.His = -1
                    st.Depth = 0
                End If
            Else
                st.Ownership = -2
                st.Force = -1
                st.SFType = -1
                st.His = -1
                st.Depth = 0
            End If
            ' The counter grows last: the history screen reads up to it while the AI thread records.
            ReDim Preserve game.Data.RegimeObj(r).HistoryStep(game.Data.RegimeObj(r).HistoryStepCounter + 1)
            game.Data.RegimeObj(r).HistoryStep(game.Data.RegimeObj(r).HistoryStepCounter + 1) = st
            game.Data.RegimeObj(r).HistoryStepCounter += 1
        Next
    End Sub

    ''' <summary>
    ''' Loads the game file named in Data.LoadGame (set by a card or event), clears the request and
    ''' loads the new scenario's graphics.
    ''' </summary>
    Public Sub LoadGameNow()
        Dim fname As String = game.Data.LoadGame
        If Len(fname) = 0 Then Exit Sub
        game.Data = DataClass.deserialize(fname)
        game.Data.LoadGame = ""
        game.Data.LoadGraphics(Nothing)
        game.EditObj.UnitSelected = -1
        game.EditObj.MapSelected = 0
        game.NewAIObj.LastRegime = -1
    End Sub

    ''' <summary>
    ''' A unit of the location's regime on hex (x, y, map) with navy troops that can take tp
    ''' troops of people ppl and move type mt, or -1.
    ''' </summary>
    Public Function GetNavyUnitForProduction(ByVal x As Integer, ByVal y As Integer, ByVal map As Integer, ByVal tp As Integer, ByVal ppl As Integer, ByVal mt As Integer) As Integer
        Return FindProductionUnit(x, y, map, tp, ppl, mt, True)
    End Function

    ''' <summary>
    ''' A unit of the location's regime on hex (x, y, map) that can take tp troops of people ppl and
    ''' move type mt, or -1.
    ''' </summary>
    Public Function GetAnyUnitForProduction(ByVal x As Integer, ByVal y As Integer, ByVal map As Integer, ByVal tp As Integer, ByVal ppl As Integer, ByVal mt As Integer) As Integer
        Return FindProductionUnit(x, y, map, tp, ppl, mt, False)
    End Function

    Private Function FindProductionUnit(ByVal x As Integer, ByVal y As Integer, ByVal map As Integer, ByVal tp As Integer, ByVal ppl As Integer, ByVal mt As Integer, ByVal navy As Boolean) As Integer
        Dim i, u As Integer
        Dim hx As HexClass = game.Data.MapObj(map).HexObj(x, y)
        For i = 0 To hx.UnitCounter
            u = hx.UnitList(i)
            If game.Data.UnitObj(u).Regime = hx.Regime And game.Data.UnitObj(u).PreDef = -1 Then
                If (Not navy Or HasUnitNavySF(u)) AndAlso CanAddTroops(u, tp, ppl, mt) Then Return u
            End If
        Next
        Return -1
    End Function

    ''' <summary>
    ''' Reseeds the random generator from unit unr and value v, so the fuzzed figures shown for an
    ''' enemy unit stay the same from one redraw to the next within a round.
    ''' </summary>
    Public Sub RandomizeForUnit(ByVal unr As Integer, ByVal v As Integer)
        VBMath.Rnd(-1)
        VBMath.Randomize(unr * 7919 + v * 31 + game.Data.Round * 104729)
    End Sub

    ''' <summary>
    ''' Weight of the unit's land and air troops (navy excluded); withpassengers adds that of the
    ''' units it carries.
    ''' </summary>
    Public Function GetUnitNonSeaWeight(ByVal unr As Integer, ByVal withpassengers As Boolean) As Integer
        Dim i, sf, total As Integer
        If unr < 0 Then Return 0
        For i = 0 To game.Data.UnitObj(unr).SFCount
            sf = game.Data.UnitObj(unr).SFList(i)
            If game.Data.SFTypeObj(game.Data.SFObj(sf).Type).Theater <> 1 Then total += game.Data.SFObj(sf).Qty * game.Data.SFTypeObj(game.Data.SFObj(sf).Type).Weight
        Next
        If withpassengers Then
            For i = 0 To game.Data.UnitObj(unr).PassengerCounter
                total += GetUnitNonSeaWeight(game.Data.UnitObj(unr).PassengerList(i), True)
            Next
        End If
        Return total
    End Function

    ''' <summary>
    ''' Weight of the unit's navy troops that its navy carry capacity does not cover.
    ''' </summary>
    Public Function GetUnitExcessWeight(ByVal unr As Integer) As Integer
        Return Math.Max(0, -GetUnitCarryCap(unr, 1, False))
    End Function

    ''' <summary>
    ''' Number of distinct step numbers in regime regnr's replay history.
    ''' </summary>
    Public Function GetRegimeHistoryTotSteps(ByVal regnr As Integer) As Integer
        Dim i, last, n As Integer
        last = -1
        For i = 0 To game.Data.RegimeObj(regnr).HistoryStepCounter
            If game.Data.RegimeObj(regnr).HistoryStep(i).StepNr <> last Then
                n += 1
                last = game.Data.RegimeObj(regnr).HistoryStep(i).StepNr
            End If
        Next
        Return n
    End Function

    ''' <summary>
    ''' Number of regimes played by humans (AI off).
    ''' </summary>
    Public Function GetHumanPlayers() As Integer
        Dim i, n As Integer
        For i = 0 To game.Data.RegimeCounter
            If game.Data.RegimeObj(i).AI = False Then n += 1
        Next
        Return n
    End Function

End Class
