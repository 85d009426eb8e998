Partial Public Class EventRelatedClass

    'Call whether item value, return the value
    Public Function GetItemValue(ByVal enr As Integer, ByVal linenr As Integer, ByVal itemnr As Integer) As String
        ' The four OwnValue strings carry the parameters passed to whichever check runs below. A
        ' String local starts as Nothing in VB, so any parameter the chosen check type does not
        ' ask for reaches the check method as Nothing, not as an empty string or zero.
        Dim OwnValue1 As String
        Dim OwnValue2 As String
        Dim OwnValue3 As String
        Dim OwnValue4 As String
        ' TempCmd is the command line being read. Its Data grid is indexed by item number first
        ' and then by column: column 0 holds the item kind and column 1 the check code.
        Dim TempCmd As CommandClass

        ' The event number and line number pick the command. This lookup sits outside the Try
        ' below, so an event or line index that does not exist raises to the caller instead of
        ' producing "-1".
        TempCmd = game.Data.EventObj(enr).CommandList(linenr)

        ' Column 0 sets the item kind: 1 is a plain variable and 2 is a check with parameters. Any
        ' other value skips both branches and ends at the final "-1". A non-numeric column 0 makes
        ' CInt throw here, outside the Try, so that error goes to the caller.
        If CInt(TempCmd.Data(itemnr, 0)) = 1 Then 'Call number variable
            ' A variable item is resolved by GetVarValue at offset 0, the item's own columns. Its
            ' text is returned as is, with no Trim and no exception handling around it.
            Return GetVarValue(enr, linenr, itemnr, 0)

        ElseIf CInt(TempCmd.Data(itemnr, 0)) = 2 Then 'Call whether item value, check type 
            ' Check code 0 means no check is chosen. This conversion is also outside the Try, so a
            ' column 1 that cannot convert fails here and never reaches the dispatch.
            If CInt(TempCmd.Data(itemnr, 1)) = 0 Then
                ' Returning at this point means CheckTypeVarCount is never asked about code 0 and
                ' no parameter slot is read.
                Return "-1"
            End If

            ' CheckTypeVarCount gives how many parameters the chosen check uses, and the four
            ' tests are cumulative thresholds. A count of 0 or less fills nothing, a count of 2
            ' fills OwnValue1 and OwnValue2, and a count above 4 still fills only four. For
            ' example, with code 2 and a count of 3, OwnValue1 to OwnValue3 come from offsets 3, 6
            ' and 9, OwnValue4 stays Nothing, and the hex owner check runs.
            If game.Data.CheckTypeVarCount(TempCmd.Data(itemnr, 1)) > 0 Then
                ' Parameters sit three columns apart in the item's row, starting at offset 3.
                ' GetVarValue turns each slot into text before any check sees it.
                OwnValue1 = GetVarValue(enr, linenr, itemnr, 3)
            End If

            ' CheckTypeVarCount is asked again for each threshold with the same code, so it must
            ' give the same count every time for the slots to be filled in order without gaps.
            If game.Data.CheckTypeVarCount(TempCmd.Data(itemnr, 1)) > 1 Then
                ' The second parameter is read from offset 6, and only when the check needs at
                ' least two.
                OwnValue2 = GetVarValue(enr, linenr, itemnr, 6)
            End If

            ' The third threshold, like the others, depends only on the check code and never on
            ' the values already read.
            If game.Data.CheckTypeVarCount(TempCmd.Data(itemnr, 1)) > 2 Then
                ' The third parameter is read from offset 9.
                OwnValue3 = GetVarValue(enr, linenr, itemnr, 9)
            End If

            ' Offset 12 is the last slot this method reads, so no check can receive more than four
            ' parameters through it.
            If game.Data.CheckTypeVarCount(TempCmd.Data(itemnr, 1)) > 3 Then
                ' All parameters are resolved before the Try begins, so an error while reading any
                ' of them goes to the caller rather than becoming "-1".
                OwnValue4 = GetVarValue(enr, linenr, itemnr, 12)
            End If

            ' The Try covers only the dispatch. An exception thrown by any check method is
            ' swallowed by the empty Catch, and the method falls through to return "-1". A failing
            ' check and a check that truly yields -1 therefore look the same to the caller.
            Try
                ' Each branch converts column 1 again and compares it with one fixed code. Every
                ' code appears once, so the first match is the only match, and a code with no
                ' branch drops out of the chain to the final "-1".
                If CInt(TempCmd.Data(itemnr, 1)) = 1 Then 'Check Turn
                    ' Numeric results pass through Str and then Trim. Str puts a leading space
                    ' before a non-negative number and always uses a period as the decimal
                    ' separator, whatever the locale. A turn of 12 becomes " 12" and then "12",
                    ' while -1 stays "-1".
                    Return Trim(Str(CheckTurn(OwnValue1, OwnValue2, OwnValue3, OwnValue4)))
                ElseIf CInt(TempCmd.Data(itemnr, 1)) = 2 Then 'Hexowner
                    ' All four OwnValue arguments are always passed, whatever the parameter count.
                    ' Each check method decides which of them it reads, and those beyond the count
                    ' arrive as Nothing.
                    Return Trim(Str(CheckHexOwner(OwnValue1, OwnValue2, OwnValue3, OwnValue4)))
                ElseIf CInt(TempCmd.Data(itemnr, 1)) = 3 Then 'Check round
                    Return Trim(Str(CheckRound(OwnValue1, OwnValue2, OwnValue3, OwnValue4)))
                ElseIf CInt(TempCmd.Data(itemnr, 1)) = 4 Then 'Check regime morale
                    Return Trim(Str(CheckRegimeMorale(OwnValue1, OwnValue2, OwnValue3, OwnValue4)))
                ElseIf CInt(TempCmd.Data(itemnr, 1)) = 5 Then 'Check winner
                    Return Trim(Str(CheckWinner(OwnValue1, OwnValue2, OwnValue3, OwnValue4)))
                ElseIf CInt(TempCmd.Data(itemnr, 1)) = 6 Then 'Check war
                    Return Trim(Str(CheckWar(OwnValue1, OwnValue2, OwnValue3, OwnValue4)))
                ElseIf CInt(TempCmd.Data(itemnr, 1)) = 7 Then 'Check peace
                    Return Trim(Str(CheckPeace(OwnValue1, OwnValue2, OwnValue3, OwnValue4)))
                ElseIf CInt(TempCmd.Data(itemnr, 1)) = 8 Then 'Check units from
                    Return Trim(Str(CheckUnitsFrom(OwnValue1, OwnValue2, OwnValue3, OwnValue4)))
                ElseIf CInt(TempCmd.Data(itemnr, 1)) = 9 Then 'Check other people PP
                    Return Trim(Str(CheckOtherPeoplePP(OwnValue1, OwnValue2, OwnValue3, OwnValue4)))
                ElseIf CInt(TempCmd.Data(itemnr, 1)) = 10 Then 'Check random percent
                    Return Trim(Str(CheckRandomPercent(OwnValue1, OwnValue2, OwnValue3, OwnValue4)))
                ElseIf CInt(TempCmd.Data(itemnr, 1)) = 11 Then
                    Return Trim(Str(CheckLT(OwnValue1, OwnValue2, OwnValue3, OwnValue4)))
                ElseIf CInt(TempCmd.Data(itemnr, 1)) = 12 Then 'Check sprite
                    Return Trim(Str(CheckSprite(OwnValue1, OwnValue2, OwnValue3, OwnValue4)))
                ElseIf CInt(TempCmd.Data(itemnr, 1)) = 13 Then 'Check slot
                    Return Trim(Str(CheckSlot(OwnValue1, OwnValue2, OwnValue3, OwnValue4)))
                ElseIf CInt(TempCmd.Data(itemnr, 1)) = 14 Then 'Check map width
                    Return Trim(Str(CheckMapWidth(OwnValue1, OwnValue2, OwnValue3, OwnValue4)))
                ElseIf CInt(TempCmd.Data(itemnr, 1)) = 15 Then 'Check map height
                    Return Trim(Str(CheckMapHeight(OwnValue1, OwnValue2, OwnValue3, OwnValue4)))
                ElseIf CInt(TempCmd.Data(itemnr, 1)) = 16 Then 'Check year
                    Return Trim(Str(CheckYear(OwnValue1, OwnValue2, OwnValue3, OwnValue4)))
                ElseIf CInt(TempCmd.Data(itemnr, 1)) = 17 Then 'Check month
                    Return Trim(Str(CheckMonth(OwnValue1, OwnValue2, OwnValue3, OwnValue4)))
                ElseIf CInt(TempCmd.Data(itemnr, 1)) = 18 Then 'Check day
                    Return Trim(Str(CheckDay(OwnValue1, OwnValue2, OwnValue3, OwnValue4)))
                ElseIf CInt(TempCmd.Data(itemnr, 1)) = 19 Then 'Check if AI
                    Return Trim(Str(CheckifAI(OwnValue1, OwnValue2, OwnValue3, OwnValue4)))
                ElseIf CInt(TempCmd.Data(itemnr, 1)) = 20 Then 'Check PolPts
                    Return Trim(Str(CheckPolPts(OwnValue1, OwnValue2, OwnValue3, OwnValue4)))
                ElseIf CInt(TempCmd.Data(itemnr, 1)) = 21 Then 'Check VP
                    Return Trim(Str(CheckVP(OwnValue1, OwnValue2, OwnValue3, OwnValue4)))
                ElseIf CInt(TempCmd.Data(itemnr, 1)) = 22 Then 'Check diff date
                    Return Trim(Str(CheckDiffDate(OwnValue1, OwnValue2, OwnValue3, OwnValue4)))
                ElseIf CInt(TempCmd.Data(itemnr, 1)) = 23 Then 'Check supply needed
                    Return Trim(Str(CheckSupplyNeeded(OwnValue1, OwnValue2, OwnValue3, OwnValue4)))
                ElseIf CInt(TempCmd.Data(itemnr, 1)) = 24 Then 'Check HQ For
                    Return Trim(Str(CheckHQFor(OwnValue1, OwnValue2, OwnValue3, OwnValue4)))
                ElseIf CInt(TempCmd.Data(itemnr, 1)) = 25 Then 'Check spesific pp per location
                    Return Trim(Str(CheckSpecificPPLprod(OwnValue1, OwnValue2, OwnValue3, OwnValue4)))
                ElseIf CInt(TempCmd.Data(itemnr, 1)) = 26 Then 'Check locations type (static, temp or airstrip)
                    Return Trim(Str(CheckLocType(OwnValue1, OwnValue2, OwnValue3, OwnValue4)))
                ElseIf CInt(TempCmd.Data(itemnr, 1)) = 27 Then 'Check if People have action card
                    Return Trim(Str(CheckHasActionCard(OwnValue1, OwnValue2, OwnValue3, OwnValue4)))
                ElseIf CInt(TempCmd.Data(itemnr, 1)) = 28 Then 'Check if people has diplomatic block
                    Return Trim(Str(CheckDiplomaticBlock(OwnValue1, OwnValue2, OwnValue3, OwnValue4)))
                ElseIf CInt(TempCmd.Data(itemnr, 1)) = 29 Then 'Check if people at sleep
                    Return Trim(Str(CheckSleep(OwnValue1, OwnValue2, OwnValue3, OwnValue4)))
                ElseIf CInt(TempCmd.Data(itemnr, 1)) = 30 Then 'Check if people has action card by history
                    Return Trim(Str(CheckHistoryHasActionCard(OwnValue1, OwnValue2, OwnValue3, OwnValue4)))
                ElseIf CInt(TempCmd.Data(itemnr, 1)) = 31 Then
                    Return Trim(Str(Checksftypeinarea(OwnValue1, OwnValue2, OwnValue3, OwnValue4)))
                ElseIf CInt(TempCmd.Data(itemnr, 1)) = 32 Then
                    Return Trim(Str(Checkpowerpointsinarea(OwnValue1, OwnValue2, OwnValue3, OwnValue4)))
                ElseIf CInt(TempCmd.Data(itemnr, 1)) = 33 Then
                    Return Trim(Str(Checksftypeinxy(OwnValue1, OwnValue2, OwnValue3, OwnValue4)))
                ElseIf CInt(TempCmd.Data(itemnr, 1)) = 34 Then
                    Return Trim(Str(CheckRegimeKills(OwnValue1, OwnValue2, OwnValue3, OwnValue4)))
                ElseIf CInt(TempCmd.Data(itemnr, 1)) = 35 Then
                    Return Trim(Str(CheckRegimeLosses(OwnValue1, OwnValue2, OwnValue3, OwnValue4)))
                ElseIf CInt(TempCmd.Data(itemnr, 1)) = 36 Then
                    Return Trim(Str(CheckRegimeProduction(OwnValue1, OwnValue2, OwnValue3, OwnValue4)))
                ElseIf CInt(TempCmd.Data(itemnr, 1)) = 37 Then
                    Return Trim(Str(CheckRegimeCount(OwnValue1, OwnValue2, OwnValue3, OwnValue4)))
                ElseIf CInt(TempCmd.Data(itemnr, 1)) = 38 Then
                    Return Trim(Str(CheckIfNeighbour(OwnValue1, OwnValue2, OwnValue3, OwnValue4)))
                ElseIf CInt(TempCmd.Data(itemnr, 1)) = 39 Then
                    Return Trim(Str(CheckDistance(OwnValue1, OwnValue2, OwnValue3, OwnValue4)))
                ElseIf CInt(TempCmd.Data(itemnr, 1)) = 40 Then
                    Return Trim(Str(Checksftypegroupinxy(OwnValue1, OwnValue2, OwnValue3, OwnValue4)))
                ElseIf CInt(TempCmd.Data(itemnr, 1)) = 41 Then
                    Return Trim(Str(CheckResearch(OwnValue1, OwnValue2, OwnValue3, OwnValue4)))
                ElseIf CInt(TempCmd.Data(itemnr, 1)) = 42 Then
                    Return Trim(Str(CheckAISpeed(OwnValue1, OwnValue2, OwnValue3, OwnValue4)))
                ElseIf CInt(TempCmd.Data(itemnr, 1)) = 43 Then
                    Return Trim(Str(CheckTotalUnits(OwnValue1, OwnValue2, OwnValue3, OwnValue4)))
                ElseIf CInt(TempCmd.Data(itemnr, 1)) = 44 Then
                    Return Trim(Str(CheckUnitOwner(OwnValue1, OwnValue2, OwnValue3, OwnValue4)))
                ElseIf CInt(TempCmd.Data(itemnr, 1)) = 45 Then
                    Return Trim(Str(CheckUnitHQ(OwnValue1, OwnValue2, OwnValue3, OwnValue4)))
                ElseIf CInt(TempCmd.Data(itemnr, 1)) = 46 Then
                    Return Trim(Str(CheckUnitX(OwnValue1, OwnValue2, OwnValue3, OwnValue4)))
                ElseIf CInt(TempCmd.Data(itemnr, 1)) = 47 Then
                    Return Trim(Str(CheckUnitY(OwnValue1, OwnValue2, OwnValue3, OwnValue4)))
                ElseIf CInt(TempCmd.Data(itemnr, 1)) = 48 Then
                    Return Trim(Str(CheckUnithistorical(OwnValue1, OwnValue2, OwnValue3, OwnValue4)))
                ElseIf CInt(TempCmd.Data(itemnr, 1)) = 49 Then
                    Return Trim(Str(CheckUnitishq(OwnValue1, OwnValue2, OwnValue3, OwnValue4)))
                ElseIf CInt(TempCmd.Data(itemnr, 1)) = 50 Then
                    Return Trim(Str(CheckRelation(OwnValue1, OwnValue2, OwnValue3, OwnValue4)))
                ElseIf CInt(TempCmd.Data(itemnr, 1)) = 51 Then
                    Return Trim(Str(CheckUnitInHqChain(OwnValue1, OwnValue2, OwnValue3, OwnValue4)))
                ElseIf CInt(TempCmd.Data(itemnr, 1)) = 53 Then
                    Return Trim(Str(CheckUnitHQPower(OwnValue1, OwnValue2, OwnValue3, OwnValue4)))
                ElseIf CInt(TempCmd.Data(itemnr, 1)) = 52 Then
                    Return Trim(Str(CheckUnitCommanderStaffPercent(OwnValue1, OwnValue2, OwnValue3, OwnValue4)))
                ElseIf CInt(TempCmd.Data(itemnr, 1)) = 54 Then
                    Return Trim(Str(CheckFirstUnitWithHistoricalNr(OwnValue1, OwnValue2, OwnValue3, OwnValue4)))
                ElseIf CInt(TempCmd.Data(itemnr, 1)) = 55 Then 'Check location type in XY hex
                    Return Trim(Str(CheckLocTypeXY(OwnValue1, OwnValue2, OwnValue3, OwnValue4)))
                ElseIf CInt(TempCmd.Data(itemnr, 1)) = 56 Then 'Check structural points in XY hex
                    Return Trim(Str(CheckStrucPtsXY(OwnValue1, OwnValue2, OwnValue3, OwnValue4)))
                ElseIf CInt(TempCmd.Data(itemnr, 1)) = 57 Then 'Check closest commander unit
                    Return Trim(Str(CheckClosestCommanderUnit(OwnValue1, OwnValue2, OwnValue3, OwnValue4)))
                ElseIf CInt(TempCmd.Data(itemnr, 1)) = 58 Then 'Check string list
                    ' String-valued checks return their text directly, without Str or Trim, so any
                    ' spaces they produce are kept. Codes 59, 62, 69, 70, 84 and 89 follow the
                    ' same path.
                    Return CheckStringlist(OwnValue1, OwnValue2, OwnValue3, OwnValue4)
                ElseIf CInt(TempCmd.Data(itemnr, 1)) = 59 Then 'Check string replace
                    ' The result is passed on untouched. If this check returns Nothing, the caller
                    ' receives Nothing rather than "-1".
                    Return CheckStringReplace(OwnValue1, OwnValue2, OwnValue3, OwnValue4)
                ElseIf CInt(TempCmd.Data(itemnr, 1)) = 60 Then 'Check regime variable
                    Return Trim(Str(CheckRegimeVar(OwnValue1, OwnValue2, OwnValue3, OwnValue4)))
                ElseIf CInt(TempCmd.Data(itemnr, 1)) = 61 Then 'Check commander temp var
                    Return Trim(Str(CheckCommanderTempVar(OwnValue1, OwnValue2, OwnValue3, OwnValue4)))
                ElseIf CInt(TempCmd.Data(itemnr, 1)) = 62 Then 'Check commander description
                    ' This is the text path again: the commander description comes back exactly as
                    ' the check builds it.
                    Return CheckCommanderDescript(OwnValue1, OwnValue2, OwnValue3, OwnValue4)
                ElseIf CInt(TempCmd.Data(itemnr, 1)) = 63 Then 'Check commander xp
                    Return Trim(Str(CheckCommanderXP(OwnValue1, OwnValue2, OwnValue3, OwnValue4)))
                ElseIf CInt(TempCmd.Data(itemnr, 1)) = 64 Then 'Check stringlist rows count
                    Return Trim(Str(CheckStringListRows(OwnValue1, OwnValue2, OwnValue3, OwnValue4)))
                ElseIf CInt(TempCmd.Data(itemnr, 1)) = 65 Then 'Check stringlist cols count
                    Return Trim(Str(CheckStringListCols(OwnValue1, OwnValue2, OwnValue3, OwnValue4)))
                ElseIf CInt(TempCmd.Data(itemnr, 1)) = 66 Then 'Check stringlist last element id
                    Return Trim(Str(CheckStringListLastID(OwnValue1, OwnValue2, OwnValue3, OwnValue4)))
                ElseIf CInt(TempCmd.Data(itemnr, 1)) = 67 Then 'Check Unit rdn type
                    Return Trim(Str(CheckUnitRdn(OwnValue1, OwnValue2, OwnValue3, OwnValue4)))
                ElseIf CInt(TempCmd.Data(itemnr, 1)) = 68 Then 'Check unit sf type
                    Return Trim(Str(CheckUnitSFType(OwnValue1, OwnValue2, OwnValue3, OwnValue4)))
                ElseIf CInt(TempCmd.Data(itemnr, 1)) = 69 Then 'Return CRLF string
                    ' ReturnCRLF takes the same four arguments as every other branch. Its text is
                    ' returned unchanged, so the line break it yields reaches the caller intact.
                    Return ReturnCRLF(OwnValue1, OwnValue2, OwnValue3, OwnValue4)
                ElseIf CInt(TempCmd.Data(itemnr, 1)) = 70 Then 'Check Unit Name
                    ' The unit name is returned as text with no trimming, so a name with
                    ' surrounding spaces keeps them.
                    Return CheckUnitName(OwnValue1, OwnValue2, OwnValue3, OwnValue4)
                ElseIf CInt(TempCmd.Data(itemnr, 1)) = 71 Then 'Check regime unit morale
                    Return Trim(Str(CheckRegimeUnitsMorale(OwnValue1, OwnValue2, OwnValue3, OwnValue4)))
                ElseIf CInt(TempCmd.Data(itemnr, 1)) = 72 Then 'Check regime unit exp
                    Return Trim(Str(CheckRegimeUnitsExperience(OwnValue1, OwnValue2, OwnValue3, OwnValue4)))
                ElseIf CInt(TempCmd.Data(itemnr, 1)) = 73 Then 'Check Unit temp owner
                    Return Trim(Str(CheckUnittempOwner(OwnValue1, OwnValue2, OwnValue3, OwnValue4)))
                ElseIf CInt(TempCmd.Data(itemnr, 1)) = 74 Then 'Check predefined
                    Return Trim(Str(CheckPreDef(OwnValue1, OwnValue2, OwnValue3, OwnValue4)))
                ElseIf CInt(TempCmd.Data(itemnr, 1)) = 75 Then 'Check unit power
                    Return Trim(Str(CheckUnitPower(OwnValue1, OwnValue2, OwnValue3, OwnValue4)))
                ElseIf CInt(TempCmd.Data(itemnr, 1)) = 76 Then 'Check special type
                    Return Trim(Str(CheckSpecialType(OwnValue1, OwnValue2, OwnValue3, OwnValue4)))
                ElseIf CInt(TempCmd.Data(itemnr, 1)) = 77 Then 'Check special type's sprite
                    Return Trim(Str(CheckSpecialsprite(OwnValue1, OwnValue2, OwnValue3, OwnValue4)))
                ElseIf CInt(TempCmd.Data(itemnr, 1)) = 78 Then 'Check unit selectable
                    Return Trim(Str(CheckUnitSelectable(OwnValue1, OwnValue2, OwnValue3, OwnValue4)))
                ElseIf CInt(TempCmd.Data(itemnr, 1)) = 79 Then 'Check distance between unit and enemy
                    Return Trim(Str(CheckDistanceClosestEnemyHex(OwnValue1, OwnValue2, OwnValue3, OwnValue4)))
                ElseIf CInt(TempCmd.Data(itemnr, 1)) = 80 Then 'Check if enemy troops close by
                    Return Trim(Str(CheckEnemyTroopsCloseBy(OwnValue1, OwnValue2, OwnValue3, OwnValue4)))
                ElseIf CInt(TempCmd.Data(itemnr, 1)) = 81 Then 'Check unit mor
                    Return Trim(Str(CheckUnitmor(OwnValue1, OwnValue2, OwnValue3, OwnValue4)))
                ElseIf CInt(TempCmd.Data(itemnr, 1)) = 82 Then 'Check total health points by unit type
                    Return Trim(Str(CheckSFTypeAllHP(OwnValue1, OwnValue2, OwnValue3, OwnValue4)))
                ElseIf CInt(TempCmd.Data(itemnr, 1)) = 83 Then 'Check SFType power
                    Return Trim(Str(CheckSFTypePower(OwnValue1, OwnValue2, OwnValue3, OwnValue4)))
                ElseIf CInt(TempCmd.Data(itemnr, 1)) = 84 Then 'Check unit type description
                    ' The description text is returned directly, like the other string branches.
                    Return CheckSFTypedescription(OwnValue1, OwnValue2, OwnValue3, OwnValue4)
                ElseIf CInt(TempCmd.Data(itemnr, 1)) = 85 Then 'Check SFType max health points
                    Return Trim(Str(CheckSFTypeHP(OwnValue1, OwnValue2, OwnValue3, OwnValue4)))
                ElseIf CInt(TempCmd.Data(itemnr, 1)) = 86 Then 'Check SFType MoveType 
                    Return Trim(Str(CheckSFTypeMoveType(OwnValue1, OwnValue2, OwnValue3, OwnValue4)))
                ElseIf CInt(TempCmd.Data(itemnr, 1)) = 87 Then 'Check SFType MoveRedux
                    Return Trim(Str(CheckSFTypeMoveRedux(OwnValue1, OwnValue2, OwnValue3, OwnValue4)))
                ElseIf CInt(TempCmd.Data(itemnr, 1)) = 88 Then 'Check SFType ModelLastState
                    Return Trim(Str(CheckSFTypeModelLastState(OwnValue1, OwnValue2, OwnValue3, OwnValue4)))
                ElseIf CInt(TempCmd.Data(itemnr, 1)) = 89 Then 'Check SFType Logo
                    ' The logo value is handed back as a string without numeric formatting, unlike
                    ' the neighbouring SFType checks, which go through Str.
                    Return CheckSFTypelogo(OwnValue1, OwnValue2, OwnValue3, OwnValue4)
                ElseIf CInt(TempCmd.Data(itemnr, 1)) = 90 Then 'Check SFType Mark
                    Return Trim(Str(CheckSFTypeMark(OwnValue1, OwnValue2, OwnValue3, OwnValue4)))
                ElseIf CInt(TempCmd.Data(itemnr, 1)) = 91 Then 'Check special item type cost for xy hex
                    Return Trim(Str(CheckItemTypeCost(OwnValue1, OwnValue2, OwnValue3, OwnValue4)))
                ElseIf CInt(TempCmd.Data(itemnr, 1)) = 92 Then 'Check SFType FuelUse
                    Return Trim(Str(CheckSFTypeFuelUse(OwnValue1, OwnValue2, OwnValue3, OwnValue4)))
                ElseIf CInt(TempCmd.Data(itemnr, 1)) = 93 Then 'Check game variable
                    ' The game variable value is numeric here and goes through Str, so a
                    ' fractional value keeps a period as its separator after Trim.
                    Return Trim(Str(CheckGameVar(OwnValue1, OwnValue2, OwnValue3, OwnValue4)))
                ElseIf CInt(TempCmd.Data(itemnr, 1)) = 94 Then 'Check temp variable
                    Return Trim(Str(CheckTempVar(OwnValue1, OwnValue2, OwnValue3, OwnValue4)))
                ElseIf CInt(TempCmd.Data(itemnr, 1)) = 95 Then 'Check regime people
                    Return Trim(Str(CheckRegimePeople(OwnValue1, OwnValue2, OwnValue3, OwnValue4)))
                ElseIf CInt(TempCmd.Data(itemnr, 1)) = 96 Then 'Check SFType Var
                    Return Trim(Str(CheckSFTypeVar(OwnValue1, OwnValue2, OwnValue3, OwnValue4)))
                ElseIf CInt(TempCmd.Data(itemnr, 1)) = 97 Then 'Check SFType item
                    Return Trim(Str(CheckSFTypeItem(OwnValue1, OwnValue2, OwnValue3, OwnValue4)))
                ElseIf CInt(TempCmd.Data(itemnr, 1)) = 98 Then 'Check XY hex vp
                    Return Trim(Str(Checkhexvp(OwnValue1, OwnValue2, OwnValue3, OwnValue4)))
                ElseIf CInt(TempCmd.Data(itemnr, 1)) = 99 Then 'Check Dipoffer
                    Return Trim(Str(CheckDipOffer(OwnValue1, OwnValue2, OwnValue3, OwnValue4)))
                ElseIf CInt(TempCmd.Data(itemnr, 1)) = 100 Then 'Check production
                    Return Trim(Str(CheckProduction(OwnValue1, OwnValue2, OwnValue3, OwnValue4)))
                ElseIf CInt(TempCmd.Data(itemnr, 1)) = 101 Then 'Check defined area
                    Return Trim(Str(CheckDefinedArea(OwnValue1, OwnValue2, OwnValue3, OwnValue4)))
                ElseIf CInt(TempCmd.Data(itemnr, 1)) = 102 Then 'Check specified XY hex people
                    Return Trim(Str(CheckHexPeople(OwnValue1, OwnValue2, OwnValue3, OwnValue4)))
                ElseIf CInt(TempCmd.Data(itemnr, 1)) = 103 Then 'Check people who generates defined PP
                    Return Trim(Str(CheckRegimeProducingPP(OwnValue1, OwnValue2, OwnValue3, OwnValue4)))
                ElseIf CInt(TempCmd.Data(itemnr, 1)) = 104 Then 'Check non sleeping regimes
                    Return Trim(Str(CheckNonSleepReg(OwnValue1, OwnValue2, OwnValue3, OwnValue4)))
                ElseIf CInt(TempCmd.Data(itemnr, 1)) = 105 Then 'Check AI get friendly strenght
                    Return Trim(Str(CheckAIGetFriendlyStrength(OwnValue1, OwnValue2, OwnValue3, OwnValue4)))
                ElseIf CInt(TempCmd.Data(itemnr, 1)) = 106 Then 'Check AI get enemy strenght
                    Return Trim(Str(CheckAIGetEnemyStrength(OwnValue1, OwnValue2, OwnValue3, OwnValue4)))
                ElseIf CInt(TempCmd.Data(itemnr, 1)) = 107 Then 'Check AI get enemy entrenchment
                    Return Trim(Str(CheckAIGetEnemyEntrench(OwnValue1, OwnValue2, OwnValue3, OwnValue4)))
                ElseIf CInt(TempCmd.Data(itemnr, 1)) = 108 Then 'Check calculated Percent
                    ' This is formatted like every numeric branch: a negative percent keeps its
                    ' minus sign and a positive one loses only the leading space Str adds.
                    Return Trim(Str(CheckCalcPercent(OwnValue1, OwnValue2, OwnValue3, OwnValue4)))
                ElseIf CInt(TempCmd.Data(itemnr, 1)) = 109 Then 'Check local counter
                    Return Trim(Str(CheckLocCounter(OwnValue1, OwnValue2, OwnValue3, OwnValue4)))
                ElseIf CInt(TempCmd.Data(itemnr, 1)) = 110 Then 'Check event location X coordinate 
                    Return Trim(Str(CheckLocX(OwnValue1, OwnValue2, OwnValue3, OwnValue4)))
                ElseIf CInt(TempCmd.Data(itemnr, 1)) = 111 Then 'Check event location Y coordinate 
                    ' This is the last code handled. Any code outside 1 to 111 leaves the chain
                    ' without a match and reaches the return below.
                    Return Trim(Str(CheckLocY(OwnValue1, OwnValue2, OwnValue3, OwnValue4)))
                End If
            Catch ex As Exception
            End Try
        End If

        ' This is reached when the item kind is neither 1 nor 2, when the check code has no
        ' branch, or when the Catch swallowed an exception. Clearing TempCmd only drops this local
        ' reference to the command.
        TempCmd = Nothing
        ' "-1" is the shared no-result answer. Numeric results above are trimmed, so a caller
        ' comparing text can match "-1" exactly, without spaces, for both real results and this
        ' fallback.
        Return "-1"
    End Function

End Class
