Option Strict Off
Option Explicit On 

Partial Public Class NewAIClass

    ''' <summary>
    ''' Holds the computer opponent's working state as public fields, with no methods of its own:
    ''' integer and coordinate map grids, arrays per area, per corps and per group, move-history
    ''' lists, tuning values and two text logs. Every array is declared without bounds, so it stays
    ''' Nothing until a sized array is assigned to it. Every scalar starts at its type's default: 0,
    ''' False or Nothing. All members are Public except TempPowerAbove and the Private constants, so
    ''' any code holding the instance can read or overwrite them. The fields therefore work as
    ''' shared scratch state, and their bounds and contents depend entirely on whoever assigns them.
    ''' </summary>
    Public AAM1 As Coordinate
    Public AAM2 As Coordinate
    Public CMS1 As Coordinate
    Public CMS2 As Coordinate
    Public MovingIn As Boolean
    ''' <summary>
    ''' Each marker list is a separate SimpleList reference, and each starts as Nothing. Each must
    ''' be created before items are added. If two fields pointed at one instance, their contents
    ''' would merge.
    ''' </summary>
    Public MarkerList As SimpleList
    Public ArtMarkerList As SimpleList
    Public AirMarkerList As SimpleList
    Public EngineerMarkerList As SimpleList
    Public OpGroup As Integer

    Public AverageVP As Integer
    'Supply range for own units computed from own HQ
    'Supply range for enemy units
    'This matrix can be used as a temporary matrix for combat prediction and troop squeeze optimization
    'These coordinate indicates the closest road to the battle hexes. For pathfinding purposes
    Public Attacker As Boolean
    'Support variable for ai. If the center of own group is close to an enemy stacking point, Meeting means true. 
    Public Meeting As Boolean

    Public MoveMatrixCounter As Integer
    Public EnemyMatrixCounter As Integer
    Public MadeMove As Boolean
    Public MoveAndAttackRound As Integer

    Public BestMove As SimpleList
    Public HistoryMoveCounter As Integer
    Public HistoryScoreList As SimpleList

    '--------------------------- stuff used for strategy

    ''' <summary>
    ''' AreaCount and RealAreaCount are independent counters, and both start at 0. Setting one never
    ''' changes the other.
    ''' </summary>
    Public AreaCount As Integer
    Public RealAreaCount As Integer
    Public AreaGroupRound As Integer
    Public AreaGroupCount As Integer
    Public CurrentAreaGroup As Integer
    Public BestStrategy As SimpleList
    Public tempextraaivp As Boolean
    Public LastRegime As Integer

    Public TempTroops As SimpleList
    Public TempTotVP As Integer
    Public TempCurVP As Integer
    ''' <summary>
    ''' This is the only Private field. It can be reached only from code inside NewAIClass.
    ''' </summary>
    Private TempPowerAbove As SimpleList
    Public GlobalVar As Integer
    Public GroupCounter As Integer
    Public ErsatzGroupCounter As Integer
    Public TempAverageHQPower As Integer
    Public SeaCount As Integer

    ''' <summary>
    ''' These are ordinary mutable fields despite their uppercase names, and each starts at 0. Any
    ''' code holding the instance can change them at run time.
    ''' </summary>
    Public ATTACK_MINIMUM_ACTUAL_ATTACK As Integer
    Public ATTACKERRATIO As Single

    'Normal attack
    Private Const ATTACK_STYLE_DEFENSIVE As Integer = 1
    'Neutral attack. At present always assumes that the attacker has equal strength with the defender
    Private Const ATTACK_STYLE_NORMAL As Integer = 2
    'Attacks aggressively. At present always assumes that the attacker has x1.58 strength of the defender
    Private Const ATTACK_STYLE_OFFENSIVE As Integer = 3
    'How many movement points are spent by one move by AI before the AI can reserve that for strategic move. 1 movement allowance is a tank unit
    Private Const STRATEGY_MOVETYPE As Integer = 3
    'the ratio between movepoints and victory points EPT cost)
    Private Const STRATEGY_MOVEDIVIDER As Integer = 20
    Private Const STRATEGY_AIRMOVECOST As Integer = 4
    Private Const STRATEGY_MINIMUMEPATURN As Integer = 50

    ''' <summary>
    ''' The ! suffix makes the literal a Single, which matches the declared type, so no conversion
    ''' is involved.
    ''' </summary>
    Private Const STRATEGY_AVAILABLEFORSTRATEGIC As Single = 2.0!

    Private Const STRATEGY_MOUNTAINLT As Integer = 6

    ''' <summary>
    ''' The category codes 1 to 5 are distinct. Public Const members are implicitly Shared, so they
    ''' can be read as NewAIClass.CATEGORY_AIR without an instance.
    ''' </summary>
    Public Const CATEGORY_NORMAL As Integer = 1
    Public Const CATEGORY_ARTILLERY As Integer = 2
    Public Const CATEGORY_AIR As Integer = 3
    Public Const CATEGORY_ENGINEER As Integer = 4
    Public Const CATEGORY_FLAK As Integer = 5

    ''' <summary>
    ''' The role codes run from 1 to 19 with no gaps. An array with upper bound 19 therefore holds
    ''' one slot per role, with slot 0 unused.
    ''' </summary>
    Public Const ROLESTAFF As Integer = 1
    Public Const ROLELANDCAP As Integer = 2
    Public Const ROLESEACAP As Integer = 3
    Public Const ROLEAIRCAP As Integer = 4
    Public Const ROLEENGINEER As Integer = 5
    Public Const ROLEINFANTRY As Integer = 6
    Public Const ROLEINFANTRYSUPPORT As Integer = 7
    Public Const ROLEARTILLERY As Integer = 8
    Public Const ROLEMOBILIZER As Integer = 9
    Public Const ROLEARMOUR As Integer = 10
    Public Const ROLEPARATROOP As Integer = 11
    Public Const ROLEAA As Integer = 12
    Public Const ROLEFIGHTER As Integer = 13
    Public Const ROLETACTICALBOMBER As Integer = 14
    Public Const ROLESTRATEGICBOMBER As Integer = 15
    Public Const ROLETRANSPORTER As Integer = 16
    Public Const ROLECARGOSHIP As Integer = 17
    Public Const ROLESEASUPRIORITY As Integer = 18
    Public Const ROLERAIDER As Integer = 19

    Public StrTempCorpsCounter As Integer
    Public StrConsistSame As Integer
    Public StrConsistDifferent As Integer



    ''' <summary>
    ''' This reference is Nothing until a GameClass instance is assigned to it.
    ''' </summary>
    Public game As GameClass

    Public LogCounter As Integer
    Public LogCounter2 As Integer

End Class
