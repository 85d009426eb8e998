Option Strict Off
Option Explicit On
Imports System.Runtime.Serialization
Partial Public Class DataClass
    Implements ISerializable
''' <summary>
''' Fills the parallel lookup tables that describe every scripted condition check and every
''' executable action. For each numeric ID it writes a display name, a parameter count, a label for
''' each parameter slot, a category number and, for some entries, a help text. Category numbers
''' index CheckCategoryName or ExecCategoryName, which are filled before the entries, so
''' CheckCategoryName(CheckCategory(2)) gives the group title for ID 2. The routine only assigns
''' into arrays held elsewhere in DataClass, so those arrays must already be sized for the highest
''' ID and four parameter slots. Any slot an entry does not write keeps whatever the array held
''' before the call.
''' </summary>
Sub SetEventNames()
        ' Check category titles use indexes 1 to 8, and index 0 is never written here. Every
        ' CheckCategory(id) below stores one of these indexes. Adding a new check group therefore
        ' needs a title here and the matching number on its entries. For example,
        ' CheckCategory(16) = 1 files CheckYear under this first title.
        CheckCategoryName(1) = "Game & Map globals"
        CheckCategoryName(2) = "Regimes"
        CheckCategoryName(3) = "Logic & Calculations"
        CheckCategoryName(4) = "Hex & Areaslots"
        CheckCategoryName(5) = "Unit"
        CheckCategoryName(6) = "Stringlist"
        CheckCategoryName(7) = "SFType/ItemTypes"
        CheckCategoryName(8) = "AI"




        'CHECKS            CHECKS            CHECKS            CHECKS            CHECKS
        'CHECKS            CHECKS            CHECKS            CHECKS            CHECKS

        'ID=1
        CheckTypeNames(1) = "CheckTurn"
        ' CheckTurn writes no CheckTypeVarCount and no labels, so its count is whatever
        ' CheckTypeVarCount(1) held before this call. CheckWinner, further down, writes 0
        ' explicitly instead. Category 1 places it with the other game-wide checks that read
        ' global state rather than a hex or a unit.
        CheckCategory(1) = 1

        'ID=2
        CheckTypeNames(2) = "CheckHexOwner"
        ' The count says how many label slots are filled for this ID. Labels sit at (id, 1) up to
        ' (id, count), so the count and the highest label index written must agree. An editor that
        ' shows count fields would otherwise show blank labels or hide filled ones.
        CheckTypeVarCount(2) = 2 'x,y
        CheckTypeVarName(2, 1) = "X"
        CheckTypeVarName(2, 2) = "Y"
        ' Category 4 resolves through CheckCategoryName(4) to the hex and area-slot group.
        ' Coordinate-based checks such as CheckLandscapeType, CheckSlot and CheckHexVP use the
        ' same number, so they appear together.
        CheckCategory(2) = 4

        'ID=3
        CheckTypeNames(3) = "CheckRound"
        ' Like ID 1, CheckRound writes no parameter count or labels. Its count slot keeps its
        ' prior value, while the neighbouring global checks 14 to 18 set 0 explicitly.
        CheckCategory(3) = 1

        'ID=4
        CheckTypeNames(4) = "CheckRegimeMorale"
        ' The single label is a regime number. Most regime-scoped checks in category 2 take the
        ' regime as their first or only parameter, labelled in several spellings (RegimeNr,
        ' Regime#, Regime, Reg).
        CheckTypeVarCount(4) = 1 'x
        CheckTypeVarName(4, 1) = "RegimeNr"
        CheckCategory(4) = 2

        'ID=5
        CheckTypeNames(5) = "CheckWinner"
        ' A zero count is written explicitly, so CheckWinner has no parameter labels, and category
        ' 1 keeps it with the other game-wide queries.
        CheckTypeVarCount(5) = 0
        CheckCategory(5) = 1

        'ID=6
        CheckTypeNames(6) = "CheckWar"
        ' CheckWar and CheckPeace share the same two-label layout. Slot 1 is the regime being
        ' asked about and slot 2 is the regime whose relation with it is tested, so swapping them
        ' swaps which side is the subject.
        CheckTypeVarCount(6) = 2
        CheckTypeVarName(6, 1) = "RegimeNr in Question"
        CheckTypeVarName(6, 2) = "Relation with RegimeNr"
        CheckCategory(6) = 2

        'ID=7
        CheckTypeNames(7) = "CheckPeace"
        CheckTypeVarCount(7) = 2
        CheckTypeVarName(7, 1) = "RegimeNr in Question"
        CheckTypeVarName(7, 2) = "Relation with RegimeNr"
        CheckCategory(7) = 2

        'ID=8
        CheckTypeNames(8) = "CheckUnitsFrom"
        ' This entry uses the AreaSlot and AreaCode pair that the other area checks (31 and 32)
        ' also use. It adds a regime and a people number to exclude as slots 3 and 4.
        CheckTypeVarCount(8) = 4
        CheckTypeVarName(8, 1) = "AreaSlot"
        CheckTypeVarName(8, 2) = "AreaCode"
        CheckTypeVarName(8, 3) = "RegimeNr"
        CheckTypeVarName(8, 4) = "Not From PeopleNr"
        CheckCategory(8) = 4

        'ID=9
        CheckTypeNames(9) = "CheckRegimeProductionPointsBlocked"
        CheckTypeVarCount(9) = 1
        CheckTypeVarName(9, 1) = "RegimeNr"
        CheckCategory(9) = 2

        'ID=10
        CheckTypeNames(10) = "CheckRandomPercent"
        ' CheckRandomPercent takes no parameters and sits in the logic-and-calculation group
        ' (category 3) rather than with the game globals.
        CheckTypeVarCount(10) = 0
        CheckCategory(10) = 3

        'ID=11
        CheckTypeNames(11) = "CheckLandscapeType"
        CheckTypeVarCount(11) = 2
        CheckTypeVarName(11, 1) = "X"
        CheckTypeVarName(11, 2) = "Y"
        CheckCategory(11) = 4

        'ID=12
        CheckTypeNames(12) = "CheckLandscapeSprite"
        CheckTypeVarCount(12) = 2
        CheckTypeVarName(12, 1) = "X"
        CheckTypeVarName(12, 2) = "Y"
        CheckCategory(12) = 4

        'ID=13
        CheckTypeNames(13) = "CheckSlot"
        ' CheckSlot adds a third slot-number parameter to the X and Y pair. Three labels are
        ' written to match the count of 3.
        CheckTypeVarCount(13) = 3
        CheckTypeVarName(13, 1) = "X"
        CheckTypeVarName(13, 2) = "Y"
        CheckTypeVarName(13, 3) = "Slot#"
        CheckCategory(13) = 4

        'ID=14
        CheckTypeNames(14) = "CheckMapWidth"
        ' The map-size checks 14 and 15 take no input, because the width and height are single
        ' game-wide values. Both are category 1.
        CheckTypeVarCount(14) = 0
        CheckCategory(14) = 1

        'ID=15
        CheckTypeNames(15) = "CheckMapHeight"
        CheckTypeVarCount(15) = 0
        CheckCategory(15) = 1

        'ID=16
        CheckTypeNames(16) = "CheckYear"
        ' IDs 16, 17 and 18 read the current year, month and day separately. Each sets an explicit
        ' zero count and category 1.
        CheckTypeVarCount(16) = 0
        CheckCategory(16) = 1

        'ID=17
        CheckTypeNames(17) = "CheckMonth"
        CheckTypeVarCount(17) = 0
        CheckCategory(17) = 1

        'ID=18
        CheckTypeNames(18) = "CheckDay"
        CheckTypeVarCount(18) = 0
        CheckCategory(18) = 1

        'ID=19
        CheckTypeNames(19) = "CheckIfAI"
        ' IDs 19, 20, 21, 28 and 29 share the single Regime# label and regime category 2. They
        ' differ only in the name, which is what selects the query.
        CheckTypeVarCount(19) = 1
        CheckTypeVarName(19, 1) = "Regime#"
        CheckCategory(19) = 2

        'ID=20
        CheckTypeNames(20) = "CheckPolPts"
        CheckTypeVarCount(20) = 1
        CheckTypeVarName(20, 1) = "Regime#"
        CheckCategory(20) = 2

        'ID=21
        CheckTypeNames(21) = "CheckVP"
        CheckTypeVarCount(21) = 1
        CheckTypeVarName(21, 1) = "Regime#"
        CheckCategory(21) = 2

        'ID=22
        CheckTypeNames(22) = "CheckDifferenceInDays"
        ' The date parameters run Year, Month, Day here, the reverse of ExecChangeDate (ID 153),
        ' which takes Day, Month, Year. A script comparing against a date of day 5, month 3, year
        ' 1942 puts 1942 in slot 1 here, but 5 in slot 1 there.
        CheckTypeVarCount(22) = 3
        CheckTypeVarName(22, 1) = "Year"
        CheckTypeVarName(22, 2) = "Month"
        CheckTypeVarName(22, 3) = "Day"
        CheckCategory(22) = 3

        'ID=23
        CheckTypeNames(23) = "CheckSupplyNeeded"
        CheckTypeVarCount(23) = 1
        CheckTypeVarName(23, 1) = "Regime"
        CheckCategory(23) = 2

        'ID=24
        CheckTypeNames(24) = "CheckHQFor"
        CheckTypeVarCount(24) = 2
        CheckTypeVarName(24, 1) = "X"
        CheckTypeVarName(24, 2) = "Y"
        CheckCategory(24) = 4

        'ID=25
        CheckTypeNames(25) = "CheckSpecificPplProd"
        CheckTypeVarCount(25) = 2
        CheckTypeVarName(25, 1) = "Regime Owner"
        CheckTypeVarName(25, 2) = "People"
        CheckCategory(25) = 2

        'ID=26
        CheckTypeNames(26) = "CheckLocType"
        ' CheckLocType is one of the few checks whose label text carries value rules: slot 4
        ' selects all locations with 0 and only producing ones with 1. The help text on CheckDesc
        ' adds the -1 cases for slots 2 and 3.
        CheckTypeVarCount(26) = 4
        CheckTypeVarName(26, 1) = "Regime Owner"
        CheckTypeVarName(26, 2) = "LocType Nr"
        CheckTypeVarName(26, 3) = "Points Worth (modded by str.damage)"
        CheckTypeVarName(26, 4) = "0=all 1=Only with production points."
        CheckCategory(26) = 2
        ' CheckDesc is written for only some IDs, and every other ID keeps whatever help text was
        ' there before. With loctype -1 and worth -1, every location of the owner counts as one
        ' point, unmodified by damage.
        CheckDesc(26) = "If you give loctype nr = -1 then all locations are taken along. If you give worth=-1 all locations count for 1 point and are not modded for strategic dammage"

        'ID=27
        CheckTypeNames(27) = "CheckActionCard"
        CheckTypeVarCount(27) = 2
        CheckTypeVarName(27, 1) = "Regime Owner"
        CheckTypeVarName(27, 2) = "Card Nr"
        CheckCategory(27) = 2

        'ID=28
        CheckTypeNames(28) = "CheckDipBlock"
        CheckTypeVarCount(28) = 1
        CheckTypeVarName(28, 1) = "Regime#"
        CheckCategory(28) = 2

        'ID=29
        CheckTypeNames(29) = "CheckSleep"
        CheckTypeVarCount(29) = 1
        CheckTypeVarName(29, 1) = "Regime#"
        CheckCategory(29) = 2

        'ID=30
        CheckTypeNames(30) = "CheckHistoricActionCard"
        CheckTypeVarCount(30) = 2
        CheckTypeVarName(30, 1) = "Regime Owner"
        CheckTypeVarName(30, 2) = "Card Nr"
        CheckCategory(30) = 2

        'ID=31
        CheckTypeNames(31) = "CheckSFTypeInArea"
        ' Area-based checks identify a region by the AreaSlot and AreaCode pair. AreaSlot chooses
        ' which of a hex's slots to compare, and AreaCode the value that slot must hold.
        ' ExecSetSlot (exec ID 20) writes the same pair onto hexes.
        CheckTypeVarCount(31) = 4
        CheckTypeVarName(31, 1) = "AreaSlot"
        CheckTypeVarName(31, 2) = "AreaCode"
        CheckTypeVarName(31, 3) = "SFType"
        CheckTypeVarName(31, 4) = "Regime"
        CheckCategory(31) = 4

        'ID=32
        CheckTypeNames(32) = "CheckPowerPointsInArea"
        CheckTypeVarCount(32) = 4
        CheckTypeVarName(32, 1) = "AreaSlot"
        CheckTypeVarName(32, 2) = "AreaCode"
        CheckTypeVarName(32, 3) = "Regime"
        ' Slot 4 is a 0/1 switch: 0 disables the test, and 1 limits the count to the land theater.
        CheckTypeVarName(32, 4) = "Land only (0=no check, 1=land theater only)"
        CheckCategory(32) = 4

        'ID=33
        CheckTypeNames(33) = "CheckSFTypeInXY"
        CheckTypeVarCount(33) = 4
        CheckTypeVarName(33, 1) = "X"
        CheckTypeVarName(33, 2) = "Y"
        CheckTypeVarName(33, 3) = "SFType (-1=all)"
        CheckTypeVarName(33, 4) = "Regime"
        CheckCategory(33) = 4

        'ID=34
        CheckTypeNames(34) = "CheckRegimeKills"
        ' Kills, losses and production (IDs 34, 35 and 36) share an identical four-label layout.
        ' In it, -1 in slot 2 means every SFType, -1 in slot 3 means every round, and slot 4 picks
        ' quantity (0) or power points (1). Changing the layout of one without the others would
        ' make the three inconsistent.
        CheckTypeVarCount(34) = 4
        CheckTypeVarName(34, 1) = "Regime"
        CheckTypeVarName(34, 2) = "SFType (-1=all)"
        CheckTypeVarName(34, 3) = "Round (-1=all rounds)"
        CheckTypeVarName(34, 4) = "Report 0=qty, 1=power pts"
        CheckCategory(34) = 2

        'ID=35
        CheckTypeNames(35) = "CheckRegimeLosses"
        CheckTypeVarCount(35) = 4
        CheckTypeVarName(35, 1) = "Regime"
        CheckTypeVarName(35, 2) = "SFType (-1=all)"
        CheckTypeVarName(35, 3) = "Round (-1=all rounds)"
        CheckTypeVarName(35, 4) = "Report 0=qty, 1=power pts"
        CheckCategory(35) = 2

        'ID=36
        CheckTypeNames(36) = "CheckRegimeProduction"
        CheckTypeVarCount(36) = 4
        CheckTypeVarName(36, 1) = "Regime"
        CheckTypeVarName(36, 2) = "SFType (-1=all)"
        CheckTypeVarName(36, 3) = "Round (-1=all rounds)"
        CheckTypeVarName(36, 4) = "Report 0=qty, 1=power pts"
        CheckCategory(36) = 2

        'ID=37
        CheckTypeNames(37) = "CheckRegimeCount"
        CheckTypeVarCount(37) = 0

        ' The blank line is a gap in the source only. CheckRegimeCount still has a zero count and
        ' category 1 like the other global checks.
        CheckCategory(37) = 1

        'ID=38
        CheckTypeNames(38) = "CheckIfNeighbour"
        ' IDs 38 and 39 compare two hexes, so both take X, Y, X2 and Y2. They are filed under
        ' logic and calculation (3) rather than hex (4) because they compute a relation between
        ' two coordinates.
        CheckTypeVarCount(38) = 4
        CheckTypeVarName(38, 1) = "X"
        CheckTypeVarName(38, 2) = "Y"
        CheckTypeVarName(38, 3) = "X2"
        CheckTypeVarName(38, 4) = "Y2"
        CheckCategory(38) = 3

        'ID=39
        CheckTypeNames(39) = "CheckDistance"
        CheckTypeVarCount(39) = 4
        CheckTypeVarName(39, 1) = "X"
        CheckTypeVarName(39, 2) = "Y"
        CheckTypeVarName(39, 3) = "X2"
        CheckTypeVarName(39, 4) = "Y2"
        CheckCategory(39) = 3

        'ID=40
        CheckTypeNames(40) = "CheckSFTypeGroupInXY"
        CheckTypeVarCount(40) = 4
        CheckTypeVarName(40, 1) = "X"
        CheckTypeVarName(40, 2) = "Y"
        CheckTypeVarName(40, 3) = "SFType Group (-1=all)"
        CheckTypeVarName(40, 4) = "Regime"
        CheckCategory(40) = 4

        'ID=41
        CheckTypeNames(41) = "CheckResearch"
        CheckTypeVarCount(41) = 2
        CheckTypeVarName(41, 1) = "Regime"
        CheckTypeVarName(41, 2) = "Research"
        CheckCategory(41) = 2

        'ID=42
        CheckTypeNames(42) = "CheckAIBonus"
        CheckTypeVarCount(42) = 1
        CheckTypeVarName(42, 1) = "Regime"
        CheckCategory(42) = 2
        ' CheckAIBonus stays in the regime category (2), not the AI category (8). Category 8 is
        ' used only by the AI strength checks 105 to 107.
        CheckDesc(42) = "Gives back the production bonus (AT)"

        'ID=43
        CheckTypeNames(43) = "CheckTotalUnits"
        CheckTypeVarCount(43) = 0
        ' Category 5 groups the unit checks. Most of them, from here through ID 81, take a single
        ' Unit Nr as their only parameter.
        CheckCategory(43) = 5

        'ID=44
        CheckTypeNames(44) = "CheckUnitOwner"
        CheckTypeVarCount(44) = 1
        CheckTypeVarName(44, 1) = "Unit Nr"
        CheckCategory(44) = 5

        'ID=45
        CheckTypeNames(45) = "CheckUnitHQ"
        CheckTypeVarCount(45) = 1
        CheckTypeVarName(45, 1) = "Unit Nr"
        CheckCategory(45) = 5

        'ID=46
        CheckTypeNames(46) = "CheckUnitX"
        CheckTypeVarCount(46) = 1
        CheckTypeVarName(46, 1) = "Unit Nr"
        CheckCategory(46) = 5

        'ID=47
        CheckTypeNames(47) = "CheckUnitY"
        CheckTypeVarCount(47) = 1
        CheckTypeVarName(47, 1) = "Unit Nr"
        CheckCategory(47) = 5

        'ID=48
        CheckTypeNames(48) = "CheckUnitHistorical"
        CheckTypeVarCount(48) = 1
        CheckTypeVarName(48, 1) = "Unit Nr"
        CheckCategory(48) = 5

        'ID=49
        CheckTypeNames(49) = "CheckUnitIsHQ"
        CheckTypeVarCount(49) = 1
        CheckTypeVarName(49, 1) = "Unit Nr"
        CheckCategory(49) = 5

        'ID=50
        CheckTypeNames(50) = "CheckRegimeRelation"
        CheckTypeVarCount(50) = 2
        CheckTypeVarName(50, 1) = "Reg1"
        CheckTypeVarName(50, 2) = "Reg2"
        CheckCategory(50) = 2
        ' These 0/1/2 values use the same numbering as the relation parameter of
        ' ExecChangeRelation (exec ID 105). A value read here can therefore be fed straight into
        ' that exec.
        CheckDesc(50) = "Returns 0 for war, 1 for peace, 2 for alliance"

        'ID=51
        CheckTypeNames(51) = "CheckUnitInHQChain"
        CheckTypeVarCount(51) = 2
        CheckTypeVarName(51, 1) = "Unit Nr"
        CheckTypeVarName(51, 2) = "HQ Nr"
        ' CheckUnitInHQChain takes two unit numbers: the unit to test and the HQ whose chain is
        ' searched.
        CheckCategory(51) = 5

        'ID=52
        CheckTypeNames(52) = "CheckUnitCommanderStaffPercent"
        CheckTypeVarCount(52) = 1
        CheckTypeVarName(52, 1) = "Unit Nr"
        CheckCategory(52) = 5

        'ID=53
        CheckTypeNames(53) = "CheckUnitHQPower"
        CheckTypeVarCount(53) = 1
        CheckTypeVarName(53, 1) = "Unit Nr"
        CheckCategory(53) = 5

        'ID=54
        CheckTypeNames(54) = "CheckFirstUnitWithHistoricalNr"
        CheckTypeVarCount(54) = 1
        CheckTypeVarName(54, 1) = "Historical Nr"
        CheckCategory(54) = 5

        'ID=55
        CheckTypeNames(55) = "CheckLocTypeXY"
        CheckTypeVarCount(55) = 2
        CheckTypeVarName(55, 1) = "X"
        CheckTypeVarName(55, 2) = "Y"
        CheckCategory(55) = 4

        'ID=56
        CheckTypeNames(56) = "CheckStrucPtsXY"
        CheckTypeVarCount(56) = 2
        CheckTypeVarName(56, 1) = "X"
        CheckTypeVarName(56, 2) = "Y"
        CheckCategory(56) = 4

        'ID=57
        CheckTypeNames(57) = "CheckClosestCommanderUnit"
        CheckTypeVarCount(57) = 3
        CheckTypeVarName(57, 1) = "X"
        CheckTypeVarName(57, 2) = "Y"
        ' The closest-commander search is scoped by a coordinate and a regime, so three labels are
        ' written to match the count of 3.
        CheckTypeVarName(57, 3) = "Regime"
        CheckCategory(57) = 5

        'ID=58
        CheckTypeNames(58) = "CheckStringList"
        CheckTypeVarCount(58) = 3
        CheckTypeVarName(58, 1) = "Stringlist ID"
        CheckTypeVarName(58, 2) = "Row"
        CheckTypeVarName(58, 3) = "Col"
        ' Category 6 holds the stringlist checks. Stringlists are addressed by ID, then Row and
        ' Col, the same order that ExecSetStringList (exec ID 116) uses for writing.
        CheckCategory(58) = 6

        'ID=59
        CheckTypeNames(59) = "CheckStringReplace"
        CheckTypeVarCount(59) = 3
        CheckTypeVarName(59, 1) = "From String"
        CheckTypeVarName(59, 2) = "Which substring"
        CheckTypeVarName(59, 3) = "Replace with what"
        ' CheckStringReplace also sits in the stringlist group, but its three parameters are
        ' strings: the source, the substring to find and its replacement.
        CheckCategory(59) = 6

        'ID=60
        CheckTypeNames(60) = "CheckRegimeVar"
        CheckTypeVarCount(60) = 2
        CheckTypeVarName(60, 1) = "Regime Nr"
        CheckTypeVarName(60, 2) = "Var Nr"
        ' Regime variables are addressed by regime number and variable number. This is the same
        ' pair that ExecSetRegimeVar (exec ID 114) writes, with the new value as its third
        ' parameter.
        CheckCategory(60) = 2

        'ID=61
        CheckTypeNames(61) = "CheckCommandertemp"
        CheckTypeVarCount(61) = 2
        CheckTypeVarName(61, 1) = "Unit Nr"
        CheckTypeVarName(61, 2) = "TempVar Nr"
        ' The temp-var number read here corresponds to the TempVar#(1-3) slot that
        ' ExecChangeCommanderTemp (exec ID 120) writes.
        CheckCategory(61) = 5

        'ID=62
        CheckTypeNames(62) = "CheckCommanderDescript"
        CheckTypeVarCount(62) = 1
        CheckTypeVarName(62, 1) = "Unit Nr"
        CheckCategory(62) = 5

        'ID=63
        CheckTypeNames(63) = "CheckCommanderXP"
        CheckTypeVarCount(63) = 1
        CheckTypeVarName(63, 1) = "Unit Nr"
        CheckCategory(63) = 5

        'ID=64
        CheckTypeNames(64) = "CheckStringListRows"
        CheckTypeVarCount(64) = 1
        CheckTypeVarName(64, 1) = "StringList ID"
        CheckCategory(64) = 6

        'ID=65
        CheckTypeNames(65) = "CheckStringListCols"
        CheckTypeVarCount(65) = 1
        CheckTypeVarName(65, 1) = "StringList ID"
        CheckCategory(65) = 6

        'ID=66
        CheckTypeNames(66) = "CheckStringListLastID"
        CheckTypeVarCount(66) = 0
        ' CheckStringListLastID takes no parameters. The help text of ExecAddStringList (exec ID
        ' 125) points to it as the way to learn a new list's ID.
        CheckCategory(66) = 6

        'ID=67
        CheckTypeNames(67) = "CheckUnitRdn"
        CheckTypeVarCount(67) = 1
        CheckTypeVarName(67, 1) = "Unit#"
        ' Here the help text is assigned before the category. The order inside an entry does not
        ' matter, because each statement writes a different array slot.
        CheckDesc(67) = "Keep in mind this is an average of the subformations."
        CheckCategory(67) = 5

        'ID=68
        CheckTypeNames(68) = "CheckUnitSFType"
        CheckTypeVarCount(68) = 3
        CheckTypeVarName(68, 1) = "Unit #"
        CheckTypeVarName(68, 2) = "SFType Group (-1 for none)"
        CheckTypeVarName(68, 3) = "Specific SFType (-1 for none)"
        ' The two filter slots accept -1 to disable that filter, so a script can count by group,
        ' by exact SFType, or by both.
        CheckDesc(68) = "Returns the number of individuals in this unit"
        CheckCategory(68) = 5


        'ID=69
        CheckTypeNames(69) = "ReturnCRLF"
        ' ReturnCRLF breaks the Check naming pattern but is stored and categorised like any other
        ' check, in the logic group (3), with no parameters.
        CheckTypeVarCount(69) = 0
        CheckCategory(69) = 3

        'ID=70
        CheckTypeNames(70) = "CheckUnitName"
        CheckTypeVarCount(70) = 1
        CheckTypeVarName(70, 1) = "Unit#"
        CheckCategory(70) = 5

        'ID=71
        CheckTypeNames(71) = "CheckRegimeUnitsMorale"
        CheckTypeVarCount(71) = 1
        CheckTypeVarName(71, 1) = "Reg"
        CheckCategory(71) = 2
        CheckDesc(71) = "Returns the average morale of all units on map for this regime"

        'ID=72
        CheckTypeNames(72) = "CheckRegimeUnitsExperience"
        CheckTypeVarCount(72) = 1
        CheckTypeVarName(72, 1) = "Reg"
        CheckCategory(72) = 2
        CheckDesc(72) = "Returns the average experience of all units on map for this regime"

        'ID=73
        CheckTypeNames(73) = "CheckUnitTempOwner"
        CheckTypeVarCount(73) = 1
        CheckTypeVarName(73, 1) = "Unit Nr"
        CheckCategory(73) = 5
        ' The text separates this check from CheckUnitOwner (ID 44). For a unit of a sub-regime,
        ' ID 44 reports the uberregime, while this one reports the sub-regime itself.
        CheckDesc(73) = "Returns the real owner. If this is a subregime it will actually give back the subregime regime # instead of the uberregime which the normal CheckUnitOwner will return."

        'ID=74
        CheckTypeNames(74) = "CheckPreDef"
        CheckTypeVarCount(74) = 1
        CheckTypeVarName(74, 1) = "Predef#"
        ' A predef number maps to a unit number. The unit number returned here is what the
        ' single-unit checks and execs take as their Unit Nr.
        CheckDesc(74) = "Returns unit# of this predef#."
        CheckCategory(74) = 5

        'ID=75
        CheckTypeNames(75) = "CheckUnitPower"
        CheckTypeVarCount(75) = 1
        CheckTypeVarName(75, 1) = "Unit Nr"
        CheckCategory(75) = 5
        CheckDesc(75) = "Returns the real total power points in the unit."

        'ID=76
        CheckTypeNames(76) = "CheckSpecialType"
        CheckTypeVarCount(76) = 2
        CheckTypeVarName(76, 1) = "X"
        CheckTypeVarName(76, 2) = "Y"
        CheckCategory(76) = 4

        'ID=77
        CheckTypeNames(77) = "CheckSpecialSprite"
        CheckTypeVarCount(77) = 2
        CheckTypeVarName(77, 1) = "X"
        CheckTypeVarName(77, 2) = "Y"
        CheckCategory(77) = 4

        'ID=78
        CheckTypeNames(78) = "CheckUnitSelectable"
        CheckTypeVarCount(78) = 1
        CheckTypeVarName(78, 1) = "Unit Nr"
        CheckCategory(78) = 5
        ' This check returns a 0/1 flag. ExecUnitSelectable (exec ID 102) is the action that makes
        ' a unit selectable.
        CheckDesc(78) = "Returns 0 if not selectable. returns 1 if selectable."

        'ID=79
        CheckTypeNames(79) = "DistanceClosestEnemyHex"
        CheckTypeVarCount(79) = 4
        CheckTypeVarName(79, 1) = "Minimum (AI)VP value? 0=any"
        CheckTypeVarName(79, 2) = "from X"
        CheckTypeVarName(79, 3) = "from Y"
        CheckTypeVarName(79, 4) = "Max distance (-1=no maximum)"
        CheckCategory(79) = 3
        ' Slot 4 set to -1 removes the search limit. Any positive value caps the search radius,
        ' which bounds the work the query does.
        CheckDesc(79) = "Returns the distance. Max distance can be set to keep processing time down if necc."

        'ID=80
        CheckTypeNames(80) = "CheckEnemyTroopsCloseBy"
        CheckTypeVarCount(80) = 4
        CheckTypeVarName(80, 1) = "Max Distance"
        CheckTypeVarName(80, 2) = "from X"
        CheckTypeVarName(80, 3) = "from Y"
        CheckTypeVarName(80, 4) = "Distance divider modifier (0=none)"
        CheckCategory(80) = 3
        ' Slot 4 sets the divisor per distance step. With 0, power is not divided; with 1, it is
        ' divided by the distance; with 2, by twice the distance. For example, a unit 3 hexes away
        ' with divider 2 has its power divided by 6.
        CheckDesc(80) = "Max distance sets circle in which too look. Distance divider modifier set by what the power points of a unit are divided. if 0 they are not divided. if 1 they are divided by distance. if 2 by double distance.. etc.."

        'ID=81
        CheckTypeNames(81) = "CheckUnitMor"
        CheckTypeVarCount(81) = 1
        CheckTypeVarName(81, 1) = "Unit#"
        CheckDesc(81) = "Keep in mind this is an average of the subformations."
        CheckCategory(81) = 5

        'ID=82
        CheckTypeNames(82) = "OBSOLETE"
        CheckTypeVarCount(82) = 1
        CheckTypeVarName(82, 1) = "SFType#"
        ' Category -1 has no CheckCategoryName entry, since those run from 1 to 8. This retired
        ' check therefore belongs to none of the named groups.
        CheckCategory(82) = -1

        'ID=83
        CheckTypeNames(83) = "CheckSFTypePower"
        CheckTypeVarCount(83) = 3
        CheckTypeVarName(83, 1) = "SFType#"
        CheckTypeVarName(83, 2) = "SFType Targetgroup"
        CheckTypeVarName(83, 3) = "1=attack score, 2=defend score"
        ' Category 7 collects the SFType and ItemType queries. IDs 83 and 85 both take a target
        ' group plus a 1/2 selector in slot 3 that picks the attack or the defend figure.
        CheckCategory(83) = 7

        'ID=84
        CheckTypeNames(84) = "CheckSFTypeDescription"
        CheckTypeVarCount(84) = 1
        CheckTypeVarName(84, 1) = "SFType#"
        CheckCategory(84) = 7

        'ID=85
        CheckTypeNames(85) = "CheckSFTypeHP"
        CheckTypeVarCount(85) = 3
        CheckTypeVarName(85, 1) = "SFType#"
        CheckTypeVarName(85, 2) = "SFType Targetgroup"
        CheckTypeVarName(85, 3) = "1=attack hp, 2=defend hp"
        CheckCategory(85) = 7

        'ID=86
        CheckTypeNames(86) = "CheckSFTypeMoveType"
        CheckTypeVarCount(86) = 1
        CheckTypeVarName(86, 1) = "SFType#"
        CheckCategory(86) = 7

        'ID=87
        CheckTypeNames(87) = "CheckSFTypeMoveRedux"
        CheckTypeVarCount(87) = 1
        CheckTypeVarName(87, 1) = "SFType#"
        CheckCategory(87) = 7

        'ID=88
        CheckTypeNames(88) = "CheckSFTypeModelLastState"
        CheckTypeVarCount(88) = 2
        CheckTypeVarName(88, 1) = "SFType#"
        CheckTypeVarName(88, 2) = "Research#"
        CheckCategory(88) = 7

        'ID=89
        CheckTypeNames(89) = "CheckSFTypeLogo"
        CheckTypeVarCount(89) = 2
        CheckTypeVarName(89, 1) = "SFType#"
        CheckTypeVarName(89, 2) = "Logo#"
        CheckCategory(89) = 7

        'ID=90
        CheckTypeNames(90) = "CheckMark"
        CheckTypeVarCount(90) = 1
        CheckTypeVarName(90, 1) = "SFType#"
        CheckCategory(90) = 7

        'ID=91
        CheckTypeNames(91) = "CheckItemTypeCost"
        CheckTypeVarCount(91) = 2
        CheckTypeVarName(91, 1) = "ItemType#"
        CheckTypeVarName(91, 2) = "CostType# (0=prod,1-5=regvar#)"
        ' Slot 2 selects the cost line: 0 is the production cost and 1 to 5 are the
        ' regime-variable slots. ExecItemTypeCost (exec ID 169) uses the same numbering when
        ' setting a cost.
        CheckCategory(91) = 7
        CheckDesc(91) = "If you check 1 of the 5 regvar slots and no regvar needs to be consumed it returns -1."

        'ID=92
        CheckTypeNames(92) = "CheckSFTypeFuelUse"
        CheckTypeVarCount(92) = 2
        CheckTypeVarName(92, 1) = "SFtype#"
        CheckTypeVarName(92, 2) = "1=ForMovement, 2=ForCombat"
        ' Slot 2 is a 1/2 selector between movement and combat fuel use. ExecSFTypeFuelUse (exec
        ' ID 170) writes the two figures as separate parameters instead.
        CheckCategory(92) = 7

        'ID=93
        CheckTypeNames(93) = "CheckGameVar"
        CheckTypeVarCount(93) = 1
        CheckTypeVarName(93, 1) = "Nr"
        ' IDs 93 and 94 read game and temp variables by number. They pair with ExecSetGameVar and
        ' ExecSetTempVar (exec IDs 112 and 113).
        CheckCategory(93) = 3


        'ID=94
        CheckTypeNames(94) = "CheckTempVar"
        CheckTypeVarCount(94) = 1
        CheckTypeVarName(94, 1) = "Nr"
        CheckCategory(94) = 3

        'ID=95
        CheckTypeNames(95) = "CheckRegimePeople"
        CheckTypeVarCount(95) = 1
        CheckTypeVarName(95, 1) = "Regime"
        CheckCategory(95) = 2

        'ID=96
        CheckTypeNames(96) = "CheckSFTypeVar"
        CheckTypeVarCount(96) = 2
        CheckTypeVarName(96, 1) = "SFType"
        CheckTypeVarName(96, 2) = "Var#"
        CheckCategory(96) = 7

        'ID=97
        CheckTypeNames(97) = "CheckSFTypeItem"
        CheckTypeVarCount(97) = 1
        CheckTypeVarName(97, 1) = "SFType#"
        CheckCategory(97) = 7

        'ID=98
        CheckTypeNames(98) = "CheckHexVP"
        CheckTypeVarCount(98) = 2
        CheckTypeVarName(98, 1) = "X"
        CheckTypeVarName(98, 2) = "Y"
        ' CheckHexVP reads the value that ExecChangeVP (exec ID 43) sets, using the same X and Y
        ' addressing.
        CheckCategory(98) = 4


        'ID=99
        CheckTypeNames(MoveGroup2) = "CheckDipOffer"
        ' These four writes index through MoveGroup2 instead of a literal. They land on whatever
        ' slot MoveGroup2 holds when this routine runs, between the literal entries 98 and 100.
        CheckTypeVarCount(MoveGroup2) = 2
        CheckTypeVarName(MoveGroup2, 1) = "From Regime"
        CheckTypeVarName(MoveGroup2, 2) = "Too Regime"
        CheckCategory(MoveGroup2) = 2


        'ID=100
        CheckTypeNames(100) = "CheckProduction"
        CheckTypeVarCount(100) = 2
        CheckTypeVarName(100, 1) = "ProductionSlot(0-3)"
        CheckTypeVarName(100, 2) = "0=Item, 1=Prod% 2=Remainder"
        ' Slot 1 is a production slot from 0 to 3, and slot 2 picks the item, the percentage or
        ' the remainder. The location comes from the SetAreaXY coordinates, not from a parameter.
        CheckCategory(100) = 2
        CheckDesc(100) = "Uses SetAreaXY coordinates to check location."

        'ID=101
        CheckTypeNames(101) = "CheckDefinedAreaID"
        CheckTypeVarCount(101) = 2
        CheckTypeVarName(101, 1) = "Slot#(0-9)"
        CheckTypeVarName(101, 2) = "Value#"
        CheckCategory(101) = 3
        ' Slot 1 accepts area slots 0 to 9, the same range as the Areaslot# parameter of
        ' ExecJoinArea (exec ID 14).
        CheckDesc(101) = "Returns first Defined area with that slot&value coupled to it."

        'ID=102
        CheckTypeNames(102) = "CheckHexPeople"
        CheckTypeVarCount(102) = 2
        CheckTypeVarName(102, 1) = "X"
        CheckTypeVarName(102, 2) = "Y"
        CheckCategory(102) = 4
        CheckDesc(102) = "Returns people number of location here. if any. if not returns -1."

        'ID=103
        CheckTypeNames(103) = "CheckRegimeProducingProductionPoints"
        CheckTypeVarCount(103) = 1
        CheckTypeVarName(103, 1) = "RegimeNr"
        CheckCategory(103) = 2

        'ID=104
        CheckTypeNames(104) = "CheckNonSleepingRegimesToCome"
        CheckTypeVarCount(104) = 0
        CheckCategory(104) = 2
        CheckDesc(104) = "Returns the number of regimes that are still to be played in this round that are not put to sleep."

        'ID=105
        CheckTypeNames(105) = "CheckAIGetFriendlyStrength"
        CheckTypeVarCount(105) = 3
        CheckTypeVarName(105, 1) = "Location#"
        CheckTypeVarName(105, 2) = "AI Group (or -1)"
        CheckTypeVarName(105, 3) = "Max Distance"
        ' Category 8 is the AI group and holds only the strength queries 105 to 107. All three are
        ' addressed by a location number, not by X and Y.
        CheckCategory(105) = 8
        ' A distance of 999 means the whole map. Naming an AI group makes troops scored 100 count
        ' at full power points.
        CheckDesc(105) = "Returns the quantity of these troops in absolute unmodified powerpoints.. Distance= 999 means all troops no matter where on map.  AIGroup specified means score=100 will count for full powerpoints"

        'ID=106
        CheckTypeNames(106) = "CheckAIGetEnemyStrength"
        CheckTypeVarCount(106) = 4
        CheckTypeVarName(106, 1) = "Location#"
        CheckTypeVarName(106, 2) = "AI Group (or -1)"
        CheckTypeVarName(106, 3) = "Max Distance"
        CheckTypeVarName(106, 4) = "Max Distance into enemy"
        ' IDs 106 and 107 share the four-label layout. Slot 4 adds a second limit on how far into
        ' enemy territory troops are counted.
        CheckCategory(106) = 8
        CheckDesc(106) = "Returns the quantity of these troops in absolute unmodified powerpoints. Distance= 999 means all troops no matter where on map. Land is limited to same continent but air and sea can be across sea. AIGroup specified means score=100 will count for full powerpoints. Neutral regimes will count with rulevar246 modifier and sleeping regimes will only count if rulevar263 is on."

        'ID=107
        CheckTypeNames(107) = "CheckAIGetEnemyEntrench"
        CheckTypeVarCount(107) = 4
        CheckTypeVarName(107, 1) = "Location#"
        CheckTypeVarName(107, 2) = "AI Group (or -1)"
        CheckTypeVarName(107, 3) = "Max Distance"
        CheckTypeVarName(107, 4) = "Max Distance into enemy"
        CheckCategory(107) = 8
        CheckDesc(107) = "AIGroup specified means score=100 will count for full powerpoints. Land is limited to same continent. AIGroup specified means score=100 will count for full powerpoints. Neutral regimes will count with rulevar246 modifier and sleeping regimes will only count if rulevar263 is on."


        'ID=108
        CheckTypeNames(108) = "CheckCalcGetPercent"
        CheckTypeVarCount(108) = 2
        CheckTypeVarName(108, 1) = "Var X"
        CheckTypeVarName(108, 2) = "of Var Y"
        CheckCategory(108) = 3
        ' For example, X = 50 and Y = 200 gives 25 percent.
        CheckDesc(108) = "Returns the percentage that var X makes up of var Y."

        'ID=109
        CheckTypeNames(109) = "CheckLocCounter"
        CheckTypeVarCount(109) = 0
        CheckCategory(109) = 3
        ' The count starts at 0, so a script looping over locations goes from 0 to one less than
        ' the returned count. IDs 110 and 111 take such a Location# to give its X and Y.
        CheckDesc(109) = "Returns the number of locations. remember counting starts at 0."

        'ID=110
        CheckTypeNames(110) = "CheckLocX"
        CheckTypeVarCount(110) = 1
        CheckTypeVarName(110, 1) = "Location#"
        CheckCategory(110) = 3
        CheckDesc(110) = "Returns the number of locations. remember counting starts at 0."

        'ID=111
        CheckTypeNames(111) = "CheckLocY"
        CheckTypeVarCount(111) = 1
        CheckTypeVarName(111, 1) = "Location#"
        CheckCategory(111) = 3
        CheckDesc(111) = "Returns the number of locations. remember counting starts at 0."
        ' CheckTypeCount is the highest check ID filled above. Adding a check means writing slot
        ' 112 and raising this value, or a reader bounded by it will never reach the new entry.
        CheckTypeCount = 111

        'EXECS            EXECS            EXECS            EXECS            EXECS
        'EXECS            EXECS            EXECS            EXECS            EXECS

        ExecCategoryName(1) = "Regimes, People, Research"
        ' Action category titles run from 1 to 18. Every ExecCategory(id) below stores one of
        ' these indexes.
        ExecCategoryName(2) = "Group Troop/Unit modifications"
        ExecCategoryName(3) = "Messanging, Campaign, Sound"
        ExecCategoryName(4) = "Hex & Areaslots"
        ExecCategoryName(5) = "Action Cards"
        ExecCategoryName(6) = "Logic & Vars"
        ExecCategoryName(7) = "AI"
        ExecCategoryName(8) = "Modifying Units"
        ExecCategoryName(9) = "SFtype & Itemtypes"
        ExecCategoryName(10) = "Game"
        ExecCategoryName(11) = "Landscapetypes"
        ExecCategoryName(12) = "Officerpool"
        ExecCategoryName(13) = "Historical Units"

        ' These two statements overwrite the titles just given to 12 and 13, so both read "-n/a-".
        ' Entries that still use 12 (ExecCreateCommander) and 13 (the historical unit execs) are
        ' listed under that title.
        ExecCategoryName(12) = "-n/a-"
        ExecCategoryName(13) = "-n/a-"
        
        ExecCategoryName(14) = "Mods of movetype/unitgrouptype"
        ExecCategoryName(15) = "Location(types)"
        ExecCategoryName(16) = "Stringlists"
        ExecCategoryName(17) = "Miscellaneous"
        ' Category 18 carries the same "AI" title as category 7. Only ExecAIAutoChangeProd uses
        ' 18, while the other AI actions use 7.
        ExecCategoryName(18) = "AI"

        'ID=1
        ExecTypeNames(1) = "ExecGiveRegimePP"
        ExecTypeVarCount(1) = 2
        ExecTypeVarName(1, 1) = "RegimeNr"
        ExecTypeVarName(1, 2) = "PP"
        ' Action entries mirror the check layout: name, parameter count, labels at (id, 1..count)
        ' and a category. Some also write ExecTypeString and ExecDesc.
        ExecCategory(1) = 1

        'ID=2
        ExecTypeNames(2) = "OldStyleMessage (DEPRECIATED)"
        ExecTypeVarCount(2) = 4
        ExecTypeVarName(2, 1) = "Regime1"
        ExecTypeVarName(2, 2) = "Regime2"
        ExecTypeVarName(2, 3) = "BackPic#"
        ExecTypeVarName(2, 4) = "FrontPic#"
        ' ExecTypeString is written for only some actions, with the values 0, 1 or 2. An entry
        ' that does not write it keeps the slot's earlier value.
        ExecTypeString(2) = 1
        ExecCategory(2) = 3
        ExecDesc(2) = "Is depreciated. Avoid using it"

        'ID=3
        ExecTypeNames(3) = "ExecChangeDip (DEPRECIATED)"
        ExecTypeVarCount(3) = 2
        ExecTypeVarName(3, 1) = "RegimeNr1"
        ExecTypeVarName(3, 2) = "RegimeNr2"
        ExecCategory(3) = 1
        ' The help text redirects to ExecChangeRelation (ID 105), which takes an explicit relation
        ' number instead of toggling between war and peace.
        ExecDesc(3) = "Reverses the diplomatic relation from war to peace. Or from peace to war. Use a check to see current relation. IS DEPRECIATED. USE EXECCHANGERELATION INSTEAD."

        'ID=4
        ExecTypeNames(4) = "ExecSetWinner"
        ExecTypeVarCount(4) = 1
        ExecTypeVarName(4, 1) = "RegimeNr"
        ExecCategory(4) = 10

        'ID=5
        ExecTypeNames(5) = "ExecAddRegimeMorale"
        ExecTypeVarCount(5) = 2
        ExecTypeVarName(5, 1) = "RegimeNr"
        ExecTypeVarName(5, 2) = "Mutation +/- pts"
        ExecCategory(5) = 1

        'ID=6
        ExecTypeNames(6) = "ExecAddUnit"
        ExecTypeVarCount(6) = 4
        ExecTypeVarName(6, 1) = "UnitPreDef#"
        ExecTypeVarName(6, 2) = "X"
        ExecTypeVarName(6, 3) = "Y"
        ExecTypeVarName(6, 4) = "Regime#"
        ExecTypeString(6) = 2
        ExecCategory(6) = 8

        'ID=7
        ExecTypeNames(7) = "ExecLoad"
        ' ExecLoad writes no parameter count or labels. Its count keeps the earlier value of
        ' ExecTypeVarCount(7), and its input comes only through the string setting.
        ExecTypeString(7) = 2
        ExecCategory(7) = 3

        'ID=8
        ExecTypeNames(8) = "ExecSetSleep"
        ExecTypeVarCount(8) = 2
        ExecTypeVarName(8, 1) = "Regime#"
        ' Slot 2 is a 1/0 flag. The state it sets is what CheckSleep (check ID 29) reads for the
        ' same regime.
        ExecTypeVarName(8, 2) = "Sleep=1, Awake=0"
        ExecCategory(8) = 1

        'ID=9
        ExecTypeNames(9) = "ExecJoinRegime"
        ExecTypeVarCount(9) = 3
        ExecTypeVarName(9, 1) = "Losing Regime#"
        ExecTypeVarName(9, 2) = "Added to Regime#"
        ' Slot 3 is a 1/0 switch that decides whether the losing regime's units are transferred
        ' along with it.
        ExecTypeVarName(9, 3) = "Including Units 1=yes,0=no"
        ExecCategory(9) = 1

        'ID=10
        ExecTypeNames(10) = "ExecChangePeopleProdMod"
        ExecTypeVarCount(10) = 3
        ExecTypeVarName(10, 1) = "People#"
        ExecTypeVarName(10, 2) = "PeopleGroupOwner#"
        ExecTypeVarName(10, 3) = "New Prod Mod in %"
        ExecCategory(10) = 1

        'ID=11
        ExecTypeNames(11) = "ExecMessage"
        ExecTypeVarCount(11) = 4
        ExecTypeVarName(11, 1) = "Regime1"
        ExecTypeVarName(11, 2) = "Regime2"
        ExecTypeVarName(11, 3) = "Overwrite scndesc >0=yes"
        ExecTypeVarName(11, 4) = "Event Pic Nr (-1=none)"
        ExecTypeString(11) = 1
        ExecCategory(11) = 3
        ' Giving -1 for both regimes broadcasts the message to every regime, and slot 4 set to -1
        ' shows it without an event picture.
        ExecDesc(11) = "if reg1=-1 and reg2=-1 then message is send to all regimes. "

        'ID=12
        ExecTypeNames(12) = "BlockEvent"
        ExecTypeVarCount(12) = 0
        ' BlockEvent takes no parameters and is filed with logic and variables (category 6), not
        ' with messaging.
        ExecCategory(12) = 6

        'ID=13
        ExecTypeNames(13) = "ExecChangeRegimeName"
        ExecTypeVarCount(13) = 1
        ExecTypeVarName(13, 1) = "Regime#"
        ExecTypeString(13) = 2
        ExecCategory(13) = 1

        'ID=14
        ExecTypeNames(14) = "ExecJoinArea"
        ExecTypeVarCount(14) = 4
        ExecTypeVarName(14, 1) = "Areaslot# (0-9)"
        ExecTypeVarName(14, 2) = "Areacode"
        ExecTypeVarName(14, 3) = "To Regime#"
        ' Slot 4 has three cases: an area code makes units flee to that area, -1 destroys them,
        ' and -2 leaves them in their hex.
        ExecTypeVarName(14, 4) = "Units flee too areacode (-1=destr,-2=keephex)"
        ExecDesc(14) = "All units not allied with the new owner will be either flee or be destroyed or removed or keep hex."
        ExecCategory(14) = 4

        'ID=15
        ExecTypeNames(15) = "ExecDisbandUnits"
        ExecTypeVarCount(15) = 2
        ExecTypeVarName(15, 1) = "Regime#"
        ExecTypeVarName(15, 2) = "People#"
        ExecCategory(15) = 2

        'ID=16
        ExecTypeNames(16) = "ExecChangeDipBlock"
        ExecTypeVarCount(16) = 1
        ExecTypeVarName(16, 1) = "Regime#"
        ExecCategory(16) = 1

        'ID=17
        ExecTypeNames(17) = "ExecDoStructuralDamage"
        ExecTypeVarCount(17) = 3
        ExecTypeVarName(17, 1) = "x"
        ExecTypeVarName(17, 2) = "y"
        ExecTypeVarName(17, 3) = "damage pts"
        ExecCategory(17) = 4

        'ID=18
        ExecTypeNames(18) = "ExecSetLandscape"
        ExecTypeVarCount(18) = 3
        ExecTypeVarName(18, 1) = "X"
        ExecTypeVarName(18, 2) = "Y"
        ExecTypeVarName(18, 3) = "New LT#"
        ExecCategory(18) = 4

        'ID=19
        ExecTypeNames(19) = "ExecSetSprite"
        ExecTypeVarCount(19) = 3
        ExecTypeVarName(19, 1) = "X"
        ExecTypeVarName(19, 2) = "Y"
        ExecTypeVarName(19, 3) = "New Sprite#"
        ExecCategory(19) = 4

        'ID=20
        ExecTypeNames(20) = "ExecSetSlot"
        ExecTypeVarCount(20) = 4
        ExecTypeVarName(20, 1) = "X"
        ExecTypeVarName(20, 2) = "Y"
        ExecTypeVarName(20, 3) = "AreaSlot"
        ExecTypeVarName(20, 4) = "AreaCode"
        ExecCategory(20) = 4

        'ID=21
        ExecTypeNames(21) = "ExecChangePeopleCombatMod"
        ExecTypeVarCount(21) = 3
        ExecTypeVarName(21, 1) = "People#"
        ExecTypeVarName(21, 2) = "PeopleGroupOwner#"
        ExecTypeVarName(21, 3) = "New Combat Mod in %"
        ExecCategory(21) = 1

        'ID=22
        ExecTypeNames(22) = "ExecMoveTypeModifier"
        ExecTypeVarCount(22) = 2
        ExecTypeVarName(22, 1) = "MoveType#"
        ExecTypeVarName(22, 2) = "Percentage of normal movecost (100%=normal)"
        ' Slot 2 is a percentage of the normal cost, with 100 meaning unchanged. For example, 150
        ' makes moves cost half again as much.
        ExecCategory(22) = 14

        'ID=23
        ExecTypeNames(23) = "ExecUnitTypeModifier"
        ExecTypeVarCount(23) = 2
        ExecTypeVarName(23, 1) = "UnitType#"
        ExecTypeVarName(23, 2) = "Percentage of normal combat att/def (100%=normal)"
        ExecCategory(23) = 14

        'ID=24
        ExecTypeNames(24) = "ExecWheaterColor"
        ExecTypeVarCount(24) = 3
        ' In this exec, 0 on a colour component means no change rather than black.
        ' ExecSetRegimeColor (ID 109) treats 0 to 255 as the literal component value.
        ExecTypeVarName(24, 1) = "Red Component (0=no change, 255=full)"
        ExecTypeVarName(24, 2) = "Green Component (0=no change, 255=full)"
        ExecTypeVarName(24, 3) = "Blue Component (0=no change, 255=full)"
        ExecCategory(24) = 17

        'ID=25
        ExecTypeNames(25) = "ExecChangeRiver"
        ExecTypeVarCount(25) = 4
        ExecTypeVarName(25, 1) = "X"
        ExecTypeVarName(25, 2) = "Y"
        ExecTypeVarName(25, 3) = "From River #"
        ExecTypeVarName(25, 4) = "Too River #"
        ExecCategory(25) = 4

        'ID=26
        ExecTypeNames(26) = "ExecChangeRoad"
        ExecTypeVarCount(26) = 4
        ExecTypeVarName(26, 1) = "X"
        ExecTypeVarName(26, 2) = "Y"
        ExecTypeVarName(26, 3) = "From Road #"
        ExecTypeVarName(26, 4) = "Too Road #"
        ExecCategory(26) = 4

        'ID=27
        ExecTypeNames(27) = "ExecChangeBridge"
        ExecTypeVarCount(27) = 4
        ExecTypeVarName(27, 1) = "X"
        ExecTypeVarName(27, 2) = "Y"
        ' Bridge directions are numbered 0 to 5, starting at north with 0 and ending at northwest
        ' with 5. Slot 4 uses -1 to remove a bridge and any value of 0 or more to place one.
        ExecTypeVarName(27, 3) = "Direction = 0(North),1,2,3,4,5(NorthWest)"
        ExecTypeVarName(27, 4) = "-1=no bridge, >=0 = bridge"
        ExecCategory(27) = 4

        'ID=28
        ExecTypeNames(28) = "AI_SetAIVP"
        ExecTypeVarCount(28) = 4
        ExecTypeVarName(28, 1) = "X"
        ExecTypeVarName(28, 2) = "Y"
        ExecTypeVarName(28, 3) = "Regime Nr#"
        ' The AIVP amount runs from 0, meaning none, up to 999. It is set per regime at one hex.
        ExecTypeVarName(28, 4) = "AIVP amount. 0(none) - 999"
        ExecCategory(28) = 7

        'ID=29
        ExecTypeNames(29) = "ExecChangeLocationType"
        ExecTypeVarCount(29) = 4
        ExecTypeVarName(29, 1) = "X"
        ExecTypeVarName(29, 2) = "Y"
        ' -1 in slot 3 removes whatever location is on the hex instead of setting a type.
        ExecTypeVarName(29, 3) = "Loctype (-1=remove any location)"
        ExecTypeVarName(29, 4) = "People #"
        ExecTypeString(29) = 2
        ExecCategory(29) = 4

        'ID=30
        ExecTypeNames(30) = "ExecGiveSupply"
        ExecTypeVarCount(30) = 4
        ExecTypeVarName(30, 1) = "X "
        ExecTypeVarName(30, 2) = "Y"
        ExecTypeVarName(30, 3) = "Supply Points to the top hq of the closest hq to x,y"
        ExecTypeVarName(30, 4) = "Overrule recipient regime with regime #"
        ' The overrule is shifted by one so that 0 can mean no overrule. For example, to send
        ' supply to regime 3, put 4 in slot 4.
        ExecDesc(30) = "Overule recipient is inactive if put to 0. If no overrule the supplies are given to closest unit owned by regime that owns hex. But >0 is overrule 1=reg 0, 2=reg1 !!!! This +1 shift is inhere to keep backwards compatible with AdvTactics scenarios."

        ExecCategory(30) = 4

        'ID=31
        ExecTypeNames(31) = "ExecSetRuleVar"
        ExecTypeVarCount(31) = 3
        ExecTypeVarName(31, 1) = "Rulevar # "
        ExecTypeVarName(31, 2) = "New Value"
        ' A positive slot 3 turns slot 2 into hundredths. For example, a new value of 150 with
        ' slot 3 set to 1 stores 1.5, while slot 3 at 0 stores 150 unchanged.
        ExecTypeVarName(31, 3) = "Behind comma... 0=no action.. >0=divide new value by 100 to set a decimal."
        ExecCategory(31) = 10

        'ID=32
        ExecTypeNames(32) = "ExecChangePeople"
        ExecTypeVarCount(32) = 3
        ExecTypeVarName(32, 1) = "X"
        ExecTypeVarName(32, 2) = "Y"
        ' The third label is a description instead of a value name. It reads as a full sentence in
        ' the editor, while the value entered is the new people number.
        ExecTypeVarName(32, 3) = "Changes the people at location x,y"
        ExecCategory(32) = 4

        'ID=33
        ExecTypeNames(33) = "ExecGiveReinforcement"
        ExecTypeVarCount(33) = 4
        ExecTypeVarName(33, 1) = "X"
        ExecTypeVarName(33, 2) = "Y"
        ExecTypeVarName(33, 3) = "Predef# to use"
        ExecTypeVarName(33, 4) = "Multiplier"
        ' Slot 3 names the predef unit that supplies the troops, and slot 4 scales how many are
        ' given.
        ExecCategory(33) = 2

        'ID=34
        ExecTypeNames(34) = "ExecGiveActionCard"
        ExecTypeVarCount(34) = 2
        ExecTypeVarName(34, 1) = "Card Nr"
        ExecTypeVarName(34, 2) = "Regime Nr"
        ExecCategory(34) = 5

        'ID=35
        ExecTypeNames(35) = "ExecReduceReadiness"
        ExecTypeVarCount(35) = 4
        ExecTypeVarName(35, 1) = "Regime Nr (-1=all)"
        ExecTypeVarName(35, 2) = "People Nr (-1=all)"
        ExecTypeVarName(35, 3) = "%rdn loss"
        ExecTypeVarName(35, 4) = "%chance per unit"
        ' In the readiness exec, -1 in either of the first two slots widens the effect to all
        ' regimes or all peoples. Slot 4 is a per-unit percentage chance.
        ExecCategory(35) = 2

        'ID=36
        ExecTypeNames(36) = "ExecAddHistoryActionCard"
        ExecTypeVarCount(36) = 2
        ExecTypeVarName(36, 1) = "Card Nr"
        ExecTypeVarName(36, 2) = "Regime Nr"
        ExecCategory(36) = 5

        'ID=37
        ExecTypeNames(37) = "ExecRemoveHistoryActionCard"
        ExecTypeVarCount(37) = 2
        ExecTypeVarName(37, 1) = "Card Nr"
        ExecTypeVarName(37, 2) = "Regime Nr"
        ExecCategory(37) = 5

        'ID=38
        ExecTypeNames(38) = "-Obsolete-"
        ExecTypeVarCount(38) = 4
        ExecTypeVarName(38, 1) = "Regime Nr"
        ExecTypeVarName(38, 2) = "People Nr (-1=all)"
        ExecTypeVarName(38, 3) = "% morale loss"
        ExecTypeVarName(38, 4) = "%chance per unit"
        ' Like check ID 82, this retired entry is given category -1, outside the 1 to 18 titles,
        ' so it is in no named group.
        ExecCategory(38) = -1

        'ID=39
        ExecTypeNames(39) = "ExecLTReduceReadiness"
        ExecTypeVarCount(39) = 4
        ExecTypeVarName(39, 1) = "Regime Nr"
        ExecTypeVarName(39, 2) = "People Nr (-1=all)"
        ExecTypeVarName(39, 3) = "%rdn loss"
        ExecTypeVarName(39, 4) = "LandscapeType Nr"
        ' IDs 39 and 40 limit their effect to units on one landscape type, given in slot 4.
        ExecCategory(39) = 2

        'ID=40
        ExecTypeNames(40) = "ExecLTReduceMorale"
        ExecTypeVarCount(40) = 4
        ExecTypeVarName(40, 1) = "Regime Nr"
        ExecTypeVarName(40, 2) = "People Nr (-1=all)"
        ExecTypeVarName(40, 3) = "%mor loss"
        ExecTypeVarName(40, 4) = "LandscapeType Nr"
        ExecCategory(40) = 2

        'ID=41
        ExecTypeNames(41) = "ExecSetItemCost"
        ExecTypeVarCount(41) = 2
        ExecTypeVarName(41, 1) = "ItemType Nr"
        ExecTypeVarName(41, 2) = "Set Prod Cost"
        ExecCategory(41) = 9

        'ID=42
        ExecTypeNames(42) = "ExecSetBaseMorale"
        ExecTypeVarCount(42) = 2
        ExecTypeVarName(42, 1) = "Regnr"
        ExecTypeVarName(42, 2) = "Basemorale"
        ExecCategory(42) = 1
        ' The help text notes that this exec also reaches sub-regimes and lowers unit morale by
        ' the same percentage as the base morale lost.
        ExecDesc(42) = "Not only sets base morale of regime, but also of unterregimes to the same as well as reducing all morale of all units with the same percentual ammount as the basemorale lost."

        'ID=43
        ExecTypeNames(43) = "ExecChangeVP"
        ExecTypeVarCount(43) = 3
        ExecTypeVarName(43, 1) = "X"
        ExecTypeVarName(43, 2) = "Y"
        ExecTypeVarName(43, 3) = "new VP amount. 0(none) - 999"
        ExecCategory(43) = 4

        'ID=44
        ExecTypeNames(44) = "ExecRemoveActionCard"
        ExecTypeVarCount(44) = 2
        ExecTypeVarName(44, 1) = "Card Nr"
        ExecTypeVarName(44, 2) = "Regime Nr"
        ExecCategory(44) = 5

        'ID=45
        ExecTypeNames(45) = "ExecAIConservative"
        ExecTypeVarCount(45) = 2
        ExecTypeVarName(45, 1) = "Regime Nr"
        ' Slot 2 is a percentage around 100. For example, 150 makes the AI more defensive and 50
        ' more aggressive.
        ExecTypeVarName(45, 2) = "Convervative.. 100% = normal >100% more defensive. <100 more aggressive"
        ExecCategory(45) = 7

        'ID=46
        ExecTypeNames(46) = "ExecPlayActionCard"
        ExecTypeVarCount(46) = 2
        ExecTypeVarName(46, 1) = "Regime Nr"
        ExecTypeVarName(46, 2) = "Action Card Nr"
        ExecCategory(46) = 5

        'ID=47
        ExecTypeNames(47) = "ExecExecuteEvent"
        ExecTypeVarCount(47) = 1
        ExecTypeVarName(47, 1) = "Event Nr"
        ExecCategory(47) = 6
        ' CallFunction (ID 162) replaces this exec. It passes tempvars 0, 1, 4 and 5 forward only,
        ' while CallFunction also returns tempvars 900 to 999.
        ExecDesc(47) = "IS DEPRECIATED BY CallFunction. tempvar 0,1,4,5 are passed on (but not returned)."

        'ID=48
        ExecTypeNames(48) = "ExecActionCardName"
        ExecTypeVarCount(48) = 1
        ExecTypeVarName(48, 1) = "Actioncard Nr"
        ExecTypeString(48) = 2
        ExecCategory(48) = 5
        'ID=49
        ExecTypeNames(49) = "ExecActionCardPPCost"
        ExecTypeVarCount(49) = 2
        ExecTypeVarName(49, 1) = "Actioncard Nr"
        ExecTypeVarName(49, 2) = "PPCost"
        ExecCategory(49) = 5

        'ID=50
        ExecTypeNames(50) = "ExecReplaceLandscapeSprite"
        ExecTypeVarCount(50) = 1
        ExecTypeVarName(50, 1) = "Landscape nr"
        ExecTypeString(50) = 2
        ExecCategory(50) = 11
        ' Slot 1 chooses the landscape type whose graphic is replaced. The file to load comes
        ' through the string setting.
        ExecDesc(50) = "Actually loads a new PreHex graphic from the graphics directory."

        'ID=51
        ExecTypeNames(51) = "ExecDisableItemType"
        ExecTypeVarCount(51) = 1
        ExecTypeVarName(51, 1) = "ItemtypeGroup nr"
        ExecCategory(51) = 9

        'ID=52
        ExecTypeNames(52) = "ExecMutateSFType"
        ExecTypeVarCount(52) = 4
        ExecTypeVarName(52, 1) = "AreaSlot"
        ExecTypeVarName(52, 2) = "AreaCode"
        ExecTypeVarName(52, 3) = "From Sftype#"
        ExecTypeVarName(52, 4) = "Too Sftype# (-1=remove)"
        ' IDs 52 to 54 share "-1 = remove" in slot 4. IDs 52 and 53 address an area by slot and
        ' code, and ID 54 addresses a single hex.
        ExecCategory(52) = 2

        'ID=53
        ExecTypeNames(53) = "ExecSingleMutateSFType"
        ExecTypeVarCount(53) = 4
        ExecTypeVarName(53, 1) = "AreaSlot"
        ExecTypeVarName(53, 2) = "AreaCode"
        ExecTypeVarName(53, 3) = "From Sftype#"
        ExecTypeVarName(53, 4) = "Too Sftype# (-1=remove)"
        ExecCategory(53) = 2
        ExecDesc(53) = "Note: Currents turn units take precedence"

        'ID=54
        ExecTypeNames(54) = "ExecSingleMutateSFTypeXY"
        ExecTypeVarCount(54) = 4
        ExecTypeVarName(54, 1) = "X"
        ExecTypeVarName(54, 2) = "Y"
        ExecTypeVarName(54, 3) = "From Sftype#"
        ExecTypeVarName(54, 4) = "Too Sftype# (-1=remove)"
        ExecCategory(54) = 2
        ExecDesc(54) = "Note: Currents turn units take precedence"

        'ID=55
        ExecTypeNames(55) = "ExecAntiSupplyRangeMod"
        ExecTypeVarCount(55) = 2
        ExecTypeVarName(55, 1) = "MoveType#"
        ExecTypeVarName(55, 2) = "Percentage of current AP (100%=normal)"
        ' Slot 2 is a percentage of current action points, with 100 leaving them unchanged. It
        ' shares category 14 with the other move and unit-type modifiers.
        ExecCategory(55) = 14

        'ID=56
        ExecTypeNames(56) = "ExecChangePeopleCombatModVS"
        ExecTypeVarCount(56) = 3
        ExecTypeVarName(56, 1) = "People#"
        ExecTypeVarName(56, 2) = "Versus PeopleGroupOwner#"
        ExecTypeVarName(56, 3) = "New Combat Mod in %"
        ExecCategory(56) = 1

        'ID=57
        ExecTypeNames(57) = "ExecRemoveTroops"
        ExecTypeVarCount(57) = 4
        ExecTypeVarName(57, 1) = "X"
        ExecTypeVarName(57, 2) = "Y"
        ExecTypeVarName(57, 3) = "SFType group"
        ExecTypeVarName(57, 4) = "Percentage to remove"
        ' IDs 57, 58 and 59 share the X, Y and percentage-to-remove layout. Only slot 3 changes
        ' the filter: SFType group, people or a morale ceiling.
        ExecCategory(57) = 2

        'ID=58
        ExecTypeNames(58) = "ExecRemoveTroopsByPeople"
        ExecTypeVarCount(58) = 4
        ExecTypeVarName(58, 1) = "X"
        ExecTypeVarName(58, 2) = "Y"
        ExecTypeVarName(58, 3) = "specific people #"
        ExecTypeVarName(58, 4) = "Percentage to remove"
        ExecCategory(58) = 2

        'ID=59
        ExecTypeNames(59) = "ExecRemoveTroopsByLowMorale"
        ExecTypeVarCount(59) = 4
        ExecTypeVarName(59, 1) = "X"
        ExecTypeVarName(59, 2) = "Y"
        ExecTypeVarName(59, 3) = "Morale =< then"
        ExecTypeVarName(59, 4) = "Percentage to remove"
        ExecCategory(59) = 2

        'ID=60
        ExecTypeNames(60) = "ExecSetLabel"
        ExecTypeVarCount(60) = 4
        ExecTypeVarName(60, 1) = "X (tempvar999>0 overwrites datastring)"
        ExecTypeVarName(60, 2) = "Y"
        ExecTypeVarName(60, 3) = "Type (0-10)"
        ExecTypeVarName(60, 4) = "Slot (1-2)"
        ExecTypeString(60) = 2
        ExecCategory(60) = 4
        ' The X label carries the same rule. When tempvar999 holds a value above 0, that value is
        ' appended to the label string.
        ExecDesc(60) = "If there is a value > 0 in tempvar999 it is ammended to the end of the string."

        'ID=61
        ExecTypeNames(61) = "ExecReadinessLossByArea"
        ExecTypeVarCount(61) = 4
        ExecTypeVarName(61, 1) = "Areaslot"
        ExecTypeVarName(61, 2) = "Value of slot"
        ExecTypeVarName(61, 3) = "Readiness loss"
        ExecTypeVarName(61, 4) = "Chance to lose this (x%)"
        ' Slot 4 is a percentage chance that the readiness loss in slot 3 is applied.
        ExecCategory(61) = 2

        'ID=62
        ExecTypeNames(62) = "ExecOffensiveMod"
        ExecTypeVarCount(62) = 4
        ExecTypeVarName(62, 1) = "X"
        ExecTypeVarName(62, 2) = "Y"
        ExecTypeVarName(62, 3) = "SfTypeGroup# (-1=all)"
        ExecTypeVarName(62, 4) = "Absolute Modifier (0=none, -50 = -50%, +50 = +50%)"
        ' The modifier is in percentage points, so -50 lowers the value by half and +50 raises it
        ' by half. IDs 62 to 67 all use this scale.
        ExecCategory(62) = 14

        'ID=63
        ExecTypeNames(63) = "ExecDefensiveMod"
        ExecTypeVarCount(63) = 4
        ExecTypeVarName(63, 1) = "X"
        ExecTypeVarName(63, 2) = "Y"
        ExecTypeVarName(63, 3) = "SfTypeGroup# (-1=all)"
        ExecTypeVarName(63, 4) = "Absolute Modifier (0=none, -50 = -50%, +50 = +50%)"
        ExecCategory(63) = 14

        'ID=64
        ExecTypeNames(64) = "ExecOffensiveModByPeople"
        ExecTypeVarCount(64) = 4
        ExecTypeVarName(64, 1) = "X"
        ExecTypeVarName(64, 2) = "Y"
        ExecTypeVarName(64, 3) = "People# (-1=all)"
        ExecTypeVarName(64, 4) = "Absolute Modifier (0=none, -50 = -50%, +50 = +50%)"
        ExecCategory(64) = 14

        'ID=65
        ExecTypeNames(65) = "ExecDefensiveModByPeople"
        ExecTypeVarCount(65) = 4
        ExecTypeVarName(65, 1) = "X"
        ExecTypeVarName(65, 2) = "Y"
        ExecTypeVarName(65, 3) = "People# (-1=all)"
        ExecTypeVarName(65, 4) = "Absolute Modifier (0=none, -50 = -50%, +50 = +50%)"
        ExecCategory(65) = 14

        'ID=66
        ExecTypeNames(66) = "ExecOffensiveModByRegime"
        ExecTypeVarCount(66) = 4
        ExecTypeVarName(66, 1) = "Regime # (-1=all)"
        ExecTypeVarName(66, 2) = "People # (-1=all)"
        ExecTypeVarName(66, 3) = "SfTypeGroup# (-1=all)"
        ExecTypeVarName(66, 4) = "Absolute Modifier (0=none, -50 = -50%, +50 = +50%)"
        ' The ByRegime variants replace the X and Y coordinates with regime and people filters, so
        ' they act across the whole map. -1 in any filter slot means all.
        ExecCategory(66) = 14

        'ID=67
        ExecTypeNames(67) = "ExecDefensiveModByRegime"
        ExecTypeVarCount(67) = 4
        ExecTypeVarName(67, 1) = "Regime # (-1=all)"
        ExecTypeVarName(67, 2) = "People # (-1=all)"
        ExecTypeVarName(67, 3) = "SfTypeGroup# (-1=all)"
        ExecTypeVarName(67, 4) = "Absolute Modifier (0=none, -50 = -50%, +50 = +50%)"
        ExecCategory(67) = 14

        'ID=68
        ExecTypeNames(68) = "ExecSetResearch"
        ExecTypeVarCount(68) = 3
        ExecTypeVarName(68, 1) = "Regime # "
        ExecTypeVarName(68, 2) = "Research #"
        ExecTypeVarName(68, 3) = "Value (0=no, 1=yes)"
        ' Slot 3 is a 0/1 value that grants or removes the research. CheckResearch (check ID 41)
        ' reads it back.
        ExecCategory(68) = 1

        'ID=69
        ExecTypeNames(69) = "ExecLoad_UnitTransfer"
        ExecTypeVarCount(69) = 3
        ExecTypeVarName(69, 1) = "Regime # "
        ExecTypeVarName(69, 2) = "AreaSlot #"
        ExecTypeVarName(69, 3) = "Max Per Hex"
        ' The load-transfer execs 69, 70 and 142 live in the messaging and campaign group (3),
        ' next to ExecLoad. Each takes the regime as its first parameter.
        ExecCategory(69) = 3

        'ID=70
        ExecTypeNames(70) = "ExecLoad_ResearchTransfer"
        ExecTypeVarCount(70) = 1
        ExecTypeVarName(70, 1) = "Regime # "
        ExecCategory(70) = 3

        'ID=71
        ExecTypeNames(71) = "ExecLocTypeBuildable"
        ExecTypeVarCount(71) = 2
        ExecTypeVarName(71, 1) = "Loctype # "
        ExecTypeVarName(71, 2) = "0=not buildable, 1=buildable "
        ' Slot 2 is a 0/1 flag for whether this location type can be built.
        ExecCategory(71) = 15

        'ID=72
        ExecTypeNames(72) = "ExecAreaSpreadOut"
        ExecTypeVarCount(72) = 2
        ExecTypeVarName(72, 1) = "AreaSlot # "
        ExecTypeVarName(72, 2) = "Divideby "
        ExecCategory(72) = 4

        'ID=73
        ExecTypeNames(73) = "ExecSetLoctypeDestruct"
        ExecTypeVarCount(73) = 3
        ExecTypeVarName(73, 1) = "LocType#"
        ExecTypeVarName(73, 2) = "LandscapeType#"
        ExecTypeVarName(73, 3) = "Sprite #"
        ExecCategory(73) = 15

        'ID=74
        ExecTypeNames(74) = "ExecSetResearchCost"
        ExecTypeVarCount(74) = 3
        ExecTypeVarName(74, 1) = "Researchfield#"
        ExecTypeVarName(74, 2) = "peoplegroup# (-1=all)"
        ExecTypeVarName(74, 3) = "cost in pp"
        ExecCategory(74) = 1

        'ID=75
        ExecTypeNames(75) = "ExecSetItemByPeopleGroup"
        ExecTypeVarCount(75) = 3
        ExecTypeVarName(75, 1) = "ItemType#"
        ExecTypeVarName(75, 2) = "peoplegroup# (-1=all)"
        ExecTypeVarName(75, 3) = "1=possible, 0=impossible"
        ExecCategory(75) = 9

        'ID=76
        ExecTypeNames(76) = "ExecCopyActionCard (+Set Name)"
        ExecTypeVarCount(76) = 2
        ExecTypeVarName(76, 1) = "From#"
        ExecTypeVarName(76, 2) = "Too#"
        ExecTypeString(76) = 2
        ExecCategory(76) = 5
        ' Copying to a card number beyond the current range grows the card slots to fit rather
        ' than failing.
        ExecDesc(76) = "If the Too# specified is a slot higher then existing number of actioncards, the number of actioncards slots will be extended"

        'ID=77
        ExecTypeNames(77) = "ExecSetActionCard (+Set Text)"
        ExecTypeVarCount(77) = 4
        ExecTypeVarName(77, 1) = "Card#"
        ExecTypeVarName(77, 2) = "TempVar0"
        ExecTypeVarName(77, 3) = "TempVar1"
        ' Slots 2 and 3 set the card's two temp vars and slot 4 its event picture. The card text
        ' comes through the string setting.
        ExecTypeVarName(77, 4) = "EventPic#"
        ExecTypeString(77) = 2
        ExecCategory(77) = 5

        'ID=78
        ExecTypeNames(78) = "ExecFlagsAsEventPics"
        ExecTypeVarCount(78) = 0
        ExecCategory(78) = 17
        ExecDesc(78) = "Adds the HQ Flag of each regime present to the eventpictures. Can be handy if new random algorithm is used cause of random flag selection there."

        'ID=79
        ExecTypeNames(79) = "ExecGetReconFrom"
        ExecTypeVarCount(79) = 1
        ExecTypeVarName(79, 1) = "From#"
        ExecCategory(79) = 1

        'ID=80
        ExecTypeNames(80) = "ExecAddExperience"
        ExecTypeVarCount(80) = 4
        ExecTypeVarName(80, 1) = "People# (-1=all)"
        ExecTypeVarName(80, 2) = "Points to add (+/-)"
        ExecTypeVarName(80, 3) = "Minimum XP"
        ExecTypeVarName(80, 4) = "Maximum XP"
        ExecTypeString(80) = 0
        ExecCategory(80) = 2

        'ID=81
        ExecTypeNames(81) = "ExecMaxResearch"
        ExecTypeVarCount(81) = 0
        ExecCategory(81) = 2
        ExecDesc(81) = "Every Suformation thats not in a predef unit that can upgrade if its regime has the research will upgrade"


        'ID=82
        ExecTypeNames(82) = "ExecHexActionCard"
        ExecTypeVarCount(82) = 3
        ExecTypeVarName(82, 1) = "X"
        ExecTypeVarName(82, 2) = "Y"
        ExecTypeVarName(82, 3) = "ActionCard# (-1=no actioncard)"
        ExecTypeString(82) = 0
        ExecCategory(82) = 5
        ' The text limits when the card fires: only when the hex is taken by combat or by moving
        ' in. It recommends placing cards on locations, since those cannot change hands through
        ' ZOC.
        ExecDesc(82) = "Will place an action card on the hex in question. The card is executed immediatly upon the player conquering the hex. And will cause a popup to appear immediatly (if message used) Only if hex is conquered by combat or direct move in. So always place on locations because they cannot be conquered by ZOC. If an AI regime takes the card it cannot load a new game, select a unit or a hex."


        'ID=83
        ExecTypeNames(83) = "ExecSetHistoricUnitMove"
        ExecTypeVarCount(83) = 4
        ExecTypeVarName(83, 1) = "Historic HQ #"
        ExecTypeVarName(83, 2) = "Defend Defined Area #"
        ExecTypeVarName(83, 3) = "Attack Defined Area #"
        ' Stance uses 1 for defend, 2 for normal and 3 for attack. ExecAIStance (ID 155) numbers
        ' its stances differently, with 1 for attack and 2 for defend.
        ExecTypeVarName(83, 4) = "Stance (1=def,2=norm,3=att)"
        ExecTypeString(83) = 0
        ExecCategory(83) = 7


        'ID=84
        ExecTypeNames(84) = "ExecChangeAIPower (New AI)"
        ExecTypeVarCount(84) = 4
        ExecTypeVarName(84, 1) = "Regime"
        ExecTypeVarName(84, 2) = "X"
        ExecTypeVarName(84, 3) = "Y"
        ExecTypeVarName(84, 4) = "Power Points"
        ExecTypeString(84) = 0
        ExecCategory(84) = 7
        ' The power points may be negative. A negative amount against a regime makes the AI hold a
        ' reserve in that area instead of sending reinforcements.
        ExecDesc(84) = "If positive power points given it is meant to help influence the behaviour of the AI. This way you can set reinforcements to a certain regime in the area that hex x,y is in. But you can also use this function to set negative powerpoints versus a regime to simulate immediate pressure and force the AI to keep a certain reserve in the area."


        'ID=85
        ExecTypeNames(85) = "OBSOLETE"
        ' IDs 85 to 88 write no ExecCategory, so each keeps its slot's earlier category value. The
        ' retired IDs 38 and 160 set -1 instead.
        ExecTypeVarCount(85) = 2
        ExecTypeVarName(85, 1) = "HQ"
        ExecTypeVarName(85, 2) = "Area"
        ExecTypeString(85) = 0


        'ID=86
        ExecTypeNames(86) = "OBSOLETE"
        ExecTypeVarCount(86) = 2
        ExecTypeVarName(86, 1) = "HQ"
        ExecTypeVarName(86, 2) = "Area"
        ExecTypeString(86) = 0

        'ID=87
        ExecTypeNames(87) = "PNSOLETE"
        ExecTypeVarCount(87) = 2
        ExecTypeVarName(87, 1) = "HQ"
        ExecTypeVarName(87, 2) = "HQ"
        ExecTypeString(87) = 0

        'ID=88
        ExecTypeNames(88) = "OBSOLETE"
        ExecTypeVarCount(88) = 2
        ExecTypeVarName(88, 1) = "HQ"
        ExecTypeVarName(88, 2) = "HQ"
        ExecTypeString(88) = 0

        'ID=89
        ExecTypeNames(89) = "ExecPlayEventWav"
        ExecTypeVarCount(89) = 0
        ' The sound has no parameters and takes its file from the string setting. It is attached
        ' to the next ExecMessage (ID 11), so it plays when that message appears.
        ExecTypeString(89) = 2
        ExecCategory(89) = 3
        ExecDesc(89) = "Adds a sound file from the sound directory to the next ExecMessage, it will be played when the message is actually shown. So the effect is synchronized."

        'ID=90
        ExecTypeNames(90) = "ExecLoadCampaignRoomBackground"
        ExecTypeVarCount(90) = 1
        ExecTypeVarName(90, 1) = "Event Picture# to be used"
        ExecCategory(90) = 3

        'ID=91
        ExecTypeNames(91) = "ExecSetCampaignRoomTitle"
        ExecTypeVarCount(91) = 0
        ExecTypeString(91) = 2
        ExecCategory(91) = 3

        'ID=92
        ExecTypeNames(92) = "ExecPlayEventBackgroundWav"
        ExecTypeVarCount(92) = 0
        ExecTypeString(92) = 2
        ExecCategory(92) = 3
        ExecDesc(92) = "Loads the sound file from the sound directory and plays it immediatly."

        'ID=93
        ExecTypeNames(93) = "-DEPRECIATED- ExecHistoricalUnitForAddUnit"
        ExecTypeVarCount(93) = 4
        ExecTypeVarName(93, 1) = "Historical Unit#"
        ExecTypeVarName(93, 2) = "Copy? (1=yes,0=no)"
        ExecTypeVarName(93, 3) = "Number (only if copy)"
        ExecTypeVarName(93, 4) = "NATO counter # (only if copy, <1=keep same)"
        ExecTypeString(93) = 2
        ExecCategory(93) = 2
        ' The help text names ExecAddHistoricalUnit (ID 110) as the replacement. It notes that the
        ' old setting lasts until changed or until the event ends.
        ExecDesc(93) = "You should use ExecAddHistoricalUnit instead. Old description: If you want added units to be linked to a historical unit you have to call this exec before you call the addunit. If you make a copy, we'll use the given historical unit as a template but change its name to number + string. By putting a ',' in the string you can then specify the shortname. The shortname is always number+string. Once set it stays valid till changed or end of event in which it is declared."

        'ID=94
        ExecTypeNames(94) = "ExecSetAI"
        ExecTypeVarCount(94) = 3
        ExecTypeVarName(94, 1) = "Regime #"
        ExecTypeVarName(94, 2) = "AI (1=yes,0=no)"
        ' Slot 3 lists three production bonus values: 0, 100 and 250. CheckAIBonus (check ID 42)
        ' reads back the production bonus.
        ExecTypeVarName(94, 3) = "ProdBonus(0,100,250)"
        ExecCategory(94) = 7
        ExecDesc(94) = "If you want to set a regime to AI player or make an AI a human player. "

        'ID=95
        ExecTypeNames(95) = "ExecUnitRdnModify"
        ExecTypeVarCount(95) = 4
        ExecTypeVarName(95, 1) = "Unit #"
        ExecTypeVarName(95, 2) = "Absolute modifier pts +/-"
        ExecTypeVarName(95, 3) = "People (-1=all)"
        ExecTypeVarName(95, 4) = "SFTypeGroup (-1=all)"
        ExecCategory(95) = 8
        ' IDs 95 to 98 share an absolute +/- amount in slot 2 and a -1 = all SFTypeGroup filter in
        ' slot 4. ID 98 uses a MoveTypeGroup filter in slot 3 where the others use People.
        ExecDesc(95) = "Change stats of subformations in a specified unit."

        'ID=96
        ExecTypeNames(96) = "ExecUnitMorModify"
        ExecTypeVarCount(96) = 4
        ExecTypeVarName(96, 1) = "Unit #"
        ExecTypeVarName(96, 2) = "Absolute modifier pts +/-"
        ExecTypeVarName(96, 3) = "People (-1=all)"
        ExecTypeVarName(96, 4) = "SFTypeGroup (-1=all)"
        ExecCategory(96) = 8
        ExecDesc(96) = "Change stats of subformations in a specified unit."

        'ID=97
        ExecTypeNames(97) = "ExecUnitXpModify"
        ExecTypeVarCount(97) = 4
        ExecTypeVarName(97, 1) = "Unit #"
        ExecTypeVarName(97, 2) = "Absolute modifier pts +/-"
        ExecTypeVarName(97, 3) = "People (-1=all)"
        ExecTypeVarName(97, 4) = "SFTypeGroup (-1=all)"
        ExecCategory(97) = 8
        ExecDesc(97) = "Change stats of subformations in a specified unit."

        'ID=98
        ExecTypeNames(98) = "ExecUnitApModify"
        ExecTypeVarCount(98) = 4
        ExecTypeVarName(98, 1) = "Unit #"
        ExecTypeVarName(98, 2) = "Absolute modifier pts +/-"
        ExecTypeVarName(98, 3) = "MoveTypeGroup (-1=all)"
        ExecTypeVarName(98, 4) = "SFTypeGroup (-1=all)"
        ExecCategory(98) = 8
        ExecDesc(98) = "Change stats of subformations in a specified unit."

        'ID=99
        ExecTypeNames(MoveGroup2) = "ExecUnitGiveTroops"
        ' As in the check table, this entry is placed through MoveGroup2 and lands on whatever
        ' slot that member holds, between literal entries 98 and 100.
        ExecTypeVarCount(MoveGroup2) = 2
        ExecTypeVarName(MoveGroup2, 1) = "Unit #"
        ExecTypeVarName(MoveGroup2, 2) = "Predef Unit#"
        ExecCategory(MoveGroup2) = 8
        ExecDesc(MoveGroup2) = "Add all troops in PreDef unit to this Unit."


        'ID=100
        ExecTypeNames(100) = "ExecUnitOffensiveBonus"
        ExecTypeVarCount(100) = 4
        ExecTypeVarName(100, 1) = "Unit #"
        ExecTypeVarName(100, 2) = "Absolute modifier pts +/-"
        ExecTypeVarName(100, 3) = "People (-1=all)"
        ExecTypeVarName(100, 4) = "SFTypeGroup (-1=all)"
        ExecCategory(100) = 8
        ' Here 0 is a reset, not a no-op: it puts the offensive modifier back to 0. Any other
        ' amount changes it by that many percentage points.
        ExecDesc(100) = "Change stats of subformations in a specified unit. If you set modifier to 0 it resets the offmod to 0. Each point is a percentage point."

        'ID=101
        ExecTypeNames(101) = "ExecUnitDefensiveBonus"
        ExecTypeVarCount(101) = 4
        ExecTypeVarName(101, 1) = "Unit #"
        ExecTypeVarName(101, 2) = "Absolute modifier pts +/-"
        ExecTypeVarName(101, 3) = "People (-1=all)"
        ExecTypeVarName(101, 4) = "SFTypeGroup (-1=all)"
        ExecCategory(101) = 8
        ExecDesc(101) = "Change stats of subformations in a specified unit. If you set the modifier to 0 it resets the defmod to 0. Each point is a percentage point."

        'ID=102
        ExecTypeNames(102) = "ExecUnitSelectable"
        ExecTypeVarCount(102) = 1
        ExecTypeVarName(102, 1) = "Unit #"
        ExecCategory(102) = 8
        ExecDesc(102) = "The specified unit will now be selectable in the 'select a unit' popup screen. Use this exec in a pre-event from an actioncard."

        'ID=103
        ExecTypeNames(103) = "ExecSetMessageStyle"
        ExecTypeVarCount(103) = 1
        ExecTypeVarName(103, 1) = "Message Style (0,1,2)"
        ExecCategory(103) = 3
        ExecTypeString(103) = 2
        ' Styles 1 and 2 also show the optional footnote. The style lasts only for the rest of the
        ' current event.
        ExecDesc(103) = "The specified style will be used for the remainder of this event. 0=normal. 1=black, 2=text cloud+black. It also allows you to set an optional footnote (messageNote1). only shown in style 1 + 2. Directly under the main message in italics."

        'ID=104
        ExecTypeNames(104) = "ExecSetMessageNote2"
        ExecTypeVarCount(104) = 0
        ExecCategory(104) = 3
        ExecTypeString(104) = 2
        ExecDesc(104) = "Sets a string for underwriting of picture of character with text cloud. Shown in style 2."

        'ID=105
        ExecTypeNames(105) = "ExecChangeRelation"
        ExecTypeVarCount(105) = 4
        ExecTypeVarName(105, 1) = "RegimeNr1"
        ExecTypeVarName(105, 2) = "RegimeNr2"
        ExecTypeVarName(105, 3) = "Diplomatic Relation #"
        ExecTypeVarName(105, 4) = "Hide Message (1=yes hide)"
        ExecCategory(105) = 1
        ' The relation numbers 0 = war, 1 = peace and 2 = allied match what CheckRegimeRelation
        ' (check ID 50) returns.
        ExecDesc(105) = "Sets the relation between regime 1 and 2 to relation 0-2. 0=war, 1=peace, 2=allied."

        'ID=106
        ExecTypeNames(106) = "ExecAddRegime"
        ExecTypeVarCount(106) = 2
        ExecTypeVarName(106, 1) = "Copy From"
        ExecTypeVarName(106, 2) = "Set Uberregime"
        ExecCategory(106) = 1
        ExecTypeString(106) = 2
        ' The new regime copies the regime in slot 1. When slot 2 names an uberregime, the two are
        ' allied automatically.
        ExecDesc(106) = "EXPERT USE ONLY!!!. Only use before start of game. Adds a regime and copies all settings from specified reigme. You can also set name of new regime. You can also set an uberregime here. Automaticly will ally with uberregime."

        'ID=107
        ExecTypeNames(107) = "ExecRemoveRegime"
        ExecTypeVarCount(107) = 2
        ExecTypeVarName(107, 1) = "RegimeNr"
        ExecTypeVarName(107, 2) = "Add stuff too RegimerNr"
        ExecTypeString(107) = 2
        ' With RegimeNr at -1, the regime is looked up by the name in the string setting. Slot 2
        ' names the regime that receives what the removed one owned.
        ExecDesc(107) = "EXPERT USE ONLY!!!. Only use before start of game. You can set RegimeNr to -1 and then the exec will try to find a regime with the specified name to delete."
        ExecCategory(107) = 1

        'ID=108
        ExecTypeNames(108) = "ExecAddOOB"
        ExecTypeVarCount(108) = 2
        ExecTypeVarName(108, 1) = "Regime"
        ExecTypeVarName(108, 2) = "Historical Unit"
        ExecCategory(108) = 1
        ' The regime receives the historical unit together with every unit in its order of battle.
        ExecDesc(108) = "Sets the historical unit to the regime and also everything in the OOB of the selected historical unit."

        'ID=109
        ExecTypeNames(109) = "ExecSetRegimeColor"
        ExecTypeVarCount(109) = 4
        ExecTypeVarName(109, 1) = "Regime"
        ExecTypeVarName(109, 2) = "Red (0-255)"
        ExecTypeVarName(109, 3) = "Green (0-255)"
        ExecTypeVarName(109, 4) = "Blue (0-255)"
        ExecCategory(109) = 1
        ExecDesc(109) = "Sets the color of the regime. And you can overwrite the Name if you want too. Leave string blank to keep name."
        ExecTypeString(109) = 2

        'ID=110
        ExecTypeNames(110) = "ExecAddHistoricalUnit"
        ExecTypeVarCount(110) = 4
        ExecTypeVarName(110, 1) = "X"
        ExecTypeVarName(110, 2) = "Y"
        ExecTypeVarName(110, 3) = "Historical Unit"
        ExecTypeVarName(110, 4) = "Dispersion in Hex"
        ExecCategory(110) = 13
        ' Dispersion 0 places the unit normally. A value above 0 scatters it onto hexes of the
        ' same land or sea type and regime type as the target hex.
        ExecDesc(110) = "If Historical unit is a Model an instance of it will be created. If it is not it will be put on the map itself. If you set Dispersion to 0 all will go normal. Set dispersion>0 to simulate scatter effect on same sea/land type and regime type as selected for target hex."

        'ID=111
        ExecTypeNames(111) = "ExecRemoveHistoricalUnit"
        ExecTypeVarCount(111) = 1
        ExecTypeVarName(111, 1) = "Historical Unit"
        ExecCategory(111) = 13
        ExecDesc(111) = "All units assigned to this exact Historical Unit will be removed."

        'ID=112
        ExecTypeNames(112) = "ExecSetGameVar"
        ExecTypeVarCount(112) = 2
        ExecTypeVarName(112, 1) = "GameVar #"
        ExecTypeVarName(112, 2) = "New Value"
        ' IDs 112 to 116 are the variable setters in logic category 6. Each pairs with a reader:
        ' CheckGameVar, CheckTempVar, CheckRegimeVar and CheckStringList.
        ExecCategory(112) = 6

        'ID=113
        ExecTypeNames(113) = "ExecSetTempVar"
        ExecTypeVarCount(113) = 2
        ExecTypeVarName(113, 1) = "TempVar #"
        ExecTypeVarName(113, 2) = "New Value"
        ExecCategory(113) = 6

        'ID=114
        ExecTypeNames(114) = "ExecSetRegimeVar"
        ExecTypeVarCount(114) = 3
        ExecTypeVarName(114, 1) = "Regime #"
        ExecTypeVarName(114, 2) = "Variable #"
        ExecTypeVarName(114, 3) = "New Value"
        ExecCategory(114) = 6

        'ID=115
        ExecTypeNames(115) = "ExecSetTempString"
        ExecTypeVarCount(115) = 2
        ExecTypeVarName(115, 1) = "Tempstring #"
        ExecTypeVarName(115, 2) = "New Value"
        ExecCategory(115) = 6

        'ID=116
        ExecTypeNames(116) = "ExecSetStringList"
        ExecTypeVarCount(116) = 4
        ExecTypeVarName(116, 1) = "Stringlist ID #"
        ExecTypeVarName(116, 2) = "Row"
        ExecTypeVarName(116, 3) = "Col"
        ExecTypeVarName(116, 4) = "New Value"
        ' The cell is addressed as stringlist ID, row, column, then the new value, in the same
        ' order CheckStringList reads it.
        ExecCategory(116) = 6

        'ID=117
        ExecTypeNames(117) = "ExecMoveRegimeUp"
        ExecTypeVarCount(117) = 1
        ExecTypeVarName(117, 1) = "RegNr"
        ExecCategory(117) = 1
        ExecTypeString(117) = 2
        ' RegNr -1 selects the regime by name instead. The regime is moved to the end of the
        ' regime list, which shifts the numbers of the regimes after it.
        ExecDesc(117) = "EXPERT USE ONLY!!!. You can overrule with using name and setting Regnr=-1. Moves this regime to the end of the list of regimes. Do only use in editor or startup screen for it might screw up things if used in game."

        'ID=118
        ExecTypeNames(118) = "ExecSetRecon"
        ExecTypeVarCount(118) = 4
        ExecTypeVarName(118, 1) = "X"
        ExecTypeVarName(118, 2) = "Y"
        ExecTypeVarName(118, 3) = "RegNr"
        ExecTypeVarName(118, 4) = "Pts"
        ExecCategory(118) = 1
        ' The recon points apply to one regime on one hex only.
        ExecDesc(118) = "Sets recon for this regime only on this hex only."

        'ID=119
        ExecTypeNames(119) = "ExecChangeCommanderSkill"
        ExecTypeVarCount(119) = 4
        ExecTypeVarName(119, 1) = "Unit#"
        ExecTypeVarName(119, 2) = "CombatMod +/-"
        ExecTypeVarName(119, 3) = "MoraleMod +/-"
        ExecTypeVarName(119, 4) = "StaffPts +/-"
        ExecCategory(119) = 8
        ' Each of slots 2 to 4 is a signed change to one commander statistic, so 0 leaves that
        ' statistic untouched.
        ExecDesc(119) = "Inrease or diminish the officers stats."

        'ID=120
        ExecTypeNames(120) = "ExecChangeCommanderTemp"
        ExecTypeVarCount(120) = 3
        ExecTypeVarName(120, 1) = "Unit#"
        ExecTypeVarName(120, 2) = "TempVar#(1-3)"
        ExecTypeVarName(120, 3) = "New Value"
        ExecCategory(120) = 8
        ' Assigning an empty string replaces any help text the slot held before, unlike entries
        ' that skip ExecDesc.
        ExecDesc(120) = ""

        'ID=121
        ExecTypeNames(121) = "ExecChangeCommanderDescript"
        ExecTypeVarCount(121) = 2
        ExecTypeVarName(121, 1) = "Unit#"
        ExecTypeVarName(121, 2) = "New Description"
        ExecCategory(121) = 8
        ExecDesc(121) = ""

        'ID=122
        ExecTypeNames(122) = "ExecChangeCommanderOverlay"
        ExecTypeVarCount(122) = 2
        ExecTypeVarName(122, 1) = "Unit#"
        ExecTypeVarName(122, 2) = "New overlay filename"
        ExecCategory(122) = 8
        ' An empty string for the filename removes the overlay rather than keeping the current
        ' one.
        ExecDesc(122) = "Reloads the overlay file for this commander. specifying an empty string '' will result in no overlay"

        'ID=123
        ExecTypeNames(123) = "ExecCommanderAddDeckCard"
        ExecTypeVarCount(123) = 2
        ExecTypeVarName(123, 1) = "Unit#"
        ExecTypeVarName(123, 2) = "StringList CardList ID#"
        ExecCategory(123) = 8
        ' The pick is weighted and skips cards the commander already has.
        ' ExecCommanderAddAutoEvent (ID 124) does the same for events.
        ExecDesc(123) = "Picks a weighted chance card from the stringlist in question. will not take doubles. will add text to description"

        'ID=124
        ExecTypeNames(124) = "ExecCommanderAddAutoEvent"
        ExecTypeVarCount(124) = 2
        ExecTypeVarName(124, 1) = "Unit#"
        ExecTypeVarName(124, 2) = "StringList EventList ID#"
        ExecCategory(124) = 8
        ExecDesc(124) = "Picks a weighted auto-event from the stringlist in question. will not take doubles. will add text to description"

        'ID=125
        ExecTypeNames(125) = "ExecAddStringList"
        ExecTypeVarCount(125) = 2
        ExecTypeVarName(125, 1) = "Rows"
        ExecTypeVarName(125, 2) = "Cols"
        ExecCategory(125) = 16
        ' The new list's ID is not returned through a parameter. A script reads it afterwards with
        ' CheckStringListLastID (check ID 66).
        ExecDesc(125) = "Adds a whole new stringlist object to the game data. Use the CheckStringListLastID to get its ID, which you need to change or read anything from it."

        'ID=126
        ExecTypeNames(126) = "ExecAddStringListCells"
        ExecTypeVarCount(126) = 3
        ExecTypeVarName(126, 1) = "StringList ID"
        ExecTypeVarName(126, 2) = "Extra Rows"
        ExecTypeVarName(126, 3) = "Extra Cols"
        ExecCategory(126) = 16
        ' For example, 1 extra row and 0 extra columns adds a single row at the bottom. 0 in both
        ' slots adds nothing.
        ExecDesc(126) = "If you specify 0 will NOT add anything. specify 1 for adding one row or col. You can add rows and cols at the same time. Rows are added at the bottom, Cols on the right."

        'ID=127
        ExecTypeNames(127) = "ExecRemoveStringListRow"
        ExecTypeVarCount(127) = 2
        ExecTypeVarName(127, 1) = "StringList ID"
        ExecTypeVarName(127, 2) = "Row Number"
        ExecCategory(127) = 16

        'ID=128
        ExecTypeNames(128) = "ExecRemoveStringListCol"
        ExecTypeVarCount(128) = 2
        ExecTypeVarName(128, 1) = "StringList ID"
        ExecTypeVarName(128, 2) = "Col Number"
        ExecCategory(128) = 16

        'ID=129
        ExecTypeNames(129) = "ExecChangeAIDefensive (New AI)"
        ExecTypeVarCount(129) = 4
        ExecTypeVarName(129, 1) = "Regime"
        ExecTypeVarName(129, 2) = "X"
        ExecTypeVarName(129, 3) = "Y"
        ExecTypeVarName(129, 4) = "Defensive Bonus %"
        ExecTypeString(129) = 0
        ExecCategory(129) = 7
        ' Values above 0 are a percentage defensive bonus for this regime in the area around X and
        ' Y.
        ExecDesc(129) = ">0 is a percentual defensive bonus for defending this area for this regime. NEW AI ONLY"

        'ID=130
        ExecTypeNames(130) = "ExecGiveCommanderXP"
        ExecTypeVarCount(130) = 2
        ExecTypeVarName(130, 1) = "Unit#"
        ExecTypeVarName(130, 2) = "XP to give or take +/-"
        ExecCategory(130) = 8

        'ID=131
        ExecTypeNames(131) = "ExecCreateCommander"
        ExecTypeVarCount(131) = 2
        ExecTypeVarName(131, 1) = "Regime #"
        ExecTypeVarName(131, 2) = "Overrule Officer Pool StringList ID (-1=dont)"
        ' ExecCreateCommander uses category 12, whose title is overwritten to "-n/a-" above.
        ExecCategory(131) = 12

        'ID=132
        ExecTypeNames(132) = "ExecMoveUnit"
        ExecTypeVarCount(132) = 3
        ExecTypeVarName(132, 1) = "Unit #"
        ExecTypeVarName(132, 2) = "New X"
        ExecTypeVarName(132, 3) = "New Y"
        ' IDs 132 and 133 carry the same note: combat may follow at once and is resolved in rebel
        ' battle mode.
        ExecDesc(132) = "Keep in mind combat can occur immediatly after the move. Rebel Battle Mode will be used."
        ExecCategory(132) = 8

        'ID=133
        ExecTypeNames(133) = "ExecChangeUnitRegime"
        ExecTypeVarCount(133) = 2
        ExecTypeVarName(133, 1) = "Unit #"
        ExecTypeVarName(133, 2) = "New Regime#"
        ExecDesc(133) = "Keep in mind combat can occur immediatly after the move. Rebel Battle Mode will be used."
        ExecCategory(133) = 8

        'ID=134
        ExecTypeNames(134) = "ExecChangeLandscapeMoveCost"
        ExecTypeVarCount(134) = 3
        ExecTypeVarName(134, 1) = "Landscape #"
        ExecTypeVarName(134, 2) = "MovementType #"
        ExecTypeVarName(134, 3) = "AP Cost"
        ' The AP cost applies to one pairing of landscape type and movement type.
        ExecDesc(134) = ""
        ExecCategory(134) = 11

        'ID=135
        ExecTypeNames(135) = "ExecModifyHitpoints"
        ExecTypeVarCount(135) = 3
        ExecTypeVarName(135, 1) = "SFType # (-1=all)"
        ExecTypeVarName(135, 2) = "SFTypeGroup # (-1=all)"
        ' IDs 135 to 138 scale a value by percent. For example, 40 hitpoints with modifier 50
        ' becomes 20, and with 200 becomes 80. -1 in either filter slot covers all SFTypes or all
        ' groups.
        ExecTypeVarName(135, 3) = "Modifier (100=same, 50=half, 200=double) #"
        ExecDesc(135) = ""
        ExecCategory(135) = 9


        'ID=136
        ExecTypeNames(136) = "ExecModifyAirOverrule"
        ExecTypeVarCount(136) = 3
        ExecTypeVarName(136, 1) = "SFType # (-1=all)"
        ExecTypeVarName(136, 2) = "SFTypeGroup # (-1=all)"
        ExecTypeVarName(136, 3) = "Modifier (100=same, 50=half, 200=double) #"
        ExecDesc(136) = ""
        ExecCategory(136) = 9


        'ID=137
        ExecTypeNames(137) = "ExecModifyEntrenchmentSpeed"
        ExecTypeVarCount(137) = 3
        ExecTypeVarName(137, 1) = "SFType # (-1=all)"
        ExecTypeVarName(137, 2) = "SFTypeGroup # (-1=all)"
        ExecTypeVarName(137, 3) = "Modifier (100=same, 50=half, 200=double) #"
        ExecDesc(137) = ""
        ExecCategory(137) = 9

        'ID=138
        ExecTypeNames(138) = "ExecModifySupplyStock"
        ExecTypeVarCount(138) = 3
        ExecTypeVarName(138, 1) = "SFType # (-1=all)"
        ExecTypeVarName(138, 2) = "SFTypeGroup # (-1=all)"
        ExecTypeVarName(138, 3) = "Modifier (100=same, 50=half, 200=double) #"
        ExecDesc(138) = ""
        ExecCategory(138) = 9

        'ID=139
        ExecTypeNames(139) = "ExecModifyAttackScore"
        ExecTypeVarCount(139) = 4
        ExecTypeVarName(139, 1) = "SFType # (-1=all)"
        ExecTypeVarName(139, 2) = "SFTypeGroup # (-1=all)"
        ExecTypeVarName(139, 3) = "Versus SFTypeGroup # (-1=all)"
        ExecTypeVarName(139, 4) = "Modifier (100=same, 50=half, 200=double) #"
        ' The attack scaling applies to three stored values at once: AttackArt, AttackPower and
        ' AttackPowerDef.
        ExecDesc(139) = "Modifies AttackArt,AttackPower,AttackPowerDef all 3."
        ExecCategory(139) = 9

        'ID=140
        ExecTypeNames(140) = "ExecModifyUnitSupply"
        ExecTypeVarCount(140) = 4
        ExecTypeVarName(140, 1) = "Regime (-1=none)"
        ExecTypeVarName(140, 2) = "Specific Unit (-1=none)"
        ExecTypeVarName(140, 3) = "Modifier % (100=keep same, 50=half, 200=double)"
        ' Slot 3 scales by percent and slot 4 adds a signed amount. The result cannot go above the
        ' unit's maximum supply store.
        ExecTypeVarName(140, 4) = "Modifier absolute (0=nill, -x , +x )"
        ExecCategory(140) = 8
        ExecDesc(140) = "Increases or decreases supplies of the unit. cannot go over max supplystore."

        'ID=141
        ExecTypeNames(141) = "ExecRemoveUnits"
        ExecTypeVarCount(141) = 1
        ExecTypeVarName(141, 1) = "Regime #"
        ExecCategory(141) = 8

        'ID=142
        ExecTypeNames(142) = "ExecLoad_HistoricalTransfer"
        ExecTypeVarCount(142) = 1
        ExecTypeVarName(142, 1) = "Regime # "
        ExecCategory(142) = 3


        'ID=143
        ExecTypeNames(143) = "ExecRemoveTroopsByReinforcementGroup"
        ExecTypeVarCount(143) = 4
        ' Setting X to -1 turns Y into a unit number, so the removal targets one unit instead of
        ' the troops on a hex.
        ExecTypeVarName(143, 1) = "X (-1 = from unit)"
        ExecTypeVarName(143, 2) = "Y (or unit #)"
        ExecTypeVarName(143, 3) = "Reinforcement group"
        ExecTypeVarName(143, 4) = "Percentage to remove"
        ExecCategory(143) = 2

        'ID=144
        ExecTypeNames(144) = "ExecChangeCommander"
        ExecTypeVarCount(144) = 2
        ExecTypeVarName(144, 1) = "Unit#"
        ExecTypeVarName(144, 2) = "Historical Unit#"
        ExecCategory(144) = 8
        ' The replacement commander is taken from the historical unit named in slot 2.
        ExecDesc(144) = "Replace the commander with that from a historical unit. "

        'ID=145
        ExecTypeNames(145) = "ExecSetSupplyMatrix"
        ExecTypeVarCount(145) = 4
        ExecTypeVarName(145, 1) = "Source X"
        ExecTypeVarName(145, 2) = "Source Y"
        ExecTypeVarName(145, 3) = "AreaSlot #"
        ExecTypeVarName(145, 4) = "Regime #"
        ExecCategory(145) = 6
        ' The exec only lowers existing values. The slot must first be filled with 9999 through
        ' ExecClearMatrix (ID 146), and then several calls can merge multiple supply sources, each
        ' hex keeping its lowest cost.
        ExecDesc(145) = "Sets movecost value on each hex. if not in supply value will be set to 9999. It will not overwrite a lower value with a higher value. So make sure you set the areaslot matrix to 9999 before you call. this is done to allow multiple sources for making the matrix."

        'ID=146
        ExecTypeNames(146) = "ExecClearMatrix"
        ExecTypeVarCount(146) = 2
        ExecTypeVarName(146, 1) = "AreaSlot #"
        ExecTypeVarName(146, 2) = "Value"
        ExecCategory(146) = 6
        ' This writes one value into the chosen area slot on every hex. It is the reset step for
        ' ExecSetSupplyMatrix (ID 145) and ExecSetMatrix (ID 173).
        ExecDesc(146) = "Sets the specified slot for all hexes to specified value"

        'ID=147
        ExecTypeNames(147) = "SetUberRegime"
        ExecTypeVarCount(147) = 2
        ExecTypeVarName(147, 1) = "ForRegime"
        ExecTypeVarName(147, 2) = "UberRegime (-1=none)"
        ' Slot 2 set to -1 removes the uberregime link instead of setting one.
        ExecCategory(147) = 1

        'ID=148
        ExecTypeNames(148) = "SetCardXY"
        ExecTypeVarCount(148) = 2
        ExecTypeVarName(148, 1) = "X"
        ExecTypeVarName(148, 2) = "Y"
        ' This stores the hex that a following card play uses when the card needs a hex input.
        ExecDesc(148) = "If you are calling a card who needs a hex input. set it with this exec."
        ExecCategory(148) = 5

        'ID=149
        ExecTypeNames(149) = "ExecRemoveTroopsForNextHistorical"
        ExecTypeVarCount(149) = 2
        ExecTypeVarName(149, 1) = "Reinforcement group"
        ExecTypeVarName(149, 2) = "Loss %"
        ExecCategory(149) = 13
        ' The loss settings reset per event and apply to every unit added through
        ' ExecAddHistoricalUnit in the same event.
        ExecDesc(149) = "For each event you have to set the loss levels. These values are reset per event. If set any unit added with AddHistorical will suffer these losses."

        'ID=150
        ExecTypeNames(150) = "ExecSetHistoricalCounter"
        ExecTypeVarCount(150) = 2
        ExecTypeVarName(150, 1) = "Historical Unit"
        ExecTypeVarName(150, 2) = "New Counter Value"
        ExecCategory(150) = 13

        'ID=151
        ExecTypeNames(151) = "ExecSetHistoricalUnitHQ"
        ExecTypeVarCount(151) = 3
        ExecTypeVarName(151, 1) = "Historical Unit"
        ExecTypeVarName(151, 2) = "New unit # HQ"
        ExecTypeVarName(151, 3) = "Historical Unit # HQ"
        ExecCategory(151) = 13
        ' When the historical HQ number is 0 or less, the unit number in slot 2 is used as the HQ.
        ExecDesc(151) = "Sets all units that belong to this historical unit to the unit or historical unit HQ # specified.. Historical <= 0 means unit is used."

        'ID=152
        ExecTypeNames(152) = "ExecAddAntiSupply"
        ExecTypeVarCount(152) = 4
        ExecTypeVarName(152, 1) = "X"
        ExecTypeVarName(152, 2) = "Y"
        ExecTypeVarName(152, 3) = "Regime"
        ExecTypeVarName(152, 4) = "Points"
        ExecCategory(152) = 4
        ' Timing matters: this must run in an early turn check, after anti-supply is set normally
        ' and before the supply system runs.
        ExecDesc(152) = "Must be used in early turn check in order to be used after regular setting of AS and before Supply system..."

        'ID=153
        ExecTypeNames(153) = "ExecChangeDate"
        ExecTypeVarCount(153) = 3
        ' The order here is Day, Month, Year, the reverse of the Year, Month, Day order of
        ' CheckDifferenceInDays (check ID 22).
        ExecTypeVarName(153, 1) = "Day"
        ExecTypeVarName(153, 2) = "Month"
        ExecTypeVarName(153, 3) = "Year"
        ExecCategory(153) = 10

        'ID=154
        ExecTypeNames(154) = "ExecQuit"
        ExecTypeVarCount(154) = 0
        ExecCategory(154) = 6
        ' The help text allows this exec only from the research hand cards screen.
        ExecDesc(154) = "Quits the player back to the main menu. Can only be played from the research hand cards screen!"

        'ID=155
        ExecTypeNames(155) = "ExecAIStance (New AI)"
        ExecTypeVarCount(155) = 2
        ExecTypeVarName(155, 1) = "Regime"
        ExecTypeVarName(155, 2) = "Stance (0=no overrule, 1=att, 2=def, 3=meeting)"
        ExecTypeString(155) = 0
        ExecCategory(155) = 7
        ' Stance 0 leaves the choice to the AI, which treats the stronger regime as attacker.
        ' Stance 3 does the same and also sets the meeting flag for this regime.
        ExecDesc(155) = "If 0 the regime with most powerpoints is considered the attacker. If 3 too, but if 3 then this regime also gets the meeting flag."

        'ID=156
        ExecTypeNames(156) = "ExecReduceLandInitialEntrench"
        ExecTypeVarCount(156) = 2
        ExecTypeVarName(156, 1) = "LandscapeType (-1=all)"
        ' Slot 2 is a percentage of the current value. For example, 50 halves the initial
        ' entrenchment and 100 leaves it unchanged.
        ExecTypeVarName(156, 2) = "Percentage (100=same. 50=less >100=more)"
        ExecTypeString(156) = 0
        ExecCategory(156) = 11
        'ID=157
        ExecTypeNames(157) = "ExecSetSpecial"
        ExecTypeVarCount(157) = 4
        ExecTypeVarName(157, 1) = "SpecialType"
        ExecTypeVarName(157, 2) = "SpecialSprite"
        ExecTypeVarName(157, 3) = "X"
        ExecTypeVarName(157, 4) = "Y"
        ExecTypeString(157) = 0
        ' Here the special type and sprite come first and the coordinates last, the opposite of
        ' most hex execs, which start with X and Y.
        ExecCategory(157) = 4

        'ID=158
        ExecTypeNames(158) = "ExecReduceAntiStructural"
        ExecTypeVarCount(158) = 2
        ExecTypeVarName(158, 1) = "SFType (-1=all)"
        ExecTypeVarName(158, 2) = "Percentage (100=same. 50=less >100=more)"
        ExecTypeString(158) = 0
        ExecCategory(158) = 9

        'ID=159
        ExecTypeNames(159) = "ExecReduceTroops"
        ExecTypeVarCount(159) = 4
        ExecTypeVarName(159, 1) = "SFType (-1=all)"
        ExecTypeVarName(159, 2) = "PeopleType (-1=all)"
        ExecTypeVarName(159, 3) = "Remove x%"
        ' The total removed is x plus a random part between 0 and y. For example, x = 10 and y = 5
        ' removes between 10 and 15 percent.
        ExecTypeVarName(159, 4) = "+ remove between 0-y% random"
        ExecTypeString(159) = 0
        ExecCategory(159) = 2


        'ID=160
        ExecTypeNames(160) = "OBSOLETE"
        ExecTypeVarCount(160) = 2
        ExecTypeVarName(160, 1) = "SFType"
        ExecTypeVarName(160, 2) = "Hitpoints"
        ExecTypeString(160) = 0
        ExecCategory(160) = -1

        'ID=161
        ExecTypeNames(161) = "ExecSFTypePower"
        ExecTypeVarCount(161) = 4
        ExecTypeVarName(161, 1) = "SFType"
        ExecTypeVarName(161, 2) = "Targetgroup# (-1=all)"
        ExecTypeVarName(161, 3) = "Attack score"
        ExecTypeVarName(161, 4) = "Defend score"
        ExecTypeString(161) = 0
        ' IDs 161 and 164 take a target group, where -1 means all, and then an attack and a defend
        ' figure. Check IDs 83 and 85 read these back one at a time.
        ExecCategory(161) = 9

        'ID=162
        ExecTypeNames(162) = "CallFunction"
        ExecTypeVarCount(162) = 1
        ExecTypeVarName(162, 1) = "Name of function to call"
        ExecTypeString(162) = 0
        ExecCategory(162) = 6
        ' Tempvar and tempstring numbers 900 to 999 pass both ways between caller and callee.
        ' Tempvars 0, 1, 4 and 5 are copied in only.
        ExecDesc(162) = "Case of name does not matter, but must be exact otherwise. The tempvar900-999 and tempstring900-999 will be copied to the receiving function and can be altered by it and will be returned back to the calling function. this way you dont have to use gamevars like in ExecExecute. (You can use these call by name feature to make functionlibs that can be loaded by import all). Tempvar 0,1,4,5 are copied to called function, but not back again."

        'ID=163
        ExecTypeNames(163) = "ExecSFTypeDescription"
        ExecTypeVarCount(163) = 2
        ExecTypeVarName(163, 1) = "SFType#"
        ExecTypeVarName(163, 2) = "Description"
        ExecTypeString(163) = 0
        ExecCategory(163) = 9
        ExecDesc(163) = ""


        'ID=164
        ExecTypeNames(164) = "ExecSFTypeHP"
        ExecTypeVarCount(164) = 4
        ExecTypeVarName(164, 1) = "SFType"
        ExecTypeVarName(164, 2) = "Targetgroup# (-1=all)"
        ExecTypeVarName(164, 3) = "Attack HP"
        ExecTypeVarName(164, 4) = "Defend HP"
        ExecTypeString(164) = 0
        ExecCategory(164) = 9


        'ID=165
        ExecTypeNames(165) = "ExecSFTypeMoveType"
        ExecTypeVarCount(165) = 2
        ExecTypeVarName(165, 1) = "SFType#"
        ExecTypeVarName(165, 2) = "Type"
        ExecTypeString(165) = 0
        ExecCategory(165) = 9
        ExecDesc(165) = ""

        'ID=166
        ExecTypeNames(166) = "ExecSFTypeMoveRedux"
        ExecTypeVarCount(166) = 2
        ExecTypeVarName(166, 1) = "SFType#"
        ExecTypeVarName(166, 2) = "Redux"
        ExecTypeString(166) = 0
        ExecCategory(166) = 9
        ExecDesc(166) = ""

        'ID=167
        ExecTypeNames(167) = "ExecSetModelLastState"
        ExecTypeVarCount(167) = 3
        ExecTypeVarName(167, 1) = "SFType#"
        ExecTypeVarName(167, 2) = "Research#"
        ExecTypeVarName(167, 3) = "LastState (0=dont,1=gotit)"
        ExecTypeString(167) = 0
        ExecCategory(167) = 9
        ExecDesc(167) = ""

        'ID=168
        ExecTypeNames(168) = "ExecSFTypeLogo"
        ExecTypeVarCount(168) = 3
        ExecTypeVarName(168, 1) = "SFType#"
        ExecTypeVarName(168, 2) = "Logo#"
        ExecTypeVarName(168, 3) = "value"
        ExecTypeString(168) = 0
        ExecCategory(168) = 9
        ExecDesc(168) = ""

        'ID=169
        ExecTypeNames(169) = "ExecItemTypeCost"
        ExecTypeVarCount(169) = 4
        ExecTypeVarName(169, 1) = "ItemType#"
        ExecTypeVarName(169, 2) = "CostType(0=prod,1-5=regvar)"
        ExecTypeVarName(169, 3) = "New Value"
        ExecTypeVarName(169, 4) = "Ovverrule regvar# needed (or -1)"
        ExecTypeString(169) = 0
        ExecCategory(169) = 9
        ' For a regime-variable cost line, a new value of 0 removes the requirement entirely
        ' rather than leaving a zero cost.
        ExecDesc(169) = "If you want to cancel a regimevar cost then specify new value=0 and it will remove the need completly."

        'ID=170
        ExecTypeNames(170) = "ExecSFTypeFuelUse"
        ExecTypeVarCount(170) = 3
        ExecTypeVarName(170, 1) = "SFType#"
        ExecTypeVarName(170, 2) = "ForMove (10ap)"
        ' Move fuel is given per 10 AP and attack fuel per combat round. Check ID 92 reads them
        ' back with a 1/2 selector.
        ExecTypeVarName(170, 3) = "ForAttack (combatround)"
        ExecTypeString(170) = 0
        ExecDesc(170) = ""
        ExecCategory(170) = 9

        'ID=171
        ExecTypeNames(171) = "ExecSetRegimePeople"
        ExecTypeVarCount(171) = 3
        ExecTypeVarName(171, 1) = "Regime# "
        ExecTypeVarName(171, 2) = "People # (or -1=to leave as is) "
        ExecTypeVarName(171, 3) = "officerpool # (or-1=to leave as is)"
        ' Either slot set to -1 keeps that setting, so the people and the officer pool can be
        ' changed independently.
        ExecCategory(171) = 1

        'ID=172
        ExecTypeNames(172) = "ExecSetHQ"
        ExecTypeVarCount(172) = 2
        ExecTypeVarName(172, 1) = "Unit"
        ExecTypeVarName(172, 2) = "HQ"
        ExecCategory(172) = 8

        'ID=173
        ExecTypeNames(173) = "ExecSetMatrix"
        ExecTypeVarCount(173) = 2
        ExecTypeVarName(173, 1) = "Slot"
        ExecTypeVarName(173, 2) = "Operation"
        ExecCategory(173) = 6
        ' Seed the slot with ExecClearMatrix(0), then set the starting hexes. Each pass gives a
        ' neighbour the hex's value minus 1 when that is higher; a 5 makes its neighbours 4, then
        ' 3 beyond.
        ExecDesc(173) = "You cannot set operation yet. For now it just subtracts 1 of the value and copies if higher then neighbour. Thus make sure to make a clearmatrix(0) and then set coordinates you want to spread out."

        'ID=174
        ExecTypeNames(174) = "ExecSetHexOwner"
        ExecTypeVarCount(174) = 3
        ExecTypeVarName(174, 1) = "X"
        ExecTypeVarName(174, 2) = "Y"
        ExecTypeVarName(174, 3) = "Owner #"
        ExecCategory(174) = 4

        'ID=175
        ExecTypeNames(175) = "ExecRewardPowerOn (New AI)"
        ExecTypeVarCount(175) = 4
        ExecTypeVarName(175, 1) = "X"
        ExecTypeVarName(175, 2) = "Y"
        ExecTypeVarName(175, 3) = "Power Above"
        ExecTypeVarName(175, 4) = "Multi"
        ExecTypeString(175) = 0
        ExecCategory(175) = 7
        ' The setting is cleared after every AI has played, so it must be set again each turn in
        ' an early turn event. Only the uberregime needs it.
        ExecDesc(175) = "If AI can get more then power above on X,Y coordinate. all pts above this treshold will be multiplied by multi and added to score. This gives AI incentive to get a certain build up here. so it must be able to hold it to get it.. This is only used in Init AI so if you use uberregime only the uberregime needs this setting. This setting is wiped clean after every AI has played. You thus need to set this in early turn event."

        'ID=176
        ExecTypeNames(176) = "ExecRemoveunit"
        ExecTypeVarCount(176) = 1
        ExecTypeVarName(176, 1) = "Unit #"
        ExecCategory(176) = 8
        ExecDesc(176) = "Removes specific Unit"

        'ID=177
        ExecTypeNames(177) = "ExecSetTurnString"
        ExecTypeVarCount(177) = 1
        ExecTypeVarName(177, 1) = "Short String"
        ExecTypeString(177) = 0
        ExecCategory(177) = 10
        ' An empty string keeps the normal date or round display. Any other string replaces it.
        ExecDesc(177) = "if you set it to '' then it will not overrule the date or round. Keep the string short to make it fit."

        'ID=178
        ExecTypeNames(178) = "ExecSetRound"
        ExecTypeVarCount(178) = 1
        ExecTypeVarName(178, 1) = "Round"
        ExecTypeString(178) = 0
        ExecCategory(178) = 10
        ' The round may only be set lower than the current one.
        ExecDesc(178) = "Do not use! It will screw with the statistics. Never set higher. You can only set lower then current round."

        'ID=179
        ExecTypeNames(179) = "ExecSortStringListID"
        ExecTypeVarCount(179) = 2
        ExecTypeVarName(179, 1) = "StringListID#"
        ExecTypeVarName(179, 2) = "Column# to sort on"
        ExecTypeString(179) = 0
        ExecCategory(179) = 16
        ' Column numbering starts at 0. The sort is ascending, so the lowest value ends up at the
        ' top.
        ExecDesc(179) = "Remember first column is column 0. Highest ends at bottom, lowest at top."

        'ID=180
        ExecTypeNames(180) = "ExecChangeUnitEntrenchment"
        ExecTypeVarCount(180) = 2
        ExecTypeVarName(180, 1) = "Unit#"
        ExecTypeVarName(180, 2) = "-/+ entrenchment pts"
        ExecTypeString(180) = 0
        ExecCategory(180) = 8
        ' The result is clamped between 0 and the maximum entrenchment for the SFType in that hex.
        ExecDesc(180) = "Will auto cut at 0 or maximum entrench for sftype in hex.."

        'ID=181
        ExecTypeNames(181) = "ExecSetSFTypeVar"
        ExecTypeVarCount(181) = 3
        ExecTypeVarName(181, 1) = "SFType"
        ExecTypeVarName(181, 2) = "Var#"
        ExecTypeVarName(181, 3) = "Value"
        ExecTypeString(181) = 0
        ExecCategory(181) = 9
        ExecDesc(181) = ""

        'ID=182
        ExecTypeNames(182) = "ExecSetHistoricUnitToGroup"
        ExecTypeVarCount(182) = 2
        ExecTypeVarName(182, 1) = "Historic HQ/Unit/Div #"
        ExecTypeVarName(182, 2) = "To Group with HQ/Unit/Div# in it"
        ExecTypeString(182) = 0
        ExecCategory(182) = 7
        ' The call belongs between the grouping and strategy steps named in the text, which is why
        ' it must go in an AI Init Check.
        ExecDesc(182) = "This should be called in an 'AI Init Check' since it re-orders strategic groups (after makegroups) and before going into strategic analysis (findbeststrategy). "

        'ID=183
        ExecTypeNames(183) = "ExecMoveHistoricalUnit"
        ExecTypeVarCount(183) = 4
        ExecTypeVarName(183, 1) = "Historical Unit #"
        ExecTypeVarName(183, 2) = "New X"
        ExecTypeVarName(183, 3) = "New Y"
        ExecTypeVarName(183, 4) = "Optional Historical HQ #"
        ' A positive HQ number moves every unit attached to that HQ, and the historical unit may
        ' then be -1.
        ExecDesc(183) = "If you specify >0 for optional HQ all units attached to the HQ will be moved. you can specify -1 for historical unit if you specify hq."
        ExecCategory(183) = 13

        'ID=184
        ExecTypeNames(184) = "ExecSetProduction"
        ExecTypeVarCount(184) = 4
        ExecTypeVarName(184, 1) = "Slot(0-3)# "
        ExecTypeVarName(184, 2) = "Itemtype#"
        ExecTypeVarName(184, 3) = "Percentage(0-100)"
        ExecTypeVarName(184, 4) = "Keep remainder.0=no.1=yes"
        ExecCategory(184) = 15
        ' As with CheckProduction (check ID 100), the location comes from SetAreaXY. Item type -1
        ' clears the slot.
        ExecDesc(184) = "Uses the location on the hex specified with SetAreaXY. itemtype -1 = nothing."

        'ID=185
        ExecTypeNames(185) = "ExecSetUnitName"
        ExecTypeVarCount(185) = 3
        ExecTypeVarName(185, 1) = "Unit#"
        ExecTypeVarName(185, 2) = "New Name"
        ExecTypeVarName(185, 3) = "Shortname"
        ExecCategory(185) = 8
        ' Renaming covers every unit tied to the same historical unit. The short name applies only
        ' when a historical unit exists.
        ExecDesc(185) = "Will set name of all belonging to units historical unit if using historical units. Shortname is only applied if historical unit is present."

        'ID=186
        ExecTypeNames(186) = "ExecDateMode"
        ExecTypeVarCount(186) = 2
        ExecTypeVarName(186, 1) = "0=rounds, 1=dates"
        ' Slot 1 switches between round counting (0) and dates (1). Slot 2 sets how many days each
        ' round advances.
        ExecTypeVarName(186, 2) = "days per round"
        ExecCategory(186) = 10

        'ID=187
        ExecTypeNames(187) = "ExecUnitPeopleModify"
        ExecTypeVarCount(187) = 4
        ExecTypeVarName(187, 1) = "Unit #"
        ExecTypeVarName(187, 2) = "Change People# (-1=all)"
        ExecTypeVarName(187, 3) = "Too People#"
        ExecCategory(187) = 8
        ExecDesc(187) = "Change the people in the unit."

        'ID=188
        ExecTypeNames(188) = "ExecSetUnitSelected"
        ExecTypeVarCount(188) = 1
        ExecTypeVarName(188, 1) = "Unit #"
        ExecCategory(188) = 5
        ' -1 clears the selection.
        ExecDesc(188) = "Set the unitselected. -1= no unit selected."

        'ID=189
        ExecTypeNames(189) = "ExecAIAutoChangeProd"
        ExecTypeVarCount(189) = 4
        ExecTypeVarName(189, 1) = "Location #"
        ExecTypeVarName(189, 2) = "From ItemType# (or -1)"
        ExecTypeVarName(189, 3) = "From AI Group (or -1)"
        ExecTypeVarName(189, 4) = "Too AI Group"
        ExecCategory(189) = 18
        ' With -1 as the source AI group, slot 2's item type is replaced. If the item type is -1
        ' as well, the whole production goes to the target group.
        ExecDesc(189) = "Change the production in the town from X to Y. if you put -1 for aigroup the itemtype will be replaced. if itemtype is -1 too then the production will be set 100% to specified aigroup. keep in mind that the last course of action can overrule supply production for example.."

        ' ExecTypeCount is the highest action ID filled above, 189. A new action goes at 190 and
        ' needs this value raised to match.
        ExecTypeCount = 189

    End Sub

End Class
