Partial Public Class EventRelatedClass

    ''' <summary>
    ''' Runs one line of an event script. It fetches the command at position linenr of event enr,
    ''' reads the type id stored in Data(0, 1), and resolves as many argument values as that type
    ''' declares. It then hands those values, with the command's DataString, to the handler whose id
    ''' matches. GetVarValue returns the arguments as strings. Most are converted with CInt at the
    ''' call site, but a few handlers take some of them as raw text. Conversion and handler
    ''' exceptions are swallowed, and CheckTurn(1, 1, 1, 1) runs after every command that reaches
    ''' the dispatch, so the turn state is re-evaluated even when a command fails part way.
    ''' </summary>
    Sub ExecuteExec(ByVal enr As Integer, ByVal linenr As Integer)
        'All the comannds that are being executed from events (or when AI starts a new order)

        Dim a1 As String
        ' Each argument variable starts as Nothing and is filled only when the type declares
        ' enough arguments. An unread argument reaches CInt as Nothing, which converts to 0, so
        ' handlers receive 0 for every argument slot their type does not use.
        Dim a2 As String
        Dim a3 As String
        Dim a4 As String
        ' Local handle to the stored command object. This method only reads its Data array and
        ' DataString and passes them on; it does not write to them.
        Dim command As CommandClass
        ' enr selects the event and linenr selects the line inside that event's command list.
        ' Neither index is range-checked here, so callers must pass positions that exist or the
        ' lookup throws before anything else happens.
        command = game.Data.EventObj(enr).CommandList(linenr)
        ' A type id of 0 marks an empty line. The method returns at once, before any argument is
        ' read and without the turn check at the end. This conversion sits outside the Try, so a
        ' type value that cannot be turned into an Integer throws straight to the caller.
        If CInt(command.Data(0, 1)) = 0 Then Exit Sub
        ' ExecTypeVarCount gives how many arguments the type uses, and the four tests are
        ' cumulative. A count of 2 fills a1 from column 3 and a2 from column 6, and leaves a3 and
        ' a4 as Nothing. The argument slots sit every third column of row 0, so argument k is read
        ' from column 3 * k.
        If game.Data.ExecTypeVarCount(CInt(command.Data(0, 1))) > 0 Then a1 = GetVarValue(enr, linenr, 0, 3)
        ' A type with a count of 1 stops before this read, so only a1 is resolved. Any count above
        ' 4 still fills just the four variables, because no further slot is read.
        If game.Data.ExecTypeVarCount(CInt(command.Data(0, 1))) > 1 Then a2 = GetVarValue(enr, linenr, 0, 6)
        If game.Data.ExecTypeVarCount(CInt(command.Data(0, 1))) > 2 Then a3 = GetVarValue(enr, linenr, 0, 9)
        ' All four reads run before the Try. An exception from GetVarValue therefore leaves the
        ' method at once and skips CheckTurn, unlike an exception raised later inside the
        ' dispatch.
        If game.Data.ExecTypeVarCount(CInt(command.Data(0, 1))) > 3 Then a4 = GetVarValue(enr, linenr, 0, 12)

        ' Everything from here to End Try is guarded. A failing CInt on an argument string, or an
        ' exception inside a handler, ends the dispatch early. Control then goes on to the cleanup
        ' and the turn check instead of reaching the caller.
        Try

            ' Each line re-reads and re-converts the type id and tests it on its own, not through
            ' ElseIf or Select Case, so every later comparison still runs after a match. Each id
            ' value is tested once, so for a given type value at most one branch fires. Each
            ' handler receives the four arguments converted to Integer plus the command's free
            ' text DataString.
            If CInt(command.Data(0, 1)) = 1 Then ExecGiveRegimeResP(CInt(a1), CInt(a2), CInt(a3), CInt(a4), command.DataString) '"Give Regime Resource Points"
            ' Unless a line below says otherwise, all four strings are converted to Integer while
            ' the call's arguments are evaluated, before the handler is entered. An argument that
            ' holds non-numeric text throws here, and the handler never runs at all.
            If CInt(command.Data(0, 1)) = 2 Then ExecMessage(CInt(a1), CInt(a2), CInt(a3), CInt(a4), command.DataString) '"Message"
            ' Worked case: a type-3 command with an ExecTypeVarCount of 4 whose slots resolve to
            ' "1", "2", "3", "5" calls ExecChangeDip(1, 2, 3, 5, DataString). If its count were 3,
            ' a4 would stay Nothing and the last integer argument would be 0 instead of 5.
            If CInt(command.Data(0, 1)) = 3 Then ExecChangeDip(CInt(a1), CInt(a2), CInt(a3), CInt(a4), command.DataString) '"Change Diplomacy State"
            If CInt(command.Data(0, 1)) = 4 Then ExecSetWinner(CInt(a1), CInt(a2), CInt(a3), CInt(a4), command.DataString) '"Set Winner Player"
            If CInt(command.Data(0, 1)) = 5 Then ExecAddRegimeMorale(CInt(a1), CInt(a2), CInt(a3), CInt(a4), command.DataString) '"Add Regime Morale Modifier"
            If CInt(command.Data(0, 1)) = 6 Then ExecAddUnit(CInt(a1), CInt(a2), CInt(a3), CInt(a4), command.DataString) '"Add Unit(s)"
            If CInt(command.Data(0, 1)) = 7 Then ExecLoad(CInt(a1), CInt(a2), CInt(a3), CInt(a4), command.DataString) '"Load"
            If CInt(command.Data(0, 1)) = 8 Then ExecSetSleep(CInt(a1), CInt(a2), CInt(a3), CInt(a4), command.DataString) '"Set Sleep"
            If CInt(command.Data(0, 1)) = 9 Then ExecJoinRegime(CInt(a1), CInt(a2), CInt(a3), CInt(a4), command.DataString) '"join regime"
            If CInt(command.Data(0, 1)) = 10 Then ExecChangeProdMod(CInt(a1), CInt(a2), CInt(a3), CInt(a4), command.DataString) '"Change Production Modifier"
            If CInt(command.Data(0, 1)) = 11 Then ExecMessage2(CInt(a1), CInt(a2), CInt(a3), CInt(a4), command.DataString) '"Secret Message"
            ' Unlike the other branches, the first argument here is enr, the number of the event
            ' that is currently running, and not a1. a1 is still read if the type declares it, but
            ' this call ignores its value.
            If CInt(command.Data(0, 1)) = 12 Then ExecBlockEvent(enr, CInt(a2), CInt(a3), CInt(a4), command.DataString) '"Block Event"
            If CInt(command.Data(0, 1)) = 13 Then ExecChangeRegimeName(CInt(a1), CInt(a2), CInt(a3), CInt(a4), command.DataString) '"Change Regime Name"
            If CInt(command.Data(0, 1)) = 14 Then ExecJoinArea(CInt(a1), CInt(a2), CInt(a3), CInt(a4), command.DataString) '"Join Area"
            If CInt(command.Data(0, 1)) = 15 Then ExecDisbandUnits(CInt(a1), CInt(a2), CInt(a3), CInt(a4), command.DataString) '"Disband ALL Units"
            If CInt(command.Data(0, 1)) = 16 Then ExecChangeDipBlock(CInt(a1), CInt(a2), CInt(a3), CInt(a4), command.DataString) '"Change Dip Block"
            If CInt(command.Data(0, 1)) = 17 Then ExecDoStructuralDammage(CInt(a1), CInt(a2), CInt(a3), CInt(a4), command.DataString) '"Structural Dammage"
            If CInt(command.Data(0, 1)) = 18 Then ExecSetLT(CInt(a1), CInt(a2), CInt(a3), CInt(a4), command.DataString) '"Set Leader"
            If CInt(command.Data(0, 1)) = 19 Then ExecSetSprite(CInt(a1), CInt(a2), CInt(a3), CInt(a4), command.DataString) '"Set Unit Sprite"
            If CInt(command.Data(0, 1)) = 20 Then ExecSetSlot(CInt(a1), CInt(a2), CInt(a3), CInt(a4), command.DataString) '"Set Slot Strength"
            If CInt(command.Data(0, 1)) = 21 Then ExecChangecombatMod(CInt(a1), CInt(a2), CInt(a3), CInt(a4), command.DataString) '"Change Combat Modifer (Non Special)"
            If CInt(command.Data(0, 1)) = 22 Then ExecMoveModifier(CInt(a1), CInt(a2), CInt(a3), CInt(a4), command.DataString) '"Change Move Modifier"
            If CInt(command.Data(0, 1)) = 23 Then ExecCombatModifier(CInt(a1), CInt(a2), CInt(a3), CInt(a4), command.DataString) '"Change Combat Modifier (Special)"
            If CInt(command.Data(0, 1)) = 24 Then ExecWheater(CInt(a1), CInt(a2), CInt(a3), CInt(a4), command.DataString) '"Change Weather Mode"
            If CInt(command.Data(0, 1)) = 25 Then ExecChangeRiver(CInt(a1), CInt(a2), CInt(a3), CInt(a4), command.DataString) '"Add/Change/Remove River"
            If CInt(command.Data(0, 1)) = 26 Then ExecChangeRoad(CInt(a1), CInt(a2), CInt(a3), CInt(a4), command.DataString) '"Add/Change/Remove Road"
            If CInt(command.Data(0, 1)) = 27 Then ExecChangeBridge(CInt(a1), CInt(a2), CInt(a3), CInt(a4), command.DataString) '"Add/Change/Remove Bridge"
            If CInt(command.Data(0, 1)) = 28 Then ExecChangeAIVP(CInt(a1), CInt(a2), CInt(a3), CInt(a4), command.DataString) '"Change AI VP"
            If CInt(command.Data(0, 1)) = 29 Then ExecChangeLocType(CInt(a1), CInt(a2), CInt(a3), CInt(a4), command.DataString) '"Change Location Type"
            If CInt(command.Data(0, 1)) = 30 Then ExecGiveSupply(CInt(a1), CInt(a2), CInt(a3), CInt(a4), command.DataString) '"Give Supply to Location"
            If CInt(command.Data(0, 1)) = 31 Then ExecSetRulevar(CInt(a1), CInt(a2), CInt(a3), CInt(a4), command.DataString) '"Set Rulevar (Global)"
            If CInt(command.Data(0, 1)) = 32 Then ExecChangePeople(CInt(a1), CInt(a2), CInt(a3), CInt(a4), command.DataString) '"Change People"
            If CInt(command.Data(0, 1)) = 33 Then ExecGiveReinforcements(CInt(a1), CInt(a2), CInt(a3), CInt(a4), command.DataString) '"Give Reinforcements"
            If CInt(command.Data(0, 1)) = 34 Then ExecGiveActionCard(CInt(a1), CInt(a2), CInt(a3), CInt(a4), command.DataString) '"Give Action Card/Penality"
            If CInt(command.Data(0, 1)) = 35 Then ExecReadinessLoss(CInt(a1), CInt(a2), CInt(a3), CInt(a4), command.DataString) '"Readiness Loss"
            If CInt(command.Data(0, 1)) = 36 Then ExecAddHisActionCard(CInt(a1), CInt(a2), CInt(a3), CInt(a4), command.DataString) '"Add Action Card"
            If CInt(command.Data(0, 1)) = 37 Then ExecRemoveHisActionCard(CInt(a1), CInt(a2), CInt(a3), CInt(a4), command.DataString) '"Remove Action Card"
            If CInt(command.Data(0, 1)) = 38 Then ExecHQPeopleConflict(CInt(a1), CInt(a2), CInt(a3), CInt(a4), command.DataString) '"Change/Set HQ People Conflict Score"
            If CInt(command.Data(0, 1)) = 39 Then ExecLTReadinessLoss(CInt(a1), CInt(a2), CInt(a3), CInt(a4), command.DataString) '"Leader Trait Readiness Loss"
            If CInt(command.Data(0, 1)) = 40 Then ExecLTMoraleLoss(CInt(a1), CInt(a2), CInt(a3), CInt(a4), command.DataString) '"Leader Trait Morale Loss"
            If CInt(command.Data(0, 1)) = 41 Then ExecSetItemCost(CInt(a1), CInt(a2), CInt(a3), CInt(a4), command.DataString) '"Set Item Cost"
            If CInt(command.Data(0, 1)) = 42 Then ExecSetBaseMorale(CInt(a1), CInt(a2), CInt(a3), CInt(a4), command.DataString) '"Set Location Base Morale"
            If CInt(command.Data(0, 1)) = 43 Then ExecSetVP(CInt(a1), CInt(a2), CInt(a3), CInt(a4), command.DataString) '"Set Region VP"
            If CInt(command.Data(0, 1)) = 44 Then ExecRemoveActionCard(CInt(a1), CInt(a2), CInt(a3), CInt(a4), command.DataString) '"Remove Action Card"
            If CInt(command.Data(0, 1)) = 45 Then ExecAIConservative(CInt(a1), CInt(a2), CInt(a3), CInt(a4), command.DataString) '"Set AI Conservative Mode"
            If CInt(command.Data(0, 1)) = 46 Then ExecPlayActionCard(CInt(a1), CInt(a2), CInt(a3), CInt(a4), command.DataString) '"Play Action Card for Player"
            If CInt(command.Data(0, 1)) = 47 Then ExecExecuteEvent(CInt(a1), CInt(a2), CInt(a3), CInt(a4), command.DataString) '"Execute Event for Player"
            If CInt(command.Data(0, 1)) = 48 Then ExecChangeActionCardName(CInt(a1), CInt(a2), CInt(a3), CInt(a4), command.DataString) '"Change Action Card Name"
            If CInt(command.Data(0, 1)) = 49 Then ExecChangeActionCardCost(CInt(a1), CInt(a2), CInt(a3), CInt(a4), command.DataString) '"Change Action Card Cost"
            If CInt(command.Data(0, 1)) = 50 Then ExecReplaceLandscapeSprite(CInt(a1), CInt(a2), CInt(a3), CInt(a4), command.DataString) '"replace each landscape sprite for the other"
            If CInt(command.Data(0, 1)) = 51 Then ExecDisableItemType(CInt(a1), CInt(a2), CInt(a3), CInt(a4), command.DataString) '"disable Item Type"
            If CInt(command.Data(0, 1)) = 52 Then ExecMutateSFType(CInt(a1), CInt(a2), CInt(a3), CInt(a4), command.DataString) '"Mutate SF Type"
            If CInt(command.Data(0, 1)) = 53 Then ExecSingleMutateSFType(CInt(a1), CInt(a2), CInt(a3), CInt(a4), command.DataString) '"Mutate SF Type of a single unit"
            If CInt(command.Data(0, 1)) = 54 Then ExecSingleMutateSFTypexy(CInt(a1), CInt(a2), CInt(a3), CInt(a4), command.DataString) '"Mutate SF Type of a unit at coord"
            If CInt(command.Data(0, 1)) = 55 Then ExecChangeASRange(CInt(a1), CInt(a2), CInt(a3), CInt(a4), command.DataString) '"Change Air Superiority Range"
            If CInt(command.Data(0, 1)) = 56 Then ExecChangecombatModVS(CInt(a1), CInt(a2), CInt(a3), CInt(a4), command.DataString) '"Change Combat Modifer VS(Non Special)"
            If CInt(command.Data(0, 1)) = 57 Then ExecRemoveTroops(CInt(a1), CInt(a2), CInt(a3), CInt(a4), command.DataString) '"Remove troops from location"
            If CInt(command.Data(0, 1)) = 58 Then ExecRemoveTroopsByPeople(CInt(a1), CInt(a2), CInt(a3), CInt(a4), command.DataString) '"Remove troops from location by people"
            If CInt(command.Data(0, 1)) = 59 Then ExecRemoveTroopsByLowMorale(CInt(a1), CInt(a2), CInt(a3), CInt(a4), command.DataString) '"remove troops with low morale"
            If CInt(command.Data(0, 1)) = 60 Then ExecSetLabel(CInt(a1), CInt(a2), CInt(a3), CInt(a4), command.DataString) '"Set Map Naming Label"
            If CInt(command.Data(0, 1)) = 61 Then ExecReadinessLossByArea(CInt(a1), CInt(a2), CInt(a3), CInt(a4), command.DataString) '"Readiness Loss by Area"
            If CInt(command.Data(0, 1)) = 62 Then ExecOffensiveMod(CInt(a1), CInt(a2), CInt(a3), CInt(a4), command.DataString) '"Change Offensive Score (Non Special)"
            If CInt(command.Data(0, 1)) = 63 Then ExecDefensiveMod(CInt(a1), CInt(a2), CInt(a3), CInt(a4), command.DataString) '"Change Defensive Score (Non Special)"
            If CInt(command.Data(0, 1)) = 64 Then ExecOffensiveModByPeople(CInt(a1), CInt(a2), CInt(a3), CInt(a4), command.DataString) '"Change Offensive Score by People (Non Special)"
            If CInt(command.Data(0, 1)) = 65 Then ExecDefensiveModByPeople(CInt(a1), CInt(a2), CInt(a3), CInt(a4), command.DataString) '"Change Defensive Score by People (Non Special)"
            If CInt(command.Data(0, 1)) = 66 Then ExecOffensiveModByRegime(CInt(a1), CInt(a2), CInt(a3), CInt(a4), command.DataString) '"Change Offensive Score by Regime (Non Special)"
            If CInt(command.Data(0, 1)) = 67 Then ExecDefensiveModByRegime(CInt(a1), CInt(a2), CInt(a3), CInt(a4), command.DataString) '"Change Defensive Score by Regime (Non Special)"
            If CInt(command.Data(0, 1)) = 68 Then ExecSetResearch(CInt(a1), CInt(a2), CInt(a3), CInt(a4), command.DataString) '"Set Research"
            If CInt(command.Data(0, 1)) = 69 Then ExecLoad_UnitTransfer(CInt(a1), CInt(a2), CInt(a3), CInt(a4), command.DataString) '"Load Unit Transfer"
            If CInt(command.Data(0, 1)) = 70 Then ExecLoad_ResearchTransfer(CInt(a1), CInt(a2), CInt(a3), CInt(a4), command.DataString) '"Load Technology Transfer"
            If CInt(command.Data(0, 1)) = 71 Then ExecLoad_LocTypeBuildable(CInt(a1), CInt(a2), CInt(a3), CInt(a4), command.DataString) '"Load Buildable"
            If CInt(command.Data(0, 1)) = 72 Then ExecAreaSpreadOut(CInt(a1), CInt(a2), CInt(a3), CInt(a4), command.DataString) '"Area Spread out"
            If CInt(command.Data(0, 1)) = 73 Then ExecLocDestruct(CInt(a1), CInt(a2), CInt(a3), CInt(a4), command.DataString) '"Location Destruct"
            If CInt(command.Data(0, 1)) = 74 Then ExecSetResearchCost(CInt(a1), CInt(a2), CInt(a3), CInt(a4), command.DataString) '"set research cost"
            If CInt(command.Data(0, 1)) = 75 Then ExecSetItemPeopleGroup(CInt(a1), CInt(a2), CInt(a3), CInt(a4), command.DataString) '"set item people group"
            If CInt(command.Data(0, 1)) = 76 Then ExecCopyActionCard(CInt(a1), CInt(a2), CInt(a3), CInt(a4), command.DataString) '"copy action card"
            If CInt(command.Data(0, 1)) = 77 Then ExecSetActionCard(CInt(a1), CInt(a2), CInt(a3), CInt(a4), command.DataString) '"set action card"
            If CInt(command.Data(0, 1)) = 78 Then ExecFlagsAsEventPics(CInt(a1), CInt(a2), CInt(a3), CInt(a4), command.DataString) '"set flags as event pics"
            If CInt(command.Data(0, 1)) = 79 Then ExecGetReconFrom(CInt(a1), CInt(a2), CInt(a3), CInt(a4), command.DataString) '"get recon from"
            If CInt(command.Data(0, 1)) = 80 Then ExecAddExperience(CInt(a1), CInt(a2), CInt(a3), CInt(a4), command.DataString) '"Add experience"
            If CInt(command.Data(0, 1)) = 81 Then ExecMaxResearch(CInt(a1), CInt(a2), CInt(a3), CInt(a4), command.DataString) '"set max research"
            If CInt(command.Data(0, 1)) = 82 Then ExecHexActionCard(CInt(a1), CInt(a2), CInt(a3), CInt(a4), command.DataString) '"give action card/penalty to owner of hex"
            If CInt(command.Data(0, 1)) = 83 Then ExecHistoricalMove(CInt(a1), CInt(a2), CInt(a3), CInt(a4), command.DataString) '"trigger historical move"
            If CInt(command.Data(0, 1)) = 84 Then ExecChangeAIPower(CInt(a1), CInt(a2), CInt(a3), CInt(a4), command.DataString) '"change AI power"
            ' No line tests ids 85 to 88. A command with one of those ids, or with any id above
            ' 189, only has its arguments read and then gets the turn check, with no action taken.
            If CInt(command.Data(0, 1)) = 89 Then ExecPlayEventWav(CInt(a1), CInt(a2), CInt(a3), CInt(a4), command.DataString) ''Play Event sound wav"
            If CInt(command.Data(0, 1)) = 90 Then ExecChangeCampaignRoomBackground(CInt(a1), CInt(a2), CInt(a3), CInt(a4), command.DataString) ''change campaign room background"
            If CInt(command.Data(0, 1)) = 91 Then ExecsetCampaignRoomtitle(CInt(a1), CInt(a2), CInt(a3), CInt(a4), command.DataString) ''change campaign room title"
            If CInt(command.Data(0, 1)) = 92 Then ExecPlayEventbackgroundWav(CInt(a1), CInt(a2), CInt(a3), CInt(a4), command.DataString) ''Play Event background sound wav"
            If CInt(command.Data(0, 1)) = 93 Then ExecHistoricalUnitForAddUnit(CInt(a1), CInt(a2), CInt(a3), CInt(a4), command.DataString) ''historical units available for add unit"
            If CInt(command.Data(0, 1)) = 94 Then ExecChangeAI(CInt(a1), CInt(a2), CInt(a3), CInt(a4), command.DataString) ''Change AI"

            If CInt(command.Data(0, 1)) = 95 Then ExecUnitRdnModifier(CInt(a1), CInt(a2), CInt(a3), CInt(a4), command.DataString) ''Change Unit readiness Modifier"
            If CInt(command.Data(0, 1)) = 96 Then ExecUnitMorModifier(CInt(a1), CInt(a2), CInt(a3), CInt(a4), command.DataString) ''Change Unit morale Modifier"
            If CInt(command.Data(0, 1)) = 97 Then ExecUnitXpModifier(CInt(a1), CInt(a2), CInt(a3), CInt(a4), command.DataString) ''Change Unit Experience Modifier"
            If CInt(command.Data(0, 1)) = 98 Then ExecUnitApModifier(CInt(a1), CInt(a2), CInt(a3), CInt(a4), command.DataString) ''Change Unit AP Modifier"
            If CInt(command.Data(0, 1)) = 99 Then ExecUnitGiveTroops(CInt(a1), CInt(a2), CInt(a3), CInt(a4), command.DataString) ''Give reinf to unit"
            If CInt(command.Data(0, 1)) = 100 Then ExecUnitOffensiveBonus(CInt(a1), CInt(a2), CInt(a3), CInt(a4), command.DataString) ''Change Unit Offensive Bonus"
            If CInt(command.Data(0, 1)) = 101 Then ExecUnitDefensiveBonus(CInt(a1), CInt(a2), CInt(a3), CInt(a4), command.DataString) ''Change Unit Defensive Bonus"
            If CInt(command.Data(0, 1)) = 102 Then ExecUnitSelectable(CInt(a1), CInt(a2), CInt(a3), CInt(a4), command.DataString) ''Select Unit"
            If CInt(command.Data(0, 1)) = 103 Then Execmessagestyle(CInt(a1), CInt(a2), CInt(a3), CInt(a4), command.DataString) ''message style"
            If CInt(command.Data(0, 1)) = 104 Then Execmessagenote2(CInt(a1), CInt(a2), CInt(a3), CInt(a4), command.DataString) ''message2 style"
            If CInt(command.Data(0, 1)) = 105 Then ExecSetRelation(CInt(a1), CInt(a2), CInt(a3), CInt(a4), command.DataString) ''set AI relation"
            If CInt(command.Data(0, 1)) = 106 Then ExecAddRegime(CInt(a1), CInt(a2), CInt(a3), CInt(a4), command.DataString) ''add regime"
            If CInt(command.Data(0, 1)) = 107 Then ExecRemoveRegime(CInt(a1), CInt(a2), CInt(a3), CInt(a4), command.DataString) ''remove regime"
            If CInt(command.Data(0, 1)) = 108 Then ExecAddOOB(CInt(a1), CInt(a2), CInt(a3), CInt(a4), command.DataString) ''add OOB"
            If CInt(command.Data(0, 1)) = 109 Then ExecSetRegimeColor(CInt(a1), CInt(a2), CInt(a3), CInt(a4), command.DataString) ''set regime color"
            If CInt(command.Data(0, 1)) = 110 Then ExecAddHistoricalUnit(CInt(a1), CInt(a2), CInt(a3), CInt(a4), command.DataString) ''add historical unit"
            If CInt(command.Data(0, 1)) = 111 Then ExecRemoveHistoricalUnit(CInt(a1), CInt(a2), CInt(a3), CInt(a4), command.DataString) ''remove historical unit"
            If CInt(command.Data(0, 1)) = 112 Then ExecSetGameVar(CInt(a1), CInt(a2), CInt(a3), CInt(a4), command.DataString) ''set bool game var"
            If CInt(command.Data(0, 1)) = 113 Then ExecSetTempVar(CInt(a1), CInt(a2), CInt(a3), CInt(a4), command.DataString) ''set bool temp var"
            If CInt(command.Data(0, 1)) = 114 Then ExecSetRegimeVar(CInt(a1), CInt(a2), CInt(a3), CInt(a4), command.DataString) ''set bool regime var"
            ' a2 reaches the handler as the raw string from GetVarValue without CInt, so text
            ' passes through unchanged. a1, a3 and a4 are still converted and must hold integer
            ' text, or the Try ends the dispatch before the call.
            If CInt(command.Data(0, 1)) = 115 Then ExecSetTempString(CInt(a1), a2, CInt(a3), CInt(a4), command.DataString) ''set temp string var"
            ' Here the fourth argument is passed as the raw string a4, while the first three are
            ' converted to Integer.
            If CInt(command.Data(0, 1)) = 116 Then ExecSetStringList(CInt(a1), CInt(a2), CInt(a3), a4, command.DataString) ''set values in a string list var"
            If CInt(command.Data(0, 1)) = 117 Then ExecMoveRegimeUp(CInt(a1), CInt(a2), CInt(a3), CInt(a4), command.DataString) ''regime moves up"
            If CInt(command.Data(0, 1)) = 118 Then ExecSetRecon(CInt(a1), CInt(a2), CInt(a3), CInt(a4), command.DataString) ''set recon"
            If CInt(command.Data(0, 1)) = 119 Then ExecChangeCommanderSkill(CInt(a1), CInt(a2), CInt(a3), CInt(a4), command.DataString) ''change commander skill"
            If CInt(command.Data(0, 1)) = 120 Then ExecChangeCommanderTemp(CInt(a1), CInt(a2), CInt(a3), CInt(a4), command.DataString) ''change commander temp"
            ' For this id and the next one, a2 is passed unconverted, so both handlers take their
            ' second argument as text. A non-numeric value in that slot does not stop them, but
            ' the other three slots must still convert.
            If CInt(command.Data(0, 1)) = 121 Then ExecChangeCommanderDescript(CInt(a1), a2, CInt(a3), CInt(a4), command.DataString) ''change commander descript"
            If CInt(command.Data(0, 1)) = 122 Then ExecChangeCommanderOverlay(CInt(a1), a2, CInt(a3), CInt(a4), command.DataString) ''change commander overlay"
            If CInt(command.Data(0, 1)) = 123 Then ExecCommanderAddDeckCard(CInt(a1), CInt(a2), CInt(a3), CInt(a4), command.DataString) ''commander add deck card"
            If CInt(command.Data(0, 1)) = 124 Then ExecCommanderAddAutoEvent(CInt(a1), CInt(a2), CInt(a3), CInt(a4), command.DataString) ''commander add auto event"
            If CInt(command.Data(0, 1)) = 125 Then ExecAddStringList(CInt(a1), CInt(a2), CInt(a3), CInt(a4), command.DataString) ''Add String List"
            If CInt(command.Data(0, 1)) = 126 Then ExecAddStringListCells(CInt(a1), CInt(a2), CInt(a3), CInt(a4), command.DataString) ''Add String List Cells"
            If CInt(command.Data(0, 1)) = 127 Then ExecRemoveStringListRow(CInt(a1), CInt(a2), CInt(a3), CInt(a4), command.DataString) ''Remove a row from string list"
            If CInt(command.Data(0, 1)) = 128 Then ExecRemoveStringListCol(CInt(a1), CInt(a2), CInt(a3), CInt(a4), command.DataString) ''Remove a Column from string list"
            If CInt(command.Data(0, 1)) = 129 Then ExecChangeAIDefense(CInt(a1), CInt(a2), CInt(a3), CInt(a4), command.DataString) ''Change AI defence"
            If CInt(command.Data(0, 1)) = 130 Then ExecGiveCommanderXP(CInt(a1), CInt(a2), CInt(a3), CInt(a4), command.DataString) ''give commander XP"
            If CInt(command.Data(0, 1)) = 131 Then ExecCreateCommander(CInt(a1), CInt(a2), CInt(a3), CInt(a4), command.DataString) ''create commander with traits"
            If CInt(command.Data(0, 1)) = 132 Then ExecMoveUnit(CInt(a1), CInt(a2), CInt(a3), CInt(a4), command.DataString) ''move unit to coord"
            If CInt(command.Data(0, 1)) = 133 Then ExecChangeUnitRegime(CInt(a1), CInt(a2), CInt(a3), CInt(a4), command.DataString) ''change unit regime"
            If CInt(command.Data(0, 1)) = 134 Then ExecChangeLandscapeMovementCost(CInt(a1), CInt(a2), CInt(a3), CInt(a4), command.DataString) ''Change Landscape Movement Cost"
            If CInt(command.Data(0, 1)) = 135 Then ExecModifyHitPoints(CInt(a1), CInt(a2), CInt(a3), CInt(a4), command.DataString) ''Modify unit hit points"
            If CInt(command.Data(0, 1)) = 136 Then ExecModifyAirOverrule(CInt(a1), CInt(a2), CInt(a3), CInt(a4), command.DataString) ''Modify air overrul"
            If CInt(command.Data(0, 1)) = 137 Then ExecModifyEntrenchment(CInt(a1), CInt(a2), CInt(a3), CInt(a4), command.DataString) ''Modify entrenchment"
            If CInt(command.Data(0, 1)) = 138 Then ExecModifySupplyStore(CInt(a1), CInt(a2), CInt(a3), CInt(a4), command.DataString) ''Modify Supply store"
            If CInt(command.Data(0, 1)) = 139 Then ExecModifyAttackScore(CInt(a1), CInt(a2), CInt(a3), CInt(a4), command.DataString) ''Modify Attack Score"
            If CInt(command.Data(0, 1)) = 140 Then ExecModifyUnitSupply(CInt(a1), CInt(a2), CInt(a3), CInt(a4), command.DataString) ''Modify Unit supply points"
            If CInt(command.Data(0, 1)) = 141 Then ExecRemoveUnit(CInt(a1), CInt(a2), CInt(a3), CInt(a4), command.DataString) ''Remove unit with specific name"
            If CInt(command.Data(0, 1)) = 142 Then ExecLoad_HistoricalTransfer(CInt(a1), CInt(a2), CInt(a3), CInt(a4), command.DataString) ''Load historical reinforcement"
            If CInt(command.Data(0, 1)) = 143 Then ExecRemoveTroopsByReinforcementType(CInt(a1), CInt(a2), CInt(a3), CInt(a4), command.DataString) ''Remove troops by reinforcement type"
            If CInt(command.Data(0, 1)) = 144 Then ExecChangeCommander(CInt(a1), CInt(a2), CInt(a3), CInt(a4), command.DataString) ''change commander "
            If CInt(command.Data(0, 1)) = 145 Then ExecSetSupplyMatrix(CInt(a1), CInt(a2), CInt(a3), CInt(a4), command.DataString) ''Change location supply matrix"
            If CInt(command.Data(0, 1)) = 146 Then ExecClearMatrix(CInt(a1), CInt(a2), CInt(a3), CInt(a4), command.DataString) ''Clear Matrix"
            If CInt(command.Data(0, 1)) = 147 Then ExecSetUnterRegime(CInt(a1), CInt(a2), CInt(a3), CInt(a4), command.DataString) ''Change unit regime"
            If CInt(command.Data(0, 1)) = 148 Then ExecSetCardXY(CInt(a1), CInt(a2), CInt(a3), CInt(a4), command.DataString) ''Set Card XY"
            If CInt(command.Data(0, 1)) = 149 Then ExecRemoveTroopsFromHistorical(CInt(a1), CInt(a2), CInt(a3), CInt(a4), command.DataString) ''Remove troops from Historical"
            If CInt(command.Data(0, 1)) = 150 Then ExecSetHistoricalCounter(CInt(a1), CInt(a2), CInt(a3), CInt(a4), command.DataString) ''Set Historical counter"
            If CInt(command.Data(0, 1)) = 151 Then ExecSetHistoricalUnitHQ(CInt(a1), CInt(a2), CInt(a3), CInt(a4), command.DataString) ''Make unit HQ of new Historical Unit"
            If CInt(command.Data(0, 1)) = 152 Then ExecAddAntiSupply(CInt(a1), CInt(a2), CInt(a3), CInt(a4), command.DataString) ''Add Anti Supply"
            If CInt(command.Data(0, 1)) = 153 Then ExecChangeDate(CInt(a1), CInt(a2), CInt(a3), CInt(a4), command.DataString) ''Change Game Date"
            If CInt(command.Data(0, 1)) = 154 Then ExecQuit(CInt(a1), CInt(a2), CInt(a3), CInt(a4), command.DataString) ''Execute a Game Event QUIT"
            If CInt(command.Data(0, 1)) = 155 Then ExecAIStance(CInt(a1), CInt(a2), CInt(a3), CInt(a4), command.DataString) ''Change AI stance"
            If CInt(command.Data(0, 1)) = 156 Then ExecReduceLandInitialEntrench(CInt(a1), CInt(a2), CInt(a3), CInt(a4), command.DataString) ''Land Initial Etnrenchment Reduction"
            If CInt(command.Data(0, 1)) = 157 Then ExecSetSpecial(CInt(a1), CInt(a2), CInt(a3), CInt(a4), command.DataString) ''Set special"
            If CInt(command.Data(0, 1)) = 158 Then ExecReduceAntiStructural(CInt(a1), CInt(a2), CInt(a3), CInt(a4), command.DataString) ''Reduce anti structural"
            If CInt(command.Data(0, 1)) = 159 Then ExecReduceTroops(CInt(a1), CInt(a2), CInt(a3), CInt(a4), command.DataString) ''Reduce troops"
            ' Ids 160 and 164 both route to ExecSFTypeHP with identical argument conversions, so a
            ' command with either id has the same effect.
            If CInt(command.Data(0, 1)) = 160 Then ExecSFTypeHP(CInt(a1), CInt(a2), CInt(a3), CInt(a4), command.DataString) ''Change unit type hit points"
            If CInt(command.Data(0, 1)) = 161 Then ExecSFTypePower(CInt(a1), CInt(a2), CInt(a3), CInt(a4), command.DataString) ''Change unit type power"
            ' For this type a1 goes through as text while the other three arguments are converted.
            ' The first slot may therefore hold any string, but the rest must be integers.
            If CInt(command.Data(0, 1)) = 162 Then ExecCallFunction(a1, CInt(a2), CInt(a3), CInt(a4), command.DataString) ''Call Function"
            ' a2 is passed as text here, so only a1, a3 and a4 are subject to integer conversion.
            If CInt(command.Data(0, 1)) = 163 Then ExecSFTypedescription(CInt(a1), a2, CInt(a3), CInt(a4), command.DataString) ''Change Unit Type Description"
            ' Second route to ExecSFTypeHP, with the same argument handling as id 160.
            If CInt(command.Data(0, 1)) = 164 Then ExecSFTypeHP(CInt(a1), CInt(a2), CInt(a3), CInt(a4), command.DataString) ''Change unit type HP"
            If CInt(command.Data(0, 1)) = 165 Then ExecSFTypeMoveType(CInt(a1), CInt(a2), CInt(a3), CInt(a4), command.DataString) ''Change unit type Movement Type"
            If CInt(command.Data(0, 1)) = 166 Then ExecSFTypeMoveRedux(CInt(a1), CInt(a2), CInt(a3), CInt(a4), command.DataString) ''Change unit type Movement Redux"
            If CInt(command.Data(0, 1)) = 167 Then ExecSFTypeModelLastState(CInt(a1), CInt(a2), CInt(a3), CInt(a4), command.DataString) ''Change unit type Model LastState"
            ' a3 is wrapped in CStr and passed as text, while a1, a2 and a4 are converted to
            ' Integer. A non-numeric third slot therefore does not abort this call.
            If CInt(command.Data(0, 1)) = 168 Then ExecSFTypelogo(CInt(a1), CInt(a2), CStr(a3), CInt(a4), command.DataString) ''Change unit type Logo"
            If CInt(command.Data(0, 1)) = 169 Then ExecItemTypeCost(CInt(a1), CInt(a2), CInt(a3), CInt(a4), command.DataString) ''Change Item Type Cost"
            If CInt(command.Data(0, 1)) = 170 Then ExecSFTypeFuelUse(CInt(a1), CInt(a2), CInt(a3), CInt(a4), command.DataString) ''Change Unit Type FuelUse"
            If CInt(command.Data(0, 1)) = 171 Then ExecSetRegimePeople(CInt(a1), CInt(a2), CInt(a3), CInt(a4), command.DataString) ''Set Regime People"
            If CInt(command.Data(0, 1)) = 172 Then ExecSetHQ(CInt(a1), CInt(a2), CInt(a3), CInt(a4), command.DataString) ''Set HQ"
            If CInt(command.Data(0, 1)) = 173 Then ExecSetMatrix(CInt(a1), CInt(a2), CInt(a3), CInt(a4), command.DataString) ''Set Matrix"
            If CInt(command.Data(0, 1)) = 174 Then ExecSetHexOwner(CInt(a1), CInt(a2), CInt(a3), CInt(a4), command.DataString) ''Set Hex Owner"
            If CInt(command.Data(0, 1)) = 175 Then ExecRewardPowerOn(CInt(a1), CInt(a2), CInt(a3), CInt(a4), command.DataString) ''Reward Powers"
            If CInt(command.Data(0, 1)) = 176 Then ExecRemoveSpecificUnit(CInt(a1), CInt(a2), CInt(a3), CInt(a4), command.DataString) ''Remove specific unit"
            ' a1 reaches the handler as the raw string, and the remaining three arguments are
            ' converted to Integer.
            If CInt(command.Data(0, 1)) = 177 Then ExecSetTurnString(a1, CInt(a2), CInt(a3), CInt(a4), command.DataString) ''Set Turn String"
            If CInt(command.Data(0, 1)) = 178 Then ExecSetRound(CInt(a1), CInt(a2), CInt(a3), CInt(a4), command.DataString) ''Set Round"
            If CInt(command.Data(0, 1)) = 179 Then ExecSortStringList(CInt(a1), CInt(a2), CInt(a3), CInt(a4), command.DataString) ''Sort String List"
            If CInt(command.Data(0, 1)) = 180 Then ExecChangeUnitEntrenchment(CInt(a1), CInt(a2), CInt(a3), CInt(a4), command.DataString) ''Change Unit Entrenchment"
            If CInt(command.Data(0, 1)) = 181 Then ExecSetSFTypeVar(CInt(a1), CInt(a2), CInt(a3), CInt(a4), command.DataString) ''Set SF Type Var"
            If CInt(command.Data(0, 1)) = 182 Then ExecHistoricalToGroup(CInt(a1), CInt(a2), CInt(a3), CInt(a4), command.DataString) ''create Historical Group"
            If CInt(command.Data(0, 1)) = 183 Then ExecMoveHistoricalUnit(CInt(a1), CInt(a2), CInt(a3), CInt(a4), command.DataString) ''Move Historical Unit"
            If CInt(command.Data(0, 1)) = 184 Then ExecSetProduction(CInt(a1), CInt(a2), CInt(a3), CInt(a4), command.DataString) ''Set Production"
            ' Both a2 and a3 go through CStr as text, and a1 and a4 are converted to Integer. The
            ' two middle slots can therefore carry arbitrary strings without tripping the Try.
            If CInt(command.Data(0, 1)) = 185 Then ExecSetUnitName(CInt(a1), CStr(a2), CStr(a3), CInt(a4), command.DataString) ''Set Unit Name"
            If CInt(command.Data(0, 1)) = 186 Then ExecDateMode(CInt(a1), CInt(a2), CInt(a3), CInt(a4), command.DataString) ''Set Date Mode"
            If CInt(command.Data(0, 1)) = 187 Then ExecUnitPeopleModify(CInt(a1), CInt(a2), CInt(a3), CInt(a4), command.DataString) ''Modify Unit People Group"
            If CInt(command.Data(0, 1)) = 188 Then ExecSetUnitSelected(CInt(a1), CInt(a2), CInt(a3), CInt(a4), command.DataString) ''Set unit selected"
            ' This is the highest id tested. After it the Try closes and control falls through to
            ' the cleanup, whether or not any branch matched.
            If CInt(command.Data(0, 1)) = 189 Then ExecAIAutoChangeProd(CInt(a1), CInt(a2), CInt(a3), CInt(a4), command.DataString) ''Change AI Produciton"

        Catch
        End Try


        ' Only the local reference is cleared. The command object stays in the event's command
        ' list and can run again on a later call.
        command = Nothing
        ' This runs after a successful handler, after a swallowed exception, and when no branch
        ' matched, with all four arguments set to 1. It is skipped only by the early return for
        ' type 0 or by an exception thrown before the Try.
        CheckTurn(1, 1, 1, 1)
        a1 = a1
    End Sub


End Class
