Imports System.Math


Partial Public Class NewAIClass


    ''' <summary>
    ''' Regroups the AI groups of the regime whose turn it is, in a fixed order. It first works out
    ''' which own areas connect to a supply source. It then sizes the group arrays and tallies each
    ''' group's size and power, merges compatible small groups, and splits alarm groups, attack
    ''' detachments and reinforcement groups off existing groups. Finally it saves the result to the
    ''' regime and logs every group. Group data sits in parallel class arrays indexed 0 to
    ''' GroupCounter, and units point at groups by index through AIGroup, TempGroup and the flank
    ''' fields, so any change to the index set must be made on both sides.
    ''' </summary>
    Sub ReOrderGroups()
        Dim FoundFriendlySupply As Integer
        Dim SupplySource As Integer
        Dim I As Integer
        Dim J As Integer
        Dim T As Integer
        Dim U As Integer
        Dim K As Integer
        Dim Z As Integer
        Dim LostStrength As Integer
        Dim NewGroup As Integer
        Dim C As Integer
        Dim NewGroupNo As Integer
        Dim RelID As Integer
        Dim PowerCounter As Integer
        Dim SimpleList1 As SimpleList
        Dim SimpleList2 As SimpleList
        Dim HQ As Integer
        Dim TempFactor As Single
        Dim CounterA As Integer
        Dim CounterB As Integer
        Dim NewAnswer As Integer
        Dim Par As Integer

        ' GroupSize is local and starts at zero for every group. CorpsStrength is a class array
        ' but is cleared here, so the tallies below start from zero on each call. Both are sized
        ' to the current GroupCounter and are grown with it later.
        Dim GroupSize(GroupCounter) As Integer
        ReDim CorpsStrength(GroupCounter)
        ' Runs before every loop below that picks units by TempCategory: category 1 is used for
        ' counting and merging, and anything but 3 for splitting.
        Call MakeTempCategories()

        Dim FriendlySupplyArray(AreaCount) As Integer
        Dim SupplyTurn(AreaCount) As Integer
        ' FriendlySupply and EnemySupply are reset to all zero. After the flood below,
        ' FriendlySupply(A) = 1 marks an own area that links to a supply source.
        ReDim FriendlySupply(AreaCount)
        ReDim EnemySupply(AreaCount)
        If game.Data.RuleVar(335) > 0 Then
            FoundFriendlySupply = 0
            For I = 0 To 3
                If game.Data.RegimeObj(GetGameDataTurn()).RegimeSlot(game.Data.RuleVar(335) + 3 + I * 4) > 0 Then
                    ' AreaMatrixWide turns the record's hex into an area number. A value of zero
                    ' or less means the hex lies in no area, and the record seeds nothing.
                    CounterA = AreaMatrixWide(game.Data.RegimeObj(GetGameDataTurn()).RegimeSlot(game.Data.RuleVar(335) + 0 + I * 4), game.Data.RegimeObj(GetGameDataTurn()).RegimeSlot(game.Data.RuleVar(335) + 1 + I * 4))
                    If CounterA > 0 Then
                        If CounterA > 0 And GetRegime(AreaOwner(CounterA)) = GetGameDataTurn() Then
                            FoundFriendlySupply = 1
                            ' A seed area gets layer 1 in atemp2 and is marked as supplied; the
                            ' flood below grows outward from layer 1.
                            atemp2(CounterA) = 1
                            FriendlySupply(CounterA) = 1
                        End If
                    End If

                    ' SupplySource is the flood's layer counter and must be zero before the loop,
                    ' so that the first pass expands layer 1. It is a local that starts at zero,
                    ' so the other branch needs no reset.
                    SupplySource = 0
                End If
            Next I
        Else
            ' Without rule 335, every area that IsAreaSupplySource reports for the current turn
            ' becomes a seed, area 0 included.
            For K = 0 To AreaCount
                If IsAreaSupplySource(K, game.Data.Turn) = True Then
                    FoundFriendlySupply = 1
                    atemp2(K) = 1
                    FriendlySupply(K) = 1
                End If
            Next K
        End If
        ' Breadth-first flood over own areas. Each pass takes the areas whose atemp2 equals the
        ' current layer and gives each unvisited qualifying neighbour the next layer; the loop
        ' ends when a pass adds nothing. Example: seed area 5 has layer 1, pass 1 gives its
        ' neighbour 7 layer 2, and pass 2 grows from 7 at layer 3. If no seed was found, the loop
        ' never runs.
        Do Until FoundFriendlySupply = 0
            FoundFriendlySupply = 0
            SupplySource = SupplySource + 1
            For K = 1 To AreaCount
                If atemp2(K) = SupplySource Then
                    ' Neighbours come from AreaSupplyBorderEither for indices 0 through
                    ' AreaSupplyBorderCount(K). An area counts as unvisited only while its atemp2
                    ' entry is zero.
                    For I = 0 To AreaSupplyBorderCount(K)
                        J = AreaSupplyBorderEither(K, I)
                        If atemp2(J) = 0 Then
                            ' The link must be a narrow land border or a sea connection, an area
                            ' never links to itself, and the neighbour must belong to the regime
                            ' whose turn it is, so areas owned by anyone else stop the flood.
                            If (AreaNarrowBorder(K, J) > 0 Or AreaSeaConnect(K, J) = True) And K <> J Then
                                If GetRegime(AreaOwner(J)) = GetGameDataTurn() Then
                                    atemp2(J) = atemp2(K) + 1
                                    FoundFriendlySupply = 1
                                    FriendlySupply(J) = 1
                                End If
                            End If
                        End If
                    Next I
                End If
            Next K
        Loop

        ' This first unit pass only makes the group arrays large enough. A qualifying unit whose
        ' AIGroup is above GroupCounter raises GroupCounter to that index, and every parallel
        ' array is grown with Preserve, so existing groups keep their data and new slots start at
        ' default values.
        For I = 0 To game.Data.UnitCounter
            If game.Data.UnitObj(I).PreDef = -1 Then
                ' Qualifying units are not predefined, belong to the regime whose turn it is, sit
                ' in a group, are not headquarters and have TempCategory 1. The tally below uses
                ' the same filter.
                If GetRegime(game.Data.UnitObj(I).Regime) = GetGameDataTurn() And game.Data.UnitObj(I).AIGroup > -1 And game.Data.UnitObj(I).IsHQ = False And game.Data.UnitObj(I).TempCategory = 1 Then
                    If game.Data.UnitObj(I).AIGroup > GroupCounter Then
                        GroupCounter = game.Data.UnitObj(I).AIGroup
                        ReDim Preserve GroupName(GroupCounter)
                        ReDim Preserve GroupType(GroupCounter)
                        ReDim Preserve GroupHis(GroupCounter)
                        ReDim Preserve GroupAttack(GroupCounter)
                        ReDim Preserve GroupDefend(GroupCounter)
                        ReDim Preserve GroupFallBack(GroupCounter)
                        ReDim Preserve GroupFollowUp(GroupCounter)

                        '---

                        ReDim Preserve CorpsSource(GroupCounter)
                        ReDim Preserve CorpsTarget(GroupCounter)
                        ReDim Preserve CorpsLandStrength(GroupCounter)
                        ReDim Preserve CorpsStrength(GroupCounter)
                        ReDim Preserve CorpsEngineer(GroupCounter)
                        ReDim Preserve CorpsStance(GroupCounter)
                        ReDim Preserve GroupSize(GroupCounter)
                        ReDim Preserve CorpsStartLoc(GroupCounter)
                    End If
                End If
            End If
        Next I

        ' This second pass tallies head count and power per group. A unit temporarily attached
        ' elsewhere counts only toward its TempGroup. Example: a unit with AIGroup 2 and TempGroup
        ' 4 adds 1 to GroupSize(4) and its power to CorpsStrength(4), and leaves group 2
        ' unchanged.
        For I = 0 To game.Data.UnitCounter
            If game.Data.UnitObj(I).PreDef = -1 Then
                If GetRegime(game.Data.UnitObj(I).Regime) = GetGameDataTurn() And game.Data.UnitObj(I).AIGroup > -1 And game.Data.UnitObj(I).IsHQ = False And game.Data.UnitObj(I).TempCategory = 1 Then
                    If game.Data.UnitObj(I).TempGroup = -1 Then
                        GroupSize(game.Data.UnitObj(I).AIGroup) = GroupSize(game.Data.UnitObj(I).AIGroup) + 1

                        ' Power always comes from GetUnitPower with this same fixed argument set,
                        ' so group totals and the amounts later subtracted on splits are on one
                        ' scale.
                        CorpsStrength(game.Data.UnitObj(I).AIGroup) = CorpsStrength(game.Data.UnitObj(I).AIGroup) + GetUnitPower(I, False, -1, -1, -1, -1, False, 10, False, False, False)
                    Else
                        GroupSize(game.Data.UnitObj(I).TempGroup) = GroupSize(game.Data.UnitObj(I).TempGroup) + 1

                        CorpsStrength(game.Data.UnitObj(I).TempGroup) = CorpsStrength(game.Data.UnitObj(I).TempGroup) + GetUnitPower(I, False, -1, -1, -1, -1, False, 10, False, False, False)
                    End If
                End If
            End If
        Next I

        ' Each area's owner is taken from the regime of the hex at its centre. All ownership
        ' checks from here to the end read these values.
        For J = 1 To AreaCount
            AreaOwner(J) = game.Data.MapObj(0).HexObj(AreaCenter(J).X, AreaCenter(J).Y).Regime
        Next J

        ''------
        ''Step 2
        ''Check reorganization possibility
        ''------

        Dim T1 As Integer
        Dim V1 As Integer

        ' Step 2 walks groups from the highest index down. A group may merge when its type is
        ' below 5, or when its type is exactly 5 and rule 800 equals 1.
        For T = GroupCounter To 0 Step -1
            If GroupType(T) < 5 Or (GroupType(T) <= 5 And game.Data.RuleVar(800) = 1) Then
                For U = 0 To GroupCounter
                    ' A partner must share the group's source area and have type 5 or less. It
                    ' must also share target and start location, and the two together may hold at
                    ' most 40 counted units: 25 + 15 passes, but 25 + 16 does not.
                    If CorpsSource(T) = CorpsSource(U) And T <> U And GroupType(U) <= 5 Then
                        If GroupSize(T) + GroupSize(U) <= 40 Then
                            If CorpsTarget(T) = CorpsTarget(U) And CorpsStartLoc(T) = CorpsStartLoc(U) Then

                                Par = 1
                                If Par = 1 Then
                                    Par = 1
                                    If Par = 1 Then
                                        ' Picks which group disappears (T1) and which survives
                                        ' (V1). If the partner's type is below 5, the partner is
                                        ' folded into T; otherwise T is folded into the partner.
                                        ' Example: T = 3 of type 2 with partner 1 of type 5 gives
                                        ' T1 = 3 and V1 = 1, so a type-5 partner always survives.
                                        If GroupType(U) < 5 Then
                                            T1 = U
                                            V1 = T
                                        Else
                                            T1 = T
                                            V1 = U
                                        End If

                                        ' The survivor's headquarters supplies the orders for the
                                        ' moved units. If there is no HQ, or that HQ refuses
                                        ' splitting, the pair is left as it is.
                                        HQ = GetGroupHQ(V1)
                                        If HQ > -1 Then
                                            If HasThisHQNoSplit(HQ) = False Then

                                                AddLog("REMOVING group " & GroupName(T1) & " by adding it to " & GroupName(V1))

                                                GroupSize(V1) = GroupSize(V1) + GroupSize(T1)

                                                For I = 0 To game.Data.UnitCounter
                                                    If game.Data.UnitObj(I).PreDef = -1 Then
                                                        ' Moves every unit of the removed group, plus
                                                        ' survivor units temporarily attached to it, into
                                                        ' the survivor with no temporary attachment. They
                                                        ' get the survivor HQ's attack, defend, follow-up,
                                                        ' fall-back, attack style and flank settings.
                                                        If game.Data.UnitObj(I).AIGroup = T1 Or (game.Data.UnitObj(I).AIGroup = V1 And game.Data.UnitObj(I).TempGroup = T1) Then
                                                            If GetRegime(game.Data.UnitObj(I).Regime) = GetGameDataTurn() And game.Data.UnitObj(I).PreDef = -1 Then
                                                                game.Data.UnitObj(I).AIGroup = V1
                                                                game.Data.UnitObj(I).TempGroup = -1

                                                                game.Data.UnitObj(I).AIAttack = game.Data.UnitObj(HQ).AIAttack
                                                                game.Data.UnitObj(I).AIDefend = game.Data.UnitObj(HQ).AIDefend
                                                                game.Data.UnitObj(I).AIFollowup = game.Data.UnitObj(HQ).AIFollowup
                                                                game.Data.UnitObj(I).AIFallback = game.Data.UnitObj(HQ).AIFallback
                                                                game.Data.UnitObj(I).AIAttackStyle = game.Data.UnitObj(HQ).AIAttackStyle
                                                                game.Data.UnitObj(I).AILeftFlank = game.Data.UnitObj(HQ).AILeftFlank
                                                                game.Data.UnitObj(I).AIRightFlank = game.Data.UnitObj(HQ).AIRightFlank
                                                            End If
                                                        End If
                                                    End If
                                                Next I

                                                ' Units of any other group that were temporarily
                                                ' attached to the removed group lose that
                                                ' attachment, because its index is about to be taken
                                                ' by the next group.
                                                For I = 0 To game.Data.UnitCounter
                                                    If game.Data.UnitObj(I).PreDef = -1 Then
                                                        If game.Data.UnitObj(I).AIGroup <> V1 And game.Data.UnitObj(I).TempGroup = T1 Then
                                                            If GetRegime(game.Data.UnitObj(I).Regime) = GetGameDataTurn() And game.Data.UnitObj(I).PreDef = -1 Then
                                                                game.Data.UnitObj(I).TempGroup = -1
                                                            End If
                                                        End If
                                                    End If
                                                Next I

                                                ' Adds the removed group's power to the survivor.
                                                ' The loop below then closes the gap by shifting
                                                ' every later group's name, type, history, target,
                                                ' source, strength, engineer flag, stance, start
                                                ' location, land strength, size and last orders down
                                                ' by one.
                                                CorpsStrength(V1) = CorpsStrength(V1) + CorpsStrength(T1)
                                                For J = T1 To GroupCounter - 1
                                                    GroupType(J) = GroupType(J + 1)
                                                    GroupName(J) = GroupName(J + 1)
                                                    GroupHis(J) = GroupHis(J + 1)
                                                    CorpsTarget(J) = CorpsTarget(J + 1)
                                                    CorpsSource(J) = CorpsSource(J + 1)
                                                    CorpsStrength(J) = CorpsStrength(J + 1)
                                                    CorpsEngineer(J) = CorpsEngineer(J + 1)
                                                    CorpsStance(J) = CorpsStance(J + 1)
                                                    CorpsStartLoc(J) = CorpsStartLoc(J + 1)
                                                    CorpsLandStrength(J) = CorpsLandStrength(J + 1)
                                                    GroupSize(J) = GroupSize(J + 1)
                                                    GroupAttack(J) = GroupAttack(J + 1)
                                                    GroupDefend(J) = GroupDefend(J + 1)
                                                    GroupFallBack(J) = GroupFallBack(J + 1)
                                                    GroupFollowUp(J) = GroupFollowUp(J + 1)
                                                Next J
                                                ' Net effect is one group fewer.
                                                GroupCounter = GroupCounter - 2 + 1

                                                ' Unit references must follow the shift: any
                                                ' AIGroup, TempGroup, left flank or right flank at or
                                                ' above the removed index drops by one. Example: with groups 0
                                                ' to 6, removing 2 shifts groups 3 to 6 down to 2 to
                                                ' 5. Units of survivor 4, merged ones included, now
                                                ' read 3, which is where the survivor's data sits.
                                                For I = 0 To game.Data.UnitCounter
                                                    If game.Data.UnitObj(I).PreDef = -1 Then
                                                        If game.Data.UnitObj(I).AIGroup >= T1 And GetRegime(game.Data.UnitObj(I).Regime) = GetGameDataTurn() Then
                                                            game.Data.UnitObj(I).AIGroup = game.Data.UnitObj(I).AIGroup - 1
                                                        End If
                                                        If game.Data.UnitObj(I).TempGroup >= T1 And GetRegime(game.Data.UnitObj(I).Regime) = GetGameDataTurn() Then
                                                            game.Data.UnitObj(I).TempGroup = game.Data.UnitObj(I).TempGroup - 1
                                                        End If

                                                        If game.Data.UnitObj(I).AILeftFlank >= T1 And GetRegime(game.Data.UnitObj(I).Regime) = GetGameDataTurn() Then
                                                            game.Data.UnitObj(I).AILeftFlank = game.Data.UnitObj(I).AILeftFlank - 1
                                                        End If
                                                        If game.Data.UnitObj(I).AIRightFlank >= T1 And GetRegime(game.Data.UnitObj(I).Regime) = GetGameDataTurn() Then
                                                            game.Data.UnitObj(I).AIRightFlank = game.Data.UnitObj(I).AIRightFlank - 1
                                                        End If
                                                    End If
                                                Next I
                                                ' Stops searching partners once a merge is done,
                                                ' since every index from the removed one upward has
                                                ' shifted.
                                                Exit For
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    End If
                Next U
            End If
        Next T

        ''------
        ''Step 3
        ''Splitting of groups, so they have one target
        ''------

        For J = 0 To GroupCounter
            ' Sizes are recounted from scratch because merges moved units and shifted indices.
            ' Strengths are not recounted and keep the values built so far.
            GroupSize(J) = 0
        Next J
        For I = 0 To game.Data.UnitCounter
            If game.Data.UnitObj(I).PreDef = -1 Then
                If GetRegime(game.Data.UnitObj(I).Regime) = GetGameDataTurn() And game.Data.UnitObj(I).AIGroup > -1 And game.Data.UnitObj(I).IsHQ = False And game.Data.UnitObj(I).TempCategory = 1 Then
                    If game.Data.UnitObj(I).TempGroup = -1 Then
                        GroupSize(game.Data.UnitObj(I).AIGroup) = GroupSize(game.Data.UnitObj(I).AIGroup) + 1
                    Else
                        GroupSize(game.Data.UnitObj(I).TempGroup) = GroupSize(game.Data.UnitObj(I).TempGroup) + 1
                    End If
                End If
            End If
        Next I


        ' Alarm groups are made when rule 827 is 0, or when it is 2 and this side is the attacker.
        ' They guard own area J when it shares a narrow border with a hostile-owned area T that
        ' has starting enemy presence and the same supply flag as J.
        If game.Data.RuleVar(827) = 0 Or (game.Data.RuleVar(827) = 2 And Attacker = True) Then
            For J = 1 To AreaCount
                If GetRegime(AreaOwner(J)) = GetGameDataTurn() Then
                    For T = 1 To AreaCount
                        If AreaStartEnemy(T) > 0 And AreaOwner(T) > -1 And FriendlySupply(T) = FriendlySupply(J) Then
                            If AreaNarrowBorder(J, T) > 0 And game.HandyFunctionsObj.IsHostileNotSelf2(game.Data.Turn, AreaOwner(T)) = True Then

                                ' Z first serves as a flag: if any group already uses J as source,
                                ' target or start location, J counts as covered and no alarm group
                                ' is made. Once an alarm group sourced at J exists, later T values
                                ' for the same J stop here.
                                Z = 0
                                For I = 0 To GroupCounter
                                    If CorpsSource(I) = J Or CorpsTarget(I) = J Or CorpsStartLoc(I) = J Then
                                        Z = 1
                                    End If
                                Next I

                                If Z = 0 Then
                                    'Find the closest group which can be taken out
                                    SimpleList1 = New SimpleList
                                    For I = 0 To GroupCounter
                                        ' Donor candidates have a source area, positive strength,
                                        ' more than 3 counted units, an HQ that allows splitting
                                        ' and no temporary units. Their source must be 1 area step
                                        ' from J for an attacker, or 1 to 2 steps for a defender.
                                        If CorpsSource(I) > -1 And CorpsStrength(I) > 0 And GroupSize(I) > 3 Then
                                            If HasThisHQNoSplit(GetGroupHQ(I)) = False Then
                                                If GetAbsoluteTempUnits(I) < 1 Then
                                                    Z = AreaSteps(CorpsSource(I), J)
                                                    If Z > 0 And ((Z <= 1 And Attacker = True) Or (Z <= 2 And Attacker = False)) Then
                                                        Par = CorpsStrength(I)

                                                        ' Score is strength times steps, so a farther group
                                                        ' weighs as heavier: strength 300 at 1 step scores
                                                        ' 300, and strength 200 at 2 steps scores 400. The
                                                        ' donor is the entry at index 0 after sorting.
                                                        SimpleList1.Add(I, Par * Z, 0, 0, 0, 0, 0, True)
                                                    End If
                                                End If
                                            End If
                                        End If
                                    Next I
                                    If SimpleList1.Counter > -1 Then
                                        SimpleList1.Sort()
                                        RelID = SimpleList1.Id(0)

                                        'SPLITTING
                                        GroupCounter = GroupCounter + 1
                                        ' Every parallel array grows to the new count with
                                        ' Preserve. The new slot becomes a type-1 group sourced at
                                        ' J, with no target, zero strength and stance 1.
                                        ReDim Preserve GroupName(GroupCounter)
                                        ReDim Preserve GroupType(GroupCounter)
                                        ReDim Preserve GroupHis(GroupCounter)
                                        ReDim Preserve GroupAttack(GroupCounter)
                                        ReDim Preserve GroupDefend(GroupCounter)
                                        ReDim Preserve GroupFallBack(GroupCounter)
                                        ReDim Preserve GroupFollowUp(GroupCounter)
                                        ReDim Preserve CorpsSource(GroupCounter)
                                        ReDim Preserve CorpsTarget(GroupCounter)
                                        ReDim Preserve CorpsStrength(GroupCounter)
                                        ReDim Preserve CorpsLandStrength(GroupCounter)
                                        ReDim Preserve CorpsEngineer(GroupCounter)
                                        ReDim Preserve CorpsStance(GroupCounter)
                                        ReDim Preserve GroupSize(GroupCounter)
                                        ReDim Preserve CorpsStartLoc(GroupCounter)
                                        GroupName(GroupCounter) = "ALARMGROUP " & GetAreaName(J, False)
                                        GroupType(GroupCounter) = 1
                                        GroupHis(GroupCounter) = -1
                                        CorpsSource(GroupCounter) = J
                                        CorpsTarget(GroupCounter) = -1
                                        CorpsStrength(GroupCounter) = 0

                                        CorpsStance(GroupCounter) = 1
                                        CorpsEngineer(GroupCounter) = False

                                        '*********
                                        'New Group
                                        NewGroup = GroupCounter
                                        '*********

                                        AddLog("SPLITTING group " & GroupName(RelID) & " and creating " & GroupName(NewGroup))

                                        'Find the units closest to the area to take
                                        SimpleList2 = New SimpleList
                                        ' Candidates are the donor's own non-HQ units with
                                        ' TempCategory other than 3; matching uses AIGroup only,
                                        ' so temporary attachments are ignored. Each is scored by
                                        ' 100 times its distance to J's centre, and TempCategory 1
                                        ' units have that score divided by 10. Example: a category
                                        ' 1 unit 4 hexes away scores 400 / 10 = 40, below another
                                        ' unit 1 hex away at 100.
                                        For I = 0 To game.Data.UnitCounter
                                            If game.Data.UnitObj(I).PreDef = -1 Then
                                                If GetRegime(game.Data.UnitObj(I).Regime) = GetGameDataTurn() And game.Data.UnitObj(I).AIGroup = RelID And game.Data.UnitObj(I).IsHQ = False Then
                                                    If game.Data.UnitObj(I).TempCategory <> 3 Then
                                                        Z = 100 * game.HandyFunctionsObj.Distance(game.Data.UnitObj(I).X, game.Data.UnitObj(I).Y, 0, AreaCenter(J).X, AreaCenter(J).Y, 0, 9999)
                                                        If game.Data.UnitObj(I).TempCategory = 1 Then
                                                            Z = Z / 10
                                                        End If
                                                        Call SimpleList2.Add(I, Z, 0, 0, 0, 0, 0, True)
                                                    End If
                                                End If
                                            End If
                                        Next I

                                        ' LostStrength and PowerCounter both sum the power moved
                                        ' out. CounterB counts moved units and decides whether the
                                        ' new group is kept.
                                        LostStrength = 0
                                        NewGroupNo = 0
                                        PowerCounter = 0
                                        CounterB = 0
                                        NewAnswer = 0
                                        TempFactor = GetRatioOnArea(J)
                                        SimpleList2.Sort()
                                        If SimpleList2.Counter > -1 Then
                                            For I = 0 To SimpleList2.Counter
                                                ' Data1 = 1 marks a unit already moved, so
                                                ' historical siblings taken earlier are skipped when
                                                ' their own place in the list comes up.
                                                If SimpleList2.Data1(I) <> 1 Then
                                                    NewGroupNo = NewGroupNo + 1
                                                    ' Units are taken while the power moved so far is at
                                                    ' most a third of the donor's strength and at most
                                                    ' half the enemy power on J. The test runs before
                                                    ' adding, so the last unit can overshoot. Example:
                                                    ' donor 900, enemy 400. After 150 the test passes
                                                    ' (150 <= 300, 300 <= 400), a 100 unit brings the
                                                    ' total to 250, and the next test fails because 500
                                                    ' > 400.
                                                    If LostStrength <= CorpsStrength(RelID) / 3 And LostStrength * 2 <= GetEnemyOnArea(J) Then
                                                        ' A unit with a Historical value pulls every list
                                                        ' member not yet moved that shares that value,
                                                        ' itself included. Each sibling is rechecked against
                                                        ' the limits, with the enemy test strict, so a
                                                        ' formation can be cut part way.
                                                        If game.Data.UnitObj(SimpleList2.Id(I)).Historical > -1 Then
                                                            For C = 0 To SimpleList2.Counter
                                                                If SimpleList2.Data1(C) <> 1 Then
                                                                    If game.Data.UnitObj(SimpleList2.Id(I)).Historical = game.Data.UnitObj(SimpleList2.Id(C)).Historical Then
                                                                        If LostStrength <= CorpsStrength(RelID) / 3 And LostStrength * 2 < GetEnemyOnArea(J) Then
                                                                            CounterB = CounterB + 1
                                                                            LostStrength = LostStrength + GetUnitPower(SimpleList2.Id(C), False, -1, -1, -1, -1, False, 10, False, False, False)
                                                                            PowerCounter = PowerCounter + GetUnitPower(SimpleList2.Id(C), False, -1, -1, -1, -1, False, 10, False, False, False)

                                                                            AddLog("SPLITTING HIS.UNIT " & game.Data.UnitObj(SimpleList2.Id(C)).Name)
                                                                            game.Data.UnitObj(SimpleList2.Id(C)).AIGroup = NewGroup
                                                                            ' Alarm orders: defend J, with attack, follow-up,
                                                                            ' fall-back and flanks cleared and attack style 1.
                                                                            game.Data.UnitObj(SimpleList2.Id(C)).AIAttack = -1
                                                                            game.Data.UnitObj(SimpleList2.Id(C)).AIDefend = J
                                                                            game.Data.UnitObj(SimpleList2.Id(C)).AIFollowup = -1
                                                                            game.Data.UnitObj(SimpleList2.Id(C)).AIFallback = -1
                                                                            game.Data.UnitObj(SimpleList2.Id(C)).AILeftFlank = -1
                                                                            game.Data.UnitObj(SimpleList2.Id(C)).AIRightFlank = -1
                                                                            game.Data.UnitObj(SimpleList2.Id(C)).AIAttackStyle = 1
                                                                            SimpleList2.Data1(C) = 1
                                                                        End If
                                                                    End If
                                                                End If
                                                            Next C
                                                        Else
                                                            ' A unit without a Historical value moves alone with
                                                            ' the same orders.
                                                            LostStrength = LostStrength + GetUnitPower(SimpleList2.Id(I), False, -1, -1, -1, -1, False, 10, False, False, False)
                                                            PowerCounter = PowerCounter + GetUnitPower(SimpleList2.Id(I), False, -1, -1, -1, -1, False, 10, False, False, False)
                                                            CounterB = CounterB + 1
                                                            AddLog("SPLITTING UNIT " & game.Data.UnitObj(SimpleList2.Id(I)).Name)
                                                            game.Data.UnitObj(SimpleList2.Id(I)).AIGroup = NewGroup
                                                            game.Data.UnitObj(SimpleList2.Id(I)).AIAttack = -1
                                                            game.Data.UnitObj(SimpleList2.Id(I)).AIDefend = J
                                                            game.Data.UnitObj(SimpleList2.Id(I)).AIFollowup = -1
                                                            game.Data.UnitObj(SimpleList2.Id(I)).AIFallback = -1
                                                            game.Data.UnitObj(SimpleList2.Id(I)).AILeftFlank = -1
                                                            game.Data.UnitObj(SimpleList2.Id(I)).AIRightFlank = -1
                                                            game.Data.UnitObj(SimpleList2.Id(I)).AIAttackStyle = 1
                                                            SimpleList2.Data1(I) = 1
                                                        End If
                                                    End If
                                                End If
                                            Next I
                                        End If

                                        ' No unit moved, so the empty group is dropped by lowering
                                        ' GroupCounter. Its array slot stays allocated and is
                                        ' reused by the next group created.
                                        If CounterB = 0 Then
                                            AddLog("IMMEDIATLY REMOVING AGAIN BCAUESE WE COULD FIND NO UNITS")
                                            GroupCounter = GroupCounter - 1
                                        End If

                                        ' The donor loses the moved head count and power, with
                                        ' strength floored at zero. The CorpsStrength(RelID) read
                                        ' in the limits above is the value before this update.
                                        GroupSize(RelID) = GroupSize(RelID) - CounterB
                                        CorpsStrength(RelID) = CorpsStrength(RelID) - PowerCounter
                                        If 0 > CorpsStrength(RelID) Then
                                            CorpsStrength(RelID) = 0
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    Next T
                End If
            Next J
        End If

        ' Attack detachments are made only when rule 827 is 0 and this side is the attacker. They
        ' pair each area J not owned by this regime but owned by a hostile regime with each own
        ' area T that shares a narrow border with it.
        If game.Data.RuleVar(827) = 0 Then
            If Attacker = True Then
                For J = 1 To AreaCount
                    If GetRegime(AreaOwner(J)) <> GetGameDataTurn() Then
                        For T = 1 To AreaCount
                            If GetRegime(AreaOwner(T)) = GetGameDataTurn() Then
                                If game.HandyFunctionsObj.IsHostileNotSelf(game.Data.Turn, AreaOwner(J)) = True And AreaNarrowBorder(J, T) > 0 Then

                                    ' A pair counts as covered when a group of type 5 or less
                                    ' already runs from T to J, or sits at T with no target or
                                    ' with T as its target.
                                    Z = 0
                                    For I = 0 To GroupCounter
                                        If GroupType(I) <= 5 And (CorpsSource(I) = T And CorpsTarget(I) = J) Then
                                            Z = 1
                                        End If
                                        If GroupType(I) <= 5 And (CorpsSource(I) = T And (CorpsTarget(I) = -1 Or CorpsTarget(I) = T)) Then
                                            Z = 1
                                        End If
                                    Next I

                                    ' Even an uncovered pair is split for only when
                                    ' GetRatioOnArea(J) is below 2.5.
                                    If Z = 0 And GetRatioOnArea(J) < 2.5 Then
                                        'Find the closest group which can be taken out
                                        SimpleList1 = New SimpleList
                                        For I = 0 To GroupCounter
                                            If CorpsSource(I) > -1 And CorpsStrength(I) > 0 And GroupSize(I) > 3 Then
                                                If HasThisHQNoSplit(GetGroupHQ(I)) = False Then
                                                    If GetAbsoluteTempUnits(I) < 1 Then
                                                        Z = AreaSteps(CorpsSource(I), J)
                                                        ' Only donors whose source lies exactly 1 step from
                                                        ' J qualify, so the score strength / steps always
                                                        ' equals the donor's strength. Unlike the alarm
                                                        ' block, the donor is the last entry after sorting.
                                                        If Z > 0 And Z <= 1 Then
                                                            Par = CorpsStrength(I)

                                                            SimpleList1.Add(I, Par / Z, 0, 0, 0, 0, 0, True)
                                                        End If
                                                    End If
                                                End If
                                            End If
                                        Next I
                                        If SimpleList1.Counter > -1 Then
                                            SimpleList1.Sort()
                                            RelID = SimpleList1.Id(SimpleList1.Counter)

                                            'SPLITTING
                                            GroupCounter = GroupCounter + 1
                                            ReDim Preserve GroupName(GroupCounter)
                                            ReDim Preserve GroupType(GroupCounter)
                                            ReDim Preserve GroupHis(GroupCounter)
                                            ReDim Preserve GroupAttack(GroupCounter)
                                            ReDim Preserve GroupDefend(GroupCounter)
                                            ReDim Preserve GroupFallBack(GroupCounter)
                                            ReDim Preserve GroupFollowUp(GroupCounter)
                                            ReDim Preserve CorpsSource(GroupCounter)
                                            ReDim Preserve CorpsTarget(GroupCounter)
                                            ReDim Preserve CorpsStrength(GroupCounter)
                                            ReDim Preserve CorpsLandStrength(GroupCounter)
                                            ReDim Preserve CorpsEngineer(GroupCounter)
                                            ReDim Preserve CorpsStance(GroupCounter)
                                            ReDim Preserve GroupSize(GroupCounter)
                                            ReDim Preserve CorpsStartLoc(GroupCounter)
                                            ' The new detachment is type 1 with source T, target J
                                            ' and stance 3; its name has no space after
                                            ' DETACHMENT.
                                            GroupName(GroupCounter) = "DETACHMENT" & GetAreaName(J, False)
                                            GroupType(GroupCounter) = 1
                                            GroupHis(GroupCounter) = -1
                                            CorpsSource(GroupCounter) = T
                                            CorpsTarget(GroupCounter) = J
                                            CorpsStrength(GroupCounter) = 0

                                            CorpsStance(GroupCounter) = 3
                                            CorpsEngineer(GroupCounter) = False

                                            '*********
                                            'New Group
                                            NewGroup = GroupCounter
                                            '*********

                                            AddLog("SPLITTING group " & GroupName(RelID) & " and creating " & GroupName(NewGroup) & ", Corps source = " & GetAreaName(T, True) & ", Corps target = " & GetAreaName(J, True))

                                            'Find the units closest to the area to take
                                            SimpleList2 = New SimpleList
                                            ' Unit selection and scoring are the same as for alarm
                                            ' groups: the donor's own non-HQ units outside
                                            ' category 3, with category 1 distances divided by
                                            ' ten.
                                            For I = 0 To game.Data.UnitCounter
                                                If game.Data.UnitObj(I).PreDef = -1 Then
                                                    If GetRegime(game.Data.UnitObj(I).Regime) = GetGameDataTurn() And game.Data.UnitObj(I).AIGroup = RelID And game.Data.UnitObj(I).IsHQ = False Then
                                                        If game.Data.UnitObj(I).TempCategory <> 3 Then
                                                            Z = 100 * game.HandyFunctionsObj.Distance(game.Data.UnitObj(I).X, game.Data.UnitObj(I).Y, 0, AreaCenter(J).X, AreaCenter(J).Y, 0, 9999)
                                                            If game.Data.UnitObj(I).TempCategory = 1 Then
                                                                Z = Z / 10
                                                            End If
                                                            Call SimpleList2.Add(I, Z, 0, 0, 0, 0, 0, True)
                                                        End If
                                                    End If
                                                End If
                                            Next I

                                            LostStrength = 0
                                            NewGroupNo = 0
                                            PowerCounter = 0
                                            CounterB = 0
                                            NewAnswer = 0
                                            TempFactor = GetRatioOnArea(J)

                                            SimpleList2.Sort()
                                            If SimpleList2.Counter > -1 Then
                                                For I = 0 To SimpleList2.Counter
                                                    If SimpleList2.Data1(I) <> 1 Then
                                                        NewGroupNo = NewGroupNo + 1
                                                        ' The limits are as above, with the enemy test
                                                        ' strict. A Historical formation, once started,
                                                        ' moves whole without the limits being rechecked for
                                                        ' each sibling. Example: donor 600, enemy 300. From
                                                        ' 0 the test passes and a 100-power unit moves; 100
                                                        ' <= 200 and 200 < 300 pass, so a 120-power unit
                                                        ' moves; 220 > 200 then stops the loop.
                                                        If LostStrength <= CorpsStrength(RelID) / 3 And LostStrength * 2 < GetEnemyOnArea(J) Then
                                                            If game.Data.UnitObj(SimpleList2.Id(I)).Historical > -1 Then
                                                                For C = 0 To SimpleList2.Counter
                                                                    If SimpleList2.Data1(C) <> 1 Then
                                                                        If game.Data.UnitObj(SimpleList2.Id(I)).Historical = game.Data.UnitObj(SimpleList2.Id(C)).Historical Then
                                                                            CounterB = CounterB + 1
                                                                            LostStrength = LostStrength + GetUnitPower(SimpleList2.Id(C), False, -1, -1, -1, -1, False, 10, False, False, False)
                                                                            PowerCounter = PowerCounter + GetUnitPower(SimpleList2.Id(C), False, -1, -1, -1, -1, False, 10, False, False, False)

                                                                            AddLog("SPLITTING HIS.UNIT " & game.Data.UnitObj(SimpleList2.Id(C)).Name)
                                                                            game.Data.UnitObj(SimpleList2.Id(C)).AIGroup = NewGroup
                                                                            ' Detachment orders: attack J and defend T with
                                                                            ' attack style 3, everything else cleared.
                                                                            game.Data.UnitObj(SimpleList2.Id(C)).AIAttack = J
                                                                            game.Data.UnitObj(SimpleList2.Id(C)).AIDefend = T
                                                                            game.Data.UnitObj(SimpleList2.Id(C)).AIFollowup = -1
                                                                            game.Data.UnitObj(SimpleList2.Id(C)).AIFallback = -1
                                                                            game.Data.UnitObj(SimpleList2.Id(C)).AILeftFlank = -1
                                                                            game.Data.UnitObj(SimpleList2.Id(C)).AIRightFlank = -1
                                                                            game.Data.UnitObj(SimpleList2.Id(C)).AIAttackStyle = 3
                                                                            SimpleList2.Data1(C) = 1
                                                                        End If
                                                                    End If
                                                                Next C
                                                            Else
                                                                LostStrength = LostStrength + GetUnitPower(SimpleList2.Id(I), False, -1, -1, -1, -1, False, 10, False, False, False)
                                                                PowerCounter = PowerCounter + GetUnitPower(SimpleList2.Id(I), False, -1, -1, -1, -1, False, 10, False, False, False)
                                                                CounterB = CounterB + 1
                                                                AddLog("SPLITTING UNIT " & game.Data.UnitObj(SimpleList2.Id(I)).Name)
                                                                game.Data.UnitObj(SimpleList2.Id(I)).AIGroup = NewGroup
                                                                game.Data.UnitObj(SimpleList2.Id(I)).AIAttack = J
                                                                game.Data.UnitObj(SimpleList2.Id(I)).AIDefend = T
                                                                game.Data.UnitObj(SimpleList2.Id(I)).AIFollowup = -1
                                                                game.Data.UnitObj(SimpleList2.Id(I)).AIFallback = -1
                                                                game.Data.UnitObj(SimpleList2.Id(I)).AILeftFlank = -1
                                                                game.Data.UnitObj(SimpleList2.Id(I)).AIRightFlank = -1
                                                                game.Data.UnitObj(SimpleList2.Id(I)).AIAttackStyle = 3
                                                                SimpleList2.Data1(I) = 1
                                                            End If
                                                        End If
                                                    End If
                                                Next I
                                            End If

                                            ' An empty detachment is dropped, and the donor is
                                            ' updated, in the same way as for alarm groups.
                                            If CounterB = 0 Then
                                                AddLog("IMMEDIATLY REMOVING AGAIN BCAUESE WE COULD FIND NO UNITS")
                                                GroupCounter = GroupCounter - 1
                                            End If

                                            GroupSize(RelID) = GroupSize(RelID) - CounterB
                                            CorpsStrength(RelID) = CorpsStrength(RelID) - PowerCounter
                                            If 0 > CorpsStrength(RelID) Then
                                                CorpsStrength(RelID) = 0
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                        Next T
                    End If
                Next J
            End If
        End If

        ' A group of type above 5 with more than one counted unit, an HQ that allows splitting and
        ' no temporary units hands its non-HQ units to a new REINFORCEMENTS group at the same
        ' source. The loop bound is fixed when the loop starts, so groups created inside it are
        ' not visited.
        For T = 0 To GroupCounter
            If GroupType(T) > 5 And GroupSize(T) > 1 Then
                If HasThisHQNoSplit(GetGroupHQ(T)) = False Then
                    If GetAbsoluteTempUnits(T) < 1 Then
                        RelID = T

                        'SPLITTING
                        GroupCounter = GroupCounter + 1
                        ReDim Preserve GroupName(GroupCounter)
                        ReDim Preserve GroupType(GroupCounter)
                        ReDim Preserve GroupHis(GroupCounter)
                        ReDim Preserve GroupAttack(GroupCounter)
                        ReDim Preserve GroupDefend(GroupCounter)
                        ReDim Preserve GroupFallBack(GroupCounter)
                        ReDim Preserve GroupFollowUp(GroupCounter)
                        ReDim Preserve CorpsSource(GroupCounter)
                        ReDim Preserve CorpsTarget(GroupCounter)
                        ReDim Preserve CorpsStrength(GroupCounter)
                        ReDim Preserve CorpsLandStrength(GroupCounter)
                        ReDim Preserve CorpsEngineer(GroupCounter)
                        ReDim Preserve CorpsStance(GroupCounter)
                        ReDim Preserve GroupSize(GroupCounter)
                        ReDim Preserve CorpsStartLoc(GroupCounter)
                        GroupName(GroupCounter) = "REINFORCEMENTS " & GetAreaName(CorpsSource(T), True)
                        GroupType(GroupCounter) = 1
                        GroupHis(GroupCounter) = -1
                        CorpsSource(GroupCounter) = CorpsSource(T)
                        CorpsTarget(GroupCounter) = -1
                        CorpsStrength(GroupCounter) = 0

                        CorpsStance(GroupCounter) = 1
                        CorpsEngineer(GroupCounter) = False

                        '*********
                        'New Group
                        NewGroup = GroupCounter
                        '*********

                        AddLog("SPLITTING group " & GroupName(RelID) & " and creating " & GroupName(NewGroup))

                        SimpleList2 = New SimpleList
                        ' Every non-HQ unit of the group moves, whatever its TempCategory, so the
                        ' distance sort only decides the order of the log lines.
                        For I = 0 To game.Data.UnitCounter
                            If game.Data.UnitObj(I).PreDef = -1 Then
                                If GetRegime(game.Data.UnitObj(I).Regime) = GetGameDataTurn() And game.Data.UnitObj(I).AIGroup = RelID And game.Data.UnitObj(I).IsHQ = False Then
                                    Z = game.HandyFunctionsObj.Distance(game.Data.UnitObj(I).X, game.Data.UnitObj(I).Y, 0, AreaCenter(CorpsSource(T)).X, AreaCenter(CorpsSource(T)).Y, 0, 9999)
                                    Call SimpleList2.Add(I, Z, 0, 0, 0, 0, 0, True)
                                End If
                            End If
                        Next I

                        LostStrength = 0
                        NewGroupNo = 0
                        PowerCounter = 0
                        CounterB = 0

                        SimpleList2.Sort()
                        If SimpleList2.Counter > -1 Then
                            For I = 0 To SimpleList2.Counter
                                PowerCounter = PowerCounter + GetUnitPower(SimpleList2.Id(I), False, -1, -1, -1, -1, False, 10, False, False, False)
                                CounterB = CounterB + 1
                                AddLog("SPLITTING UNIT " & game.Data.UnitObj(SimpleList2.Id(I)).Name)
                                ' Orders: defend the old group's source area with attack style 1,
                                ' all else cleared. Unlike the blocks above there is no strength
                                ' limit, and an empty list leaves the new group in place.
                                game.Data.UnitObj(SimpleList2.Id(I)).AIGroup = NewGroup
                                game.Data.UnitObj(SimpleList2.Id(I)).AIAttack = -1
                                game.Data.UnitObj(SimpleList2.Id(I)).AIDefend = CorpsSource(T)
                                game.Data.UnitObj(SimpleList2.Id(I)).AIFollowup = -1
                                game.Data.UnitObj(SimpleList2.Id(I)).AIFallback = -1
                                game.Data.UnitObj(SimpleList2.Id(I)).AILeftFlank = -1
                                game.Data.UnitObj(SimpleList2.Id(I)).AIRightFlank = -1
                                game.Data.UnitObj(SimpleList2.Id(I)).AIAttackStyle = 1
                            Next I
                        End If

                        ' The old group keeps its HQ. Its size and strength drop by what moved,
                        ' with strength floored at zero.
                        GroupSize(RelID) = GroupSize(RelID) - CounterB
                        CorpsStrength(RelID) = CorpsStrength(RelID) - PowerCounter
                        If 0 > CorpsStrength(RelID) Then
                            CorpsStrength(RelID) = 0
                        End If
                    End If
                End If
            End If
        Next T

        ' When game.EditObj.TempAIGroup is -1, the group list is written to the regime. The
        ' counter is set first, then fresh arrays are made (ReDim without Preserve clears old
        ' entries) and filled from the class arrays; GroupAttack, GroupDefend, GroupFollowUp and
        ' GroupFallBack are stored as the last attack, defend, follow-up and fall-back.
        If game.EditObj.TempAIGroup = -1 Then
            game.Data.RegimeObj(game.Data.Turn).AIGroupCounter = GroupCounter
            ReDim game.Data.RegimeObj(game.Data.Turn).AIGroupName(GroupCounter)
            ReDim game.Data.RegimeObj(game.Data.Turn).AIGroupType(GroupCounter)
            ReDim game.Data.RegimeObj(game.Data.Turn).AIGroupHis(GroupCounter)
            ReDim game.Data.RegimeObj(game.Data.Turn).AIGroupLastAttack(GroupCounter)
            ReDim game.Data.RegimeObj(game.Data.Turn).AIGroupLastDefend(GroupCounter)
            ReDim game.Data.RegimeObj(game.Data.Turn).AIGroupLastFollowUp(GroupCounter)
            ReDim game.Data.RegimeObj(game.Data.Turn).AIGroupLastFallBack(GroupCounter)
            For J = 0 To GroupCounter
                game.Data.RegimeObj(game.Data.Turn).AIGroupName(J) = GroupName(J)
                game.Data.RegimeObj(game.Data.Turn).AIGroupType(J) = GroupType(J)
                game.Data.RegimeObj(game.Data.Turn).AIGroupHis(J) = GroupHis(J)
                game.Data.RegimeObj(game.Data.Turn).AIGroupLastAttack(J) = GroupAttack(J)
                game.Data.RegimeObj(game.Data.Turn).AIGroupLastDefend(J) = GroupDefend(J)
                game.Data.RegimeObj(game.Data.Turn).AIGroupLastFollowUp(J) = GroupFollowUp(J)
                game.Data.RegimeObj(game.Data.Turn).AIGroupLastFallBack(J) = GroupFallBack(J)
            Next J
        End If

        ' The log lists each group as its name and type, followed by its own units that are on the
        ' map (X above -1). Str gives non-negative numbers a leading space, so a group of type 6
        ' logs its name followed by "( 6)".
        For J = 0 To GroupCounter
            AddLog("")
            AddLog(GroupName(J) & " (" & Str(GroupType(J)) & ")")
            For I = 0 To game.Data.UnitCounter
                If game.Data.UnitObj(I).PreDef = -1 Then
                    If game.Data.UnitObj(I).X > -1 And GetRegime(game.Data.UnitObj(I).Regime) = GetGameDataTurn() Then
                        If game.Data.UnitObj(I).AIGroup = J Then
                            ' A member unit prints as "(-)Name" when it has any temporary
                            ' attachment, and as "-Name" otherwise. A unit from another group that
                            ' is temporarily attached to J prints as "( Name )".
                            If game.Data.UnitObj(I).TempGroup <> -1 Or game.Data.UnitObj(I).TempGroup = J Then
                                AddLog("(-)" & game.Data.UnitObj(I).Name)
                            Else
                                AddLog("-" & game.Data.UnitObj(I).Name)
                            End If
                        ElseIf game.Data.UnitObj(I).TempGroup = J Then
                            AddLog("( " & game.Data.UnitObj(I).Name & " )")
                        End If
                    End If
                End If
            Next I
        Next J
        ' A final blank line closes the group listing in the log.
        AddLog("")
    End Sub

End Class
