Imports System.IO
Imports WindowsApplication1.EventClass

<Serializable>
Partial Public Class DataClass

    Implements System.Runtime.Serialization.ISerializable

    'Loading and Saving File Extensions
    Public Const CONSTVERSION As Integer = 204 'Major Version
    ''' <summary>
    ''' Holds the whole scenario as one serializable object and gives it a playable blank default.
    ''' Fixed-size slot, rule, string and penalty arrays sit beside growable object arrays. Each
    ''' growable array is paired with a counter holding its highest used index, where -1 means the
    ''' list is empty. The constructor builds one map of blank hexes, one regime, two landscape
    ''' types and one road, river, bridge and people entry, and resets slots, variants, multipliers
    ''' and penalties. Only then does it run the default setup for temp strings, rules, event names
    ''' and graphics, so those calls see a fully built object.
    ''' </summary>
    Public Const CONSTSUBVERSION As String = "g" 'Minor Version / Subversion
    Public Const CONSTFILEEXTENSIONSLOAD As String = "DC Scenario file (*.dc1)|*.dc1"
    Public Const CONSTFILEEXTENSIONSSAVE As String = "DC Scenario file (*.dc1)|*.dc1"
    Public Const CONSTFILEEXTENSIONAUTOSAVE As String = ".dc1"
    Public Const CONSTVERSIONDISPLAYMINUS As Integer = 100 'How many spaces to remove if displaying CONSTVERSION like "1" -> "0.1" 

    'Info
    Public Name As String
    Public Product As Integer
    Public Description As String
    Public Designer As String
    Public Designer2 As String
    Public Round As Integer
    Public Version As Integer
    Public Turn As Integer
    Public InTurn As Boolean
    Public StepNr As Integer
    'Slots
    Public GameSlot(LocTypeGroup1 - 1) As Integer
    Public GameSlotName(LocTypeGroup1 - 1) As String
    Public GameSlotShow(LocTypeGroup1 - 1) As Boolean
    Public GameSlotShow2(LocTypeGroup1 - 1) As Boolean
    Public RegimeSlotName(LocTypeGroup1 - 1) As String
    Public RegimeSlotShow(LocTypeGroup1 - 1) As Boolean
    Public RegimeSlotShow2(LocTypeGroup1 - 1) As Integer
    Public RegimeSlotNato(LocTypeGroup1 - 1) As Integer 'stores the nato type for regime

    Public RealTempString(999) As String ' real temp strings
    Public GameSlotNato(LocTypeGroup1 - 1) As Integer 'stores nato type of gameslots
    ''' <summary>
    ''' Equals the upper bound of the slot arrays, so the constructor loop up to this value reaches
    ''' every slot exactly once; changing one without the other leaves slots unset or runs past the
    ''' end.
    ''' </summary>
    Public Const Slotcounter As Integer = 499
    'Settings
    Public ShrowdOn As Boolean
    Public FOWOn As Boolean
    Public ASOn As Boolean
    Public ResMod As Integer
    Public LoadPass As String
    Public EditPass As String
    Public MasterFile As String
    Public Winner As Integer
    Public VPWin As Integer
    Public PasswordsOn As Boolean
    Public PBEM As Boolean
    Public ScreenShotOn As Boolean
    Public CreatedWithShrowd As Boolean 'this one stores if the game was made with shrowd. if the scenario was saved with another version
    Public ShrowdPeek As Boolean 'if true, peeking is legal, if false it is not
    Public AutoSave As Boolean
    Public Verify1 As Boolean 'if verify1 is set, it doesnt overwrite save file
    Public Verify2 As Boolean
    Public SaveCount As Integer 'stores the save count
    Public MasterFileSaveNumber As Integer 'stores where in master file country tab stops

    'For Online Gaming
    Public GameID As Integer
    Public TerrorMode As Boolean
    Public DontShowAIMove As Boolean
    Public LoadGame As String
    Public UseAI As Integer
    Public CampaignRoom As Integer
    Public SystemGfx As String 'System Gfx Directory
    Public ScenarioDir As String
    Public SoundDir As String
    'Maps
    Public MapCounter As Integer
    ''' <summary>
    ''' Growable object arrays start with one element and are enlarged with ReDim. The matching
    ''' counter is the last valid index, so MapCounter = 0 means exactly one map.
    ''' </summary>
    Public MapObj(0) As MapClass
    Public MapWidth As Integer
    Public MapHeight As Integer
    Public HexObj(0, 0) As HexClass 'OLD map 1 hexes
    'Landscape Types
    Public LandscapeTypeCounter As Integer
    Public LandscapeTypeObj(0) As LandscapeTypeClass
    'Road Type List
    Public RoadTypeCounter As Integer
    Public RoadTypeObj(0) As RoadTypeClass
    'Player Regimes
    Public RegimeCounter As Integer
    Public RegimeObj(0) As RegimeClass
    'Units
    Public UnitCounter As Integer
    ''' <summary>
    ''' Stays at length one while UnitCounter is -1, so the constructor never fills element 0 and
    ''' loops bounded by the counter skip it.
    ''' </summary>
    Public UnitObj(0) As UnitClass
    'SubUnits
    Public SFCounter As Integer
    Public SFObj(0) As SFClass
    'SubUnit TYPES
    Public SFTypeCounter As Integer
    Public SFTypeObj(0) As SFTypeClass
    'Structure types list
    Public LocTypeCounter As Integer

    'Structure
    Public LocTypeObj(0) As LocationTypeClass
    'Locations
    Public LocCounter As Integer
    Public LocObj(0) As LocationClass
    'ItemType
    Public ItemTypeCounter As Integer
    Public ItemTypeObj(0) As ItemTypeClass
    'People 
    Public PeopleCounter As Integer
    Public PeopleObj(0) As PeopleClass
    'Temp Strings Counter
    Public StringCounter As Integer = 1200 ' this is just so we have place to put stuff in # 200 and more, not starting from 0
    Public TempString(1200) As String ' temp strings
    'Rule Settings
    Public RuleVar(1000) As Single
    Public RuleString(1000) As String 'decr of settings
    Public RuleGroup(1000) As Integer
    Public RuleVersion(1000) As Integer
    ''' <summary>
    ''' RuleVar, RuleString, RuleGroup and RuleVersion are all declared to 1000, giving 1001
    ''' parallel entries indexed 0 to RuleCounter.
    ''' </summary>
    Public RuleCounter As Integer = 1000  'Remember to fix savescenario and loadscenario if you change this
    'RIVER TYPES!! 
    Public RiverTypeCounter As Integer
    Public RiverTypeObj(0) As RiverTypeClass
    'AREA
    Public AreaCounter As Integer
    Public AreaObj(0) As AreaClass
    Public AreaIDCounter As Integer
    'historical

    Public HistoricalUnitCounter As Integer
    Public HistoricalUnitObj(0) As HistoricalUnitClass
    Public HistoricalIDCounter As Integer
    ' bridge
    Public BridgeObj(0) As BridgeClass
    'Action Card Decks
    Public ActionCardCounter As Integer
    Public ActionCardObj(0) As ActionCardClass

    'RESDECKS
    Public ResearchCounter As Integer
    Public ResearchObj(0) As ResearchClass

    'Event
    Public EventCounter As Integer
    Public EventObj(0) As EventClass

    Public EventPicCounter As Integer
    Public EventPicName(0) As String
    Public EventPicNr(0) As Integer
    'GeneralName
    Public StringListCounter As Integer
    Public StringListObj(0) As StringListClass

    'Special _Strings (strings that are tied to events etc)
    Public StringIDCounter As Integer

    'Check Descriptions
    Public CheckTypeNames(PeopleGroup1 - 1) As String
    Public ExecTypeNames(PeopleGroup1 - 1) As String
    ''' <summary>
    ''' The second dimension runs 0 to 4, allowing five variable names per check type;
    ''' ExecTypeVarName below has the same shape.
    ''' </summary>
    Public CheckTypeVarName(PeopleGroup1 - 1, 4) As String
    Public CheckTypeVarCount(PeopleGroup1 - 1) As Integer
    Public CheckTypeCount As Integer
    Public CheckDesc(PeopleGroup1 - 1) As String
    Public CheckCategory(PeopleGroup1 - 1) As Integer
    Public ExecCategory(PeopleGroup1 - 1) As Integer
    Public ExecTypeVarName(PeopleGroup1 - 1, 4) As String
    Public ExecTypeVarCount(PeopleGroup1 - 1) As Integer

    Public ExecDesc(PeopleGroup1 - 1) As String

    Public ExecTypeCount As Integer
    Public ExecTypeString(PeopleGroup1 - 1) As Integer 'which string number the varname is defined on
    Public TempVar(999) As Integer  'temp variables
    Public ExecCategoryName(99) As String 'rule categories
    Public CheckCategoryName(99) As String 'check categories

    Public AlternateRound As Integer 'where to start alternate (-1 disable)
    Public StartData As Date 'for new campaign mode to find out what round to start


    'dates for campaign
    Public AutoCombat As Boolean 'does the units auto attack

    Public PPMultiplier As Single 'pp multiplier for easy fix to many pp in campaign
    Public SupplyMultiplier As Single 'multiplier for supplies
    Public ResCostMod As Single ' multiplier for cost of advanced weapons
    Public NoPlayChoice As Boolean 'disable the see other player when playing via internet
    Public NoAIAdvice As Boolean 'disable the ai advices option

    ''' <summary>
    ''' Twelve entries, 0 to 11, matching the constructor loop that sets each Variants and
    ''' VariantEvent entry to -1.
    ''' </summary>
    Public Variants(11) As Integer 'stores the variants on/off
    Public VariantEvent(11) As Integer 'which event gives you this variant
    'Unit Movement constants
    Public Const MoveGroup1 As Integer = 0
    Public Const MoveGroup2 As Integer = 99
    Public Const LandscapeGroup1 As Integer = 100
    Public Const LandscapeGroup2 As Integer = 199
    Public Const PeopleGroup1 As Integer = 200
    Public Const PeopleGroup2 As Integer = 299
    Public Const ItemGroup1 As Integer = 300
    Public Const ItemGroup2 As Integer = 399
    Public Const SFTypeGroup1 As Integer = 400
    Public Const SFTypeGroup2 As Integer = 499
    Public Const LocTypeGroup1 As Integer = 500
    Public Const LocTypeGroup2 As Integer = 599

    ''' <summary>
    ''' Declared to MoveGroup2, so 100 entries indexed 0 to 99. The constructor sets every entry of
    ''' this array and UnitTypePenalty to 100.
    ''' </summary>
    Public MoveTypePenalty(MoveGroup2) As Integer  'max 98 diff move types (if you include nomove)
    Public UnitTypePenalty(MoveGroup2) As Integer  'same for unittypes

    Public WheaterColor(2) As Integer

    '** masterfile settings **
    Public MasterfileReadPeople As Boolean ' if your reading people from another scenario
    Public MapLoop As Boolean ' will the map loop

    '**Temp strings in game **
    ' -  rule names 
    Public SFModelIDCounter As Integer
    Public TurnString As String
    Public Loadable As Boolean ' is this scenario ready 
    Public RuleSetName As String 'if you have one

    Public Website As String 'the usual website for this scenario
    'Constructor

    Public Sub New(Optional twidth As Integer = 25, Optional theight As Integer = 25)
        Name = "New Scenario"
        Description = "This is a blank scenario."
        Round = 0
        Turn = 0
        Version = CONSTVERSION
        Product = 1

        'Add general terrain information
        LandscapeTypeCounter = 1
        Dim i As Integer
        Dim j As Integer

        ' With LandscapeTypeCounter = 1, ReDim gives indices 0 and 1. Both are filled, which keeps
        ' the counter equal to the last valid index.
        ReDim LandscapeTypeObj(LandscapeTypeCounter)
        LandscapeTypeObj(0) = New LandscapeTypeClass(0)
        LandscapeTypeObj(1) = New LandscapeTypeClass(1)

        'add maps
        ReDim MapObj(0)
        MapCounter = 0
        MapObj(0) = New MapClass(0, 0, twidth, theight) '1- map number 2 - owner
        MapObj(0).MapWidth = twidth
        MapObj(0).MapHeight = theight

        ReDim HexObj(0 To MapWidth, 0 To MapHeight)
        'add hexes

        For i = 0 To MapObj(0).MapWidth
            For j = 0 To MapObj(0).MapHeight
                MapObj(0).HexObj(i, j) = New HexClass(0, 0)
            Next
        Next


        'roadtyoe
        RoadTypeCounter = 0
        RoadTypeObj(0) = New RoadTypeClass(0)

        'Country
        RegimeCounter = 0
        ' The regime receives this scenario as its last argument. Hex (0,0) is then given regime
        ' 0, the only regime that exists at this point.
        RegimeObj(0) = New RegimeClass(0, 0, 0, Me)
        MapObj(0).HexObj(0, 0).Regime = 0

        'Unit
        UnitCounter = -1

        'Subunit
        SFCounter = -1
        'Subunittype
        SFTypeCounter = -1

        'Structure
        LocTypeCounter = -1

        LocCounter = -1

        'ItemType
        ItemTypeCounter = -1

        'People
        PeopleCounter = 0
        ' PeopleCounter is 0 rather than -1, so one default people entry always exists in a new
        ' scenario; road, river and bridge follow the same pattern.
        PeopleObj(0) = New PeopleClass(0)

        'ActionCard Deck
        ActionCardCounter = -1
        ' Explicitly cleared so the empty deck list, with counter -1, has no stray object at index
        ' 0.
        ActionCardObj(0) = Nothing

        'river type
        RiverTypeCounter = 0
        RiverTypeObj(0) = New RiverTypeClass(0)
        BridgeObj(0) = New BridgeClass(0)

        'name string
        StringListCounter = -1


        ' Only GameSlot, GameSlotName and RegimeSlotName are set here. The other slot arrays keep
        ' their language defaults of 0, False or Nothing.
        For i = 0 To Slotcounter
            GameSlot(i) = -1
            GameSlotName(i) = "Empty"
            RegimeSlotName(i) = "Empty"
        Next

        ResearchCounter = -1
        EventCounter = -1
        EventPicCounter = -1
        HistoricalUnitCounter = -1
        AreaCounter = -1

        Winner = -1
        VPWin = -1
        ASOn = True
        ResCostMod = 1
        SupplyMultiplier = 1
        PPMultiplier = 1
        AutoCombat = True
        AlternateRound = -1
        ' Overrides the Turn = 0 set at the start, so a new scenario begins with Turn -1 while
        ' Round stays 0.
        Turn = -1

        ' The bound 11 is the top index of Variants and VariantEvent; -1 marks each variant as
        ' unset and tied to no event.
        For i = 0 To 11
            Variants(i) = -1
            VariantEvent(i) = -1
        Next


        For i = 0 To MoveGroup2
            MoveTypePenalty(i) = 100
            UnitTypePenalty(i) = 100
        Next
        Designer = ""
        Designer2 = ""

        CampaignRoom = -1
        MasterfileReadPeople = False
        MapLoop = False

        ' These setup calls run only after every collection, slot and multiplier above is in
        ' place. SetDefaultRules receives False.
        SetDefaultTempStrings()

        '* set file rules *
        SetDefaultRules(False)
        SetEventNames()

        ' Called with Nothing as its argument, as the final step of building the default scenario.
        LoadGraphics(Nothing)
    End Sub


End Class
