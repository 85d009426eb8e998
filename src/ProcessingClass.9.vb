Option Strict Off
Option Explicit On

Imports VB = Microsoft.VisualBasic
Partial Public Class ProcessingClass

    '#################################################################################################################################################
    '#################################################################################################################################################
    '###########  PARADROP ###########################################################################################################################
    '#################################################################################################################################################
    '#################################################################################################################################################

    Function paradropUnit(ByVal Unr As Integer, ByVal OnUnr As Integer, ByVal x As Integer, ByVal y As Integer, ByVal map As Integer) As OrderResult
        Dim ReturnObj As New OrderResult
        Dim locok As Boolean
        Dim io, io2 As Integer

        ' locok is set only when the target hex belongs to the regime whose turn it is and holds a
        ' location whose type is an airfield. That result changes one argument of the move
        ' prediction below.
        locok = 0
        If (game.Data.MapObj(map).HexObj(x, y).Regime = game.Data.Turn And game.Data.MapObj(game.EditObj.OrderMap).HexObj(x, y).Location > -1) Then
            If game.Data.LocTypeObj(game.Data.LocObj(game.Data.MapObj(game.EditObj.OrderMap).HexObj(x, y).Location).Type).IsAirfield = True Then
                locok = 1
            End If
        End If
        If locok = True Then
            ' The prediction starts from the carrier OnUnr's own position and fills
            ' TempValue(map). The value it leaves at the target hex is then used as that route's
            ' AP cost. The two calls differ only in the twelfth argument, which is 1 when the
            ' target is a friendly airfield.
            game.HandyFunctionsObj.MakeMovePrediction(OnUnr, game.Data.UnitObj(OnUnr).X, game.Data.UnitObj(OnUnr).Y, game.Data.UnitObj(OnUnr).Map, 0, 0, 1, 1, False, 0, False, 1, False, False, False, False, False, -1)
        Else
            game.HandyFunctionsObj.MakeMovePrediction(OnUnr, game.Data.UnitObj(OnUnr).X, game.Data.UnitObj(OnUnr).Y, game.Data.UnitObj(OnUnr).Map, 0, 0, 1, 1, False, 0, False, False, False, False, False, False, False, -1)
        End If
        ' 9999 at the target means the route cannot be paid for, so the order fails before any AP
        ' is spent or any unit moves.
        If game.EditObj.TempValue(map).Value(x, y) = 9999 Then
            ReturnObj.OK = False
            ReturnObj.ErrorString = "Not enough AP"
            Return ReturnObj
        End If

        ' Only the carrier's subformations whose type has Theater 2 pay the route cost; the others
        ' keep their AP. Example: a cost of 12 takes such a subformation from 30 AP to 18.
        If game.Data.UnitObj(OnUnr).SFCount > -1 Then
            For io = 0 To game.Data.UnitObj(OnUnr).SFCount
                io2 = game.Data.UnitObj(OnUnr).SFList(io)
                If game.Data.SFTypeObj(game.Data.SFObj(io2).Type).Theater = 2 Then
                    game.Data.SFObj(io2).AP = game.Data.SFObj(io2).AP - game.EditObj.TempValue(map).Value(x, y)
                End If
            Next io
        End If

        With game.Data
            .StepNr = .StepNr + 1

            'add unit to new loc
            game.Data.MapObj(map).HexObj(x, y).AddUnitToList(Unr)

            'remove unit from old loc
            game.Data.MapObj(game.Data.UnitObj(Unr).Map).HexObj(game.Data.UnitObj(Unr).X, game.Data.UnitObj(Unr).Y).RemoveUnitFromList(Unr)

            ' This history entry reads the unit's old X, Y and Map, so it must be written before
            ' those fields are overwritten below.
            game.HandyFunctionsObj.HistoryAddHex(game.Data.UnitObj(Unr).X, game.Data.UnitObj(Unr).Y, game.Data.UnitObj(Unr).Map, game.Data.UnitObj(Unr).Regime, -1, -1, -1, Nothing, -1, "", -1)
            game.Data.UnitObj(Unr).X = x
            game.Data.UnitObj(Unr).Y = y
            game.Data.UnitObj(Unr).Map = map

            ' Every subformation of the dropped unit lands with zero AP, EP and entrenchment. With
            ' SFCount at -1 the loop does not run.
            For io = 0 To game.Data.UnitObj(Unr).SFCount
                game.Data.SFObj(game.Data.UnitObj(Unr).SFList(io)).AP = 0
                game.Data.SFObj(game.Data.UnitObj(Unr).SFList(io)).EP = 0
                game.Data.SFObj(game.Data.UnitObj(Unr).SFList(io)).CurrentEntrench = 0
            Next io

            Dim textstring As String
            textstring = game.Data.UnitObj(Unr).Name & " paradrops without opposition...."


            ' The second history entry is written at the landing hex and carries the paradrop
            ' text.
            game.HandyFunctionsObj.HistoryAddHex(x, y, map, game.Data.UnitObj(Unr).Regime, -1, -1, -1, Nothing, -1, textstring, -1)

            ' Recon and ZOC around the landing hex are refreshed for the unit's regime before the
            ' optional event check below runs.
            game.HandyFunctionsObj.SetHexReconAndZOCAround(x, y, map, game.Data.UnitObj(Unr).Regime)
            ' A rule value of zero or less disables the check; otherwise the value itself is
            ' passed as the event to check.
            If game.Data.RuleVar(843) > 0 Then 'paradrop
                game.EventRelatedObj.DoCheckSpecificEvent(game.Data.RuleVar(843), -1, -1, -1, -1, -1, -1, -1, -1)
            End If

            ReturnObj.OK = True
            Return ReturnObj
        End With
    End Function

    '#################################################################################################################################################
    '#################################################################################################################################################
    '###########  OTHER ORDERS #######################################################################################################################
    '#################################################################################################################################################
    '#################################################################################################################################################


    Function SetUnitHq(ByVal Unr As Integer, ByVal Hqnr As Integer, Optional ByVal recurse As Boolean = False) As OrderResult
        Dim ReturnObj As New OrderResult
        Dim I, iu, io As Integer
        Dim ShowEvent As Single
        Dim reduct As Single
        Dim SubsequentCheck As Integer
        Dim AllSubunits As Integer
        Dim x2, xp2 As Integer
        Dim SFnr As Integer
        Dim SubNr As Integer
        Dim ppcostnew, ppcostold As Integer

        ' Assigning a unit to itself is treated as detaching it, with HQ -1.
        If Unr = Hqnr Then Hqnr = -1
        SubsequentCheck = 1

        ' Both costs are read before anything changes. Flag 1 gives the amount charged when the
        ' whole group switches, and flag 0 gives the amount for a single switch, as the charging
        ' step below shows. In round 0, or when rule 814 is 1, both stay 0.
        If game.Data.Round > 0 And game.Data.RuleVar(814) <> 1 Then
            ppcostold = game.HandyFunctionsObj.ExtraHQSwitchPPCost(Unr, 1)
            ppcostnew = game.HandyFunctionsObj.ExtraHQSwitchPPCost(Unr, 0)
        End If

        ' Only the top-level call can ask the player. Recursive calls pass recurse True, so they
        ' neither ask again nor charge points.
        If recurse = False Then
            Dim CountSubUnits As Integer = 0
            ' The prompt appears only for a human regime (Ai 0) and a unit with a historical
            ' record. The regime must be able to afford the group cost, and the record must list
            ' more than one sub part among its ten slots.
            If game.Data.Turn > -1 AndAlso game.Data.RegimeObj(game.Data.Turn).Ai = 0 And game.Data.UnitObj(Unr).Historical > -1 Then
                For I = 0 To 9
                    If game.Data.HistoricalUnitObj(game.Data.UnitObj(Unr).Historical).SubParts(I) > -1 Then CountSubUnits += 1
                Next I

                If game.Data.RegimeObj(game.Data.Turn).ResPts >= game.HandyFunctionsObj.ExtraHQSwitchPPCost(Unr, 1) And CountSubUnits > 1 Then
                    If MsgBox("Set for all subunits of unit?", MsgBoxStyle.YesNo, "Decisive Campaigns: The Blitzkrieg From Warsaw To Paris") = MsgBoxResult.Yes Then
                        AllSubunits = 1
                    End If
                End If
            End If

            If AllSubunits = 1 Then
                ' Every unit sharing Unr's historical record is switched recursively, and that
                ' includes Unr itself. When the outer call continues afterwards, it finds Unr's HQ
                ' already equal to Hqnr, so the readiness cut below is not applied to Unr a second
                ' time.
                For SubNr = 0 To game.Data.UnitCounter
                    If game.Data.UnitObj(SubNr).Historical = game.Data.UnitObj(Unr).Historical Then
                        SetUnitHq(SubNr, Hqnr, True)
                    End If
                Next
            End If
        End If

        ' Walks up the HQ chain from the new HQ and clears the hand cards of every historical
        ' record it meets. The walk stops at the first unit without a historical record, or where
        ' HQ is -1.
        iu = Hqnr
        While iu > -1
            With game.Data.UnitObj(iu)
                If .Historical > -1 Then
                    With game.Data.HistoricalUnitObj(.Historical)
                        .HandCardCounter = -1
                        ReDim .HandCard(0)
                        iu = game.Data.UnitObj(iu).HQ
                    End With
                Else
                    iu = -1
                End If
            End With
        End While

        If game.Data.Round > 0 And game.Data.RuleVar(814) <> 1 Then
            ' An accepted group prompt charges the group cost once here. A single top-level switch
            ' charges the single cost, and recursive calls charge nothing.
            If AllSubunits = 1 Then
                game.Data.RegimeObj(game.Data.Turn).ResPts = game.Data.RegimeObj(game.Data.Turn).ResPts - ppcostold
            Else
                If recurse = False Then game.Data.RegimeObj(game.Data.Turn).ResPts = game.Data.RegimeObj(game.Data.Turn).ResPts - ppcostnew
            End If
        End If

        'we get somewhat reduced readiness...
        If SubsequentCheck = 1 And game.Data.RuleVar(814) <> 1 Then
            ' Only non-HQ units are penalised. Readiness is multiplied by rule 48, and only for
            ' subformations whose type has Theater below 1. This happens only when the unit
            ' already had a different HQ, so a first assignment from HQ -1 costs nothing. Example:
            ' Rdn 80 with a factor of 0.8 becomes 64.
            If game.Data.UnitObj(Unr).IsHQ = False Then
                If Hqnr > -1 Then
                    If game.Data.UnitObj(Unr).SFCount > -1 Then 'rend change
                        If game.Data.UnitObj(Unr).HQ <> -1 Then
                            If game.Data.UnitObj(Unr).HQ <> Hqnr Then
                                For iu = 0 To game.Data.UnitObj(Unr).SFCount
                                    io = game.Data.UnitObj(Unr).SFList(iu)
                                    If game.Data.SFTypeObj(game.Data.SFObj(io).Type).Theater < 1 Then
                                        game.Data.SFObj(io).Rdn = game.Data.SFObj(io).Rdn * game.Data.RuleVar(48)
                                    End If
                                Next
                            End If
                        End If
                    End If
                    If game.Data.Turn > -1 Then
                        If game.Data.RegimeObj(game.Data.Turn).Ai = 0 Then
                            If game.Data.RegimeObj(game.Data.Turn).Ai = 0 Then

                                ' For a human regime, reduct is worked out as follows. Start from
                                ' the unit's own power points, subtract any amount by which the
                                ' new group total exceeds the HQ's staff points, divide by the
                                ' staff points, and scale by rule 36, capped at rule 36. Example:
                                ' staff 100, current 80 and unit 30 give a total of 110, so 30 -
                                ' 10 = 20 and reduct = 0.2 × rule 36. With zero staff points,
                                ' reduct is 0.
                                Dim TotalStaffPts As Integer = game.HandyFunctionsObj.GetStaffPoints(Hqnr)
                                Dim CurrentPowerPoints As Integer = game.HandyFunctionsObj.GetGroupPowerPoints(Hqnr)
                                Dim TotalPowerPoints As Integer = CurrentPowerPoints + game.HandyFunctionsObj.GetPowerPtsAbsolute(Unr, True, False)

                                Dim PointsTooMuch As Integer = TotalPowerPoints - CurrentPowerPoints

                                If TotalPowerPoints > TotalStaffPts Then
                                    PointsTooMuch -= (TotalPowerPoints - TotalStaffPts)
                                End If
                                If PointsTooMuch > 0 And TotalStaffPts > 0 Then
                                    reduct = CSng((PointsTooMuch / TotalStaffPts) * game.Data.RuleVar(36))
                                    If game.Data.RuleVar(36) < reduct Then reduct = game.Data.RuleVar(36)
                                Else
                                    reduct = 0
                                End If

                                ' The XP of each staff subformation is scaled by (1 - reduct) and
                                ' rounded up. The fractional part then decides, against a random
                                ' draw divided by 100, whether one more point is dropped, and XP
                                ' never goes below 0. Example: Xp 25 with reduct 0.1 gives 22.5,
                                ' which rounds up to 23; the fraction is 0.5, and a draw above it
                                ' lowers the result to 22.
                                For io = 0 To game.Data.UnitObj(Hqnr).SFCount
                                    SFnr = game.Data.UnitObj(Hqnr).SFList(io)
                                    If game.Data.SFTypeObj(game.Data.SFObj(SFnr).Type).StaffPts > 0 Then
                                        xp2 = game.Data.SFObj(SFnr).Xp
                                        x2 = xp2
                                        x2 = Math.Ceiling(x2 * (1 - reduct))
                                        ShowEvent = (xp2 * (1 - reduct)) Mod 1
                                        If ShowEvent > 0 Then
                                            If DrawMod.RandyNumber.Next(0, 100) / 100 > ShowEvent Then x2 = x2 - 1
                                        End If
                                        If 0 > x2 Then x2 = 0
                                        game.Data.SFObj(SFnr).Xp = x2
                                    End If
                                Next io


                            End If
                        End If
                    End If
                Else
                    'If hqnr=-1 SFcheck
                    If game.Data.UnitObj(Unr).SFCount > -1 Then 'rend change
                        ' Detaching with Hqnr -1 applies the same readiness factor as a transfer,
                        ' but only when the unit had an HQ.
                        If game.Data.UnitObj(Unr).HQ <> -1 Then
                            If game.Data.UnitObj(Unr).HQ <> Hqnr Then
                                For iu = 0 To game.Data.UnitObj(Unr).SFCount
                                    io = game.Data.UnitObj(Unr).SFList(iu)
                                    If game.Data.SFTypeObj(game.Data.SFObj(io).Type).Theater < 1 Then
                                        game.Data.SFObj(io).Rdn = game.Data.SFObj(io).Rdn * game.Data.RuleVar(48)
                                    End If
                                Next
                            End If
                        End If
                    End If
                End If

            End If
        End If

        ' The HQ field is written last, so every check above compares against the unit's previous
        ' HQ.
        game.Data.UnitObj(Unr).HQ = Hqnr
        ReturnObj.OK = True
        Return ReturnObj
    End Function

    Function SetProdHq(ByVal locnr As Integer, ByVal Hqnr As Integer) As OrderResult
        Dim ReturnObj As New OrderResult
        ' Only the location's HQ link is recorded; nothing is checked or charged.
        game.Data.LocObj(locnr).HQ = Hqnr
        ReturnObj.OK = True
        Return ReturnObj
    End Function

    Function NewUnit(ByVal x As Integer, ByVal y As Integer, ByVal map As Integer, ByVal hq As Boolean, ByVal regime As Integer) As OrderResult
        Dim ReturnObj As New OrderResult
        Dim I As Integer
        Dim name As String

        ' In round 0 the new unit takes the hex owner's regime. An unowned hex is accepted only
        ' when a regime was passed in; otherwise the order fails and no unit is created.
        If game.Data.Round = 0 Then
            If game.Data.MapObj(map).HexObj(x, y).Regime > -1 Then
                regime = game.Data.MapObj(map).HexObj(x, y).Regime
            ElseIf regime = -1 Then
                ReturnObj.OK = False
                Return ReturnObj
            End If
        End If

        ' AddUnit returns the index of the new unit, which all later fields and OrderResult.Data
        ' use.
        I = game.Data.AddUnit(x, y, map)
        game.Data.UnitObj(I).Regime = regime
        ' Outside round 0, the owning regime pays rule 46 for a normal unit or rule 47 for an HQ,
        ' with no balance check here.
        If game.Data.Round <> 0 Then
            If hq = False Then game.Data.RegimeObj(regime).ResPts = CInt(game.Data.RegimeObj(regime).ResPts - game.Data.RuleVar(46))
            If hq = True Then game.Data.RegimeObj(regime).ResPts = CInt(game.Data.RegimeObj(regime).ResPts - game.Data.RuleVar(47))
        End If
        game.Data.UnitObj(I).IsHQ = hq
        game.Data.UnitObj(I).LastSupplyPercent = -1
        game.Data.UnitObj(I).SODefendPercent = 50
        game.Data.UnitObj(I).SOSupReqPercent = 100
        game.Data.UnitObj(I).SOReplacementPercent = 100
        game.Data.UnitObj(I).SOInterceptRdnStop = 100
        game.Data.UnitObj(I).SupplyConsume = 0
        If hq = False Then
            ' Normal units and HQs are numbered from separate per-regime counters. Each counter is
            ' incremented before use, so the first number is 1. The suffix follows English
            ' ordinals: a last digit of 1, 2 or 3 gives st, nd or rd, unless the last two digits
            ' are 11, 12 or 13. Example: 21 gives 21st, and 112 gives 112th.
            game.Data.RegimeObj(regime).UnitNumber = game.Data.RegimeObj(regime).UnitNumber + 1
            ' Str adds a leading space for positive numbers, and Trim removes it before the suffix
            ' is added.
            name = Trim(Str(game.Data.RegimeObj(regime).UnitNumber))
            If (game.Data.RegimeObj(regime).UnitNumber + 10) Mod 10 = 1 And (game.Data.RegimeObj(regime).UnitNumber + 100) Mod 100 <> 11 Then
                name = name & "st"
            ElseIf (game.Data.RegimeObj(regime).UnitNumber + 10) Mod 10 = 2 And (game.Data.RegimeObj(regime).UnitNumber + 100) Mod 100 <> 12 Then
                name = name & "nd"
            ElseIf (game.Data.RegimeObj(regime).UnitNumber + 10) Mod 10 = 3 And (game.Data.RegimeObj(regime).UnitNumber + 100) Mod 100 <> 13 Then
                name = name & "rd"
            Else
                name = name & "th"
            End If
            ' The regime's UnitName follows the ordinal, for example 3rd plus that name.
            name = name & " " & game.Data.RegimeObj(regime).UnitName

            game.Data.UnitObj(I).Name = name
        Else

            ' HQs use the same ordinal scheme with HQNumber, and the regime's HQName follows the
            ' ordinal.
            game.Data.RegimeObj(regime).HQNumber = game.Data.RegimeObj(regime).HQNumber + 1
            name = Trim(Str(game.Data.RegimeObj(regime).HQNumber))
            If (game.Data.RegimeObj(regime).HQNumber + 10) Mod 10 = 1 And (game.Data.RegimeObj(regime).HQNumber + 100) Mod 100 <> 11 Then
                name = name & "st"
            ElseIf (game.Data.RegimeObj(regime).HQNumber + 10) Mod 10 = 2 And (game.Data.RegimeObj(regime).HQNumber + 100) Mod 100 <> 12 Then
                name = name & "nd"
            ElseIf (game.Data.RegimeObj(regime).HQNumber + 10) Mod 10 = 3 And (game.Data.RegimeObj(regime).HQNumber + 100) Mod 100 <> 13 Then
                name = name & "rd"
            Else
                name = name & "th"
            End If
            name = name & " " & game.Data.RegimeObj(regime).HQName

            game.Data.UnitObj(I).Name = name

            If game.Data.RuleVar(343) = 1 Then 'officers
                ' The new historical record is the last one added, so HistoricalUnitCounter is its
                ' index. It is linked to the unit, tagged with the current turn's regime, and
                ' passed to RecruitOfficer.
                game.Data.AddHistoricalUnit()
                game.Data.UnitObj(I).Historical = game.Data.HistoricalUnitCounter
                game.Data.HistoricalUnitObj(game.Data.HistoricalUnitCounter).TempRegime = game.Data.Turn
                game.ProcessingObj.RecruitOfficer(CInt(game.Data.Turn), False, game.Data.HistoricalUnitCounter, -1)
            End If

        End If
        ReturnObj.OK = True
        ' Data gives the caller the new unit index, for example to set up the unit further.
        ReturnObj.Data = I
        Return ReturnObj
    End Function

End Class
