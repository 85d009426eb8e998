Partial Public Class EventRelatedClass
    ''' <summary>
    ''' Resolves one operand of an event command into text. Column 1+dataplus of row itemnr holds a
    ''' kind code and column 2+dataplus holds its operand, so dataplus moves the lookup to a later
    ''' column pair of the same row. Numeric kinds pass through Str, which puts a leading space
    ''' before non-negative numbers, so Trim removes it; for example a temp variable holding 12
    ''' comes back as "12", not " 12".
    ''' </summary>
    Function GetVarValue(ByVal enr As Integer, ByVal linenr As Integer, ByVal itemnr As Integer, ByVal dataplus As Integer) As String
        With game.Data.EventObj(enr).CommandList(linenr)
            ' Kind 2 reads a third column as well: the operand picks the regime and column
            ' 3+dataplus picks the slot inside RegimeSlot.
            If CInt(.Data(itemnr, 1 + dataplus)) = 1 Then
                '1= Temp variable
                Return Trim(Str(game.Data.TempVar(.Data(itemnr, 2 + dataplus))))
            ElseIf CInt(.Data(itemnr, 1 + dataplus)) = 2 Then
                'Ruler Attribute
                '.Data(itemnr, 2 + dataplus)=Region
                '.Data(itemnr, 3 + dataplus)=Attribute
                Return Trim(Str(game.Data.RegimeObj(.Data(itemnr, 2 + dataplus)).RegimeSlot(.Data(itemnr, 3 + dataplus))))
            ElseIf CInt(.Data(itemnr, 1 + dataplus)) = 3 Then
                'Game vars
                Return Trim(Str(game.Data.GameSlot(.Data(itemnr, 2 + dataplus))))
            ElseIf CInt(.Data(itemnr, 1 + dataplus)) = 4 Then
                'Real
                Return Trim(Str(.Data(itemnr, 2 + dataplus)))
            ElseIf CInt(.Data(itemnr, 1 + dataplus)) = 5 Then
                'Event Value (negative values)
                Return Trim(Str(.Data(itemnr, 2 + dataplus)))
            ElseIf CInt(.Data(itemnr, 1 + dataplus)) = 6 Then
                'Special Action Card Value (negativ values)
                Return Trim(Str(.Data(itemnr, 2 + dataplus)))
            ElseIf CInt(.Data(itemnr, 1 + dataplus)) = 7 Then
                'String
                Return game.Data.RealTempString(.Data(itemnr, 2 + dataplus))
            ElseIf CInt(.Data(itemnr, 1 + dataplus)) = 8 Then
                'String
                Return .Data(itemnr, 2 + dataplus)
            Else
                ' Any kind code outside 1 to 8 yields the text "-1", so callers always get a
                ' string back.
                Return "-1"
            End If
        End With
    End Function
    ''' <summary>
    ''' Every check takes four Integer arguments whether it uses them or not; the unused ones are
    ''' ignored, as here.
    ''' </summary>
    Function CheckTurn(ByVal data1 As Integer, ByVal data2 As Integer, ByVal data3 As Integer, ByVal data4 As Integer) As Integer
        Return game.Data.Turn
    End Function
    ''' <summary>
    ''' Returns the Regime stored on hex (x, y), or -1 when either coordinate falls outside the map.
    ''' </summary>
    Function CheckHexOwner(ByVal x As Integer, ByVal y As Integer, ByVal data3 As Integer, ByVal data4 As Integer) As Integer
        If x < 0 Or y < 0 Then Return -1
        ' The upper bound is inclusive because hex loops here run 0 To MapWidth and 0 To
        ' MapHeight, so MapWidth itself is still a valid column.
        If x > game.Data.MapObj(game.EditObj.EventMap).MapWidth Or y > game.Data.MapObj(game.EditObj.EventMap).MapHeight Then Return -1
        Return game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).Regime
    End Function
    Function CheckRound(ByVal data1 As Integer, ByVal data2 As Integer, ByVal data3 As Integer, ByVal data4 As Integer) As Integer
        Return game.Data.Round
    End Function
    ''' <summary>
    ''' Returns BaseMorale only; regnr must be a valid regime index, since it is not range-checked.
    ''' </summary>
    Function CheckRegimeMorale(ByVal regnr As Integer, ByVal data2 As Integer, ByVal data3 As Integer, ByVal data4 As Integer) As Integer
        Return game.Data.RegimeObj(regnr).BaseMorale
    End Function
    Function CheckWinner(ByVal regnr As Integer, ByVal data2 As Integer, ByVal data3 As Integer, ByVal data4 As Integer) As Integer
        Return game.Data.Winner
    End Function
    ''' <summary>
    ''' Returns 1 when the stored relation from regnr towards withregnr is 0, otherwise 0. Only
    ''' regnr's own RegimeRel entry is read, so the result follows that one direction of the
    ''' relation table.
    ''' </summary>
    Function CheckWar(ByVal regnr As Integer, ByVal withregnr As Integer, ByVal data3 As Integer, ByVal data4 As Integer) As Integer
        If game.Data.RegimeObj(regnr).RegimeRel(withregnr) = 0 Then Return 1
        Return 0
    End Function
    ''' <summary>
    ''' Same lookup as CheckWar, but tests for relation value 1. Any relation other than 0 or 1
    ''' makes both CheckWar and CheckPeace return 0.
    ''' </summary>
    Function CheckPeace(ByVal regnr As Integer, ByVal withregnr As Integer, ByVal data3 As Integer, ByVal data4 As Integer) As Integer
        If game.Data.RegimeObj(regnr).RegimeRel(withregnr) = 1 Then Return 1
        Return 0
    End Function
    ''' <summary>
    ''' Sums PowerPts times Qty of every subformation whose People equals notpplnr, over units
    ''' standing on hexes owned by regnr whose area slot areaslot holds areacode. For example, two
    ''' subformations of a type worth 2 power points with Qty 5 each add 20.
    ''' </summary>
    Function CheckUnitsFrom(ByVal areaslot As Integer, ByVal areacode As Integer, ByVal regnr As Integer, ByVal notpplnr As Integer) As Integer
        Dim i As Integer
        Dim u As Integer
        Dim y As Integer
        Dim x As Integer
        Dim sf As Integer
        Dim qvar As Integer = 0
        For x = 0 To game.Data.MapObj(game.EditObj.EventMap).MapWidth
            For y = 0 To game.Data.MapObj(game.EditObj.EventMap).MapHeight
                If game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).Regime = regnr Then
                    If game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).AreaCode(areaslot) = areacode Then
                        ' UnitCounter and SFCount are treated as last indexes, so a value of -1
                        ' makes these For loops run zero times and an empty hex adds nothing.
                        For u = 0 To game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).UnitCounter
                            i = game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).UnitList(u)
                            For sf = 0 To game.Data.UnitObj(i).SFCount
                                If game.Data.SFObj(game.Data.UnitObj(i).SFList(sf)).People = notpplnr Then
                                    qvar += game.Data.SFTypeObj(game.Data.SFObj(game.Data.UnitObj(i).SFList(sf)).Type).PowerPts * game.Data.SFObj(game.Data.UnitObj(i).SFList(sf)).Qty
                                End If
                            Next
                        Next
                    End If
                End If
            Next
        Next
        Return qvar
    End Function
    ''' <summary>
    ''' Totals the scaled MaxProd of locations on hexes owned by regnr for which CanLocProduce
    ''' returns False. Every location with MaxProd above 0 counts either here or in
    ''' CheckRegimeProducingPP, never in both.
    ''' </summary>
    Function CheckOtherPeoplePP(ByVal regnr As Integer, ByVal data2 As Integer, ByVal data3 As Integer, ByVal data4 As Integer) As Integer
        Dim x As Integer
        Dim y As Integer
        Dim loc As Integer
        Dim loctype As Integer
        Dim qvar As Integer = 0
        Dim addprod As Integer
        For x = 0 To game.Data.MapObj(game.EditObj.EventMap).MapWidth
            For y = 0 To game.Data.MapObj(game.EditObj.EventMap).MapHeight
                If game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).Regime = regnr Then
                    If game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).Location > -1 Then
                        loc = game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).Location
                        loctype = game.Data.LocObj(loc).Type
                        addprod = game.Data.LocTypeObj(loctype).MaxProd
                        ' And evaluates both sides, so CanLocProduce is called even for locations
                        ' with MaxProd 0, although they add nothing.
                        If addprod > 0 And Not game.HandyFunctionsObj.CanLocProduce(loc, regnr) Then
                            ' Output is scaled by remaining structure and floored by Int; for
                            ' example MaxProd 100 with 30 of 40 structural points gives 75.
                            addprod = Int(addprod * (game.Data.LocObj(loc).StructuralPts / game.Data.LocTypeObj(loctype).StructuralPts))
                            qvar += addprod
                        End If
                    End If
                End If
            Next
        Next
        Return qvar
    End Function
    ''' <summary>
    ''' Mirror of CheckOtherPeoplePP that keeps only the locations CanLocProduce accepts for regnr,
    ''' using the same structure-scaled, floored output.
    ''' </summary>
    Function CheckRegimeProducingPP(ByVal regnr As Integer, ByVal data2 As Integer, ByVal data3 As Integer, ByVal data4 As Integer) As Integer
        Dim x As Integer
        Dim y As Integer
        Dim loc As Integer
        Dim loctype As Integer
        Dim qvar As Integer = 0
        Dim addprod As Integer
        For x = 0 To game.Data.MapObj(game.EditObj.EventMap).MapWidth
            For y = 0 To game.Data.MapObj(game.EditObj.EventMap).MapHeight
                If game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).Regime = regnr Then
                    If game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).Location > -1 Then
                        loc = game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).Location
                        loctype = game.Data.LocObj(loc).Type
                        addprod = game.Data.LocTypeObj(loctype).MaxProd
                        If addprod > 0 And game.HandyFunctionsObj.CanLocProduce(loc, regnr) Then
                            addprod = Int(addprod * (game.Data.LocObj(loc).StructuralPts / game.Data.LocTypeObj(loctype).StructuralPts))
                            qvar += addprod
                        End If
                    End If
                End If
            Next
        Next
        Return qvar
    End Function
    ''' <summary>
    ''' The +1 shifts the result of Next(0, 100) up by one so the roll can be compared with a
    ''' 1-based percentage threshold.
    ''' </summary>
    Function CheckRandomPercent(ByVal data1 As Integer, ByVal data2 As Integer, ByVal data3 As Integer, ByVal data4 As Integer) As Integer
        Return Int(RandyNumber.Next(0, 100) + 1)
    End Function
    ''' <summary>
    ''' data1 and data2 are used as x and y without a range check, unlike CheckHexOwner.
    ''' </summary>
    Function CheckLT(ByVal data1 As Integer, ByVal data2 As Integer, ByVal data3 As Integer, ByVal data4 As Integer) As Integer
        Return game.Data.MapObj(game.EditObj.EventMap).HexObj(data1, data2).LandscapeType
    End Function
    Function CheckSprite(ByVal data1 As Integer, ByVal data2 As Integer, ByVal data3 As Integer, ByVal data4 As Integer) As Integer
        Return game.Data.MapObj(game.EditObj.EventMap).HexObj(data1, data2).SpriteNr
    End Function
    ''' <summary>
    ''' data3 selects which AreaCode slot of hex (data1, data2) is returned.
    ''' </summary>
    Function CheckSlot(ByVal data1 As Integer, ByVal data2 As Integer, ByVal data3 As Integer, ByVal data4 As Integer) As Integer
        Return game.Data.MapObj(game.EditObj.EventMap).HexObj(data1, data2).AreaCode(data3)
    End Function
    Function CheckMapWidth(ByVal data1 As Integer, ByVal data2 As Integer, ByVal data3 As Integer, ByVal data4 As Integer) As Integer
        Return game.Data.MapObj(game.EditObj.EventMap).MapWidth
    End Function
    Function CheckMapHeight(ByVal data1 As Integer, ByVal data2 As Integer, ByVal data3 As Integer, ByVal data4 As Integer) As Integer
        Return game.Data.MapObj(game.EditObj.EventMap).MapHeight
    End Function
    ''' <summary>
    ''' Builds the calendar date of the current round. New Date starts at 1 January of year 1, so
    ''' adding Year-1 years, Month-1 months and Day-1 days lands exactly on StartData.
    ''' AlternateRound -1 means no calendar and returns 0, and 31 means one calendar month per
    ''' round. Any other value is the number of days per round: start 22 June 1941 with 7 days per
    ''' round gives 6 July 1941 in round 3.
    ''' </summary>
    Function CheckYear(ByVal data1 As Integer, ByVal data2 As Integer, ByVal data3 As Integer, ByVal data4 As Integer) As Integer
        Dim newdate As Date
        Dim addspan As TimeSpan
        If game.Data.AlternateRound = -1 Then
            Return 0
        End If
        newdate = New Date
        newdate = newdate.AddYears(game.Data.StartData.Year - 1)
        newdate = newdate.AddMonths(game.Data.StartData.Month - 1)
        newdate = newdate.AddDays(game.Data.StartData.Day - 1)
        If game.Data.AlternateRound = 31 Then
            ' Round 1 adds nothing, so the first round falls on the start date itself; for round 3
            ' with monthly rounds a 22 June start gives 22 August.
            newdate = newdate.AddMonths((game.Data.Round - 1) * 1)
        Else
            addspan = New TimeSpan((game.Data.Round - 1) * game.Data.AlternateRound, 0, 0, 0)
            newdate = newdate.Add(addspan)
        End If
        Return newdate.Year
    End Function
    ''' <summary>
    ''' Same date construction as CheckYear, returning the month number 1 to 12 instead of the year.
    ''' </summary>
    Function CheckMonth(ByVal data1 As Integer, ByVal data2 As Integer, ByVal data3 As Integer, ByVal data4 As Integer) As Integer
        Dim newdate As Date
        Dim addspan As TimeSpan
        If game.Data.AlternateRound = -1 Then
            Return 0
        End If
        newdate = New Date
        newdate = newdate.AddYears(game.Data.StartData.Year - 1)
        newdate = newdate.AddMonths(game.Data.StartData.Month - 1)
        newdate = newdate.AddDays(game.Data.StartData.Day - 1)
        If game.Data.AlternateRound = 31 Then
            newdate = newdate.AddMonths((game.Data.Round - 1) * 1)
        Else
            addspan = New TimeSpan((game.Data.Round - 1) * game.Data.AlternateRound, 0, 0, 0)
            newdate = newdate.Add(addspan)
        End If
        Return newdate.Month
    End Function
    ''' <summary>
    ''' Same date construction as CheckYear, returning the day of the month.
    ''' </summary>
    Function CheckDay(ByVal data1 As Integer, ByVal data2 As Integer, ByVal data3 As Integer, ByVal data4 As Integer) As Integer
        Dim newdate As Date
        Dim addspan As TimeSpan
        If game.Data.AlternateRound = -1 Then
            Return 0
        End If
        newdate = New Date
        newdate = newdate.AddYears(game.Data.StartData.Year - 1)
        newdate = newdate.AddMonths(game.Data.StartData.Month - 1)
        newdate = newdate.AddDays(game.Data.StartData.Day - 1)
        If game.Data.AlternateRound = 31 Then
            newdate = newdate.AddMonths((game.Data.Round - 1) * 1)
        Else
            addspan = New TimeSpan((game.Data.Round - 1) * game.Data.AlternateRound, 0, 0, 0)
            newdate = newdate.Add(addspan)
        End If
        Return newdate.Day
    End Function
    Function CheckifAI(ByVal reg As Integer, ByVal data2 As Integer, ByVal data3 As Integer, ByVal data4 As Integer) As Integer
        If game.Data.RegimeObj(reg).AI Then
            Return 1
        Else
            Return 0
        End If
    End Function
    ''' <summary>
    ''' Returns ResPts of the regime, with no conversion.
    ''' </summary>
    Function CheckPolPts(ByVal reg As Integer, ByVal data2 As Integer, ByVal data3 As Integer, ByVal data4 As Integer) As Integer
        Return game.Data.RegimeObj(reg).ResPts
    End Function
    Function CheckVP(ByVal reg As Integer, ByVal data2 As Integer, ByVal data3 As Integer, ByVal data4 As Integer) As Integer
        Return game.HandyFunctionsObj.GetRegimeVP(reg)
    End Function
    ''' <summary>
    ''' Returns how many days the current round's date lies after the date yr/mh/dy, or a negative
    ''' count when it lies before; for example a current date of 22 June 1941 against 1 June 1941
    ''' gives 21. A game without a calendar returns 0.
    ''' </summary>
    Function CheckDiffDate(ByVal yr As Integer, ByVal mh As Integer, ByVal dy As Integer, ByVal data4 As Integer) As Integer
        Dim startdate As Date
        Dim newdate As Date
        Dim addspan As TimeSpan
        If game.Data.AlternateRound = -1 Then
            Return 0
        End If
        newdate = New Date
        newdate = newdate.AddYears(game.Data.StartData.Year - 1)
        newdate = newdate.AddMonths(game.Data.StartData.Month - 1)
        newdate = newdate.AddDays(game.Data.StartData.Day - 1)
        startdate = New Date
        ' The comparison date is built the same way as the start date, from 1 January of year 1,
        ' so yr, mh and dy are 1-based like StartData.
        startdate = startdate.AddYears(yr - 1)
        startdate = startdate.AddMonths(mh - 1)
        startdate = startdate.AddDays(dy - 1)
        If game.Data.AlternateRound = 31 Then
            newdate = newdate.AddMonths((game.Data.Round - 1) * 1)
        Else
            addspan = New TimeSpan((game.Data.Round - 1) * game.Data.AlternateRound, 0, 0, 0)
            newdate = newdate.Add(addspan)
        End If
        ' Both dates fall at midnight, so TotalDays is a whole number and converts to Integer
        ' exactly on return.
        addspan = newdate.Subtract(startdate)
        Return addspan.TotalDays
    End Function
    ''' <summary>
    ''' Adds the supply need of every unit of regime reg that is on the map and not standing on a
    ''' sea hex.
    ''' </summary>
    Function CheckSupplyNeeded(ByVal reg As Integer, ByVal data2 As Integer, ByVal data3 As Integer, ByVal data4 As Integer) As Integer
        Dim u As Integer
        Dim qvar As Integer
        For u = 0 To game.Data.UnitCounter
            ' PreDef -1 together with X above -1 limits the sum to units actually placed on the
            ' map; reserve or not yet placed units would also make the hex lookup below invalid.
            If game.Data.UnitObj(u).PreDef = -1 And game.Data.UnitObj(u).X > -1 Then
                If Not game.Data.LandscapeTypeObj(game.Data.MapObj(game.EditObj.EventMap).HexObj(game.Data.UnitObj(u).X, game.Data.UnitObj(u).Y).LandscapeType).IsSea Then
                    If game.Data.UnitObj(u).Regime = reg Then
                        qvar += game.HandyFunctionsObj.UnitSupplyNeed(u, True)
                    End If
                End If
            End If
        Next
        Return qvar
    End Function
    ''' <summary>
    ''' Returns 1 when some HQ of the regime owning hex (x, y) is reachable according to the move
    ''' prediction run from that hex, otherwise 0. An unowned hex returns 0 before any prediction
    ''' work.
    ''' </summary>
    Function CheckHQFor(ByVal x As Integer, ByVal y As Integer, ByVal data3 As Integer, ByVal data4 As Integer) As Integer
        Dim u As Integer
        Dim sl As New SimpleList
        If game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).Regime = -1 Then Return 0
        ' MakeMovePrediction2 fills game.EditObj.TempValue, which the loop below reads. The
        ' prediction must therefore run first, and anything else that writes TempValue between the
        ' two steps would change the answer.
        game.HandyFunctionsObj.MakeMovePrediction2(game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).Regime, game.Data.RuleVar(99), 99, _
        game.Data.RuleVar(3), x, y, game.EditObj.EventMap, False, True, False, False, True, True, True, False, False, False, False, 0, _
        False, False, False, False, -1, -1, -1, -1, 0, 9999, -1, 0)
        For u = 0 To game.Data.UnitCounter
            If game.Data.UnitObj(u).X > -1 Then
                If game.Data.UnitObj(u).Regime = game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).Regime Then
                    If game.Data.UnitObj(u).IsHQ Then
                        ' A cell value below 9999 counts as reached; 9999 is also the limit passed
                        ' to the prediction above. The lookup uses the unit's own Map index.
                        If game.EditObj.TempValue(game.Data.UnitObj(u).Map).Value(game.Data.UnitObj(u).X, game.Data.UnitObj(u).Y) < 9999 Then
                            Return 1
                        End If
                    End If
                End If
            End If
        Next
        Return 0
    End Function
    ''' <summary>
    ''' Totals structure-scaled, floored MaxProd of locations on hexes owned by regnr whose People
    ''' equals ppl. A ppl of -1 accepts every people. There is no producer filter, but locations
    ''' with MaxProd 0 add 0 anyway.
    ''' </summary>
    Function CheckSpecificPPLprod(ByVal regnr As Integer, ByVal ppl As Integer, ByVal data3 As Integer, ByVal data4 As Integer) As Integer
        Dim x As Integer
        Dim y As Integer
        Dim loc As Integer
        Dim loctype As Integer
        Dim qvar As Integer = 0
        Dim addprod As Integer
        For x = 0 To game.Data.MapObj(game.EditObj.EventMap).MapWidth
            For y = 0 To game.Data.MapObj(game.EditObj.EventMap).MapHeight
                If game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).Regime = regnr Then
                    If game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).Location > -1 Then
                        loc = game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).Location
                        loctype = game.Data.LocObj(loc).Type
                        addprod = game.Data.LocTypeObj(loctype).MaxProd
                        If game.Data.LocObj(loc).People = ppl Or ppl = -1 Then
                            addprod = Int(addprod * (game.Data.LocObj(loc).StructuralPts / game.Data.LocTypeObj(loctype).StructuralPts))
                            qvar += addprod
                        End If
                    End If
                End If
            Next
        Next
        Return qvar
    End Function
    ''' <summary>
    ''' Counts locations, or sums a scaled worth for them. regnr -1 accepts any owner, loctype -1
    ''' accepts any type, and a data4 of 1 or more keeps only types with MaxProd above 0.
    ''' </summary>
    Function CheckLocType(ByVal regnr As Integer, ByVal loctype As Integer, ByVal worth As Integer, ByVal data4 As Integer) As Integer
        Dim x As Integer
        Dim y As Integer
        Dim loc As Integer
        Dim qvar As Integer = 0
        Dim ftype As Integer
        Dim fraction As Single
        For x = 0 To game.Data.MapObj(game.EditObj.EventMap).MapWidth
            For y = 0 To game.Data.MapObj(game.EditObj.EventMap).MapHeight
                If game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).Regime = regnr Or regnr = -1 Then
                    If game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).Location > -1 Then
                        loc = game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).Location
                        ftype = game.Data.LocObj(loc).Type
                        If (ftype = loctype Or loctype = -1) AndAlso (data4 < 1 Or game.Data.LocTypeObj(ftype).MaxProd > 0) Then
                            ' With worth -1 each matching location counts once. Otherwise worth is
                            ' scaled by the fraction of structure left and rounded by CInt, so
                            ' worth 10 at 25 of 40 points gives 6.
                            If worth = -1 Then
                                qvar += 1
                            Else
                                fraction = game.Data.LocObj(loc).StructuralPts / game.Data.LocTypeObj(ftype).StructuralPts
                                qvar += CInt(fraction * worth)
                            End If
                        End If
                    End If
                End If
            Next
        Next
        Return qvar
    End Function
    ''' <summary>
    ''' Returns 1 as soon as cardnr appears anywhere in the regime's current action card list;
    ''' duplicates do not matter, and an empty list gives 0.
    ''' </summary>
    Function CheckHasActionCard(ByVal regnr As Integer, ByVal cardnr As Integer, ByVal data3 As Integer, ByVal data4 As Integer) As Integer
        Dim antal As Integer = 0
        Dim ac As Integer
        For ac = 0 To game.Data.RegimeObj(regnr).ActionCardCounter
            If game.Data.RegimeObj(regnr).ActionCard(ac) = cardnr Then
                Return 1
            End If
        Next
        Return 0
    End Function
    ''' <summary>
    ''' Reports the regime's DipBlock flag as 1 or 0; cardnr is not used.
    ''' </summary>
    Function CheckDiplomaticBlock(ByVal regnr As Integer, ByVal cardnr As Integer, ByVal data3 As Integer, ByVal data4 As Integer) As Integer
        Dim antal As Integer = 0
        If game.Data.RegimeObj(regnr).DipBlock = True Then
            Return 1
        Else
            Return 0
        End If
    End Function
    Function CheckSleep(ByVal regnr As Integer, ByVal cardnr As Integer, ByVal data3 As Integer, ByVal data4 As Integer) As Integer
        If game.Data.RegimeObj(regnr).Sleep = True Then
            Return 1
        Else
            Return 0
        End If
    End Function
    ''' <summary>
    ''' Same search as CheckHasActionCard, but over ActionCardHistory, so cards that appear in the
    ''' history list still count.
    ''' </summary>
    Function CheckHistoryHasActionCard(ByVal regnr As Integer, ByVal cardnr As Integer, ByVal data3 As Integer, ByVal data4 As Integer) As Integer
        Dim antal As Integer = 0
        Dim ac As Integer
        For ac = 0 To game.Data.RegimeObj(regnr).ActionCardHistoryCounter
            If game.Data.RegimeObj(regnr).ActionCardHistory(ac) = cardnr Then
                Return 1
            End If
        Next
        Return 0
    End Function
    ''' <summary>
    ''' Sums Qty, not power points, of subformations of exactly type sftype inside the area. Unlike
    ''' Checksftypeinxy, sftype -1 matches nothing here, while regime -1 accepts units of any
    ''' regime.
    ''' </summary>
    Function Checksftypeinarea(ByVal areaslot As Integer, ByVal areacode As Integer, ByVal sftype As Integer, ByVal regime As Integer) As Integer
        'data1=slot, data2=areacode, data3=sftype, data4=regime
        Dim a As Integer
        Dim u As Integer
        Dim hx As Integer
        Dim hy As Integer
        Dim sf1 As Integer
        Dim sf2 As Integer
        Dim antal As Integer = 0
        For hx = 0 To game.Data.MapObj(game.EditObj.EventMap).MapWidth
            For hy = 0 To game.Data.MapObj(game.EditObj.EventMap).MapHeight
                If game.Data.MapObj(game.EditObj.EventMap).HexObj(hx, hy).AreaCode(areaslot) = areacode Then
                    For a = 0 To game.Data.MapObj(game.EditObj.EventMap).HexObj(hx, hy).UnitCounter
                        u = game.Data.MapObj(game.EditObj.EventMap).HexObj(hx, hy).UnitList(a)
                        If game.Data.UnitObj(u).Regime = regime Or regime = -1 Then
                            ' Walking the subformation list backwards gives the same total as
                            ' walking it forwards, since only quantities are added.
                            For sf1 = game.Data.UnitObj(u).SFCount To 0 Step -1
                                sf2 = game.Data.UnitObj(u).SFList(sf1)
                                If game.Data.SFObj(sf2).Type = sftype Then
                                    antal += game.Data.SFObj(sf2).Qty
                                End If
                            Next sf1
                        End If
                    Next
                End If
            Next
        Next
        Checksftypeinarea = antal
    End Function
    ''' <summary>
    ''' Sums GetPowerPtsAbsolute over matching units in an area, or over the whole map when areaslot
    ''' is -1. A unit matches when its own regime or its regime's UberRegime equals regime, and
    ''' regime -1 accepts every unit.
    ''' </summary>
    Function Checkpowerpointsinarea(ByVal areaslot As Integer, ByVal areacode As Integer, ByVal regime As Integer, ByVal val4 As Integer) As Integer
        Dim a As Integer
        Dim hx As Integer
        Dim hy As Integer
        Dim qvar As Integer
        Dim antal As Integer = 0
        For hx = 0 To game.Data.MapObj(game.EditObj.EventMap).MapWidth
            For hy = 0 To game.Data.MapObj(game.EditObj.EventMap).MapHeight
                ' The world-wide branch ignores areacode and visits every hex; otherwise only
                ' hexes whose areaslot entry equals areacode are counted.
                If areaslot = -1 Then ' total world count
                    For a = 0 To game.Data.MapObj(game.EditObj.EventMap).HexObj(hx, hy).UnitCounter
                        qvar = game.Data.MapObj(game.EditObj.EventMap).HexObj(hx, hy).UnitList(a)
                        If game.Data.UnitObj(qvar).Regime = regime Or game.Data.RegimeObj(game.Data.UnitObj(qvar).Regime).UberRegime = regime Or regime = -1 Then
                            ' val4 above 0 selects the True form of GetPowerPtsAbsolute's first
                            ' flag; 0 or below selects False. The second flag is always True.
                            If val4 > 0 Then
                                antal += game.HandyFunctionsObj.GetPowerPtsAbsolute(qvar, True, True)
                            Else
                                antal += game.HandyFunctionsObj.GetPowerPtsAbsolute(qvar, False, True)
                            End If
                        End If
                    Next
                Else
                    If game.Data.MapObj(game.EditObj.EventMap).HexObj(hx, hy).AreaCode(areaslot) = areacode Then
                        For a = 0 To game.Data.MapObj(game.EditObj.EventMap).HexObj(hx, hy).UnitCounter
                            qvar = game.Data.MapObj(game.EditObj.EventMap).HexObj(hx, hy).UnitList(a)
                            If game.Data.UnitObj(qvar).Regime = regime Or game.Data.RegimeObj(game.Data.UnitObj(qvar).Regime).UberRegime = regime Or regime = -1 Then
                                If val4 > 0 Then
                                    antal += game.HandyFunctionsObj.GetPowerPtsAbsolute(qvar, True, True)
                                Else
                                    antal += game.HandyFunctionsObj.GetPowerPtsAbsolute(qvar, False, True)
                                End If
                            End If
                        Next
                    End If
                End If
            Next
        Next
        Checkpowerpointsinarea = antal
    End Function
    ''' <summary>
    ''' Sums subformation Qty for units on hex (x, y), filtered by sftype and regime, where -1
    ''' accepts any value. The whole map is scanned but only the matching hex is used, so
    ''' coordinates outside the map give 0 instead of an index error.
    ''' </summary>
    Function Checksftypeinxy(ByVal x As Integer, ByVal y As Integer, ByVal sftype As Integer, ByVal regime As Integer) As Integer
        Dim a As Integer
        Dim u As Integer
        Dim hx As Integer
        Dim hy As Integer
        Dim sf1 As Integer
        Dim sf2 As Integer
        Dim antal As Integer = 0
        For hx = 0 To game.Data.MapObj(game.EditObj.EventMap).MapWidth
            For hy = 0 To game.Data.MapObj(game.EditObj.EventMap).MapHeight
                If hx = x And hy = y Then
                    For a = 0 To game.Data.MapObj(game.EditObj.EventMap).HexObj(hx, hy).UnitCounter
                        u = game.Data.MapObj(game.EditObj.EventMap).HexObj(hx, hy).UnitList(a)
                        If game.Data.UnitObj(u).Regime = regime Or regime = -1 Then
                            For sf1 = game.Data.UnitObj(u).SFCount To 0 Step -1
                                sf2 = game.Data.UnitObj(u).SFList(sf1)
                                If game.Data.SFObj(sf2).Type = sftype Or sftype = -1 Then
                                    antal += game.Data.SFObj(sf2).Qty
                                End If
                            Next sf1
                        End If
                    Next
                End If
            Next
        Next
        Checksftypeinxy = antal
    End Function
    ''' <summary>
    ''' Sums the regime's SKills table over subformation types and over rounds 1 to the current
    ''' Round. type -1 and round -1 take all values. report 0 adds raw kill counts and report 1
    ''' weights them by the type's PowerPts. Any other report value, or a round later than the
    ''' current one, gives 0.
    ''' </summary>
    Function CheckRegimeKills(ByVal regnr As Integer, ByVal type As Integer, ByVal round As Integer, ByVal report As Integer) As Integer
        Dim qvar As Integer = 0
        Dim t As Integer
        Dim r As Integer
        For r = 1 To game.Data.Round
            For t = 0 To game.Data.SFTypeCounter
                If type = -1 Or type = t Then
                    If round = -1 Or r = round Then
                        If report = 0 Then
                            qvar += game.Data.RegimeObj(regnr).SKills(t, r)
                        ElseIf report = 1 Then
                            qvar += game.Data.RegimeObj(regnr).SKills(t, r) * game.Data.SFTypeObj(t).PowerPts
                        End If
                    End If
                End If
            Next
        Next
        Return qvar
    End Function
    ''' <summary>
    ''' Same summing rules as CheckRegimeKills, applied to the SLoss table of losses.
    ''' </summary>
    Function CheckRegimeLosses(ByVal regnr As Integer, ByVal type As Integer, ByVal round As Integer, ByVal report As Integer) As Integer
        Dim qvar As Integer = 0
        Dim t As Integer
        Dim r As Integer
        For r = 1 To game.Data.Round
            For t = 0 To game.Data.SFTypeCounter
                If type = -1 Or type = t Then
                    If round = -1 Or r = round Then
                        If report = 0 Then
                            qvar += game.Data.RegimeObj(regnr).SLoss(t, r)
                        ElseIf report = 1 Then
                            qvar += game.Data.RegimeObj(regnr).SLoss(t, r) * game.Data.SFTypeObj(t).PowerPts
                        End If
                    End If
                End If
            Next
        Next
        Return qvar
    End Function
    ''' <summary>
    ''' Same round and type filters over the SProd table. report 1 adds only entries whose
    ''' ItemTypeObj maps to a subformation type, weighted by that type's PowerPts.
    ''' </summary>
    Function CheckRegimeProduction(ByVal regnr As Integer, ByVal type As Integer, ByVal round As Integer, ByVal report As Integer) As Integer
        Dim qvar As Integer = 0
        Dim t As Integer
        Dim r As Integer
        For r = 1 To game.Data.Round
            For t = 0 To game.Data.SFTypeCounter
                If type = -1 Or type = t Then
                    If round = -1 Or r = round Then
                        If report = 0 Then
                            qvar += game.Data.RegimeObj(regnr).SProd(t, r)
                        ElseIf report = 1 AndAlso game.Data.ItemTypeObj(t).IsSFType > -1 Then
                            qvar += game.Data.RegimeObj(regnr).SProd(t, r) * game.Data.SFTypeObj(game.Data.ItemTypeObj(t).IsSFType).PowerPts
                        End If
                    End If
                End If
            Next
        Next
        Return qvar
    End Function
    Function CheckRegimeCount(ByVal val1 As Integer, ByVal val2 As Integer, ByVal val3 As Integer, ByVal report As Integer) As Integer
        Return game.Data.RegimeCounter

    End Function
    ''' <summary>
    ''' Returns 1 when (x2, y2) is one of the six hexes HexNeighbour gives around (x, y). An off-map
    ''' first hex returns 0, and a hex is never reported as its own neighbour unless HexNeighbour
    ''' returns it.
    ''' </summary>
    Function CheckIfNeighbour(ByVal x As Integer, ByVal y As Integer, ByVal x2 As Integer, ByVal y2 As Integer) As Integer
        Dim i As Integer
        Dim hexsidedir As Coordinate
        If x < 0 Or y < 0 Then Return 0
        If x > game.Data.MapObj(game.EditObj.EventMap).MapWidth Or y > game.Data.MapObj(game.EditObj.EventMap).MapHeight Then Return 0
        For i = 1 To 6
            hexsidedir = game.HandyFunctionsObj.HexNeighbour(x, y, game.EditObj.EventMap, i)
            If hexsidedir.x = x2 And hexsidedir.y = y2 Then Return 1
        Next
        Return 0
    End Function
    ''' <summary>
    ''' Off-map start coordinates return 999 rather than reaching Distance; only x and y are
    ''' range-checked, not x2 and y2.
    ''' </summary>
    Function CheckDistance(ByVal x As Integer, ByVal y As Integer, ByVal x2 As Integer, ByVal y2 As Integer) As Integer
        If x < 0 Or y < 0 Then Return 999
        If x > game.Data.MapObj(game.EditObj.EventMap).MapWidth Or y > game.Data.MapObj(game.EditObj.EventMap).MapHeight Then Return 999
        Return game.HandyFunctionsObj.Distance(x, y, game.EditObj.EventMap, x2, y2, game.EditObj.EventMap, 9999)
    End Function
    ''' <summary>
    ''' Like Checksftypeinxy, but filters by the subformation type's UnitGroup and adds PowerPts
    ''' times Qty instead of Qty. sftypegroup -1 accepts every group.
    ''' </summary>
    Function Checksftypegroupinxy(ByVal x As Integer, ByVal y As Integer, ByVal sftypegroup As Integer, ByVal regime As Integer) As Integer
        Dim a As Integer
        Dim u As Integer
        Dim hx As Integer
        Dim hy As Integer
        Dim sf1 As Integer
        Dim sf2 As Integer
        Dim antal As Integer = 0
        For hx = 0 To game.Data.MapObj(game.EditObj.EventMap).MapWidth
            For hy = 0 To game.Data.MapObj(game.EditObj.EventMap).MapHeight
                If hx = x And hy = y Then
                    For a = 0 To game.Data.MapObj(game.EditObj.EventMap).HexObj(hx, hy).UnitCounter
                        u = game.Data.MapObj(game.EditObj.EventMap).HexObj(hx, hy).UnitList(a)
                        If game.Data.UnitObj(u).Regime = regime Or regime = -1 Then
                            For sf1 = game.Data.UnitObj(u).SFCount To 0 Step -1
                                sf2 = game.Data.UnitObj(u).SFList(sf1)
                                If game.Data.SFTypeObj(game.Data.SFObj(sf2).Type).UnitGroup = sftypegroup Or sftypegroup = -1 Then
                                    antal += game.Data.SFTypeObj(game.Data.SFObj(sf2).Type).PowerPts * game.Data.SFObj(sf2).Qty
                                End If
                            Next sf1
                        End If
                    Next
                End If
            Next
        Next
        Return antal
    End Function
    Function CheckResearch(ByVal reg As Integer, ByVal res As Integer, ByVal dat3 As Integer, ByVal y2 As Integer) As Integer
        If game.Data.RegimeObj(reg).ResField(res) = True Then Return 1
        Return 0
    End Function
    ''' <summary>
    ''' Returns the regime's ProdBonus value unchanged.
    ''' </summary>
    Function CheckAISpeed(ByVal reg As Integer, ByVal res As Integer, ByVal dat3 As Integer, ByVal y2 As Integer) As Integer
        Return game.Data.RegimeObj(reg).ProdBonus
    End Function
    ''' <summary>
    ''' UnitCounter is the highest unit index the loops here visit, so an event comparing against it
    ''' works with that index rather than a count.
    ''' </summary>
    Function CheckTotalUnits(ByVal dat1 As Integer, ByVal dat2 As Integer, ByVal dat3 As Integer, ByVal y2 As Integer) As Integer
        Return game.Data.UnitCounter
    End Function
    Function CheckUnitOwner(ByVal dat1 As Integer, ByVal dat2 As Integer, ByVal dat3 As Integer, ByVal y2 As Integer) As Integer
        Return game.Data.UnitObj(dat1).Regime
    End Function
    ''' <summary>
    ''' Returns -1 for units with a PreDef entry. For other units it returns TempOwner when one is
    ''' set, with -1 meaning none, and otherwise the unit's own Regime.
    ''' </summary>
    Function CheckUnittempOwner(ByVal dat1 As Integer, ByVal dat2 As Integer, ByVal dat3 As Integer, ByVal y2 As Integer) As Integer
        If game.Data.UnitObj(dat1).PreDef > -1 Then Return -1
        If game.Data.UnitObj(dat1).Regime > -1 Then
            If game.Data.UnitObj(dat1).TempOwner = -1 Then
                Return game.Data.UnitObj(dat1).Regime
            Else
                Return game.Data.UnitObj(dat1).TempOwner
            End If
        End If
        Return -1
    End Function
    Function CheckUnitX(ByVal dat1 As Integer, ByVal dat2 As Integer, ByVal dat3 As Integer, ByVal y2 As Integer) As Integer
        Return game.Data.UnitObj(dat1).X
    End Function
    Function CheckUnitY(ByVal dat1 As Integer, ByVal dat2 As Integer, ByVal dat3 As Integer, ByVal y2 As Integer) As Integer
        Return game.Data.UnitObj(dat1).Y
    End Function
    Function CheckUnitHQ(ByVal dat1 As Integer, ByVal dat2 As Integer, ByVal dat3 As Integer, ByVal y2 As Integer) As Integer
        Return game.Data.UnitObj(dat1).HQ
    End Function
    ''' <summary>
    ''' Returns the ID of the linked historical unit, not its index, or -1 when the unit has none.
    ''' </summary>
    Function CheckUnithistorical(ByVal dat1 As Integer, ByVal dat2 As Integer, ByVal dat3 As Integer, ByVal y2 As Integer) As Integer
        If game.Data.UnitObj(dat1).Historical > -1 Then
            Return game.Data.HistoricalUnitObj(game.Data.UnitObj(dat1).Historical).ID
        Else
            Return -1
        End If
    End Function
    Function CheckUnitishq(ByVal dat1 As Integer, ByVal dat2 As Integer, ByVal dat3 As Integer, ByVal y2 As Integer) As Integer
        If game.Data.UnitObj(dat1).IsHQ Then
            Return 1
        Else
            Return 0
        End If
    End Function
    ''' <summary>
    ''' Returns the raw relation value that CheckWar and CheckPeace test for 0 and 1.
    ''' </summary>
    Function CheckRelation(ByVal dat1 As Integer, ByVal dat2 As Integer, ByVal dat3 As Integer, ByVal y2 As Integer) As Integer
        Return game.Data.RegimeObj(dat1).RegimeRel(dat2)
    End Function
    ''' <summary>
    ''' Walks HQ links upwards from dat1 and returns 1 when dat2 is met on the way, otherwise 0. The
    ''' loop stops when a unit has HQ -1.
    ''' </summary>
    Function CheckUnitInHqChain(ByVal dat1 As Integer, ByVal dat2 As Integer, ByVal dat3 As Integer, ByVal y2 As Integer) As Integer
        Dim cnt As Integer
        While game.Data.UnitObj(dat1).HQ > -1
            ' The step counter ends the walk after 99 links and returns 0, so a cyclic HQ chain
            ' cannot loop forever.
            cnt += 1 : If cnt > 99 Then Return 0
            If dat1 = dat2 Then Return 1
            If game.Data.UnitObj(dat1).HQ = dat2 Then Return 1
            dat1 = game.Data.UnitObj(dat1).HQ
        End While
        Return 0
    End Function
    Function CheckUnitHQPower(ByVal dat1 As Integer, ByVal dat2 As Integer, ByVal dat3 As Integer, ByVal y2 As Integer) As Integer
        Return game.HandyFunctionsObj.Gethqpow(dat1, False)
    End Function
    ''' <summary>
    ''' For HQ units with a historical entry, returns StaffSize as a percentage of the group's power
    ''' points, capped at 100; for example StaffSize 30 against 120 points gives 25. Non-HQ units
    ''' return 0.
    ''' </summary>
    Function CheckUnitCommanderStaffPercent(ByVal dat1 As Integer, ByVal dat2 As Integer, ByVal dat3 As Integer, ByVal y2 As Integer) As Integer
        Dim p As Integer
        If Not game.Data.UnitObj(dat1).IsHQ Then Return 0
        If game.Data.UnitObj(dat1).Historical > -1 Then
            p = game.Data.UnitObj(dat1).Historical
            If game.Data.HistoricalUnitObj(p).StaffSize > 0 Then
                ' Math.Max(1, ...) keeps the divisor at least 1, so a group with no power points
                ' cannot cause a division by zero and the cap keeps the result at 100.
                Return Math.Min(100, CInt(100 * (game.Data.HistoricalUnitObj(p).StaffSize / Math.Max(1, game.HandyFunctionsObj.GetGroupPowerPoints(dat1)))))
            End If
            Return 0
        End If
    End Function

End Class
