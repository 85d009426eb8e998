Option Strict Off
Option Explicit On 
Imports VB = Microsoft.VisualBasic
Partial Public Class ProcessingClass

    ''' <summary>
    ''' Disbands one subformation of a unit and returns a result whose OK is always True here;
    ''' ErrorString carries an informational message rather than an error.
    ''' </summary>
    Function DoDisband(ByVal unr As Integer, ByVal sfnr As Integer) As OrderResult
        Dim i, j, k, l, Qty As Integer
        Dim r As OrderResult

        r = New OrderResult
        r.OK = True
        r.ErrorString = ""

        ' Recycling happens only when the rule value at index 861 is positive, and that value
        ' multiplies the returned amount.
        If game.Data.RuleVar(861) > 0 Then
            k = game.Data.SFObj(sfnr).Type
            For i = 0 To game.Data.ItemTypeCounter
                ' Only the first item type whose IsSFType equals the subformation's type is used,
                ' because the Exit For after its slots ends the search.
                If game.Data.ItemTypeObj(i).IsSFType = k Then
                    For j = 0 To 4
                        ' A slot index of -1 marks an unused cost slot, and each item type has
                        ' five slots, numbered 0 to 4.
                        If game.Data.ItemTypeObj(i).RegimeSlotsCost(j) > -1 Then
                            ' l starts at 0 and counts the resources credited so far, which
                            ' decides whether to add the message prefix or a comma separator.
                            l += 1
                            Dim slotNr As Integer = game.Data.ItemTypeObj(i).RegimeSlotsCost(j)
                            ' For example, a slot quantity of 2 on a subformation with Qty 5 and a
                            ' rule value of 3 gives 2*5*3 = 30 units credited.
                            Dim baseQty As Integer = game.Data.ItemTypeObj(i).RegimeSlotsCostQty(j) * game.Data.SFObj(sfnr).Qty
                            Qty = baseQty
                            Qty = Qty * game.Data.RuleVar(861)
                            ' Resources go to the regime whose turn it is, not necessarily to the
                            ' unit's own regime.
                            game.Data.RegimeObj(game.Data.Turn).RegimeSlot(slotNr) += Qty
                            If l = 1 Then r.ErrorString = "Disbanding provided the following recycled resources: "
                            If l > 1 Then r.ErrorString += ", "
                            r.ErrorString += VB.Trim(Str(Qty)) & "x " & game.Data.RegimeSlotName(slotNr)
                        End If
                    Next
                    Exit For
                End If
            Next
        End If

        ' The first call passes the unit's position as the first coordinate set with -1s as the
        ' second, and the call after RemoveSF swaps them, so the two calls bracket the removal.
        Call game.HandyFunctionsObj.SetHexReconAndZOCUnitMoves(game.Data.UnitObj(unr).X, game.Data.UnitObj(unr).Y, game.Data.UnitObj(unr).Map, -1, -1, -1, game.Data.UnitObj(unr).Regime, unr, False, False, True)

        game.Data.RemoveSF(sfnr)

        Call game.HandyFunctionsObj.SetHexReconAndZOCUnitMoves(-1, -1, -1, game.Data.UnitObj(unr).X, game.Data.UnitObj(unr).Y, game.Data.UnitObj(unr).Map, game.Data.UnitObj(unr).Regime, unr, False, False, True)

        Return r
    End Function

    ''' <summary>
    ''' Disbands a whole unit: it credits reserve points to the regime whose turn it is, using rule
    ''' 47 for an HQ and rule 46 otherwise, and then removes the unit.
    ''' </summary>
    Sub DoDisbandUnit(ByVal unr As Integer)
        Dim j, k, sfnr As Integer
        Dim x, y As Integer
        x = game.Data.UnitObj(unr).X
        y = game.Data.UnitObj(unr).Y
        ' For an HQ, the readiness of each direct subordinate's subformations is first multiplied
        ' by rule 48, so a value of 0 sets it to zero.
        If game.Data.UnitObj(unr).IsHQ = True Then
            For j = 0 To game.Data.UnitCounter
                ' SFCount is the highest list index, so -1 means the unit has no subformations and
                ' is skipped.
                If game.Data.UnitObj(j).SFCount > -1 Then
                    ' Subordinate HQs are left untouched, and only units whose HQ is this unit are
                    ' affected.
                    If game.Data.UnitObj(j).HQ = unr And game.Data.UnitObj(j).IsHQ = False Then
                        For k = 0 To game.Data.UnitObj(j).SFCount
                            sfnr = game.Data.UnitObj(j).SFList(k)
                            If game.Data.SFTypeObj(game.Data.SFObj(sfnr).Type).Theater < 1 Then
                                'began 'DestroySFOnHQDestruction
                                game.Data.SFObj(sfnr).Rdn = game.Data.SFObj(sfnr).Rdn * game.Data.RuleVar(48)
                                'ended 'DestroySFOnHQDestruction
                            End If
                        Next
                    End If
                End If
            Next
            'began DisbandHQ
            game.Data.RegimeObj(game.Data.Turn).ResPts = game.Data.RegimeObj(game.Data.Turn).ResPts + game.Data.RuleVar(47)
            'ended 'DisbandHQ
        Else
            'began 'DisbandNHQ
            game.Data.RegimeObj(game.Data.Turn).ResPts = game.Data.RegimeObj(game.Data.Turn).ResPts + game.Data.RuleVar(46)
            'ended 'DisbandNHQ
        End If
        ' The unit is removed last, after all the adjustments that read its data.
        Call game.Data.RemoveUnit(unr, game)
    End Sub


    ''' <summary>
    ''' Swaps qty troops of the subformation's type for its UpgradeToo type and charges the cost of
    ''' that swap to the supply of hq.
    ''' </summary>
    Function DoUpgrade(ByVal unr As Integer, ByVal sfnr As Integer, ByVal qty As Integer, ByVal hq As Integer) As OrderResult
        Dim ug, qty2 As Integer
        Dim r As New OrderResult

        ' A zero quantity returns the new result before OK is set and changes nothing.
        If qty = 0 Then Return r
        r.OK = True

        qty2 = 0
        ' Priced before RemoveTroops can take sfnr out of the list.
        Dim x As Integer = game.HandyFunctionsObj.CanUpgradeCost(sfnr, unr, qty)
        'began AddTroops2
        ug = game.Data.SFTypeObj(game.Data.SFObj(sfnr).Type).UpgradeToo
        ' The upgraded troops copy experience, readiness, morale, entrenchment, modifiers and move
        ' type from the old subformation, and adding them first means those fields are read before
        ' RemoveTroops runs.
        game.HandyFunctionsObj.AddTroops3( _
            unr, _
           ug, _
           game.Data.SFObj(sfnr).People, _
           qty, _
           game.Data.SFObj(sfnr).Xp, _
           game.Data.SFObj(sfnr).Rdn, _
           0, _
           game.Data.SFObj(sfnr).Mor, _
           -1, _
           game.Data.SFObj(sfnr).CurrentEntrench, _
           game.Data.SFObj(sfnr).OffMod, _
           game.Data.SFObj(sfnr).DefMod, _
           game.Data.SFObj(sfnr).MoveType, _
           0)
        'ended AddTroops2
        'began RemoveTroops
        game.HandyFunctionsObj.RemoveTroops( _
            unr, _
            game.Data.SFObj(sfnr).Type, _
            game.Data.SFObj(sfnr).People, _
            qty, _
            game.Data.SFObj(sfnr).MoveType)
        'ended RemoveTroops
        ' With hq at -1, no supply is deducted.
        If hq > -1 Then game.Data.UnitObj(hq).Supply -= x
        Return r
    End Function

    ''' <summary>
    ''' Toggles a unit between HQ and line unit and gives it a fresh numbered name from the matching
    ''' regime counter.
    ''' </summary>
    Function DoMakeHQ(ByVal unr As Integer) As OrderResult
        Dim i As Integer
        Dim s As String
        Dim r As OrderResult
        Dim regime = game.Data.UnitObj(unr).Regime
        r = New OrderResult

        r.OK = True

        'began 'AddChangeHQ
        game.Data.UnitObj(unr).IsHQ = Not game.Data.UnitObj(unr).IsHQ
        ' Each counter is increased before use, so if UnitNumber was 1 the unit becomes "2nd "
        ' followed by the regime's UnitName.
        If game.Data.UnitObj(unr).IsHQ = False Then
            game.Data.RegimeObj(regime).UnitNumber += 1
            s = VB.Trim(Str(game.Data.RegimeObj(regime).UnitNumber))
            s = s & OrdinalSuffix(game.Data.RegimeObj(regime).UnitNumber)
            s = s & " " & game.Data.RegimeObj(regime).UnitName
            game.Data.UnitObj(unr).Name = s
            ' Once the unit is no longer an HQ, every unit attached to it is detached by setting
            ' its HQ to -1.
            For i = 0 To game.Data.UnitCounter
                If game.Data.UnitObj(i).HQ = unr Then
                    'began 'RemoveHQAttach()
                    game.Data.UnitObj(i).HQ = -1
                    'ended 'RemoveHQAttach()
                End If
            Next
        Else
            ' Becoming an HQ does not reassign any units; it only renames this one.
            game.Data.RegimeObj(regime).HQNumber += 1
            s = VB.Trim(Str(game.Data.RegimeObj(regime).HQNumber))
            s = s & OrdinalSuffix(game.Data.RegimeObj(regime).HQNumber)
            s = s & " " & game.Data.RegimeObj(regime).HQName
            game.Data.UnitObj(unr).Name = s
        End If
        'ended 'AddChangeHQ
        Return r
    End Function

    Private Function OrdinalSuffix(ByVal n As Integer) As String
        If n < 1 Then Return ""
        If n Mod 100 >= 11 And n Mod 100 <= 13 Then Return "th"
        If n Mod 10 = 1 Then Return "st"
        If n Mod 10 = 2 Then Return "nd"
        If n Mod 10 = 3 Then Return "rd"
        Return "th"
    End Function

End Class
