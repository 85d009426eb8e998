Option Strict Off
Option Explicit On

Imports VB = Microsoft.VisualBasic
Imports System.Drawing
Partial Public Class ProcessingClass

    ''' <summary>
    ''' Builds a new historical template from template his. It then either places new units for the
    ''' template's filled subpart slots at x, y on map, or, when OverWriteUnr is given, moves an
    ''' existing formation onto the template. A subpart limits the work to one slot and uses the
    ''' existing template as it stands. freePPnoUnit skips both the point charge and every unit
    ''' change, so only the template creation remains.
    ''' </summary>
    Public Sub AddNewUnitBasedOnHistorical(ByVal x As Integer, ByVal y As Integer, ByVal map As Integer, ByVal reg As Integer, ByVal his As Integer, Optional ByVal subpart As Integer = -1, Optional ByVal OverWriteUnr As Integer = -1, Optional ByVal freePPnoUnit As Boolean = False)
        Dim newunr As Integer
        Dim c As Integer
        Dim counter As Integer
        Dim count As Integer
        Dim empty As String
        Dim numberstr As String
        Dim i As Integer
        Dim j As Integer
        Dim ownsimplelist As SimpleList
        Dim replaced As SimpleList
        Dim sublist As SimpleList
        Dim newpreset As Integer
        Dim preset As Integer
        Dim subpreset As Integer
        Dim result4 As Integer

        ' Points are charged only when an existing unit is overwritten. A whole formation costs
        ' the template's full PP. A single subpart costs the master model's PP split evenly over
        ' the slots that his fills: PP 300 over three filled slots charges CInt(300 / 3) = 100,
        ' and 250 over three charges CInt(83.33) = 83.
        If OverWriteUnr <> -1 Then
            If subpart = -1 Then

                '7.3 added pp avoid switch
                If freePPnoUnit = False Then
                    game.Data.RegimeObj(game.Data.Turn).ResPts = game.Data.RegimeObj(game.Data.Turn).ResPts - game.Data.HistoricalUnitObj(his).PP
                End If

                'add free pps and change unit size
            Else
                ' With a subpart given, no new template is made. Template his is the target, and
                ' the price comes from its ModelMaster.
                newunr = his

                counter = 0
                'count subparts
                For c = 0 To 9
                    If game.Data.HistoricalUnitObj(his).SubParts(c) > -1 Then counter = counter + 1
                Next

                '7.3 added pp avoid switch
                If freePPnoUnit = False Then
                    game.Data.RegimeObj(game.Data.Turn).ResPts = game.Data.RegimeObj(game.Data.Turn).ResPts - CInt(game.Data.HistoricalUnitObj(game.Data.HistoricalUnitObj(his).ModelMaster).PP / counter)
                End If
            End If
        End If

        If subpart > -1 Then newunr = his

        ' A full formation gets its own template copy. It is numbered by bumping the source's
        ' NameCounter, unless that counter is negative, in which case it stays as it is.
        If subpart = -1 Then
            If game.Data.HistoricalUnitObj(his).NameCounter > -1 Then
                game.Data.HistoricalUnitObj(his).NameCounter = game.Data.HistoricalUnitObj(his).NameCounter + 1
            End If

            c = 0
            game.Data.AddHistoricalUnit()
            ' AddHistoricalUnit appends an entry, so the new template is the last index,
            ' HistoricalUnitCounter.
            newunr = game.Data.HistoricalUnitCounter
            game.Data.HistoricalUnitObj(newunr).Counter = game.Data.HistoricalUnitObj(his).Counter

            empty = Trim(Str(game.Data.HistoricalUnitObj(his).NameCounter))
            ' Picks the ordinal suffix. Adding 10 and 100 keeps Mod non-negative for counters down
            ' to -10, and the Mod 100 tests send 11, 12 and 13 to th. So 1 gives 1st, 22 gives
            ' 22nd, 13 gives 13th and 112 gives 112th.
            If (game.Data.HistoricalUnitObj(his).NameCounter + 10) Mod 10 = 1 And (game.Data.HistoricalUnitObj(his).NameCounter + 100) Mod 100 <> 11 Then
                empty = empty + "st"
            ElseIf (game.Data.HistoricalUnitObj(his).NameCounter + 10) Mod 10 = 2 And (game.Data.HistoricalUnitObj(his).NameCounter + 100) Mod 100 <> 12 Then
                empty = empty + "nd"
            ElseIf (game.Data.HistoricalUnitObj(his).NameCounter + 10) Mod 10 = 3 And (game.Data.HistoricalUnitObj(his).NameCounter + 100) Mod 100 <> 13 Then
                empty = empty + "rd"
            Else
                empty = empty + "th"
            End If
            numberstr = Trim(Str(game.Data.HistoricalUnitObj(his).NameCounter))
            ' Type 5 replaces both the ordinal and the counter label with a Roman numeral, and
            ' types 6 and 7 append A or AG to the plain number. After that, a non-empty template
            ' CounterString overrides the counter label for every type.
            If game.Data.HistoricalUnitObj(his).Type = 5 Then
                numberstr = game.HandyFunctionsObj.GetRomanNumerical(game.Data.HistoricalUnitObj(his).NameCounter)
                empty = numberstr
            ElseIf game.Data.HistoricalUnitObj(his).Type = 6 Then
                numberstr = Trim(Str(game.Data.HistoricalUnitObj(his).NameCounter)) & "A"
            ElseIf game.Data.HistoricalUnitObj(his).Type = 7 Then
                numberstr = Trim(Str(game.Data.HistoricalUnitObj(his).NameCounter)) & "AG"
            End If
            If Len(game.Data.HistoricalUnitObj(his).CounterString) > 0 Then
                numberstr = game.Data.HistoricalUnitObj(his).CounterString
            End If

            ' The name is the ordinal plus the template name: counter 3 and name Rifle Division
            ' give 3rd Rifle Division.
            empty = empty & " " & game.Data.HistoricalUnitObj(his).Name
            game.Data.HistoricalUnitObj(newunr).Name = empty
            game.Data.HistoricalUnitObj(newunr).CounterString = numberstr
            game.Data.HistoricalUnitObj(newunr).Counter = game.Data.HistoricalUnitObj(his).Counter
            game.Data.HistoricalUnitObj(newunr).Green = game.Data.HistoricalUnitObj(his).Green
            game.Data.HistoricalUnitObj(newunr).Red = game.Data.HistoricalUnitObj(his).Red
            game.Data.HistoricalUnitObj(newunr).Blue = game.Data.HistoricalUnitObj(his).Blue
            game.Data.HistoricalUnitObj(newunr).Type = game.Data.HistoricalUnitObj(his).Type
            game.Data.HistoricalUnitObj(newunr).NoSplit = game.Data.HistoricalUnitObj(his).NoSplit

            ' TempRegime holds the owner that the unit-setting steps below copy to each unit.
            ' ModelMaster links the copy back to its source, which is the link that subpart
            ' charging reads.
            game.Data.HistoricalUnitObj(newunr).TempRegime = reg
            game.Data.HistoricalUnitObj(newunr).ModelMaster = his
            ' When RuleVar(343) is positive, templates of type 5 and above get an officer
            ' recruited for regime reg and are taken out of the pool.
            If game.Data.RuleVar(343) > 0 And (game.Data.HistoricalUnitObj(newunr).Type >= 5) Then
                game.ProcessingObj.RecruitOfficer(reg, False, newunr, -1)
                game.Data.HistoricalUnitObj(newunr).Pool = False
            End If
        End If

        ' This condition holds only when subpart is -1, so slot models and designations are copied
        ' only into a freshly made template. With a subpart given, nothing is copied here.
        For c = 0 To 9
            If subpart = -1 Or (subpart = c And subpart = -1) Then
                game.Data.HistoricalUnitObj(newunr).SubParts(c) = game.Data.HistoricalUnitObj(his).SubParts(c)
                game.Data.HistoricalUnitObj(newunr).Designation(c) = game.Data.HistoricalUnitObj(his).Designation(c)
            End If
        Next

        ' ownsimplelist gathers the units being moved to the new template. replaced records which
        ' template slots are already taken, so that no two units end up in the same slot.
        ownsimplelist = New SimpleList
        replaced = New SimpleList

        '7.3 transference
        If OverWriteUnr > -1 Then
            ' A unit without a template is moved alone, with count 1.
            If game.Data.UnitObj(OverWriteUnr).Historical = -1 Then
                empty = "Unit is currently a to be disbanded formation."
                ownsimplelist.Add(OverWriteUnr, 0, 0, 0, 0, 0, 0, True)
                count = 1
            ElseIf game.Data.HistoricalUnitObj(game.Data.UnitObj(OverWriteUnr).Historical).ModelMaster = -1 Then
                empty = "Unit is currently an ad hoc formation."
                empty = empty & " Current unit consists of " & Str(count) & " subunits."
                For i = 0 To game.Data.UnitCounter
                    If game.Data.UnitObj(i).PreDef = -1 And game.Data.UnitObj(i).Historical = game.Data.UnitObj(OverWriteUnr).Historical Then
                        count = count + 1
                        ownsimplelist.Add(i, 0, 0, 0, 0, 0, 0, True)
                    End If
                Next


            Else
                empty = "Current Model is " & game.Data.HistoricalUnitObj(game.Data.HistoricalUnitObj(game.Data.UnitObj(OverWriteUnr).Historical).ModelMaster).Name
                For i = 0 To game.Data.UnitCounter
                    If game.Data.UnitObj(i).PreDef = -1 And game.Data.UnitObj(i).Historical = game.Data.UnitObj(OverWriteUnr).Historical Then
                        count = count + 1
                        ownsimplelist.Add(i, 0, 0, 0, 0, 0, 0, True)
                    End If
                Next

                empty = empty & " Current unit consists of " & Str(count) & " subunits."
            End If

        End If


        ' With freePPnoUnit set, nothing below runs, so no unit is created or changed.
        If freePPnoUnit = False Then


            ' Overwriting a whole formation maps each collected unit onto a free slot of the new
            ' template. The list is walked from its last index down to 0 while matched units are
            ' removed from it.
            If subpart = -1 And OverWriteUnr > -1 Then
                For i = ownsimplelist.Counter To 0 Step -1
                    newpreset = ownsimplelist.Id(i)
                    preset = game.Data.UnitObj(newpreset).Historical
                    subpreset = game.Data.UnitObj(newpreset).HistoricalSubPart

                    ' j flags a match. Three passes are tried in turn, and each accepts only a
                    ' slot that is filled in the new template and not yet in replaced.
                    j = 0
                    ' First pass: a slot whose model (SubParts value) equals the model of the
                    ' unit's old slot. A unit with no template or no subpart (-1) skips the first
                    ' two passes.
                    For result4 = 0 To 9
                        If preset > -1 And subpreset > -1 Then
                            If replaced.FindNr(result4, -1, -1, -1, -1, -1) = -1 Then
                                If game.Data.HistoricalUnitObj(newunr).SubParts(result4) > -1 Then
                                    If game.Data.HistoricalUnitObj(preset).SubParts(subpreset) = game.Data.HistoricalUnitObj(newunr).SubParts(result4) Then
                                        game.Data.UnitObj(newpreset).HistoricalSubPart = result4
                                        replaced.Add(result4, 0, 0, 0, 0, 0, 0, True)
                                        game.Data.UnitObj(newpreset).Historical = newunr
                                        ownsimplelist.Remove(newpreset)
                                        j = 1
                                        Exit For
                                    End If
                                End If
                            End If
                        End If

                    Next result4

                    ' Second pass: fall back to a slot with the same Designation as the old slot.
                    If j = 0 Then
                        For result4 = 0 To 9
                            If preset > -1 And subpreset > -1 Then
                                If replaced.FindNr(result4, -1, -1, -1, -1, -1) = -1 Then
                                    If game.Data.HistoricalUnitObj(newunr).Designation(result4) > -1 Then
                                        If game.Data.HistoricalUnitObj(preset).Designation(subpreset) = game.Data.HistoricalUnitObj(newunr).Designation(result4) Then
                                            game.Data.UnitObj(newpreset).HistoricalSubPart = result4
                                            replaced.Add(result4, 0, 0, 0, 0, 0, 0, True)
                                            game.Data.UnitObj(newpreset).Historical = newunr
                                            ownsimplelist.Remove(newpreset)
                                            j = 1
                                            Exit For

                                        End If
                                    End If
                                End If
                            End If
                        Next result4
                    End If

                    ' Last pass scores every free filled slot by PowerPointsDifferent between the
                    ' unit and that slot's predefined unit, sorts the scores and takes the first
                    ' entry. If no free slot remains, j stays 0 and the unit keeps its old
                    ' template and subpart.
                    If j = 0 Then
                        sublist = New SimpleList
                        For result4 = 0 To 9
                            If replaced.FindNr(result4, -1, -1, -1, -1, -1) = -1 Then
                                If game.Data.HistoricalUnitObj(newunr).SubParts(result4) > -1 Then
                                    sublist.Add(result4, game.HandyFunctionsObj.PowerPointsDifferent(newpreset, game.HandyFunctionsObj.GetPreDef(game.Data.HistoricalUnitObj(newunr).SubParts(result4))), 0, 0, 0, 0, 0, True)


                                End If
                            End If
                        Next result4
                        sublist.Sort()
                        If sublist.Counter > -1 Then
                            result4 = sublist.Id(0)
                            game.Data.UnitObj(newpreset).HistoricalSubPart = result4
                            replaced.Add(result4, 0, 0, 0, 0, 0, 0, True)
                            game.Data.UnitObj(newpreset).Historical = newunr
                            ownsimplelist.Remove(newpreset)
                            j = 1
                        End If

                    End If

                    ' result4 still holds the chosen slot here, because each pass leaves its loop
                    ' on a match. IsHQ therefore comes from that slot's predefined unit, and the
                    ' unit also takes the new name and the owner stored in TempRegime.
                    If j = 1 Then
                        'now copy all the unique settings
                        game.Data.UnitObj(newpreset).Name = game.Data.HistoricalUnitObj(newunr).Name
                        game.Data.UnitObj(newpreset).IsHQ = game.Data.UnitObj(game.HandyFunctionsObj.GetPreDef(game.Data.HistoricalUnitObj(newunr).SubParts(result4))).IsHQ
                        game.Data.UnitObj(newpreset).Regime = game.Data.HistoricalUnitObj(newunr).TempRegime
                    End If

                Next i


            Else


                'part 3 - model creation
                For c = 0 To 9
                    ' One unit is made per filled slot, or only for slot subpart. Without
                    ' OverWriteUnr a unit is appended at x, y on map and becomes the last index.
                    ' With it, that existing unit is reused and rebuilt as the slot.
                    If subpart = -1 Or subpart = c Then
                        If game.Data.HistoricalUnitObj(newunr).SubParts(c) > -1 Then
                            If OverWriteUnr = -1 Then
                                game.Data.AddUnit(x, y, map)
                                newpreset = game.Data.UnitCounter
                            Else
                                newpreset = OverWriteUnr
                            End If
                            game.Data.UnitObj(newpreset).Name = game.Data.HistoricalUnitObj(newunr).Name
                            game.Data.UnitObj(newpreset).Historical = newunr
                            game.Data.UnitObj(newpreset).IsHQ = game.Data.UnitObj(game.HandyFunctionsObj.GetPreDef(game.Data.HistoricalUnitObj(newunr).SubParts(c))).IsHQ
                            game.Data.UnitObj(newpreset).Regime = game.Data.HistoricalUnitObj(newunr).TempRegime
                            game.Data.UnitObj(newpreset).HistoricalSubPart = c
                            ' Only brand-new units start without an HQ; an overwritten unit keeps
                            ' its HQ.
                            If OverWriteUnr = -1 Then
                                game.Data.UnitObj(newpreset).HQ = -1
                            End If
                            ' A single added subpart joins the HQ of the first earlier unit on the
                            ' same template that has one. The search stops before UnitCounter,
                            ' which leaves out the unit just appended. If no such unit has an HQ,
                            ' the unit keeps -1, or its old HQ when it was overwritten.
                            If subpart > -1 Then
                                For i = 0 To game.Data.UnitCounter - 1
                                    If game.Data.UnitObj(i).Historical = newunr And game.Data.UnitObj(i).HQ > -1 Then
                                        game.Data.UnitObj(newpreset).HQ = game.Data.UnitObj(i).HQ
                                        Exit For
                                    End If
                                Next
                            End If
                        End If
                    End If
                Next
            End If
        End If


    End Sub
    ''' <summary>
    ''' Extends regime regnr by one ring of hexes: every neutral land hex next to one it owns is
    ''' taken and logged in history. Targets are first marked in a matrix per map and only then
    ''' assigned, so hexes gained in this call do not spread further in the same call. A lone owned
    ''' hex surrounded by neutral land on the map grows to seven hexes, not to the whole area.
    ''' </summary>
    Public Sub AutoConquerNeutral(ByVal regnr As Integer)
        Dim x As Integer
        Dim y As Integer
        Dim bw() As MapMatrix2
        Dim m As Integer
        Dim j As Integer
        Dim c As Coordinate
        ReDim bw(game.Data.MapCounter)

        For m = 0 To game.Data.MapCounter
            bw(m) = New MapMatrix2(game.Data.MapObj(m).MapWidth, game.Data.MapObj(m).MapHeight)
        Next
        ' StepNr is advanced once per call, before any hex changes.
        game.Data.StepNr = game.Data.StepNr + 1

        'run through the map
        For m = 0 To game.Data.MapCounter
            For x = 0 To game.Data.MapObj(m).MapWidth
                For y = 0 To game.Data.MapObj(m).MapHeight

                    '7.3 addon - conquest based on regime func
                    If game.Data.MapObj(m).HexObj(x, y).Regime = regnr Then

                        'if it has a regime controlling the hex then check neighbours
                        For j = 1 To 6
                            c = game.HandyFunctionsObj.HexNeighbourSameMap(x, y, m, j)
                            If c.onmap = True Then
                                ' A neighbour qualifies only if no regime holds it (Regime -1) and
                                ' its landscape is not sea. Hexes held by another regime are never
                                ' taken here.
                                If game.Data.MapObj(m).HexObj(c.x, c.y).Regime = -1 _
                                AndAlso game.Data.LandscapeTypeObj(game.Data.MapObj(m).HexObj(c.x, c.y).LandscapeType).IsSea = False Then
                                    'now set flag to conquest new hex
                                    bw(m).Value(c.x, c.y) = 1
                                End If
                            End If
                        Next
                    End If

                Next y
            Next x
        Next m

        'now do the conquest 
        For m = 0 To game.Data.MapCounter
            For x = 0 To game.Data.MapObj(m).MapWidth
                For y = 0 To game.Data.MapObj(m).MapHeight
                    ' Marked hexes change owner and get a history entry for regnr. A hex marked
                    ' from several owned neighbours is still taken only once.
                    If bw(m).Value(x, y) = 1 Then
                        game.Data.MapObj(m).HexObj(x, y).Regime = regnr
                        'history addon
                        game.HandyFunctionsObj.HistoryAddHex(x, y, m, regnr, -1, -1, -1, Nothing, -1, "", -1)
                    End If
                Next y
            Next x
        Next m


    End Sub

    ''' <summary>
    ''' Records up to three regime slot values as this round's extra statistics. Each of
    ''' RuleVar(650), RuleVar(651) and RuleVar(652) names a RegimeSlot index, and a value of 0 or
    ''' less leaves that statistic unwritten. For example, RuleVar(651) = 12 stores RegimeSlot(12)
    ''' into ExtraStat(1, Round).
    ''' </summary>
    Public Sub SetExtraStat(ByVal regnr As Integer)
        If game.Data.RuleVar(650) > 0 Then
            game.Data.RegimeObj(regnr).ExtraStat(0, game.Data.Round) = game.Data.RegimeObj(regnr).RegimeSlot(game.Data.RuleVar(650))
        End If
        If game.Data.RuleVar(651) > 0 Then
            game.Data.RegimeObj(regnr).ExtraStat(1, game.Data.Round) = game.Data.RegimeObj(regnr).RegimeSlot(game.Data.RuleVar(651))
        End If
        If game.Data.RuleVar(652) > 0 Then
            game.Data.RegimeObj(regnr).ExtraStat(2, game.Data.Round) = game.Data.RegimeObj(regnr).RegimeSlot(game.Data.RuleVar(652))
        End If
    End Sub


    ''' <summary>
    ''' Rebuilds regime regnr's visibility from scratch in four sweeps. It resets every hex, lets
    ''' SetHexReconAndZOC work on each hex, guarantees a minimum recon on and around the regime's
    ''' own hexes, and finally reveals and remembers every hex that has recon. The reset must come
    ''' first, because the minimum-recon sweep only ever raises values.
    ''' </summary>
    Public Sub SetInitialReconAndZOC(ByVal regnr As Integer)
        Dim m As Integer
        Dim x As Integer
        Dim y As Integer
        Dim i As Integer
        Dim j As Integer
        Dim newhex As Coordinate

        For m = 0 To game.Data.MapCounter
            ' CanSee is cleared for each map and set again below only on maps where the regime
            ' remembers a hex or gets recon on one.
            game.Data.MapObj(m).CanSee = False
            For x = 0 To game.Data.MapObj(m).MapWidth
                For y = 0 To game.Data.MapObj(m).MapHeight
                    ' With shroud off every hex starts visible; with it on, nothing is visible
                    ' until recon reaches it. MaxRecon is not indexed by regime, so each call
                    ' rewrites it for all sides.
                    If game.Data.ShrowdOn = True Then
                        game.Data.MapObj(m).HexObj(x, y).SeeNow(regnr) = 0
                    Else
                        game.Data.MapObj(m).HexObj(x, y).SeeNow(regnr) = 1
                    End If
                    game.Data.MapObj(m).HexObj(x, y).ReconPts(regnr) = 0
                    game.Data.MapObj(m).HexObj(x, y).ZOCPts(regnr) = 0
                    game.Data.MapObj(m).HexObj(x, y).MaxRecon = 0
                Next y
            Next x
        Next m


        For m = 0 To game.Data.MapCounter
            For x = 0 To game.Data.MapObj(m).MapWidth
                For y = 0 To game.Data.MapObj(m).MapHeight
                    ' SetHexReconAndZOC runs for every hex after the reset, so it starts from
                    ' zeroed recon and ZOC values.
                    game.HandyFunctionsObj.SetHexReconAndZOC(x, y, m, regnr)
                Next y
            Next x
        Next m

        For m = 0 To game.Data.MapCounter
            For x = 0 To game.Data.MapObj(m).MapWidth
                For y = 0 To game.Data.MapObj(m).MapHeight
                    i = 0
                    ' A remembered landscape (LastLT above -1) marks the map as one the regime can
                    ' see, even without current recon.
                    If game.Data.MapObj(m).HexObj(x, y).LastLT(regnr) > -1 Then
                        game.Data.MapObj(m).CanSee = True
                    End If
                    If game.Data.MapObj(m).HexObj(x, y).Regime = regnr Then
                        i = 1
                    End If

                    '7.3 friendly regimes see
                    If game.Data.MapObj(m).HexObj(x, y).Regime > -1 Then
                        ' Hexes of a regime whose RegimeRel with regnr is 2 count as own hexes,
                        ' but only when RuleVar(328) is 1.
                        If game.Data.RegimeObj(regnr).RegimeRel(game.Data.MapObj(m).HexObj(x, y).Regime) = 2 And game.Data.RuleVar(328) = 1 Then
                            i = 1
                        End If
                    End If

                    If i = 1 Then
                        ' Own hexes and their six on-map neighbours are raised to at least
                        ' RuleVar(8) recon, and higher values stay. With RuleVar(8) = 1, a hex at
                        ' 0 becomes 1 and one at 3 stays 3.
                        If game.Data.RuleVar(8) > game.Data.MapObj(m).HexObj(x, y).ReconPts(regnr) Then
                            game.Data.MapObj(m).HexObj(x, y).ReconPts(regnr) = game.Data.RuleVar(8)
                            game.Data.MapObj(m).CanSee = True
                        End If
                        For j = 1 To 6
                            newhex = game.HandyFunctionsObj.HexNeighbourSameMap(x, y, m, j)
                            If newhex.onmap = True Then
                                If game.Data.RuleVar(8) > game.Data.MapObj(m).HexObj(newhex.x, newhex.y).ReconPts(regnr) Then
                                    game.Data.MapObj(m).HexObj(newhex.x, newhex.y).ReconPts(regnr) = game.Data.RuleVar(8)
                                    game.Data.MapObj(m).CanSee = True

                                End If
                            End If


                        Next j

                    End If
                Next y
            Next x
        Next m

        For m = 0 To game.Data.MapCounter
            For x = 0 To game.Data.MapObj(m).MapWidth
                For y = 0 To game.Data.MapObj(m).MapHeight
                    ' Any hex with recon of 1 or more is visible now, and its landscape, sprite
                    ' and owner are stored as what regnr last saw. Hexes without recon keep their
                    ' older memory, and MaxRecon takes this regime's recon on every hex.
                    If game.Data.MapObj(m).HexObj(x, y).ReconPts(regnr) >= 1 Then
                        game.Data.MapObj(m).HexObj(x, y).SeeNow(regnr) = 1
                        game.Data.MapObj(m).HexObj(x, y).LastLT(regnr) = game.Data.MapObj(m).HexObj(x, y).LandscapeType
                        game.Data.MapObj(m).HexObj(x, y).LastSpr(regnr) = game.Data.MapObj(m).HexObj(x, y).SpriteNr
                        game.Data.MapObj(m).HexObj(x, y).LastReg(regnr) = game.Data.MapObj(m).HexObj(x, y).Regime
                    End If
                    game.Data.MapObj(m).HexObj(x, y).MaxRecon = game.Data.MapObj(m).HexObj(x, y).ReconPts(regnr)
                Next y
            Next x
        Next m


    End Sub
    ''' <summary>
    ''' Calls DoZOCConquest for regnr on every hex of every map. The full sweep runs four times, so
    ''' each hex's outcome is re-evaluated after the changes of the sweep before, up to four rounds.
    ''' </summary>
    Public Sub IntialZOCConquestCheck(ByVal regnr As Integer)

        'game logic
        Dim m As Integer
        Dim x As Integer
        Dim y As Integer
        Dim i As Integer
        'check four times
        For i = 0 To 3
            'run through the map
            For m = 0 To game.Data.MapCounter
                For x = 0 To game.Data.MapObj(m).MapWidth
                    For y = 0 To game.Data.MapObj(m).MapHeight
                        game.HandyFunctionsObj.DoZOCConquest(x, y, m, regnr)
                    Next y
                Next x
            Next m
        Next i
    End Sub

    ''' <summary>
    ''' Adds entrenchment to every land subformation of regnr's placed, non-predefined units. It
    ''' then clamps the value between the terrain's defence bonus and its maximum for the
    ''' subformation's unit group. With onlyauto the added power is 0, so only the clamp applies,
    ''' which lifts weak entrenchment to the terrain floor.
    ''' </summary>
    Public Sub DoEntrench(ByVal regnr As Integer, Optional ByVal onlyauto As Boolean = False)

        Dim i As Integer
        Dim result2 As Integer
        Dim lt As Integer
        Dim Entrpower As Integer
        Dim unr As Integer
        Dim sfnr As Integer
        Dim result42 As Integer
        Dim result43 As Integer
        Dim loc As Integer
        Dim checkd As Integer

        'entrenchment 
        If game.Data.UnitCounter >= 0 Then
            For unr = 0 To game.Data.UnitCounter
                ' Only units on the map (X above -1), with PreDef -1 or lower and at least one
                ' subformation are processed.
                If game.Data.UnitObj(unr).Regime = regnr And game.Data.UnitObj(unr).X > -1 And game.Data.UnitObj(unr).PreDef <= -1 And game.Data.UnitObj(unr).SFCount > -1 Then
                    For result2 = 0 To game.Data.UnitObj(unr).SFCount
                        sfnr = game.Data.UnitObj(unr).SFList(result2)
                        'different unit types has different entrenchment
                        i = game.Data.SFObj(sfnr).Ap
                        result42 = game.Data.SFObj(sfnr).Type
                        result43 = game.Data.SFTypeObj(result42).UnitGroup
                        'check theatre
                        If game.Data.SFTypeObj(result42).Theater = 0 Then
                            'add entrechment vs current sf type
                            lt = game.Data.MapObj(game.Data.UnitObj(unr).Map).HexObj(game.Data.UnitObj(unr).X, game.Data.UnitObj(unr).Y).LandscapeType
                            loc = game.Data.MapObj(game.Data.UnitObj(unr).Map).HexObj(game.Data.UnitObj(unr).X, game.Data.UnitObj(unr).Y).Location
                            ' Only theatre 0 types on non-sea hexes are touched; all others keep
                            ' their entrenchment unchanged.
                            If game.Data.LandscapeTypeObj(lt).IsSea = False Then
                                ' EntrenchPower is truncated with Int before it is added.
                                Entrpower = Int(game.Data.SFTypeObj(result42).EntrenchPower)
                                If onlyauto = True Then Entrpower = 0
                                game.Data.SFObj(sfnr).CurrentEntrench = game.Data.SFObj(sfnr).CurrentEntrench + Entrpower

                                ' Floor and ceiling both add the bonus of the location's picture
                                ' landscape when the hex has a location whose type has one. The
                                ' ceiling is applied after the floor, so a maximum below the bonus
                                ' wins, and 9999 caps the result. With current 20, power 10, bonus
                                ' 15 and maximum 50 the result is 30; with maximum 25 it is 25.
                                checkd = game.Data.LandscapeTypeObj(lt).DefBonus(result43)
                                If loc > -1 Then
                                    If game.Data.LocTypeObj(game.Data.LocObj(loc).Type).PictureLT > -1 Then
                                        checkd = checkd + game.Data.LandscapeTypeObj(game.Data.LocTypeObj(game.Data.LocObj(loc).Type).PictureLT).DefBonus(result43)
                                    End If
                                End If
                                If checkd > game.Data.SFObj(sfnr).CurrentEntrench Then game.Data.SFObj(sfnr).CurrentEntrench = checkd
                                checkd = game.Data.LandscapeTypeObj(lt).DefBonusMax(result43)
                                If loc > -1 Then
                                    If game.Data.LocTypeObj(game.Data.LocObj(loc).Type).PictureLT > -1 Then
                                        checkd = checkd + game.Data.LandscapeTypeObj(game.Data.LocTypeObj(game.Data.LocObj(loc).Type).PictureLT).DefBonusMax(result43)
                                    End If
                                End If
                                If checkd < game.Data.SFObj(sfnr).CurrentEntrench Then game.Data.SFObj(sfnr).CurrentEntrench = checkd
                                If game.Data.SFObj(sfnr).CurrentEntrench > 9999 Then game.Data.SFObj(sfnr).CurrentEntrench = 9999
                            End If
                        End If
                    Next result2
                End If
            Next unr
        End If

    End Sub


    ''' <summary>
    ''' Recovers the morale of every subformation of regnr's non-predefined units toward a base
    ''' value. Placed and unplaced units alike are processed, those at or above base are left alone,
    ''' and recovery never lifts morale past base.
    ''' </summary>
    Public Sub DoMorale(ByVal regnr As Integer)
        Dim i As Integer

        Dim unr As Integer
        Dim result2 As Integer
        Dim result3 As Integer
        Dim basemoral As Integer
        Dim result4 As Integer
        Dim mordif As Integer
        Dim pg As Integer
        Dim people As Integer
        Dim hqnr As Integer

        Dim stafff As Integer
        Dim staffb As Integer

        ' pg is the people group of the regime's own people. Each subformation reads its base
        ' morale for that group from its own people.
        pg = game.Data.PeopleObj(game.Data.RegimeObj(regnr).People).PeopleGroup
        'morale
        If game.Data.UnitCounter >= 0 Then
            For result2 = 0 To game.Data.UnitCounter
                '6.09 - reinforcement availability fix
                If game.Data.UnitObj(result2).Regime = regnr And game.Data.UnitObj(result2).PreDef <= -1 And (game.Data.UnitObj(result2).SFCount > -1) Then
                    For result3 = 0 To game.Data.UnitObj(result2).SFCount
                        unr = game.Data.UnitObj(result2).SFList(result3)
                        i = game.Data.SFObj(unr).Ap
                        result4 = game.Data.SFObj(unr).Type
                        people = game.Data.SFObj(unr).People
                        basemoral = game.Data.PeopleObj(people).BaseMorale(pg)
                        ' Base is scaled by the regime's BaseMorale percent and stored as Integer:
                        ' 60 at 90 percent gives 54.
                        basemoral = basemoral * (game.Data.RegimeObj(regnr).BaseMorale / 100)
                        If game.Data.SFObj(unr).Mor < basemoral Then
                            ' Recovery starts as RuleVar(65) times base, rounded by CInt.
                            mordif = CInt(game.Data.RuleVar(65) * basemoral)

                            ' An HQ uses its own staff and any other unit uses its HQ. A unit with
                            ' no HQ (-1) gets no staff bonus.
                            If game.Data.UnitObj(result2).IsHQ = True Then
                                hqnr = result2
                            Else
                                hqnr = game.Data.UnitObj(result2).HQ
                            End If

                            If hqnr > -1 Then
                                ' Both staff percentages are capped at 100. The multiplier is 1,
                                ' plus RuleVar(141) times the share from GetStaffPercent with
                                ' False times the HQ power share, plus the staff morale modifier
                                ' times the share from GetStaffPercent with True times the power
                                ' share. The product is rounded back to Integer: recovery 5 with
                                ' RuleVar(141) 1, staff 100, power 50 and modifier 0 gives 7.5,
                                ' rounded to 8.
                                stafff = game.HandyFunctionsObj.GetStaffPercent(hqnr, True, 0, 0)
                                If stafff > 100 Then stafff = 100
                                staffb = game.HandyFunctionsObj.GetStaffPercent(hqnr, False, 0, 0)
                                If staffb > 100 Then staffb = 100
                                mordif = mordif * (1 + game.Data.RuleVar(141) * (staffb / 100) * (game.HandyFunctionsObj.Gethqpow(result2, False) / 100) + game.HandyFunctionsObj.GetStaffMoraleMod(hqnr) * (stafff / 100) * (game.HandyFunctionsObj.Gethqpow(result2, False) / 100))

                            End If

                            ' Recovery is then scaled by Rdn percent and truncated: 8 at Rdn 80
                            ' gives Int(6.4) = 6. Morale 40 under base 54 becomes 46, while 52
                            ' would be capped at 54.
                            mordif = Int(mordif * (game.Data.SFObj(unr).Rdn / 100))

                            game.Data.SFObj(unr).Mor = game.Data.SFObj(unr).Mor + mordif
                            If game.Data.SFObj(unr).Mor > basemoral Then
                                game.Data.SFObj(unr).Mor = basemoral
                            End If

                        End If
                        mordif = 0
                    Next result3
                End If
            Next result2
        End If

    End Sub

    ''' <summary>
    ''' Adds experience to every subformation of regnr's non-predefined units, in tiers below the
    ''' RuleVar(63) mark, boosted by HQ staff and capped at RuleVar(81). It then clears UnitIsGiven
    ''' on the current turn's units.
    ''' </summary>
    Public Sub DoTraining(ByVal regnr As Integer)
        Dim i As Integer

        Dim unr As Integer
        Dim c As Integer
        Dim result3 As Integer
        Dim result4 As Integer
        Dim result43 As Integer

        Dim pg As Integer
        Dim sfgroup As Integer
        Dim people As Integer
        Dim hqnr As Integer
        Dim xpadd As Integer

        Dim stafff As Integer
        Dim result42 As Integer

        pg = game.Data.PeopleObj(game.Data.RegimeObj(regnr).People).PeopleGroup

        '   Training

        If game.Data.UnitCounter >= 0 Then
            For c = 0 To game.Data.UnitCounter
                If game.Data.UnitObj(c).Regime = regnr And game.Data.UnitObj(c).PreDef <= -1 And (game.Data.UnitObj(c).SFCount > -1) Then
                    For result3 = 0 To game.Data.UnitObj(c).SFCount
                        unr = game.Data.UnitObj(c).SFList(result3)
                        i = game.Data.SFObj(unr).Ap
                        result4 = game.Data.SFObj(unr).Mor
                        result42 = game.Data.SFObj(unr).Type
                        people = game.Data.SFObj(unr).People
                        result43 = game.Data.SFObj(unr).Xp
                        sfgroup = game.Data.SFTypeObj(result42).UnitGroup
                        xpadd = 0
                        ' The HQ is the unit itself when it is an HQ, otherwise its assigned HQ,
                        ' which may be -1.
                        If game.Data.UnitObj(c).IsHQ = True Then
                            hqnr = c
                        Else
                            hqnr = game.Data.UnitObj(c).HQ
                        End If
                        'and now general training
                        If result43 < (game.Data.RuleVar(63) * 0.5) Then 'green
                            ' Tiers compare current Xp against RuleVar(63). Under half gets the
                            ' full RuleVar(64), under three quarters gets half, under the mark
                            ' gets a quarter, and at or above it gets nothing; halves and quarters
                            ' are truncated. With mark 100 and gain 10: Xp 40 gets 10, 60 gets 5,
                            ' 80 gets Int(2.5) = 2, and 100 gets 0.
                            xpadd = xpadd + CInt(Int(game.Data.RuleVar(64)))
                        ElseIf result43 < (game.Data.RuleVar(63) * 0.75) Then
                            xpadd = xpadd + CInt(Int(game.Data.RuleVar(64) / 2))
                        ElseIf result43 < game.Data.RuleVar(63) Then
                            xpadd = xpadd + CInt(Int(game.Data.RuleVar(64) / 4))
                        End If
                        ' With an HQ, the gain is multiplied by 1 plus the staff share times the
                        ' HQ power share, with staff capped at 100, and rounded back to Integer:
                        ' 10 with staff 100 and power 50 gives 15. Without an HQ the base gain
                        ' applies.
                        If hqnr > -1 Then
                            stafff = game.HandyFunctionsObj.GetStaffPercent(hqnr, True, 0, 0)
                            If stafff > 100 Then stafff = 100
                            xpadd = xpadd * (1 + stafff / 100 * (game.HandyFunctionsObj.Gethqpow(c, False) / 100))
                        End If
                        game.Data.SFObj(unr).Xp = game.Data.SFObj(unr).Xp + xpadd
                        ' The cap at RuleVar(81) also pulls down experience that was already above
                        ' it.
                        If game.Data.SFObj(unr).Xp > game.Data.RuleVar(81) Then game.Data.SFObj(unr).Xp = CInt(game.Data.RuleVar(81))
                    Next result3
                End If

            Next c
        End If

        If game.Data.UnitCounter >= 0 Then
            For c = 0 To game.Data.UnitCounter
                'set diplayed given trigger off
                If game.Data.Turn = game.Data.UnitObj(c).Regime And game.Data.UnitObj(c).PreDef = -1 Then
                    If game.Data.UnitObj(c).UnitIsGiven = True Then
                        game.Data.UnitObj(c).UnitIsGiven = False
                    End If
                End If
            Next
        End If
    End Sub
End Class
