Partial Public Class NewAIClass

#Region "Init HQ"

    ''' <summary>
    ''' Attaches every placed, non-HQ unit of the side to move to its group's headquarters, one
    ''' group at a time. Links are set through ProcessingObj.SetUnitHq, unlike ChangingHQs, which
    ''' writes the HQ field directly.
    ''' </summary>
    Public Sub InitUnitHQs()

        ' Always True, so every log line below is written.
        Dim window As Boolean = True

        If window = True Then AddLog("----------------------")
        If window = True Then AddLog("----------------------")
        If window = True Then AddLog("INITUNITHQ")

        For s As Integer = 0 To GroupCounter
            ' SetHq may be any unit of the group (see the fallbacks in GetGroupHQ), while GetHq
            ' replaces a non-HQ pick with the HQ that unit itself answers to.
            Dim SetHq As Integer = GetGroupHQ(s)
            Dim GetHq As Integer = GetRealGroupHQ(s)

            ' A non-HQ pick is dropped here so that the first branch uses GetHq instead; if the
            ' picked unit has no HQ, GetHq is -1 and the group is left unchanged.
            If SetHq > -1 AndAlso game.Data.UnitObj(SetHq).IsHQ = False Then
                SetHq = -1
            End If

            If SetHq <= -1 Then
                For s1 As Integer = 0 To game.Data.UnitCounter

                    ' Only non-predefined units are touched, and membership is tested through
                    ' GetRegime rather than the raw Regime field; X > -1 keeps out units that are
                    ' not on the map.
                    If game.Data.UnitObj(s1).PreDef = -1 And GetRegime(game.Data.UnitObj(s1).Regime) = GetGameDataTurn() Then
                        If game.Data.UnitObj(s1).X > -1 And Not game.Data.UnitObj(s1).IsHQ And game.Data.UnitObj(s1).AIGroup = s Then
                            If game.Data.UnitObj(s1).HQ <> GetHq Or game.Data.UnitObj(s1).HQ = -1 Then
                                ' In this branch units are moved with no power comparison.
                                If GetHq <> -1 Then
                                    game.ProcessingObj.SetUnitHq(s1, GetHq, False)

                                    If window = True Then AddLog("Set unit " & game.Data.UnitObj(s1).Name & " to HQ " & game.Data.UnitObj(GetHq).Name)
                                End If

                            End If
                        End If

                    End If
                Next
            Else
                If game.Data.UnitObj(SetHq).IsHQ = True Then

                    For s1 As Integer = 0 To game.Data.UnitCounter

                        If game.Data.UnitObj(s1).PreDef = -1 And GetRegime(game.Data.UnitObj(s1).Regime) = GetGameDataTurn() Then
                            If game.Data.UnitObj(s1).X > -1 And Not game.Data.UnitObj(s1).IsHQ And game.Data.UnitObj(s1).AIGroup = s Then
                                If game.Data.UnitObj(s1).HQ <> SetHq Or game.Data.UnitObj(s1).HQ = -1 Then
                                    ' Compares the unit's HQ power now with its power under SetHq.
                                    ' A tie counts as a gain, so POW 60 and powifhq 60 switches,
                                    ' while powifhq 0 never switches unless the unit has no HQ at
                                    ' all.
                                    Dim POW As Integer = game.HandyFunctionsObj.Gethqpow(s1, False)
                                    Dim powifhq As Integer = game.HandyFunctionsObj.Gethqpowifhqis(s1, SetHq, False)

                                    If (powifhq >= POW And powifhq > 0) Or game.Data.UnitObj(s1).HQ = -1 Then
                                        game.ProcessingObj.SetUnitHq(s1, SetHq, False)

                                        If window = True Then AddLog("Set unit " & game.Data.UnitObj(s1).Name & " to HQ " & game.Data.UnitObj(SetHq).Name)
                                    End If

                                End If
                            End If

                        End If
                    Next
                End If

            End If
        Next
    End Sub

    ''' <summary>
    ''' Adds up whole groups represented under hq. Each group with at least one unit directly under
    ''' hq is counted once, and every unit of that group in Data.Turn's regime adds its
    ''' GetPowerPtsAbsolute, wherever it is and whatever HQ it has. For example, two group-2 units
    ''' and one group-3 unit under hq, with four units in group 2 and two in group 3, give the power
    ''' of all six.
    ''' </summary>
    Function GetPowerPointsUnderCommand(ByVal hq As Integer) As Integer
        Dim sum As Integer = 0
        Dim groupchecked As Boolean()

' One flag per group index 0..GroupCounter, so a group with several units under hq is summed only
' once.
ReDim groupchecked(Me.GroupCounter)


For s As Integer = 0 To game.Data.UnitCounter
	If game.Data.UnitObj(s).HQ = hq Then
	Dim group As Integer = game.Data.UnitObj(s).AIGroup
	
	' Units whose group index is negative or above GroupCounter are ignored.
	If group > -1 And group <= Me.GroupCounter Then
		If groupchecked(group) = False Then
			groupchecked(group) = True
			
		For u As Integer = 0 To game.Data.UnitCounter	
			 If game.Data.UnitObj(u).Regime = game.Data.Turn And game.Data.UnitObj(u).AIGroup = group Then
				sum = sum + game.HandyFunctionsObj.GetPowerPtsAbsolute(u, False, True)
			 End If
		 Next
		 
		End If
		 
	End If
	End If
Next
Return sum

End Function

    ''' <summary>
    ''' Three passes rework HQ links for the side whose turn it is, all by writing UnitObj.HQ
    ''' directly. First, HQs of group types 7, 6 and 5 that lack supply are hung under a close,
    ''' well-supplied HQ of the next type up. Second, from round 2 on, short-supplied non-HQ units
    ''' move to the closest HQ. Last, units without an HQ get one, and units under another group's
    ''' HQ are pulled back to a nearby HQ of their own group.
    ''' </summary>
    Sub ChangingHQs()

Dim Newhq As Integer
Dim AddOn As Integer

Dim temphq() As Integer
' Per-HQ tally of how many units use each HQ, indexed by the HQ's unit index, so it needs
' UnitCounter + 1 slots.
ReDim temphq(game.Data.UnitCounter)

' Descending order: type-7 HQs are relinked before type 6, and type 6 before type 5, so a lower HQ
' can be placed under an HQ whose own link was already set earlier in this loop.
For gr As Integer = 7 To 5 Step -1
   
For s = 0 To game.Data.UnitCounter
	 If game.Data.UnitObj(s).PreDef = -1 And game.Data.UnitObj(s).IsHQ Then

        If game.Data.UnitObj(s).Regime = game.Data.Turn And game.Data.UnitObj(s).X > -1 Then
            If game.Data.UnitObj(s).PreDef = -1 Then
                If GroupType(game.Data.UnitObj(s).AIGroup) = gr Then
                        ' Only HQs short of supply, or with no supply requirement at all, are
                        ' considered.
                        If game.Data.UnitObj(s).SupplyInReq > game.Data.UnitObj(s).SupplyIn Or game.Data.UnitObj(s).SupplyInReq = 0 Then


                            ' The progress counter cycles through 0..100, wrapping to 0 once it
                            ' passes 100.
                            game.EditObj.AIProgressNow = game.EditObj.AIProgressNow + 1
                            If game.EditObj.AIProgressNow > 100 Then
                                game.EditObj.AIProgressNow = 0
                            End If
							
							
                            Dim CheckHq As Integer = game.Data.UnitObj(s).HQ
                            If CheckHq > -1 Then

                                ' Fills TempValue(0) with move costs from this HQ's hex; every
                                ' Value(x, y) read below is the cost for unit s to reach that hex.
                                game.HandyFunctionsObj.MakeMovePrediction2(game.Data.Turn, game.Data.RuleVar(99), 99, game.Data.RuleVar(3), game.Data.UnitObj(s).X, game.Data.UnitObj(s).Y, game.Data.UnitObj(s).Map, True, True, True, True, False, True, False, False, False, False, False, 0, False, False, False, False, -1, -1, -1, -1, 0, 9999, -1, 0)

                                ' The cost to the current superior HQ sets the search mode. Beyond
                                ' RuleVar(3) gives -2, which widens the candidate range; beyond
                                ' RuleVar(52) gives -1; otherwise CheckHq stays a unit index, the
                                ' link is kept and the search is skipped. An HQ with no superior
                                ' (-1) always searches.
                                If game.EditObj.TempValue(0).Value(game.Data.UnitObj(CheckHq).X, game.Data.UnitObj(CheckHq).Y) > game.Data.RuleVar(3) Then
                                    CheckHq = -2
                                ElseIf game.EditObj.TempValue(0).Value(game.Data.UnitObj(CheckHq).X, game.Data.UnitObj(CheckHq).Y) > game.Data.RuleVar(52) Then
                                    CheckHq = -1
                                End If
                            End If
                            If CheckHq < 0 Then

                                Newhq = -1
                                AddOn = -1
                                    Dim iQuickMoveCost As Integer = 9999
                                    For s1 = 0 To game.Data.UnitCounter
                                    If game.Data.UnitObj(s1).PreDef = -1 And game.Data.UnitObj(s1).IsHQ Then
                                        If game.Data.UnitObj(s1).Regime = game.Data.Turn And game.Data.UnitObj(s1).X > -1 Then
                                            ' A candidate must hold more than half its
                                            ' requirement. Because / divides in floating point, a
                                            ' requirement of 15 means at least 8 supply in.
                                            If game.Data.UnitObj(s1).PreDef = -1 And game.Data.UnitObj(s1).SupplyIn > game.Data.UnitObj(s1).SupplyInReq / 2 Then
                                                If GroupType(game.Data.UnitObj(s1).AIGroup) = gr + 1 Then


                                                    ' A candidate within RuleVar(51) always qualifies;
                                                    ' when the current HQ was out of RuleVar(3) range,
                                                    ' anything within RuleVar(3) also does.
                                                    If (game.EditObj.TempValue(0).Value(game.Data.UnitObj(s1).X, game.Data.UnitObj(s1).Y) <= game.Data.RuleVar(51)) Or (CheckHq = -2 And game.EditObj.TempValue(0).Value(game.Data.UnitObj(s1).X, game.Data.UnitObj(s1).Y) <= game.Data.RuleVar(3)) Then
                                                        ' Strict less-than keeps the first candidate in unit
                                                        ' order when costs are equal.
                                                        If game.EditObj.TempValue(0).Value(game.Data.UnitObj(s1).X, game.Data.UnitObj(s1).Y) < iQuickMoveCost Then


                                                            AddOn = s1
                                                            iQuickMoveCost = game.EditObj.TempValue(0).Value(game.Data.UnitObj(s1).X, game.Data.UnitObj(s1).Y)
                                                        End If
                                                    End If
                                                End If
                                            End If
                                        End If
                                    End If
                                Next

                                ' With no candidate the cost stays 9999, so for any RuleVar(3) of
                                ' at most 9999 the link only changes when a candidate was actually
                                ' found within RuleVar(3).
                                If iQuickMoveCost < game.Data.RuleVar(3) Then
                                    game.Data.UnitObj(s).HQ = AddOn
                                End If
                        End If
                    End If
                End If
            End If
        End If
    End If
Next

Next
For s = 0 To game.Data.UnitCounter
    ' The second pass starts only from round 2 and covers non-HQ units strictly short of supply
    ' whose group type is 5 or lower.
    If game.Data.Round > 1 And game.Data.UnitObj(s).PreDef = -1 And game.Data.UnitObj(s).IsHQ = False Then
		 If game.Data.UnitObj(s).Regime = game.Data.Turn And game.Data.UnitObj(s).X > -1 Then
			If game.Data.UnitObj(s).PreDef = -1 Then
        If game.Data.UnitObj(s).SupplyInReq > game.Data.UnitObj(s).SupplyIn And GroupType(game.Data.UnitObj(s).AIGroup) <= 5 Then
            Dim CheckHq As Integer = game.Data.UnitObj(s).HQ

            game.EditObj.AIProgressNow = game.EditObj.AIProgressNow + 1
            If game.EditObj.AIProgressNow > 100 Then
                game.EditObj.AIProgressNow = 0
            End If

            ' Same distance classification as the first pass, measured from the unit to its
            ' current HQ.
            If CheckHq > -1 Then
                game.HandyFunctionsObj.MakeMovePrediction2(game.Data.Turn, game.Data.RuleVar(99), 99, game.Data.RuleVar(3), game.Data.UnitObj(s).X, game.Data.UnitObj(s).Y, game.Data.UnitObj(s).Map, True, True, True, True, False, True, False, False, False, False, False, 0, False, False, False, False, -1, -1, -1, -1, 0, 9999, -1, 0)

                If game.EditObj.TempValue(0).Value(game.Data.UnitObj(CheckHq).X, game.Data.UnitObj(CheckHq).Y) > game.Data.RuleVar(3) Then
                    CheckHq = -2
                ElseIf game.EditObj.TempValue(0).Value(game.Data.UnitObj(CheckHq).X, game.Data.UnitObj(CheckHq).Y) > game.Data.RuleVar(52) Then
                    CheckHq = -1
                End If
            End If
            If CheckHq < 0 Then
                Newhq = -1
                AddOn = -1

                Dim iQuickMoveCost As Integer = 9999


                ' Unlike the first pass, any placed HQ of the side qualifies here, with no
                ' group-type or supply check, and the nearest one wins.
                For s1 = 0 To game.Data.UnitCounter
                    If game.Data.UnitObj(s1).PreDef = -1 And game.Data.UnitObj(s1).IsHQ Then
                        If game.Data.UnitObj(s1).Regime = game.Data.Turn And game.Data.UnitObj(s1).X > -1 Then
                            If game.Data.UnitObj(s1).PreDef = -1 Then
                                If (game.EditObj.TempValue(0).Value(game.Data.UnitObj(s1).X, game.Data.UnitObj(s1).Y) <= game.Data.RuleVar(51)) Or (CheckHq = -2 And game.EditObj.TempValue(0).Value(game.Data.UnitObj(s1).X, game.Data.UnitObj(s1).Y) <= game.Data.RuleVar(3)) Then
                                    If game.EditObj.TempValue(0).Value(game.Data.UnitObj(s1).X, game.Data.UnitObj(s1).Y) < iQuickMoveCost Then
                                        AddOn = s1
                                        iQuickMoveCost = game.EditObj.TempValue(0).Value(game.Data.UnitObj(s1).X, game.Data.UnitObj(s1).Y)
                                    End If
                                End If

                            End If

                        End If
                    End If
                Next
                If iQuickMoveCost < game.Data.RuleVar(3) Then
                    game.Data.UnitObj(s).HQ = AddOn
                End If
            End If
		End If
        End If
    End If
    End If
Next

' Third pass: units with no HQ get one, and non-HQ units under another group's HQ are checked for
' a nearby HQ of their own group.
For s = 0 To game.Data.UnitCounter
    If game.Data.UnitObj(s).PreDef = -1 Then

        If game.Data.UnitObj(s).Regime = game.Data.Turn And game.Data.UnitObj(s).X > -1 Then
            If game.Data.UnitObj(s).PreDef = -1 Then
                If game.Data.UnitObj(s).HQ = -1 Then
                    game.EditObj.AIProgressNow = game.EditObj.AIProgressNow + 1
                    If game.EditObj.AIProgressNow > 100 Then
                        game.EditObj.AIProgressNow = 0
                    End If
                    ' An HQ without a superior goes under the choice of GetBestCapHQ, unless that
                    ' choice is the HQ itself, which would make it its own superior.
                    If game.Data.UnitObj(s).IsHQ Then
                        Dim newhqq As Integer
                        newhqq = GetBestCapHQ(GetGameDataTurn)
                        If newhqq <> s Then
                            game.Data.UnitObj(s).HQ = newhqq
                        End If
                    Else
                        Dim GrpHq As Integer
                        GrpHq = -1
                        ' First preference for a non-HQ unit is the first HQ in unit order that
                        ' shares its AIGroup, with no check on position or PreDef.
                        For s1 As Integer = 0 To game.Data.UnitCounter
                            If game.Data.UnitObj(s1).AIGroup = game.Data.UnitObj(s).AIGroup And game.Data.UnitObj(s1).Regime = game.Data.Turn Then
                                If game.Data.UnitObj(s1).IsHQ Then
                                    GrpHq = s1
                                    Exit For
                                End If
                            End If
                        Next
                        ' Clears the tally for this unit so counts from an earlier unit don't
                        ' carry over.
                        ReDim temphq(game.Data.UnitCounter)
                        Dim t As Integer = 0
                        Dim hqq As Integer = -1
                        ' Second preference is the HQ most used by group mates. For example, mates
                        ' under HQs 4, 9 and 4 give temphq(4) = 2 and hqq = 4; on a tie, the HQ
                        ' that first reached the top count wins.
                        If GrpHq = -1 Then
                            'same group but wrong location search for most units under command
                            For s1 As Integer = 0 To game.Data.UnitCounter
                                If game.Data.UnitObj(s1).PreDef = -1 Then
                                    If game.Data.UnitObj(s1).AIGroup = game.Data.UnitObj(s).AIGroup Then
                                        If game.Data.UnitObj(s1).Regime = game.Data.Turn Then
                                            If game.Data.UnitObj(s1).HQ > -1 Then
                                                temphq(game.Data.UnitObj(s1).HQ) = temphq(game.Data.UnitObj(s1).HQ) + 1
                                                If temphq(game.Data.UnitObj(s1).HQ) > t Then
                                                    t = temphq(game.Data.UnitObj(s1).HQ)
                                                    hqq = game.Data.UnitObj(s1).HQ
                                                End If
                                            End If
                                        End If
                                    End If
                                End If
                            Next

                            If hqq > -1 Then
                                GrpHq = hqq
                            End If
                        End If
                        ' Last preference is the HQ most used by any unit of the side within
                        ' RuleVar(51) of this unit. The tally needs no reset, because this only
                        ' runs when the group tally found no mate with an HQ, so temphq and t are
                        ' still zero.
                        If GrpHq = -1 Then
                            game.HandyFunctionsObj.MakeMovePrediction2(game.Data.Turn, game.Data.RuleVar(99), 99, game.Data.RuleVar(3), game.Data.UnitObj(s).X, game.Data.UnitObj(s).Y, game.Data.UnitObj(s).Map, True, True, True, True, False, True, False, False, False, False, False, 0, False, False, False, False, -1, -1, -1, -1, 0, 9999, -1, 0)
                            For s1 As Integer = 0 To game.Data.UnitCounter
                                If game.Data.UnitObj(s1).PreDef = -1 And game.Data.UnitObj(s1).X > -1 Then
                                    ' Strict less-than against RuleVar(51) here, unlike the <=
                                    ' used in the first two passes.
                                    If (game.EditObj.TempValue(0).Value(game.Data.UnitObj(s1).X, game.Data.UnitObj(s1).Y) < game.Data.RuleVar(51)) Then
                                        If game.Data.UnitObj(s1).Regime = game.Data.Turn Then
                                            If game.Data.UnitObj(s1).HQ > -1 Then
                                                temphq(game.Data.UnitObj(s1).HQ) = temphq(game.Data.UnitObj(s1).HQ) + 1
                                                If temphq(game.Data.UnitObj(s1).HQ) > t Then
                                                    t = temphq(game.Data.UnitObj(s1).HQ)
                                                    hqq = game.Data.UnitObj(s1).HQ
                                                End If
                                            End If
                                        End If
                                    End If
                                End If
                            Next

                            If hqq > -1 Then
                                GrpHq = hqq
                            End If

                        End If
                        If GrpHq > -1 Then
                            game.Data.UnitObj(s).HQ = GrpHq
                        End If
                    End If

                Else
                    If game.Data.UnitObj(s).IsHQ = False Then
                        ' The unit answers to an HQ of another group; only units whose TempGroup
                        ' is -1 are considered for a switch.
                        If game.Data.UnitObj(game.Data.UnitObj(s).HQ).AIGroup <> game.Data.UnitObj(s).AIGroup Then
                            If game.Data.UnitObj(s).TempGroup = -1 Then
                                game.HandyFunctionsObj.MakeMovePrediction2(game.Data.Turn, game.Data.RuleVar(99), 99, game.Data.RuleVar(3), game.Data.UnitObj(s).X, game.Data.UnitObj(s).Y, game.Data.UnitObj(s).Map, True, True, True, True, False, True, False, False, False, False, False, 0, False, False, False, False, -1, -1, -1, -1, 0, 9999, -1, 0)
                                Dim uu As Integer = -1
                                For s1 As Integer = 0 To game.Data.UnitCounter
                                    If game.Data.UnitObj(s1).PreDef = -1 Then
                                        ' Group 0 is excluded, so units of group 0 keep whatever
                                        ' HQ they have.
                                        If game.Data.UnitObj(s1).AIGroup > 0 And game.Data.UnitObj(s1).AIGroup = game.Data.UnitObj(s).AIGroup Then
                                            If game.Data.UnitObj(s1).Regime = game.Data.Turn And game.Data.UnitObj(s1).X > -1 Then
                                                If game.EditObj.TempValue(0).Value(game.Data.UnitObj(s1).X, game.Data.UnitObj(s1).Y) < game.Data.RuleVar(51) Then
                                                    If game.Data.UnitObj(s1).IsHQ Then
                                                        uu = s1
                                                        Exit For
                                                    End If
                                                End If

                                            End If

                                        End If
                                    End If
                                Next
                                ' Switches to the first close HQ of the unit's own group, never to
                                ' the unit itself.
                                If uu > -1 And s <> uu Then
                                    If game.Data.UnitObj(s).HQ <> uu Then
                                        game.Data.UnitObj(s).HQ = uu
                                    End If
                                End If

                            End If
                        End If

                    End If
                End If
                End If
            End If
        End If
    Next
    End Sub

#End Region
#Region "Groups"

    ''' <summary>
    ''' Returns the first group index whose GroupHis equals his, or -1 when none matches.
    ''' </summary>
    Public Function GetGroup(his As Integer) As Integer

For s As Integer = 0 To GroupCounter
    If GroupHis(s) = his Then
        Return s
    End If
Next

Return -1

End Function

''' <summary>
''' Like GetGroupHQ, but a non-HQ pick is replaced by the HQ that unit answers to, and a non-HQ pick
''' with no HQ yields -1. The replacement itself is not tested for IsHQ.
''' </summary>
Public Function GetRealGroupHQ(grp As Integer) As Integer
    Dim s As Integer
    s = GetGroupHQ(grp)

    If s > -1 Then
        If game.Data.UnitObj(s).IsHQ = True Then
            Return s
        ElseIf game.Data.UnitObj(s).IsHQ = False And game.Data.UnitObj(s).HQ > -1 Then
            s = game.Data.UnitObj(s).HQ
        Else
            s = -1
        End If
    End If
    Return s
End Function

''' <summary>
''' Picks a unit to stand for the group's HQ, trying in order: the unit matched by GroupHis when
''' that id is above 0; the first placed HQ of the group for the side to move; the first placed
''' group unit whose historical entry has TempAttack or TempDefend set; then any placed unit of the
''' group. The result can be a non-HQ unit, or -1 for grp -1 or an empty group.
''' </summary>
Public Function GetGroupHQ(grp As Integer) As Integer

    Dim s As Integer
    Dim hq As Integer = -1
    If grp = -1 Then
        Return -1
    End If

    If GroupHis(grp) > 0 Then
        ' A unit found here is returned as it is, with no check on regime, position or IsHQ, which
        ' is why InitUnitHQs and GetRealGroupHQ test IsHQ afterwards.
        hq = game.HandyFunctionsObj.GetUnitByHistorical(GroupHis(grp))
    End If

    ' The later fallbacks return at once, so hq stays -1 between them, and each runs only when the
    ' one before it found nothing.
    If hq = -1 Then
        For s = 0 To game.Data.UnitCounter
            If game.Data.UnitObj(s).PreDef = -1 Then
                If game.Data.UnitObj(s).X > -1 And GetRegime(game.Data.UnitObj(s).Regime) = GetGameDataTurn Then
                    If game.Data.UnitObj(s).IsHQ Then
                        If game.Data.UnitObj(s).AIGroup = grp Then
                            Return s
                        End If
                    End If
                End If
            End If

        Next
    End If

    If hq = -1 Then

        For s = 0 To game.Data.UnitCounter
            If game.Data.UnitObj(s).PreDef = -1 Then
                If game.Data.UnitObj(s).X > -1 And GetRegime(game.Data.UnitObj(s).Regime) = GetGameDataTurn Then
                    If game.Data.UnitObj(s).Historical > -1 AndAlso (game.Data.HistoricalUnitObj(game.Data.UnitObj(s).Historical).TempAttack > -1 Or game.Data.HistoricalUnitObj(game.Data.UnitObj(s).Historical).TempDefend > -1) Then
                        If game.Data.UnitObj(s).AIGroup = grp Then
                            Return s
                        End If
                    End If
                End If
            End If

        Next

    End If


    If hq = -1 Then

        For s = 0 To game.Data.UnitCounter
            If game.Data.UnitObj(s).PreDef = -1 Then
                If game.Data.UnitObj(s).X > -1 And GetRegime(game.Data.UnitObj(s).Regime) = GetGameDataTurn Then
                    If game.Data.UnitObj(s).AIGroup = grp Then
                        Return s
                    End If
                End If
            End If

        Next

    End If
    Return hq
End Function

''' <summary>
''' Counts the placed units of the side to move in group grp; grp -1 gives 0, and units with PreDef
''' other than -1 are not counted.
''' </summary>
Public Function GetGroupUnits(grp As Integer) As Integer

    Dim groupunits As Integer = 0
    If grp = -1 Then
        Return 0
    End If

    For s = 0 To game.Data.UnitCounter
        If game.Data.UnitObj(s).PreDef = -1 Then

            If game.Data.UnitObj(s).X > -1 And GetRegime(game.Data.UnitObj(s).Regime) = GetGameDataTurn Then

                If game.Data.UnitObj(s).AIGroup = grp Then
                    groupunits = groupunits + 1
                End If
            End If
        End If
    Next
    Return groupunits

End Function

#End Region

End Class
