Option Strict Off
Option Explicit On

Imports System.Math
Imports System.IO
Imports ICSharpCode.SharpZipLib.Zip
Partial Public Class ProcessingClass
    ''' <summary>
    ''' Only units with Regime = Turn are changed, except that DidAttack is cleared and SetAPToZero
    ''' is reset for every unit.
    ''' </summary>
    Public Sub ApToSf()
        Dim needapp As Integer
        Dim sfneedap As Integer
        Dim newapfrac As Single
        Dim apfrac As Single
        Dim ek As Integer
        Dim sfc As Single

        Dim ii As Integer
        Dim Opt As Single 'Elem
        Dim z As Integer 'element positon in sfobj
        Dim w As Integer 'sf type
        Dim c As Integer 'sf quantity
        Dim usesupply As Integer
        Dim sent As Single
        Dim newrdn As Single
        Dim rdnsenth As Integer
        Dim foundthese As Integer
        Dim newmorale As Integer
        Dim ts As Integer
        Dim td As Integer
        Dim needapusehq As Integer
        Dim needapuse As Integer
        Dim sfsupplyuse As Integer


        'in this sub we check the sf action durring the enemys turn
        If game.Data.UnitCounter > -1 Then
            For ek = 0 To game.Data.UnitCounter
                ' Cleared for every unit, whichever regime owns it, before the ownership test.
                game.Data.UnitObj(ek).DidAttack = False
                If game.Data.UnitObj(ek).Regime = game.Data.Turn And game.Data.UnitObj(ek).PreDef <= -1 Then
                    ' Units skipped here (RuleVar(333) nonzero or UnitIsGiven) spend no supply and
                    ' get SupplyConsume 100, so the AP pass gives them a full supply half.
                    If game.Data.RuleVar(333) = 0 And game.Data.UnitObj(ek).UnitIsGiven = False Then
                        'reduze the ap in units by supply factor
                        game.Data.UnitObj(ek).LastAP = -1 'a value should be used every turn for STD-Morale check
                        needapusehq = 0
                        needapp = 0

                        ' A unit with no SF entries skips both loops, so its supply, SupplyConsume
                        ' and readiness stay as they were, and MaxReadinessRule is not called for
                        ' it.
                        If game.Data.UnitObj(ek).SFCount > -1 Then
                            For ii = 0 To game.Data.UnitObj(ek).SFCount
                                z = game.Data.UnitObj(ek).SFList(ii)
                                w = game.Data.SFObj(z).Type
                                c = game.Data.SFObj(z).Qty

                                'calc surrounding unit supply value
                                '1/2 of sf to get same value like atk/def
                                needapp += game.Data.SFTypeObj(w).BasicSupplyNeed / 2 * c
                                'for not vehicles, a not zero demands, we demand at least a cost of 1
                                If game.Data.SFTypeObj(w).BasicSupplyNeed > 0 And needapp = 0 Then
                                    ' needapp is an Integer, so each added half-need is rounded;
                                    ' the floor of 1 is tested against the running total, so it
                                    ' only applies while that total is still 0.
                                    needapp = 1
                                End If


                                'calc own unit demand and final unit supply value

                                sfsupplyuse = game.HandyFunctionsObj.SFSupplyUse(z)
                                ' needapusehq totals what the SFs would draw at full supply, and
                                ' needapp totals the base need that supply must pass before
                                ' readiness can recover.
                                needapusehq += sfsupplyuse
                            Next
                            ' newapfrac is the share of full demand the supply covers, applied to
                            ' every SF alike; sfc is how far supply reaches from the base need
                            ' towards full demand. With Supply 60, needapp 20 and needapusehq 100,
                            ' newapfrac = 0.6 and sfc = (60 - 20) / 80 = 0.5; with Supply at or
                            ' below 20, sfc = 0.
                            If game.Data.UnitObj(ek).OnBoard = -1 Then
                                If needapusehq > game.Data.UnitObj(ek).Supply Then
                                    newapfrac = game.Data.UnitObj(ek).Supply / needapusehq
                                Else
                                    newapfrac = 1
                                End If
                                If needapusehq > needapp Then
                                    If needapp < game.Data.UnitObj(ek).Supply Then
                                        sfc = (game.Data.UnitObj(ek).Supply - needapp) / (needapusehq - needapp)
                                        If sfc > 1 Then sfc = 1
                                    Else
                                        sfc = 0
                                    End If
                                Else
                                    sfc = 1
                                End If


                            Else
                                ' Same calculation, but a carried unit draws on the supply of the
                                ' unit it is on board.
                                If needapusehq > game.Data.UnitObj(game.Data.UnitObj(ek).OnBoard).Supply Then
                                    newapfrac = game.Data.UnitObj(game.Data.UnitObj(ek).OnBoard).Supply / needapusehq
                                Else
                                    newapfrac = 1
                                End If
                                If needapusehq > needapp Then
                                    If needapp < game.Data.UnitObj(game.Data.UnitObj(ek).OnBoard).Supply Then
                                        sfc = (game.Data.UnitObj(game.Data.UnitObj(ek).OnBoard).Supply - needapp) / (needapusehq - needapp)
                                        If sfc > 1 Then sfc = 1
                                    Else
                                        sfc = 0
                                    End If
                                Else
                                    sfc = 1
                                End If
                            End If
                        End If

                        'Obs rolling, to get representetive value per round
                        If ek = 65 Then ts = 1
                        ' ts sums SF quantity and Opt sums quantity-weighted shortage; both are
                        ' reset for each unit.
                        ts = 0
                        td = 0
                        Opt = 0

                        If game.Data.UnitObj(ek).SFCount > -1 Then
                            For ii = 0 To game.Data.UnitObj(ek).SFCount
                                z = game.Data.UnitObj(ek).SFList(ii)
                                w = game.Data.SFObj(z).Type
                                c = game.Data.SFObj(z).Qty
                                sfsupplyuse = game.HandyFunctionsObj.SFSupplyUse(z)
                                needapuse = sfsupplyuse
                                sfneedap = game.Data.SFTypeObj(w).BasicSupplyNeed / 2 * c
                                'for not vehicles, a not zero demands, we demand at least a cost of 1
                                If game.Data.SFTypeObj(w).BasicSupplyNeed > 0 And sfneedap = 0 Then
                                    sfneedap = 1
                                End If


                                apfrac = newapfrac
                                ' Flooring each scaled share keeps the total drawn across the SFs
                                ' within the supply that set newapfrac.
                                usesupply = Int(needapuse * apfrac)

                                ' sent is the shortage fraction: 0 when the share covers the base
                                ' need, otherwise the uncovered part, so usesupply 3 of sfneedap
                                ' 12 gives 0.75. An SF with no base need (sfneedap 0) always gets
                                ' 0, so no division by zero occurs.
                                If usesupply >= sfneedap Then
                                    sent = 0
                                Else
                                    sent = (1 - usesupply / sfneedap)
                                End If

                                ts += c

                                td = td + usesupply
                                Opt += (c * sent)


                                newrdn = game.Data.SFObj(z).Rdn
                                foundthese = game.Data.RuleVar(61)
                                'this rule explained in SFClass.SF_Reduction
                                foundthese = foundthese * sent
                                ' Readiness loses RuleVar(61) percent scaled by the shortage, and
                                ' foundthese is rounded because it is an Integer. RuleVar(61) 20
                                ' and sent 0.75 give 15, so Rdn 80 becomes Int(80 * 0.85) = 68;
                                ' the result is floored at RuleVar(60).
                                game.Data.SFObj(z).Rdn = Int(game.Data.SFObj(z).Rdn * ((100 - foundthese) / 100))
                                If game.Data.SFObj(z).Rdn < game.Data.RuleVar(60) Then
                                    game.Data.SFObj(z).Rdn = game.Data.RuleVar(60)
                                End If

                                ' Only a fully supplied SF recovers: RuleVar(59) is scaled by sfc
                                ' and, on land, cut by the square root of the hex infrastructure
                                ' damage taken as a percent (at most 90). RuleVar(59) 10, sfc 0.5
                                ' and damage 400 give 5 * (1 - 20/100) = 4, and the result is
                                ' capped at 100.
                                If sent = 0 Then
                                    foundthese = game.Data.RuleVar(59) * sfc
                                    If game.Data.UnitObj(ek).X > -1 Then
                                        If Not game.Data.LandscapeTypeObj(game.Data.MapObj(game.Data.UnitObj(ek).Map).HexObj(game.Data.UnitObj(ek).X, game.Data.UnitObj(ek).Y).LandscapeType).IsSea Then
                                            'rdnsenth is percentage value of 9
                                            rdnsenth = Int(System.Math.Sqrt(game.Data.MapObj(game.Data.UnitObj(ek).Map).HexObj(game.Data.UnitObj(ek).X, game.Data.UnitObj(ek).Y).DammageToInfra))
                                        End If
                                    Else
                                        rdnsenth = 0
                                    End If
                                    If rdnsenth > 90 Then rdnsenth = 90

                                    ' The sea test is repeated because on a sea hex rdnsenth is
                                    ' not recomputed and can still hold a value from an earlier SF
                                    ' or unit.
                                    If game.Data.UnitObj(ek).X > -1 AndAlso Not game.Data.LandscapeTypeObj(game.Data.MapObj(game.Data.UnitObj(ek).Map).HexObj(game.Data.UnitObj(ek).X, game.Data.UnitObj(ek).Y).LandscapeType).IsSea Then
                                        foundthese = foundthese * (1 - rdnsenth / 100)
                                    End If

                                    game.Data.SFObj(z).Rdn = game.Data.SFObj(z).Rdn + foundthese
                                    If 100 < game.Data.SFObj(z).Rdn Then
                                        game.Data.SFObj(z).Rdn = 100
                                    End If
                                End If


                                ' Supply is taken per SF, from the carrier when on board, so later
                                ' units on the same carrier see the reduced amount.
                                If game.Data.UnitObj(ek).OnBoard = -1 Then
                                    game.Data.UnitObj(ek).Supply = game.Data.UnitObj(ek).Supply - usesupply
                                Else
                                    game.Data.UnitObj(game.Data.UnitObj(ek).OnBoard).Supply = game.Data.UnitObj(game.Data.UnitObj(ek).OnBoard).Supply - usesupply
                                End If

                            Next
                            ' SupplyConsume is 100 minus the quantity-weighted average shortage as
                            ' a percent: quantities 10 and 10 with sent 0 and 0.5 give Opt 0.25
                            ' and SupplyConsume 75.
                            If ts > 0 Then
                                Opt = Opt / ts
                                game.Data.UnitObj(ek).SupplyConsume = 100 * (1 - Opt)
                            Else
                                game.Data.UnitObj(ek).SupplyConsume = 0
                            End If

                            ' Called for each unit once its readiness for this turn is settled.
                            MaxReadinessRule(ek)

                        End If
                    Else
                        game.Data.UnitObj(ek).SupplyConsume = 100
                    End If
                End If
            Next
        End If


        If game.Data.UnitCounter > -1 Then
            'set ap
            For ek = 0 To game.Data.UnitCounter
                ' AP blends readiness and SupplyConsume equally before ApMod, so Rdn 80 and
                ' SupplyConsume 60 give 70, capped at 100, then multiplied by the type's ApMod.
                If game.Data.UnitObj(ek).Regime = game.Data.Turn AndAlso game.Data.UnitObj(ek).UnitIsGiven = False AndAlso game.Data.UnitObj(ek).SFCount > -1 Then
                    For ii = 0 To game.Data.UnitObj(ek).SFCount
                        z = game.Data.UnitObj(ek).SFList(ii)
                        'morale and supply combined to action potential (ap)
                        game.Data.SFObj(z).Ap = Int(game.Data.SFObj(z).Rdn * 0.5 + game.Data.UnitObj(ek).SupplyConsume * 0.5) 'how well the sf is rested and supplied
                        'so all is well
                        If game.Data.SFObj(z).Ap > 100 Then game.Data.SFObj(z).Ap = 100

                        'now insert fraction of date unit move possibility
                        game.Data.SFObj(z).Ap = game.Data.SFObj(z).Ap * game.Data.SFTypeObj(game.Data.SFObj(z).Type).ApMod 'based upon ability to use time during turn, infantry high

                        ' change gen def of movement and reaction
                        newmorale = game.HandyFunctionsObj.GetSfEPGrowth(z) 'sf power grow per turn
                        ' EP grows by the type's per-turn growth scaled by AP as a percent, so
                        ' growth 4 and AP 50 add 2; EP is then capped at RuleVar(42) times that
                        ' growth.
                        game.Data.SFObj(z).EP = game.Data.SFObj(z).EP + newmorale * (game.Data.SFObj(z).Ap / 100)
                        If newmorale * game.Data.RuleVar(42) < game.Data.SFObj(z).EP Then
                            game.Data.SFObj(z).EP = newmorale * game.Data.RuleVar(42)
                        End If

                        If game.Data.UnitObj(ek).X >= 0 Then
                            ' Navy types (Theater 1) and SFs on a sea hex get at least RuleVar(44)
                            ' AP; SetAPToZero then overrides this with 0.
                            If (game.Data.SFTypeObj(game.Data.SFObj(z).Type).Theater = 1 Or game.Data.LandscapeTypeObj(game.Data.MapObj(game.Data.UnitObj(ek).Map).HexObj(game.Data.UnitObj(ek).X, game.Data.UnitObj(ek).Y).LandscapeType).IsSea) And game.Data.RuleVar(44) > game.Data.SFObj(z).Ap Then
                                'if aircraft
                                game.Data.SFObj(z).Ap = game.Data.RuleVar(44)
                            End If
                        End If
                        'recon by fire
                        If game.Data.UnitObj(ek).SetAPToZero = 1 Then game.Data.SFObj(z).Ap = 0
                    Next ii
                End If
                ' Reset for every unit, owned or not, so the flag acts for one pass only.
                game.Data.UnitObj(ek).SetAPToZero = 0
            Next
        End If

        ' When RuleVar(336) is set, supply above what UnitSupplyStore reports for the unit is cut
        ' back to that limit.
        If game.Data.RuleVar(336) > 0 Then
            For ek = 0 To game.Data.UnitCounter
                If game.Data.UnitObj(ek).Regime = game.Data.Turn AndAlso game.Data.UnitObj(ek).Supply > game.HandyFunctionsObj.UnitSupplyStore(ek, -1) Then
                    game.Data.UnitObj(ek).Supply = game.HandyFunctionsObj.UnitSupplyStore(ek, -1)
                End If
            Next
        End If

    End Sub

    ''' <summary>
    ''' Returns the first SF index in the unit whose type's ReinforcementType, MoveType and People
    ''' all match, or -1; a unit with no SF entries also returns -1.
    ''' </summary>
    Public Function AutoReinforce_UnitWillGive(ByVal unr As Integer, ByVal typ As Integer, ByVal movtyp As Integer, ByVal ppl As Integer) As Integer
        Dim io As Integer
        Dim element As Integer
        Dim sfty As Integer
        Dim reint As Integer
        Dim movty As Integer
        Dim people As Integer

        For io = 0 To game.Data.UnitObj(unr).SFCount
            element = game.Data.UnitObj(unr).SFList(io)
            sfty = game.Data.SFObj(element).Type
            reint = game.Data.SFTypeObj(sfty).ReinforcementType
            movty = game.Data.SFObj(element).MoveType
            people = game.Data.SFObj(element).People


            If typ = reint And movtyp = movty And ppl = people Then
                Return element
            End If
        Next
        Return -1
    End Function

    ''' <summary>
    ''' Picks an SF in unit hq to reinforce unit unr for one ideal-list slot (typ, movtyp, ppl).
    ''' Returns that SF index; -1 when the slot is not in the ideal list, or when nothing matched
    ''' for an HQ with room; and -2 when nothing matched and the unit has 8 or more SF entries or is
    ''' not an HQ.
    ''' </summary>
    Public Function AutoReinforce_HQwillGive(ByVal hq As Integer, ByVal unr As Integer, ByVal ideallist As SimpleList, ByVal typ As Integer, ByVal movtyp As Integer, ByVal ppl As Integer) As Integer
        Dim nrsofar As Integer
        Dim io As Integer
        Dim aotio As Integer
        Dim element As Integer
        Dim sfty As Integer
        Dim reint As Integer
        Dim movty As Integer
        Dim people As Integer
        Dim nr As Integer
        Dim showalarm As Integer
        Dim newsflist As SimpleList
        Dim aalist As SimpleList
        Dim subideal As SimpleList
        Dim qty As Integer

        nr = ideallist.FindNr(typ, movtyp, ppl, -1, -1, -1)
        If nr = -1 Then Return -1
        subideal = New SimpleList
        aalist = New SimpleList
        newsflist = New SimpleList

        nr = ideallist.FindNr(typ, movtyp, ppl, -1, -1, -1)
        If nr = -1 Then Return -1
        ' qty is the slot's wanted count from Data3; an HQ target is treated as always wanting
        ' more (99).
        qty = ideallist.Data3(nr)

        If game.Data.UnitObj(unr).IsHQ Then
            qty = 99
        End If

        'check first what is in the unit
        'if it is too few of type then send, ask later check for more then one alternativ

        For io = 0 To game.Data.UnitObj(unr).SFCount
            element = game.Data.UnitObj(unr).SFList(io)
            sfty = game.Data.SFObj(element).Type
            reint = game.Data.SFTypeObj(sfty).ReinforcementType
            movty = game.Data.SFObj(element).MoveType
            people = game.Data.SFObj(element).People
            If typ = reint And movtyp = movty And ppl = people Then
                nrsofar += 1
                subideal.Add(sfty, game.Data.SFObj(element).Qty * game.Data.SFTypeObj(sfty).PowerPts, 0, 0, 0, 0, 0, True)
            End If
        Next

        subideal.Sort()

        ' aalist holds the hq's matching SFs with their SF index in Data1, which is the value
        ' returned.
        For io = 0 To game.Data.UnitObj(hq).SFCount
            element = game.Data.UnitObj(hq).SFList(io)
            sfty = game.Data.SFObj(element).Type
            reint = game.Data.SFTypeObj(sfty).ReinforcementType
            movty = game.Data.SFObj(element).MoveType
            people = game.Data.SFObj(element).People
            If typ = reint And movtyp = movty And ppl = people Then
                aalist.Add(sfty, game.Data.SFObj(element).Qty * game.Data.SFTypeObj(sfty).PowerPts, element, 0, 0, 0, 0, True)
            End If
        Next

        aalist.Sort()
        showalarm = 1

        ' If the unit is below the wanted count and has at most 7 SF entries (or is an HQ), prefer
        ' an hq SF of a type the unit lacks, scanning aalist from its last entry.
        If qty > nrsofar And (game.Data.UnitObj(unr).SFCount < 7 Or game.Data.UnitObj(unr).IsHQ) Then
            'first, if unit has less equipment than idel list says
            For aotio = aalist.Counter To 0 Step -1
                If subideal.FindNr(aalist.Id(aotio), -1, -1, -1, -1, -1) = -1 Then
                    Return aalist.Data1(aotio)
                End If
            Next
        End If
        ' showalarm is always 1, so this runs whenever the first pass returned nothing. It gives
        ' an hq SF of a type the unit already holds, taking unit types in subideal order, with no
        ' count or size test.
        If showalarm = 1 Then
            'then, if < owned <= ideal we send
            For io = 0 To subideal.Counter
                For aotio = aalist.Counter To 0 Step -1
                    If aalist.Id(aotio) = subideal.Id(io) Then
                        'at least on type reinforcement we can give
                        Return aalist.Data1(aotio)
                    End If
                Next aotio
            Next io
        End If

        If game.Data.UnitObj(unr).SFCount >= 7 Or game.Data.UnitObj(unr).IsHQ = False Then
            Return -2 'unit is full
        End If
        Return -1

    End Function


    ''' <summary>
    ''' Overwrites logs/&lt;s&gt;.txt under AppPath with entries 0 to plogcounter; the buffer is not
    ''' cleared, so a later call writes those entries again.
    ''' </summary>
    Public Sub WritePLog(ByVal s As String)
        Dim io As Integer
        Dim OTextFile As StreamWriter
        OTextFile = File.CreateText(game.AppPath & "logs/" & s & ".txt")
        For io = 0 To plogcounter
            OTextFile.WriteLine(plog(io))
        Next
        OTextFile.Close()
    End Sub

    ''' <summary>
    ''' Grows the array by one on each call with ReDim Preserve and stores the line at the new top
    ''' index.
    ''' </summary>
    Public Sub AddPLog(ByVal s As String)
        plogcounter += 1
        ReDim Preserve plog(plogcounter)
        plog(plogcounter) = s
    End Sub

End Class
