Partial Public Class ProcessingClass

    ''' <summary>
    ''' Gives unit unr the officer his2, or exchanges everything the two officers carry. With his1 =
    ''' -1 only the unit's Historical index changes. Otherwise the unit's index is left alone and
    ''' the contents of the two historical records are traded field by field. Any unit pointing at
    ''' his1 or his2 keeps its index but now shows the other commander, and unr is not used in that
    ''' branch.
    ''' </summary>
    Sub SwapOfficer(ByVal regnr As Integer, ByVal his1 As Integer, ByVal his2 As Integer, ByVal unr As Integer)
        Dim s, t As String
        Dim N, c As Integer
        Dim CAE(), CAC(), CC(), CH() As Object

        ' Officers are charged only after round 0. The incoming officer's positive PP and the
        ' outgoing officer's negative PP are both taken from ResPts, since Math.Abs turns a
        ' negative PP into a cost. Example: his1 PP -3 and his2 PP 5 lower ResPts by 8. A PP of 0
        ' costs nothing. This runs before PP is swapped further down, so the charge uses the
        ' values from before the swap.
        If game.Data.Round > 0 Then
            ' if negative PP then spend
            If his1 > -1 AndAlso game.Data.HistoricalUnitObj(his1).PP < 0 Then
                game.Data.RegimeObj(regnr).ResPts -= Math.Abs(game.Data.HistoricalUnitObj(his1).PP)
            End If

            If game.Data.HistoricalUnitObj(his2).PP > 0 Then
                game.Data.RegimeObj(regnr).ResPts -= game.Data.HistoricalUnitObj(his2).PP
            End If
        End If

        If his1 = -1 Then
            'placing new officer in the unit, that was vacant
            game.Data.UnitObj(unr).Historical = his2
            ' Clearing Pool takes his2 out of the group of unassigned officers.
            game.Data.HistoricalUnitObj(his2).Pool = False
        Else
            'swap two existing officers

            'swap name
            s = game.Data.HistoricalUnitObj(his1).CommanderName
            game.Data.HistoricalUnitObj(his1).CommanderName = game.Data.HistoricalUnitObj(his2).CommanderName
            game.Data.HistoricalUnitObj(his2).CommanderName = s

            'swap desc
            s = game.Data.HistoricalUnitObj(his1).Descript
            game.Data.HistoricalUnitObj(his1).Descript = game.Data.HistoricalUnitObj(his2).Descript
            game.Data.HistoricalUnitObj(his2).Descript = s

            'swap filenames
            s = game.Data.HistoricalUnitObj(his1).CommanderFileName
            game.Data.HistoricalUnitObj(his1).CommanderFileName = game.Data.HistoricalUnitObj(his2).CommanderFileName
            game.Data.HistoricalUnitObj(his2).CommanderFileName = s

            ' No LoadSprites call follows, so the sprite IDs are swapped together with the file
            ' names to keep each record's sprite matching its file name.
            N = game.Data.HistoricalUnitObj(his1).CommanderSpriteID
            game.Data.HistoricalUnitObj(his1).CommanderSpriteID = game.Data.HistoricalUnitObj(his2).CommanderSpriteID
            game.Data.HistoricalUnitObj(his2).CommanderSpriteID = N


            s = game.Data.HistoricalUnitObj(his1).OverdrawFileName
            game.Data.HistoricalUnitObj(his1).OverdrawFileName = game.Data.HistoricalUnitObj(his2).OverdrawFileName
            game.Data.HistoricalUnitObj(his2).OverdrawFileName = s

            N = game.Data.HistoricalUnitObj(his1).OverdrawSpriteID
            game.Data.HistoricalUnitObj(his1).OverdrawSpriteID = game.Data.HistoricalUnitObj(his2).OverdrawSpriteID
            game.Data.HistoricalUnitObj(his2).OverdrawSpriteID = N

            'swap long values
            N = game.Data.HistoricalUnitObj(his1).StaffSize
            game.Data.HistoricalUnitObj(his1).StaffSize = game.Data.HistoricalUnitObj(his2).StaffSize
            game.Data.HistoricalUnitObj(his2).StaffSize = N

            N = game.Data.HistoricalUnitObj(his1).CombatMod
            game.Data.HistoricalUnitObj(his1).CombatMod = game.Data.HistoricalUnitObj(his2).CombatMod
            game.Data.HistoricalUnitObj(his2).CombatMod = N

            N = game.Data.HistoricalUnitObj(his1).MoraleMod
            game.Data.HistoricalUnitObj(his1).MoraleMod = game.Data.HistoricalUnitObj(his2).MoraleMod
            game.Data.HistoricalUnitObj(his2).MoraleMod = N

            N = game.Data.HistoricalUnitObj(his1).Xp
            game.Data.HistoricalUnitObj(his1).Xp = game.Data.HistoricalUnitObj(his2).Xp
            game.Data.HistoricalUnitObj(his2).Xp = N

            N = game.Data.HistoricalUnitObj(his1).TempVar1
            game.Data.HistoricalUnitObj(his1).TempVar1 = game.Data.HistoricalUnitObj(his2).TempVar1
            game.Data.HistoricalUnitObj(his2).TempVar1 = N

            N = game.Data.HistoricalUnitObj(his1).TempVar2
            game.Data.HistoricalUnitObj(his1).TempVar2 = game.Data.HistoricalUnitObj(his2).TempVar2
            game.Data.HistoricalUnitObj(his2).TempVar2 = N

            N = game.Data.HistoricalUnitObj(his1).TempVar3
            game.Data.HistoricalUnitObj(his1).TempVar3 = game.Data.HistoricalUnitObj(his2).TempVar3
            game.Data.HistoricalUnitObj(his2).TempVar3 = N

            ' The PP swap comes after the cost at the top has been charged, so that charge is not
            ' affected by it.
            N = game.Data.HistoricalUnitObj(his1).PP
            game.Data.HistoricalUnitObj(his1).PP = game.Data.HistoricalUnitObj(his2).PP
            game.Data.HistoricalUnitObj(his2).PP = N

            'swap short arrays
            'CAE, CAC, CC, CH
            'CAE, CAC

            ReDim CAE(game.Data.HistoricalUnitObj(his1).AutoEventCounter)
            ' Each counter is the highest index in use, not a count, so arrays are sized counter +
            ' 1. A counter of -1 gives an empty array, and the loops do not run.
            ReDim CAC(game.Data.HistoricalUnitObj(his1).AutoEventCounter)

            ' The variable-length arrays are swapped in three steps: his1's entries are copied out
            ' to temporaries, the counters are exchanged, then each record is rebuilt. The copy
            ' must come first, because the ReDim on his1 below discards its old contents.
            For N = 0 To game.Data.HistoricalUnitObj(his1).AutoEventCounter
                CAE(N) = game.Data.HistoricalUnitObj(his1).AutoEvent(N)
                CAC(N) = game.Data.HistoricalUnitObj(his1).AutoChance(N)
            Next N

            N = game.Data.HistoricalUnitObj(his1).AutoEventCounter
            game.Data.HistoricalUnitObj(his1).AutoEventCounter = game.Data.HistoricalUnitObj(his2).AutoEventCounter
            game.Data.HistoricalUnitObj(his2).AutoEventCounter = N

            ' The counter is already swapped here, so his1 is resized to his2's old length. The
            ' loop can read his2's arrays because they have not been touched yet.
            ReDim game.Data.HistoricalUnitObj(his1).AutoEvent(game.Data.HistoricalUnitObj(his1).AutoEventCounter)
            ReDim game.Data.HistoricalUnitObj(his1).AutoChance(game.Data.HistoricalUnitObj(his1).AutoEventCounter)
            For N = 0 To game.Data.HistoricalUnitObj(his1).AutoEventCounter
                game.Data.HistoricalUnitObj(his1).AutoEvent(N) = game.Data.HistoricalUnitObj(his2).AutoEvent(N)
                game.Data.HistoricalUnitObj(his1).AutoChance(N) = game.Data.HistoricalUnitObj(his2).AutoChance(N)
            Next N

            ' his2 is rebuilt from the temporaries, at the length that was his1's before the
            ' counter swap.
            ReDim game.Data.HistoricalUnitObj(his2).AutoEvent(game.Data.HistoricalUnitObj(his2).AutoEventCounter)
            ReDim game.Data.HistoricalUnitObj(his2).AutoChance(game.Data.HistoricalUnitObj(his2).AutoEventCounter)
            For N = 0 To game.Data.HistoricalUnitObj(his2).AutoEventCounter
                game.Data.HistoricalUnitObj(his2).AutoEvent(N) = CAE(N)
                game.Data.HistoricalUnitObj(his2).AutoChance(N) = CAC(N)
            Next N

            'CC, CH
            ReDim CC(game.Data.HistoricalUnitObj(his1).DeckCardCounter)
            ReDim CH(game.Data.HistoricalUnitObj(his1).DeckCardCounter)
            For N = 0 To game.Data.HistoricalUnitObj(his1).DeckCardCounter
                CC(N) = game.Data.HistoricalUnitObj(his1).DeckCard(N)
                CH(N) = game.Data.HistoricalUnitObj(his1).DeckChance(N)
            Next N

            ' The deck cards and their chances get the same copy, swap and rebuild sequence as the
            ' auto-events above.
            N = game.Data.HistoricalUnitObj(his1).DeckCardCounter
            game.Data.HistoricalUnitObj(his1).DeckCardCounter = game.Data.HistoricalUnitObj(his2).DeckCardCounter
            game.Data.HistoricalUnitObj(his2).DeckCardCounter = N

            ReDim game.Data.HistoricalUnitObj(his1).DeckCard(game.Data.HistoricalUnitObj(his1).DeckCardCounter)
            ReDim game.Data.HistoricalUnitObj(his1).DeckChance(game.Data.HistoricalUnitObj(his1).DeckCardCounter)
            For N = 0 To game.Data.HistoricalUnitObj(his1).DeckCardCounter
                game.Data.HistoricalUnitObj(his1).DeckCard(N) = game.Data.HistoricalUnitObj(his2).DeckCard(N)
                game.Data.HistoricalUnitObj(his1).DeckChance(N) = game.Data.HistoricalUnitObj(his2).DeckChance(N)
            Next N

            ReDim game.Data.HistoricalUnitObj(his2).DeckCard(game.Data.HistoricalUnitObj(his2).DeckCardCounter)
            ReDim game.Data.HistoricalUnitObj(his2).DeckChance(game.Data.HistoricalUnitObj(his2).DeckCardCounter)
            For N = 0 To game.Data.HistoricalUnitObj(his2).DeckCardCounter
                game.Data.HistoricalUnitObj(his2).DeckCard(N) = CC(N)
                game.Data.HistoricalUnitObj(his2).DeckChance(N) = CH(N)
            Next N

            ' RuleVar(355) decides what happens to the hands. At 0 both hands are emptied (counter
            ' -1 with a one-slot array). At 1 the hands are swapped like the decks. At any other
            ' value each hand stays with its own record and so does not follow the swapped
            ' commander.
            If game.Data.RuleVar(355) = 0 Then
                game.Data.HistoricalUnitObj(his1).HandCardCounter = -1
                ReDim game.Data.HistoricalUnitObj(his1).HandCard(0)
                game.Data.HistoricalUnitObj(his2).HandCardCounter = -1
                ReDim game.Data.HistoricalUnitObj(his2).HandCard(0)
            ElseIf game.Data.RuleVar(355) = 1 Then
                ' CC is reused as the temporary here; only one array is needed because hand cards
                ' carry no chance values.
                ReDim CC(game.Data.HistoricalUnitObj(his1).HandCardCounter)
                For N = 0 To game.Data.HistoricalUnitObj(his1).HandCardCounter
                    CC(N) = game.Data.HistoricalUnitObj(his1).HandCard(N)
                Next N

                N = game.Data.HistoricalUnitObj(his1).HandCardCounter
                game.Data.HistoricalUnitObj(his1).HandCardCounter = game.Data.HistoricalUnitObj(his2).HandCardCounter
                game.Data.HistoricalUnitObj(his2).HandCardCounter = N

                ReDim game.Data.HistoricalUnitObj(his1).HandCard(game.Data.HistoricalUnitObj(his1).HandCardCounter)
                For N = 0 To game.Data.HistoricalUnitObj(his1).HandCardCounter
                    game.Data.HistoricalUnitObj(his1).HandCard(N) = game.Data.HistoricalUnitObj(his2).HandCard(N)
                Next N

                ReDim game.Data.HistoricalUnitObj(his2).HandCard(game.Data.HistoricalUnitObj(his2).HandCardCounter)
                For N = 0 To game.Data.HistoricalUnitObj(his2).HandCardCounter
                    game.Data.HistoricalUnitObj(his2).HandCard(N) = CC(N)
                Next N

            End If
        End If
    End Sub

    ''' <summary>
    ''' Fills a historical record from a random row of the regime's officer pool list. Columns of
    ''' that row: 1 overdraw file, 2 PP, 3 staff size, 4 combat, 5 morale, 6 portrait list ID, 7 and
    ''' 8 deck list ID and draw count, 9 and 10 auto-event list ID and draw count, 11 and 12 first
    ''' and second name list IDs, 13 description, 14 to 16 temp vars. GetStringListByID turns list
    ''' IDs into indexes, with -1 meaning not found.
    ''' </summary>
    Sub RecruitOfficer(ByVal regnr As Integer, ByVal MakePay As Boolean, Optional ByVal OverWriteHis As Integer = -1, Optional ByVal OverWritePool As Integer = -1)
        Dim n, ol, i, j, k As Integer
        Dim s1, s2 As Integer


        ' The fee is taken before the pool list is looked up, so it is still charged if the method
        ' exits early at the missing-list or empty-draw checks below.
        If MakePay And game.Data.Round > 0 Then
            game.Data.RegimeObj(regnr).ResPts -= game.Data.RuleVar(345)
        End If

        k = game.Data.RegimeObj(regnr).OfficerPool
        ' A pool ID above -1 replaces the regime's own OfficerPool for this recruitment only.
        If OverWritePool > -1 Then
            k = OverWritePool
        End If

        k = game.HandyFunctionsObj.GetStringListByID(k)

        If k = -1 Then
            Exit Sub
        End If

        ol = GetRandomFromStringList(k)

        If ol = -1 Then
            Exit Sub
        End If

        ' With no target given, a new record is appended and marked Pool = True, ready for later
        ' assignment. Otherwise the given record is overwritten and marked as not in the pool. Its
        ' deck and auto-event counters are not reset here, so the draws below are appended to what
        ' it already holds.
        If OverWriteHis = -1 Then
            game.Data.AddHistoricalUnit()
            j = game.Data.HistoricalUnitCounter
            game.Data.HistoricalUnitObj(j).Pool = True
        Else
            j = OverWriteHis
            game.Data.HistoricalUnitObj(j).Pool = False
        End If
        game.Data.HistoricalUnitObj(j).TempRegime = regnr

        game.Data.HistoricalUnitObj(j).OverdrawFileName = game.Data.StringListObj(k).Data(ol, 1)
        ' Val reads the leading number of the cell text, and text with no leading number yields 0.
        game.Data.HistoricalUnitObj(j).PP = Val(game.Data.StringListObj(k).Data(ol, 2))
        game.Data.HistoricalUnitObj(j).StaffSize = Val(game.Data.StringListObj(k).Data(ol, 3))
        game.Data.HistoricalUnitObj(j).CombatMod = Val(game.Data.StringListObj(k).Data(ol, 4))
        game.Data.HistoricalUnitObj(j).MoraleMod = Val(game.Data.StringListObj(k).Data(ol, 5))
        game.Data.HistoricalUnitObj(j).Descript = game.Data.StringListObj(k).Data(ol, 13)
        game.Data.HistoricalUnitObj(j).TempVar1 = Val(game.Data.StringListObj(k).Data(ol, 14))
        game.Data.HistoricalUnitObj(j).TempVar2 = Val(game.Data.StringListObj(k).Data(ol, 15))
        game.Data.HistoricalUnitObj(j).TempVar3 = Val(game.Data.StringListObj(k).Data(ol, 16))

        ' Column 6 holds a list ID, not an index. If that list is not found, CommanderFileName
        ' keeps whatever value the record already had.
        s1 = Val(game.Data.StringListObj(k).Data(ol, 6))

        s1 = game.HandyFunctionsObj.GetStringListByID(s1)
        If s1 > -1 Then
            s2 = GetRandomFromStringList(s1)
            If s2 > -1 Then game.Data.HistoricalUnitObj(j).CommanderFileName = game.Data.StringListObj(s1).Data(s2, 1)
        End If


        ' Column 8 gives how many deck cards to draw, and each draw is independent, so the same
        ' card can appear more than once. Example: a count of 3 with a valid list raises
        ' DeckCardCounter by 3 and adds three entries. A count of 0 or less draws nothing.
        n = Val(game.Data.StringListObj(k).Data(ol, 8))
        For i = 1 To n
            s1 = Val(game.Data.StringListObj(k).Data(ol, 7))
            s1 = game.HandyFunctionsObj.GetStringListByID(s1)
            If s1 > -1 Then
                s2 = GetRandomFromStringList(s1)
                If s2 = -1 Then Continue For
                game.Data.HistoricalUnitObj(j).DeckCardCounter += 1
                ' The counter is raised first so it names the new last slot. ReDim Preserve grows
                ' both parallel arrays by one and keeps the earlier entries.
                ReDim Preserve game.Data.HistoricalUnitObj(j).DeckCard(game.Data.HistoricalUnitObj(j).DeckCardCounter)
                ReDim Preserve game.Data.HistoricalUnitObj(j).DeckChance(game.Data.HistoricalUnitObj(j).DeckCardCounter)
                game.Data.HistoricalUnitObj(j).DeckCard(game.Data.HistoricalUnitObj(j).DeckCardCounter) = game.Data.StringListObj(s1).Data(s2, 1)
                game.Data.HistoricalUnitObj(j).DeckChance(game.Data.HistoricalUnitObj(j).DeckCardCounter) = Val(game.Data.StringListObj(s1).Data(s2, 2))
                ' The drawn entry's text in column 3 is added to the description only when InStr
                ' does not find it there already, so repeated draws do not repeat the text.
                If InStr(game.Data.HistoricalUnitObj(j).Descript, game.Data.StringListObj(s1).Data(s2, 3)) <= 0 Then
                    game.Data.HistoricalUnitObj(j).Descript += " " & game.Data.StringListObj(s1).Data(s2, 3)
                End If

            End If
        Next i

        ' Auto-events are drawn the same way, using columns 9 and 10 instead of 7 and 8.
        n = Val(game.Data.StringListObj(k).Data(ol, 10))
        For i = 1 To n
            s1 = Val(game.Data.StringListObj(k).Data(ol, 9))
            s1 = game.HandyFunctionsObj.GetStringListByID(s1)
            If s1 > -1 Then
                s2 = GetRandomFromStringList(s1)
                If s2 = -1 Then Continue For
                game.Data.HistoricalUnitObj(j).AutoEventCounter += 1
                ReDim Preserve game.Data.HistoricalUnitObj(j).AutoEvent(game.Data.HistoricalUnitObj(j).AutoEventCounter)
                ReDim Preserve game.Data.HistoricalUnitObj(j).AutoChance(game.Data.HistoricalUnitObj(j).AutoEventCounter)
                game.Data.HistoricalUnitObj(j).AutoEvent(game.Data.HistoricalUnitObj(j).AutoEventCounter) = game.Data.StringListObj(s1).Data(s2, 1)
                game.Data.HistoricalUnitObj(j).AutoChance(game.Data.HistoricalUnitObj(j).AutoEventCounter) = Val(game.Data.StringListObj(s1).Data(s2, 2))
                If InStr(game.Data.HistoricalUnitObj(j).Descript, game.Data.StringListObj(s1).Data(s2, 3)) <= 0 Then
                    game.Data.HistoricalUnitObj(j).Descript += " " & game.Data.StringListObj(s1).Data(s2, 3)
                End If
            End If
        Next i


        ' The name is built from two lists: the first part replaces CommanderName, and the second
        ' is appended after a space. If the first list is missing, the second part is appended to
        ' the record's earlier name.
        s1 = Val(game.Data.StringListObj(k).Data(ol, 11))
        s1 = game.HandyFunctionsObj.GetStringListByID(s1)
        If s1 > -1 Then
            s2 = GetRandomFromStringList(s1)
            If s2 > -1 Then game.Data.HistoricalUnitObj(j).CommanderName = game.Data.StringListObj(s1).Data(s2, 1)
        End If


        s1 = Val(game.Data.StringListObj(k).Data(ol, 12))

        s1 = game.HandyFunctionsObj.GetStringListByID(s1)
        If s1 > -1 Then
            s2 = GetRandomFromStringList(s1)
            If s2 > -1 Then game.Data.HistoricalUnitObj(j).CommanderName += " " & game.Data.StringListObj(s1).Data(s2, 1)
        End If

        ' Sprites are loaded last, after the overdraw and commander file names have been set
        ' above.
        game.Data.HistoricalUnitObj(j).LoadSprites()

    End Sub


    ''' <summary>
    ''' Prepares the map for regime regnr. It clears DidMove on every unit and then visits every hex
    ''' of every map. All loop bounds are inclusive upper indexes. With resetAP, the regime's AP
    ''' penalty and battle counters are zeroed on every hex. Land hexes not owned by regnr then get
    ''' APPenalty = RuleVar(4) even when resetAP is False. Own hexes and sea hexes are left at their
    ''' reset or previous values.
    ''' </summary>
    Sub InitialAPPenalty(ByVal regnr As Integer, ByVal resetAP As Boolean)


        Dim i2, i3, i4, i5, landpenal As Integer

        For i2 = 0 To game.Data.UnitCounter
            game.Data.UnitObj(i2).DidMove = False
        Next i2

        For i3 = 0 To game.Data.MapCounter
            For i4 = 0 To game.Data.MapObj(i3).MapWidth
                For i5 = 0 To game.Data.MapObj(i3).MapHeight
                    If resetAP Then game.Data.MapObj(i3).HexObj(i4, i5).APPenalty(regnr) = 0
                    If resetAP Then game.Data.MapObj(i3).HexObj(i4, i5).BattleStack(regnr) = 0
                    If resetAP Then game.Data.MapObj(i3).HexObj(i4, i5).BattleStackAir(regnr) = 0
                    If resetAP Then game.Data.MapObj(i3).HexObj(i4, i5).BattleStackArt(regnr) = 0
                    If resetAP Then game.Data.MapObj(i3).HexObj(i4, i5).BattlePenalty(regnr) = 0
                    ' Unowned land (Regime -1) skips the relation lookup, which would otherwise
                    ' index RegimeRel with -1. landpenal stays 0, so such hexes always get the
                    ' penalty.
                    If game.Data.MapObj(i3).HexObj(i4, i5).Regime <> regnr Then
                        If Not game.Data.LandscapeTypeObj(game.Data.MapObj(i3).HexObj(i4, i5).LandscapeType).IsSea Then
                            landpenal = 0
                            If game.Data.MapObj(i3).HexObj(i4, i5).Regime > -1 Then
                                ' Example: for a hex owned by regime 3, RegimeRel(3) = 2 leaves it
                                ' without a penalty, while RegimeRel(3) = 1 gives it RuleVar(4).
                                If game.Data.RegimeObj(regnr).RegimeRel(game.Data.MapObj(i3).HexObj(i4, i5).Regime) = 2 Then landpenal = 1
                            End If
                            If landpenal = 0 Then
                                game.Data.MapObj(i3).HexObj(i4, i5).APPenalty(regnr) = game.Data.RuleVar(4)
                            End If
                        End If
                    End If
                Next i5
            Next i4
        Next i3
    End Sub


    ''' <summary>
    ''' Plays a card from the regime's own hand. The card number is read before RemoveActionCard so
    ''' it is taken from that hand slot before the slot is removed. The PP cost is always deducted,
    ''' even if it drives ResPts below zero. The selected unit goes to the event only for UnitSelect
    ''' cards, in the fifth argument, and the fourth argument is -1 because no playing unit is
    ''' involved.
    ''' </summary>
    Sub PlayCard(ByVal regnr As Integer, ByVal cardinhandnr As Integer)
        Dim cardnr, un As Integer
        cardnr = game.Data.RegimeObj(regnr).ActionCard(cardinhandnr)
        game.Data.RegimeObj(regnr).RemoveActionCard(cardinhandnr)

        game.Data.RegimeObj(regnr).ResPts -= game.Data.ActionCardObj(cardnr).PPCost

        If game.Data.ActionCardObj(cardnr).UnitSelect Then
            un = game.EditObj.UnitSelected
        Else
            un = -1
        End If

        game.EventRelatedObj.DoCheckSpecificEvent(game.Data.ActionCardObj(cardnr).ExecuteEvent, game.Data.ActionCardObj(cardnr).TempVar0, game.Data.ActionCardObj(cardnr).TempVar1, -1, un, -1, -1, -1, -1)

    End Sub

    ''' <summary>
    ''' Plays a card held by a unit's officer. The regime and officer come from the unit, and the
    ''' event runs before the card leaves the hand, with unr as the fourth argument. Only the first
    ''' matching card is removed. If cardnr is not in the hand, nothing is removed but the cost is
    ''' still charged.
    ''' </summary>
    Sub PlayCardByUnit(ByVal unr As Integer, ByVal cardnr As Integer)
        Dim i, y, j As Integer
        Dim regnr, hisnr As Integer
        Dim n As Integer
        regnr = game.Data.UnitObj(unr).Regime
        hisnr = game.Data.UnitObj(unr).Historical

        If game.Data.ActionCardObj(cardnr).UnitSelect Then
            n = game.EditObj.UnitSelected
        Else
            n = -1
        End If

        game.EventRelatedObj.DoCheckSpecificEvent(game.Data.ActionCardObj(cardnr).ExecuteEvent, game.Data.ActionCardObj(cardnr).TempVar0, game.Data.ActionCardObj(cardnr).TempVar1, unr, n, -1, -1, -1, -1)

        For i = 0 To game.Data.HistoricalUnitObj(hisnr).HandCardCounter
            If game.Data.HistoricalUnitObj(hisnr).HandCard(i) = cardnr Then
                ' Later entries are shifted left over the played card. Example: hand [4, 7, 9]
                ' with counter 2, playing 7, gives [4, 9, 9], then counter 1, and ReDim Preserve
                ' trims it to [4, 9].
                For y = i To game.Data.HistoricalUnitObj(hisnr).HandCardCounter - 1
                    game.Data.HistoricalUnitObj(hisnr).HandCard(y) = game.Data.HistoricalUnitObj(hisnr).HandCard(y + 1)
                Next y
                game.Data.HistoricalUnitObj(hisnr).HandCardCounter -= 1
                ' When the last card leaves, the counter becomes -1 and the loop exits before
                ' ReDim, because an array cannot be preserved at an upper bound of -1. The old
                ' slot stays in the array but lies beyond the counter.
                If game.Data.HistoricalUnitObj(hisnr).HandCardCounter <= -1 Then Exit For
                ReDim Preserve game.Data.HistoricalUnitObj(hisnr).HandCard(game.Data.HistoricalUnitObj(hisnr).HandCardCounter)
                Exit For
            End If
        Next i

        game.Data.RegimeObj(regnr).ResPts -= game.Data.ActionCardObj(cardnr).PPCost

    End Sub


    ''' <summary>
    ''' Runs only the card's event: no hand is changed and no PP is charged. A selected unit is
    ''' passed for UnitSelect cards in the same argument position as in the other PlayCard.
    ''' </summary>
    Sub PlayCard(ByVal cardnr As Integer)
        Dim n As Integer
        If game.Data.ActionCardObj(cardnr).UnitSelect Then
            n = game.EditObj.UnitSelected
        Else
            n = -1
        End If

        game.EventRelatedObj.DoCheckSpecificEvent(game.Data.ActionCardObj(cardnr).ExecuteEvent, game.Data.ActionCardObj(cardnr).TempVar0, game.Data.ActionCardObj(cardnr).TempVar1, -1, n, -1, -1, -1, -1)
    End Sub

    ''' <summary>
    ''' Marks every unit as not selectable before the card's pre-event runs, so the event starts
    ''' from no selectable units. Here the selected unit goes in the fourth argument, not the fifth
    ''' used by the PlayCard overloads. PreExecuteEvent is passed as it stands, without the above -1
    ''' check the other overload makes.
    ''' </summary>
    Sub PlayCardPreEvent(ByVal cardnr As Integer)
        Dim i, n As Integer
        If game.Data.ActionCardObj(cardnr).UnitSelect Then
            n = game.EditObj.UnitSelected
        Else
            n = -1
        End If

        For i = 0 To game.Data.UnitCounter
            game.Data.UnitObj(i).TempUnitSelectable = False
        Next
        game.EventRelatedObj.DoCheckSpecificEvent(game.Data.ActionCardObj(cardnr).PreExecuteEvent, game.Data.ActionCardObj(cardnr).TempVar0, game.Data.ActionCardObj(cardnr).TempVar1, n, -1, -1, -1, -1, -1)
    End Sub

    ''' <summary>
    ''' Looks up the card in the regime's hand without removing it or charging its cost. It clears
    ''' TempUnitSelectable on all units first, then runs the pre-event only when one is set (above
    ''' -1), with no unit arguments.
    ''' </summary>
    Sub PlayCardPreEvent(ByVal regnr As Integer, ByVal cardinhandnr As Integer)
        Dim i, cardnr As Integer
        For i = 0 To game.Data.UnitCounter
            game.Data.UnitObj(i).TempUnitSelectable = False
        Next

        cardnr = game.Data.RegimeObj(regnr).ActionCard(cardinhandnr)

        If game.Data.ActionCardObj(cardnr).PreExecuteEvent > -1 Then
            game.EventRelatedObj.DoCheckSpecificEvent(game.Data.ActionCardObj(cardnr).PreExecuteEvent, game.Data.ActionCardObj(cardnr).TempVar0, game.Data.ActionCardObj(cardnr).TempVar1, -1, -1, -1, -1, -1, -1)
        End If
    End Sub


End Class
