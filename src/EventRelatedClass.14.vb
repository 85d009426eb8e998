Partial Public Class EventRelatedClass

#Region "Exec Functions"

    ''' <summary>
    ''' Sets the HQ of unit dat1 to dat2. A unit with a Historical index above -1 passes the new HQ
    ''' to every unit sharing that index, itself included; otherwise only dat1 changes.
    ''' </summary>
    Sub ExecSetHQ(ByVal dat1 As Integer, ByVal dat2 As Integer, ByVal dat3 As Integer, ByVal dat4 As Integer, ByVal datastring As String)
        If game.Data.UnitObj(dat1).Historical > -1 Then
            For counter As Integer = 0 To game.Data.UnitCounter
                If game.Data.UnitObj(counter).Historical = game.Data.UnitObj(dat1).Historical Then
                    game.Data.UnitObj(counter).HQ = dat2
                End If
            Next
        Else
            game.Data.UnitObj(dat1).HQ = dat2
        End If
    End Sub

    Sub ExecSetHexOwner(ByVal dat1 As Integer, ByVal dat2 As Integer, ByVal dat3 As Integer, ByVal dat4 As Integer, ByVal datastring As String)
        ' Works only on map 0, with dat1 and dat2 as the hex's X and Y and dat3 as the new regime.
        game.Data.MapObj(0).HexObj(dat1, dat2).Regime = dat3
    End Sub

    Sub ExecRewardPowerOn(ByVal dat1 As Integer, ByVal dat2 As Integer, ByVal dat3 As Integer, ByVal dat4 As Integer, ByVal datastring As String)
        ' Stores the reward pair on the map 0 hex at (dat1, dat2): dat3 goes to TempPowerAbove and
        ' dat4 to TempPowerMulti.
        game.Data.MapObj(0).HexObj(dat1, dat2).TempPowerAbove = dat3
        game.Data.MapObj(0).HexObj(dat1, dat2).TempPowerMulti = dat4
    End Sub

    Sub ExecRemoveSpecificUnit(ByVal dat1 As Integer, ByVal dat2 As Integer, ByVal dat3 As Integer, ByVal dat4 As Integer, ByVal datastring As String)
        game.Data.RemoveUnit(dat1)
    End Sub

    Sub ExecSetRound(ByVal dat1 As Integer, ByVal dat2 As Integer, ByVal dat3 As Integer, ByVal dat4 As Integer, ByVal datastring As String)
        game.Data.Round = dat1
    End Sub

    Sub ExecSetTurnString(ByVal dat1 As String, ByVal dat2 As Integer, ByVal dat3 As Integer, ByVal dat4 As Integer, ByVal datastring As String)
        game.Data.TurnString = dat1
    End Sub

    Sub ExecSortStringList(ByVal id As Integer, ByVal col As Integer, ByVal dat3 As Integer, ByVal dat4 As Integer, ByVal datastring As String)
        ' The script passes a list ID, which is turned into an index into StringListObj; an
        ' unknown ID gives -1 and the list is left alone.
        Dim realid As Integer = game.HandyFunctionsObj.GetStringListByID(id)
        If realid = -1 Then Exit Sub

        Dim dataholder As String

        Dim found As Integer = 1
        ' Bubble sort on column col in descending order: whenever a row's value is greater than
        ' the row above it, the whole row (every column up to Width) is swapped. Passes repeat
        ' until one makes no swap; for example a, c, b becomes c, b, a after one pass and stops
        ' after the second.
        While found = 1
            found = 0
            For counter As Integer = 1 To game.Data.StringListObj(realid).Length
                If game.Data.StringListObj(realid).Data(col, counter) > game.Data.StringListObj(realid).Data(col, counter - 1) Then
                    'Swap
                    For counter2 As Integer = 0 To game.Data.StringListObj(realid).Width
                        dataholder = game.Data.StringListObj(realid).Data(counter2, counter - 1)
                        game.Data.StringListObj(realid).Data(counter2, counter - 1) = game.Data.StringListObj(realid).Data(counter2, counter)
                        game.Data.StringListObj(realid).Data(counter2, counter) = dataholder
                        found = 1
                    Next
                End If
            Next
        End While
    End Sub

    Sub ExecChangeUnitEntrenchment(ByVal unr As Integer, ByVal entr As Integer, ByVal dat3 As Integer, ByVal dat4 As Integer, ByVal datastring As String)
        Dim hextyp As Integer = game.Data.MapObj(game.Data.UnitObj(unr).Map).HexObj(game.Data.UnitObj(unr).X, game.Data.UnitObj(unr).Y).LandscapeType

        ' Visits subformation indices 0 through SFCount inclusive and shifts each one's
        ' entrenchment by entr.
        For counter As Integer = 0 To game.data.UnitObj(unr).sfcount
            Dim sfid As Integer = game.data.UnitObj(unr).sflist(counter)
            game.Data.SFObj(sfid).CurrentEntrench += entr

            Dim unitgroup As Integer = game.Data.SFTypeObj(game.Data.SFObj(sfid).Type).UnitGroup

            ' The new value is first raised to 0 and then capped at the maximum for the unit's hex
            ' and the subformation type's UnitGroup. For example, 3 with entr -5 gives 0, and 8
            ' with entr +5 under a maximum of 10 gives 10.
            If game.Data.SFObj(sfid).CurrentEntrench < 0 Then game.Data.SFObj(sfid).CurrentEntrench = 0

            Dim maxlevel As Integer = game.HandyFunctionsObj.GetMaximumEntrench(game.data.UnitObj(unr).X, game.data.UnitObj(unr).Y, game.data.UnitObj(unr).Map, unitgroup)

            If game.Data.SFObj(sfid).CurrentEntrench > maxlevel Then game.Data.SFObj(sfid).CurrentEntrench = maxlevel
        Next
    End Sub

    Sub ExecSetSFTypeVar(ByVal sft As Integer, ByVal var As Integer, ByVal dat3 As Integer, ByVal dat4 As Integer, ByVal datastring As String)
        ' Writes dat3 into the variable slot var of subformation type sft.
        game.Data.SFTypeObj(sft).SFTypeVar(var) = dat3
    End Sub

    Sub ExecSetProduction(ByVal slot As Integer, ByVal prod As Integer, ByVal perc As Integer, ByVal rema As Integer, ByVal datastring As String)
        ' Acts on the location at the hex held in EditObj.AreaX/AreaY on map 0, so that hex must
        ' be set beforehand; with no hex, no location there, or a slot outside 0 to 3, nothing
        ' changes.
        If game.EditObj.AreaX > -1 And game.EditObj.AreaY > -1 Then
            Dim loc As Integer = game.Data.MapObj(0).HexObj(game.EditObj.AreaX, game.EditObj.AreaY).Location
            If loc > -1 Then
                If slot >= 0 And slot <= 3 Then
                    game.Data.LocObj(loc).Production(slot) = prod
                    game.Data.LocObj(loc).ProdPercent(slot) = perc
                    ' A rema below 1 clears the slot's leftover production points; 1 or more keeps
                    ' them.
                    If rema < 1 Then game.Data.LocObj(loc).ProdPointRemainder(slot) = 0
                End If
            End If
        End If
    End Sub

    Sub ExecSetUnitName(ByVal unr As Integer, ByVal nam As String, ByVal dat3 As String, ByVal dat4 As Integer, ByVal datastring As String)
        Dim hist As Integer = game.Data.UnitObj(unr).Historical

        For counter As Integer = 0 To game.Data.UnitCounter
            ' Renames unr itself and, when it has a Historical index, every unit sharing that
            ' index. The hist > -1 guard stops units with no index from matching each other.
            If (game.Data.UnitObj(counter).Historical = hist And hist > -1) Or counter = unr Then game.Data.UnitObj(counter).Name = nam
        Next

        If hist > -1 Then
            ' Also updates the shared historical record, with dat3 as its counter string.
            game.Data.HistoricalUnitObj(hist).Name = nam
            game.Data.HistoricalUnitObj(hist).CounterString = dat3
        End If
    End Sub

    Sub ExecDateMode(ByVal dat1 As Integer, ByVal dat2 As Integer, ByVal dat3 As Integer, ByVal dat4 As Integer, ByVal datastring As String)
        ' A dat1 of 0 turns the alternate round off (-1), 1 sets it to dat2, and any other value
        ' leaves it as it was.
        If dat1 = 0 Then
            game.Data.AlternateRound = -1
        ElseIf dat1 = 1 Then
            game.Data.AlternateRound = dat2
        End If
    End Sub

    Sub ExecUnitPeopleModify(ByVal unr As Integer, ByVal pplold As Integer, ByVal pplnew As Integer, ByVal dat4 As Integer, ByVal datastring As String)
        If unr < 0 Or unr > game.Data.UnitCounter Then Exit Sub

        Dim sfid As Integer

        For counter As Integer = 0 To game.data.UnitObj(unr).SFCount
            sfid = game.data.UnitObj(unr).SFList(counter)

            ' A pplold of -1 matches every subformation, so all of the unit's subformations get
            ' pplnew; otherwise only those whose People equals pplold change.
            If game.Data.SFObj(sfid).People = pplold Or pplold = -1 Then
                game.Data.SFObj(sfid).People = pplnew
            End If
        Next
    End Sub

    Sub ExecSetUnitSelected(ByVal unr As Integer, ByVal pplold As Integer, ByVal pplnew As Integer, ByVal dat4 As Integer, ByVal datastring As String)
        game.EditObj.UnitSelected = unr
    End Sub

    Sub ExecAIAutoChangeProd(ByVal loc As Integer, ByVal fromitemtyp As Integer, ByVal fromaigroup As Integer, ByVal tooaigroup As Integer, ByVal datastring As String)
        ' Locations without an HQ are skipped, because units are picked from that HQ's chain.
        If game.Data.LocObj(loc).HQ = -1 Then Exit Sub

        Dim slot As Integer
        Dim unitcounter As Integer
        Dim matches As Boolean
        Dim itemtyp As Integer
        Dim tempunit As Integer
        Dim templist As SimpleList
        Dim cumulpow As Integer
        Dim processpow As Integer

        'Determine if we should reassess which units we should produce
        If fromitemtyp = -1 And fromaigroup = -1 Then
            'Collect the combat units in the HQ chain, weighted by their power
            templist = New SimpleList

            For unitcounter = 0 To game.data.UnitCounter
                ' Only units of the regime whose turn it is count. Each unit's absolute power
                ' points become its weight in templist, stored as Id and Weight.
                If game.Data.UnitObj(unitcounter).Regime = game.Data.Turn AndAlso game.HandyFunctionsObj.IsUnitInHQChain(unitcounter, game.Data.LocObj(loc).HQ) Then
                    tempunit = game.HandyFunctionsObj.GetPowerPtsAbsolute(unitcounter, False, True)
                    cumulpow += tempunit
                    templist.Add(unitcounter, tempunit, 0, 0, 0, 0, 0, True)
                End If
            Next

            'If we have combatunits
            If cumulpow > 0 Then
                'Now, if rnd gives us the production slot, use that aigroup, multiply by the factor and change production item
                cumulpow = Int(Rnd() * cumulpow)
                ' The roll, a whole number below the total power, is compared with a running sum
                ' of weights. The walk stops at the first unit whose running sum minus one is at
                ' least the roll.
                itemtyp = -1
                For unitcounter = 0 To templist.Counter
                    processpow += templist.Weight(unitcounter)
                    If cumulpow <= processpow - 1 Then
                        ' slot is never assigned in this branch, so it is 0 here; slot 0's percent
                        ' times the location type's MaxProd is passed along with the chosen unit
                        ' and the target AI group.
                        itemtyp = game.AIObj.FindBestSuitedItemType(templist.Id(unitcounter), tooaigroup, game.Data.LocObj(loc).ProdPercent(slot) * game.Data.LocTypeObj(game.Data.LocObj(loc).Type).MaxProd, loc, True, 30)
                        Exit For
                    End If
                Next

                ' Only items that map to a subformation type are accepted. The location then puts
                ' all production into slot 0 at 100 percent and zeroes the other three slots.
                If itemtyp > -1 AndAlso game.Data.ItemTypeObj(itemtyp).IsSFType > -1 Then
                    game.Data.LocObj(loc).Production(0) = itemtyp
                    game.Data.LocObj(loc).ProdPercent(0) = 100
                    game.Data.LocObj(loc).ProdPercent(1) = 0
                    game.Data.LocObj(loc).ProdPercent(2) = 0
                    game.Data.LocObj(loc).ProdPercent(3) = 0
                End If
            End If
        Else
            'Normal change production treatment
            For slot = 0 To 3
                'Find itemtype
                itemtyp = game.Data.LocObj(loc).Production(slot)
                ' Empty slots (-1) are skipped. A slot matches either by the exact item type or,
                ' when fromaigroup is given, by its subformation type scoring above 0 for that AI
                ' group.
                If itemtyp > -1 Then
                    matches = False
                    If itemtyp = fromitemtyp Then
                        matches = True
                    ElseIf fromaigroup > -1 Then
                        Dim sftype As Integer = game.Data.ItemTypeObj(itemtyp).IsSFType
                        If sftype > -1 AndAlso game.Data.SFTypeObj(sftype).AIRoleScore(fromaigroup) > 0 Then matches = True
                    End If

                    'If itemtyp matches, change it to a unit of the aigroup
                    If matches = True Then
                        ' The candidate list is rebuilt for each matching slot, using the same
                        ' chain filter and weighting as the reassess branch.
                        templist = New SimpleList
                        cumulpow = 0

                        For unitcounter = 0 To game.data.UnitCounter
                            If game.Data.UnitObj(unitcounter).Regime = game.Data.Turn AndAlso game.HandyFunctionsObj.IsUnitInHQChain(unitcounter, game.Data.LocObj(loc).HQ) Then
                                tempunit = game.HandyFunctionsObj.GetPowerPtsAbsolute(unitcounter, False, True)
                                cumulpow += tempunit
                                templist.Add(unitcounter, tempunit, 0, 0, 0, 0, 0, True)
                            End If
                        Next

                        'If we have combatunits
                        If cumulpow > 0 Then
                            'Now, if rnd gives us the production slot, use that aigroup, multiply by the factor and change production item
                            cumulpow = Int(Rnd() * cumulpow)
                            itemtyp = -1
                            processpow = 0
                            For unitcounter = 0 To templist.Counter
                                processpow += templist.Weight(unitcounter)
                                If cumulpow <= processpow - 1 Then
                                    ' Here the matching slot's own percent is passed, not slot
                                    ' 0's.
                                    itemtyp = game.AIObj.FindBestSuitedItemType(templist.Id(unitcounter), tooaigroup, game.Data.LocObj(loc).ProdPercent(slot) * game.Data.LocTypeObj(game.Data.LocObj(loc).Type).MaxProd, loc, True, 30)
                                    Exit For
                                End If
                            Next

                            If itemtyp > -1 AndAlso game.Data.ItemTypeObj(itemtyp).IsSFType > -1 Then
                                ' Only the item in the matching slot is replaced; its percentage
                                ' and the other slots are kept.
                                game.Data.LocObj(loc).Production(slot) = itemtyp
                            End If
                        End If
                    End If
                End If
            Next
        End If


    End Sub

#End Region

End Class
