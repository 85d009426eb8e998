Partial Public Class DataClass
    Implements System.Runtime.Serialization.ISerializable
    ''' <summary>
    ''' Rebuilds the rule table from three parallel arrays indexed by rule number: RuleVar holds the
    ''' value, RuleString the editor text and RuleGroup the category the entry is listed under. With
    ''' namesonly False every value, text and group is reset to the defaults below. With namesonly
    ''' True only the values are left alone. Texts are still rewritten, and so are the groups and
    ''' the RuleVersion entries of every rule named here, because those assignments sit outside the
    ''' namesonly guard. Rules that are not named below end with an empty text in both modes.
    ''' </summary>
    Public Sub SetDefaultRules(Optional ByVal namesonly As Boolean = False)
        Dim z As Integer
        ' The sweep runs from 0 to RuleCounter inclusive, so each array needs at least RuleCounter
        ' + 1 slots. The fixed indices written further down go as high as 903, so the arrays must
        ' also reach that far, or the first out-of-range write throws IndexOutOfRangeException and
        ' leaves the table half reset.
        For z = 0 To RuleCounter
            ' In a full reset every value starts at 0. Any rule not named below therefore keeps 0
            ' as its default, which is why so many flags here read "0=off" or "0=none".
            If namesonly = False Then
                RuleVar(z) = 0
            End If
            ' Texts are blanked in both modes, so after a names-only call an unnamed rule keeps
            ' its value but shows an empty description.
            RuleString(z) = ""
            If namesonly = False Then
                ' Groups are cleared only in a full reset. Each named rule's group line below runs
                ' in both modes, however, so names-only calls still restore the default group of
                ' every named rule.
                RuleGroup(z) = 0
            End If
        Next
        ' Entries with group 0 carry no category. The block from here to rule 43 marks retired
        ' slots that way but still gives them a value. Rule 2 is set here and then written again
        ' further down, and because that later block runs after this one, rule 2 ends as the rail
        ' transfer entry with value 2 in group 1.
        RuleString(2) = "OBSOLETE"
        If namesonly = False Then
            RuleVar(2) = 6
        End If
        RuleGroup(2) = 0
        RuleString(34) = "OBSOLETE"
        If namesonly = False Then
            RuleVar(34) = 0.25
        End If
        RuleGroup(34) = 0
        RuleString(39) = "OBSOLETE"
        If namesonly = False Then
            RuleVar(39) = 5
        End If
        RuleGroup(39) = 0
        RuleString(45) = "OBSOLETE"
        If namesonly = False Then
            RuleVar(45) = 0.25
        End If
        RuleGroup(45) = 0
        RuleString(62) = "OBSOLETE"
        If namesonly = False Then
            RuleVar(62) = 50
        End If
        RuleGroup(62) = 0
        RuleString(71) = "OBSOLETE"
        If namesonly = False Then
            RuleVar(71) = 0.5
        End If
        RuleGroup(71) = 0
        RuleString(72) = "OBSOLETE"
        If namesonly = False Then
            RuleVar(72) = 1
        End If
        RuleGroup(72) = 0
        ' Rule 76 ends with an empty description yet a value of 100 in group 0. Any code reading
        ' it still gets 100 after a full reset.
        RuleString(76) = ""
        If namesonly = False Then
            RuleVar(76) = 100
        End If
        RuleGroup(76) = 0
        RuleString(6) = "OBSOLETE"
        If namesonly = False Then
            RuleVar(6) = 0.2
        End If
        RuleGroup(6) = 0
        RuleString(43) = "OBSOLETE"
        If namesonly = False Then
            RuleVar(43) = 1
        End If
        RuleGroup(43) = 0
        ' Rules 0, 1 and 2 hold movement type numbers rather than quantities, so their values must
        ' be valid movement type indices. With the defaults, land and rail transfer share type 2
        ' and sea transfer uses type 8.
        RuleString(0) = "Land Transfer Movement Type Nr used"
        If namesonly = False Then
            RuleVar(0) = 2
        End If
        RuleGroup(0) = 1
        RuleString(1) = "Sea Tranfer Movement Type Nr used"
        If namesonly = False Then
            RuleVar(1) = 8
        End If
        RuleGroup(1) = 1
        RuleString(2) = "Rail Transfer Movement Type Nr used"
        If namesonly = False Then
            RuleVar(2) = 2
        End If
        RuleGroup(2) = 1
        ' Rule 3 is the supply reach in action points. The supply falloff bands at rules 51–53
        ' (100, 150, 200) all sit below its default of 250, so each band is reached before supply
        ' stops. Transfers get a separate and larger reach of 1000 from rule 78.
        RuleString(3) = "Supply Action Point Range"
        If namesonly = False Then
            RuleVar(3) = 250
        End If
        RuleGroup(3) = 1
        ' Rule 38 picks a landscape type index. The default of 0 points at the first landscape
        ' type.
        RuleString(38) = "Use which landscapetype for unit movementtype logo prediction"
        If namesonly = False Then
            RuleVar(38) = 0
        End If
        RuleGroup(38) = 1
        RuleString(78) = "Transfer Action Point Range"
        If namesonly = False Then
            RuleVar(78) = 1000
        End If
        RuleGroup(78) = 1
        ' The index comes from MoveGroup2 rather than a literal. If it ever equals another index
        ' written in this method, whichever assignment runs later wins. Its default movement type
        ' of 9 matches the air supply movement type at rule 857.
        RuleString(MoveGroup2) = "Supply Movement Type Nr used"
        If namesonly = False Then
            RuleVar(MoveGroup2) = 9
        End If
        RuleGroup(MoveGroup2) = 1
        ' Rules 148 and 149 are victory point thresholds compared with "=>". With defaults 5 and
        ' 1, a location worth 3 points meets only the small threshold and one worth 5 meets both.
        ' The big threshold should stay at or above the small one to keep that order.
        RuleString(148) = "Show Big VPs on Mini & Strategic Map (=>x vp)"
        If namesonly = False Then
            RuleVar(148) = 5
        End If
        RuleGroup(148) = 14
        RuleString(149) = "Show small VPs on Mini & Strategic Map (=>x vp)"
        If namesonly = False Then
            RuleVar(149) = 1
        End If
        RuleGroup(149) = 14
        ' Rule 302 is a two-way switch between white (0) and black (1), and rule 306 is an alpha
        ' in the 0–1 range. With the default of 0.3 the highlight colour is mostly transparent,
        ' and higher values give stronger colour, as the text says.
        RuleString(302) = "Highlighted hex color white (0) - black(1)"
        If namesonly = False Then
            RuleVar(302) = 0
        End If
        RuleGroup(302) = 14
        RuleString(306) = "Highlighted hex color alpha value (default 0.3 put higher for more color)"
        If namesonly = False Then
            RuleVar(306) = 0.3
        End If
        RuleGroup(306) = 14
        ' A plain on/off flag: 0 leaves production delivery unrestricted and 1 applies the own-hex
        ' HQ rule.
        RuleString(312) = "Production can only arrive at HQ in own hex.. 0=off, 1=rule in effect."
        If namesonly = False Then
            RuleVar(312) = 0
        End If
        RuleGroup(312) = 1
        ' Air supply gets its own movement type (rule 857) and action point reach (rule 858), both
        ' defaulting to 9. Its reach is therefore much shorter than the 250 of rule 3.
        RuleString(857) = "Airsupply Supply MovementType"
        If namesonly = False Then
            RuleVar(857) = 9
        End If
        RuleGroup(857) = 1
        RuleString(858) = "Airsupply Supply Range in AP"
        If namesonly = False Then
            RuleVar(858) = 9
        End If
        RuleGroup(858) = 1
        ' Rules 851–856 come in pairs, one pair each for land, navy and rail capacity. The first
        ' of each pair names a regime variable number and the second gives the quantity charged
        ' per 1000 capacity points. Both default to 0, which per the texts leaves capacity use
        ' without a cost.
        RuleString(851) = "LandCap use costs Regimevar #"
        If namesonly = False Then
            RuleVar(851) = 0
        End If
        RuleGroup(851) = 1
        RuleString(852) = "LandCap 1000 CAP pts use costs Regimevar Qty"
        If namesonly = False Then
            RuleVar(852) = 0
        End If
        RuleGroup(852) = 1
        RuleString(853) = "NavyCap use costs Regimevar #"
        If namesonly = False Then
            RuleVar(853) = 0
        End If
        RuleGroup(853) = 1
        RuleString(854) = "NavyCap 1000 CAP pts use costs Regimevar Qty"
        If namesonly = False Then
            RuleVar(854) = 0
        End If
        RuleGroup(854) = 1
        RuleString(855) = "RailCap use costs Regimevar #"
        If namesonly = False Then
            RuleVar(855) = 0
        End If
        RuleGroup(855) = 1
        RuleString(856) = "RailCap 1000 CAP pts use costs Regimevar Qty"
        If namesonly = False Then
            RuleVar(856) = 0
        End If
        RuleGroup(856) = 1
        ' Group 2 gathers the recon, zone of control and capture rules. Rule 8 has two roles: the
        ' least recon needed to see anything, and the free recon each owned hex gets.
        RuleString(8) = "Minimum Recon Pts needed to see anything / Free recon points for owned hex"
        If namesonly = False Then
            RuleVar(8) = 2
        End If
        RuleGroup(8) = 2
        ' Enemy hexes need 4 zone of control points to capture and neutral hexes need 1. Rule 40
        ' adds a ratio on top: with its default of 4, a side facing 3 enemy ZOC points needs 12 of
        ' its own.
        RuleString(9) = "Minimum Zoc Pts needed to capture an enemy hex"
        If namesonly = False Then
            RuleVar(9) = 4
        End If
        RuleGroup(9) = 2
        RuleString(10) = "Minimum Zoc Pts needed to capture a neutral hex"
        If namesonly = False Then
            RuleVar(10) = 1
        End If
        RuleGroup(10) = 2
        ' Recon strength falls off by distance using these multipliers: 1, 0.25, 0.05, 0.01. Each
        ' step is at least four times smaller than the one before, so at distance 4 a source
        ' giving 100 recon points contributes 1.
        RuleString(11) = "Recon Dist 1 Modifier"
        If namesonly = False Then
            RuleVar(11) = 1
        End If
        RuleGroup(11) = 2
        RuleString(12) = "Recon Dist 2 Modifier"
        If namesonly = False Then
            RuleVar(12) = 0.25
        End If
        RuleGroup(12) = 2
        RuleString(13) = "Recon Dist 3 Modifier"
        If namesonly = False Then
            RuleVar(13) = 0.05
        End If
        RuleGroup(13) = 2
        RuleString(14) = "Recon Dist 4 Modifier"
        If namesonly = False Then
            RuleVar(14) = 0.01
        End If
        RuleGroup(14) = 2
        ' With the defaults, only distance 1 carries any zone of control (1, then 0, 0, 0).
        ' Raising rules 22–24 lets ZOC reach further.
        RuleString(21) = "Zoc Dist 1 Modifier"
        If namesonly = False Then
            RuleVar(21) = 1
        End If
        RuleGroup(21) = 2
        RuleString(22) = "Zoc Dist 2 Modifier"
        If namesonly = False Then
            RuleVar(22) = 0
        End If
        RuleGroup(22) = 2
        RuleString(23) = "Zoc Dist 3 Modifier"
        If namesonly = False Then
            RuleVar(23) = 0
        End If
        RuleGroup(23) = 2
        RuleString(24) = "Zoc Dist 4 Modifier"
        If namesonly = False Then
            RuleVar(24) = 0
        End If
        RuleGroup(24) = 2
        RuleString(40) = "X times more ZOC points needed than enemy ZOC pts to capture a hex"
        If namesonly = False Then
            RuleVar(40) = 4
        End If
        RuleGroup(40) = 2
        ' Unit detail comes in two recon thresholds: 30 gives partial info and 250 gives full
        ' info. The partial threshold must stay below the full one for the partial level to exist
        ' at all.
        RuleString(55) = "Minimal Recon Pts needed for partial Info on Unit"
        If namesonly = False Then
            RuleVar(55) = 30
        End If
        RuleGroup(55) = 2
        RuleString(56) = "Recon Pts needed for full Info on Unit"
        If namesonly = False Then
            RuleVar(56) = 250
        End If
        RuleGroup(56) = 2
        ' A 1 means yes, so neutral hexes are conquered automatically at the start of the turn by
        ' default.
        RuleString(79) = "Auto Conquer neutral hex start of turn (1=yes)"
        If namesonly = False Then
            RuleVar(79) = 1
        End If
        RuleGroup(79) = 2
        ' Capture of an enemy hex also needs at least 10 power points, on top of the ZOC counts in
        ' rules 9 and 40.
        RuleString(307) = "Minimum Power Points needed to capture enemy hex"
        If namesonly = False Then
            RuleVar(307) = 10
        End If
        RuleGroup(307) = 2
        ' A ZOC entry penalty of 1 AP is doubled to 2 when the move also crosses a river, per the
        ' description.
        RuleString(323) = "AP Penalty for entering enemy ZOC. Double value for crossing river into enemy ZOC."
        If namesonly = False Then
            RuleVar(323) = 1
        End If
        RuleGroup(323) = 2
        ' Rules 840, 843, 901 and 902 are written here as switches and all default to 1. For 843
        ' the text says a value other than 0 names the event number to call, so its default calls
        ' event 1. For 902 the default of 1 stops engineers from repairing locations.
        RuleString(840) = "Keep original owner for correct ally ownership returning with reconquest. 0=no 1=yes."
        If namesonly = False Then
            RuleVar(840) = 1
        End If
        RuleGroup(840) = 2
        RuleString(843) = "Call event# after move,production or battle. 0=no. 1=event #."
        If namesonly = False Then
            RuleVar(843) = 1
        End If
        RuleGroup(843) = 2
        RuleString(901) = "No ZOC capture of NEUTRAL locations. 0=off. 1=on."
        If namesonly = False Then
            RuleVar(901) = 1
        End If
        RuleGroup(901) = 2
        RuleString(902) = "Disable that engineers can repair locations. 0=normal. 1=disabled."
        If namesonly = False Then
            RuleVar(902) = 1
        End If
        RuleGroup(902) = 2
        ' Group 3 holds the supply rules. Rule 33 is a weight of 0.1, and rule 41 points at
        ' movement type 0 for moving excess HQ supply.
        RuleString(33) = "Supply Weight"
        If namesonly = False Then
            RuleVar(33) = 0.1
        End If
        RuleGroup(33) = 3
        RuleString(41) = "Excess Supply at HQ uses MovementType Nr"
        If namesonly = False Then
            RuleVar(41) = 0
        End If
        RuleGroup(41) = 3
        ' Three falloff bands share their action point distances with the reach in rule 3. With
        ' the defaults, supply drops to 75% from 100 AP, to 50% from 150 AP and to 25% from 200
        ' AP, so a unit 160 AP away falls in the 50% band. The bands must stay in rising order to
        ' read this way.
        RuleString(51) = "only 75% supply at Action Point distance"
        If namesonly = False Then
            RuleVar(51) = 100
        End If
        RuleGroup(51) = 3
        RuleString(52) = "only 50% supply at Action Point distance"
        If namesonly = False Then
            RuleVar(52) = 150
        End If
        RuleGroup(52) = 3
        RuleString(53) = "only 25% supply at Action Point distance"
        If namesonly = False Then
            RuleVar(53) = 200
        End If
        RuleGroup(53) = 3
        ' Rule 77 converts supply into production for upgrade pricing. At the default of 3, an
        ' upgrade needing 20 supply points is priced at 60 production points.
        RuleString(77) = "1 Supply Point Costs X Production Points (for calculation of upgrade cost)"
        If namesonly = False Then
            RuleVar(77) = 3
        End If
        RuleGroup(77) = 3
        RuleString(82) = "ActionPoint penalty for  from sea to land without port"
        If namesonly = False Then
            RuleVar(82) = 100
        End If
        RuleGroup(82) = 3
        ' Rule 303 multiplies anti-supply on sea hexes next to an enemy port by 20. Rule 309 is a
        ' flag that also applies transfer losses to land transfers, and it is off by default.
        RuleString(303) = "Anti Supply Point Multiplier if on sea hex next to enemy port."
        If namesonly = False Then
            RuleVar(303) = 20
        End If
        RuleGroup(303) = 3
        RuleString(309) = "Enable transfer losses for Anti Supply on land transfers too (0=no, 1=yes)"
        If namesonly = False Then
            RuleVar(309) = 0
        End If
        RuleGroup(309) = 3
        ' Group 4 holds engineering and movement costs. Bridges default to 500 structural points.
        RuleString(7) = "Bridge Structural Pts"
        If namesonly = False Then
            RuleVar(7) = 500
        End If
        RuleGroup(7) = 4
        ' Rule 32 names the road type engineers can build. Per its text, -1 turns off both road
        ' and bridge building, while the default of 0 selects the first road type.
        RuleString(32) = "RoadType your engineers can build. (-1 = no bridge/no road building)"
        If namesonly = False Then
            RuleVar(32) = 0
        End If
        RuleGroup(32) = 4
        RuleString(4) = "Enemy Territory entry extra AP cost"
        If namesonly = False Then
            RuleVar(4) = 10
        End If
        RuleGroup(4) = 4
        RuleString(44) = "Minimum Action Points for navy left if out of supply."
        If namesonly = False Then
            RuleVar(44) = 30
        End If
        RuleGroup(44) = 4
        ' Rule 305 only covers destruction by combat; its text points to rule 505, which
        ' separately disables the engineer blow-bridge action. Rules 308 and 320 are display and
        ' build-prerequisite flags, both off.
        RuleString(305) = "Bridges cannot be destroyed by combat (see 505 for engineers). 0=no , 1=yes"
        If namesonly = False Then
            RuleVar(305) = 0
        End If
        RuleGroup(305) = 4
        RuleString(308) = "Dont show broken bridges sprites. 0=no show them , 1=yes hide broken bridge"
        If namesonly = False Then
            RuleVar(308) = 0
        End If
        RuleGroup(308) = 4
        RuleString(320) = "Only allow bridge building if road is already on both sides. 0=no , 1=yes"
        If namesonly = False Then
            RuleVar(320) = 0
        End If
        RuleGroup(320) = 4
        RuleString(321) = "Lose EP on movement. 0=no , 1=yes"
        If namesonly = False Then
            RuleVar(321) = 0
        End If
        RuleGroup(321) = 4
        ' Rules 814 and 819 are both 0/1 flags that default to 0. When 819 is on, newly built
        ' locations begin at 0 structural points instead of full.
        RuleString(814) = "Allow Free Movement (0=no/1=yes)"
        If namesonly = False Then
            RuleVar(814) = 0
        End If
        RuleGroup(814) = 4
        RuleString(819) = "Build locations by player or AI start with 0 structural points.0=no. 1=yes"
        If namesonly = False Then
            RuleVar(819) = 0
        End If
        RuleGroup(819) = 4
        ' Rule 822 names the regime variable charged for road and bridge building (-1 for none,
        ' per the text). Rule 823 gives the road quantity and rule 825 the bridge quantity. All
        ' three default to 0.
        RuleString(822) = "Road/Bridge building regimevar type Cost.-1=none "
        If namesonly = False Then
            RuleVar(822) = 0
        End If
        RuleGroup(822) = 4
        RuleString(823) = "Road Cost. Regimevar Qty. 0=none"
        If namesonly = False Then
            RuleVar(823) = 0
        End If
        RuleGroup(823) = 4
        RuleString(825) = "Bridge resource cost"
        If namesonly = False Then
            RuleVar(825) = 0
        End If
        RuleGroup(825) = 4
        ' Group 5 holds readiness multipliers for reassignment: same HQ 0.75, new HQ 0.5,
        ' strategic transfer 0.5 and outside HQ 0.25. The more disruptive the move, the lower the
        ' value.
        RuleString(48) = "Readiness modifier for assigning new HQ"
        If namesonly = False Then
            RuleVar(48) = 0.5
        End If
        RuleGroup(48) = 5
        RuleString(49) = "Readiness modifier for transfer to same HQ unit"
        If namesonly = False Then
            RuleVar(49) = 0.75
        End If
        RuleGroup(49) = 5
        RuleString(50) = "Readiness modifier for transfer outside HQ"
        If namesonly = False Then
            RuleVar(50) = 0.25
        End If
        RuleGroup(50) = 5
        ' Rule 60 is a readiness floor of 10. Rule 61 drops readiness to 40% before supply is
        ' applied, and rule 59 caps the recovery gained after that drop at 30 above the earlier
        ' level.
        RuleString(59) = "Max Readiness increase compared to before autodrop"
        If namesonly = False Then
            RuleVar(59) = 30
        End If
        RuleGroup(59) = 5
        RuleString(60) = "Minimum readiness allowed"
        If namesonly = False Then
            RuleVar(60) = 10
        End If
        RuleGroup(60) = 5
        RuleString(61) = "Autodrop Readiness  in % , before supply"
        If namesonly = False Then
            RuleVar(61) = 40
        End If
        RuleGroup(61) = 5
        RuleString(131) = "Readiness modifier for strategic transfer"
        If namesonly = False Then
            RuleVar(131) = 0.5
        End If
        RuleGroup(131) = 5
        ' Group 6 covers experience, morale and engineer carry-over. Rule 36 is the fraction of
        ' officer XP lost, 0.25 by default.
        RuleString(36) = "Officer Xp loss with transfers/ getting new troops"
        If namesonly = False Then
            RuleVar(36) = 0.25
        End If
        RuleGroup(36) = 6
        RuleString(42) = "Max turns Engineer Points can be saved up"
        If namesonly = False Then
            RuleVar(42) = 5
        End If
        RuleGroup(42) = 6
        ' Free XP is handed out until a unit reaches 40 XP, at no more than 10 per turn. Rule 81
        ' caps XP overall at 100.
        RuleString(63) = "Free XP up to xp point limit"
        If namesonly = False Then
            RuleVar(63) = 40
        End If
        RuleGroup(63) = 6
        RuleString(64) = "Max Free XP a turn"
        If namesonly = False Then
            RuleVar(64) = 10
        End If
        RuleGroup(64) = 6
        RuleString(65) = "Max normal Morale recovery per turn of basemorale value"
        If namesonly = False Then
            RuleVar(65) = 0.25
        End If
        RuleGroup(65) = 6
        RuleString(75) = "XP modifier for staff of combat individual xp at 100% staff level"
        If namesonly = False Then
            RuleVar(75) = 1
        End If
        RuleGroup(75) = 6
        ' Rule 80 is an exponent base, written as "(0.xmod)^X" in its text. The default of 1.5
        ' controls how quickly XP growth tapers.
        RuleString(80) = "Xp growth modifier. is used as (0.xmod)^X"
        If namesonly = False Then
            RuleVar(80) = 1.5
        End If
        RuleGroup(80) = 6
        RuleString(81) = "Max XP allowed "
        If namesonly = False Then
            RuleVar(81) = 100
        End If
        RuleGroup(81) = 6
        ' Group 7 holds production point prices: 1 for a formation and 3 for an HQ.
        RuleString(46) = "PP Cost for formation"
        If namesonly = False Then
            RuleVar(46) = 1
        End If
        RuleGroup(46) = 7
        RuleString(47) = "PP Cost for HQ"
        If namesonly = False Then
            RuleVar(47) = 3
        End If
        RuleGroup(47) = 7
        ' Rule 314 is parked in group 0 with value 0. Rule 818 defaults to 0, which per its text
        ' makes declaring war free, and it is filed under group 15.
        RuleString(314) = "DISABLEd"
        If namesonly = False Then
            RuleVar(314) = 0
        End If
        RuleGroup(314) = 0
        RuleString(818) = "Declare War costs(0=no pp, >0 = X pp)"
        If namesonly = False Then
            RuleVar(818) = 0
        End If
        RuleGroup(818) = 15
        ' Group 8 holds HQ influence. Power stays at 100% out to 2 hexes, then loses 20% for each
        ' hex beyond that. Per the texts, an HQ 4 hexes away is two steps out and gives 60%.
        RuleString(73) = "Distance (in hex) at which hq pow mod stays 100%"
        If namesonly = False Then
            RuleVar(73) = 2
        End If
        RuleGroup(73) = 8
        RuleString(74) = "-X% for hq pow for every distance step beyond 100% distance "
        If namesonly = False Then
            RuleVar(74) = 20
        End If
        RuleGroup(74) = 8
        ' Rules 140 and 141 are fractional bonuses from staff and HQ power: +0.5 to combat and
        ' +0.25 to morale at a 100% staff level.
        RuleString(140) = "Basic staff 100%level and hqpow combat modifier in + 0.x "
        If namesonly = False Then
            RuleVar(140) = 0.5
        End If
        RuleGroup(140) = 8
        RuleString(141) = "Basic staff at 100%level and hqpow morale modifier in 0.x "
        If namesonly = False Then
            RuleVar(141) = 0.25
        End If
        RuleGroup(141) = 8
        ' Rule 304 limits how many HQs a command chain may hold. The default is 3, and 0 removes
        ' the limit.
        RuleString(304) = "Max number of HQs in a chain of command. 0=no limit. >0=specified limit."
        If namesonly = False Then
            RuleVar(304) = 3
        End If
        RuleGroup(304) = 8
        ' Group 9, the largest block, holds the combat rules. Rule 5 halves the river penalty when
        ' attacking across a bridge, and rules 30–31 give the hex stack minimum and the frontage
        ' cap per hexside.
        RuleString(5) = "Bridge attack river penalty modifier"
        If namesonly = False Then
            RuleVar(5) = 0.5
        End If
        RuleGroup(5) = 9
        RuleString(30) = "Hex minimum StackMax"
        If namesonly = False Then
            RuleVar(30) = 100
        End If
        RuleGroup(30) = 9
        RuleString(31) = "AttackMax Per Hexside in FrontagePts"
        If namesonly = False Then
            RuleVar(31) = 50
        End If
        RuleGroup(31) = 9
        RuleString(35) = "PowerPts Destroyed gives 1 officer XP"
        If namesonly = False Then
            RuleVar(35) = 5
        End If
        RuleGroup(35) = 9
        ' Rules 37 and 301 refer to each other. Per the texts, surrender can happen only when
        ' morale is at or below 10 (rule 37) and readiness is below 25 (rule 301); 0 in rule 301
        ' means surrender never happens.
        RuleString(37) = "Equal to this morale = capitulation chance rnd()>rdn/301 IF also Rdn < rulevar(301)"
        If namesonly = False Then
            RuleVar(37) = 10
        End If
        RuleGroup(37) = 9
        RuleString(70) = "Panic chance if more casualties than morale can cope"
        If namesonly = False Then
            RuleVar(70) = 0.25
        End If
        RuleGroup(70) = 9
        RuleString(100) = "Allow Air Move/Bombing/Recon/Paradrop missions into shroud? (1=yes)"
        If namesonly = False Then
            RuleVar(100) = 1
        End If
        RuleGroup(100) = 9
        ' Counterattack multipliers: a land attacker takes 0.5 while a land defender takes 1, and
        ' sea and air use 1 on both sides. With the defaults, only land attackers get a reduced
        ' counterattack.
        RuleString(101) = "Counter Attack modifier for attacker on land"
        If namesonly = False Then
            RuleVar(101) = 0.5
        End If
        RuleGroup(101) = 9
        RuleString(102) = "Counter Attack modifier for defender on land"
        If namesonly = False Then
            RuleVar(102) = 1
        End If
        RuleGroup(102) = 9
        RuleString(103) = "Counter Attack modifier for attacker on sea/air"
        If namesonly = False Then
            RuleVar(103) = 1
        End If
        RuleGroup(103) = 9
        RuleString(104) = "Counter Attack modifier for defender on sea/air"
        If namesonly = False Then
            RuleVar(104) = 1
        End If
        RuleGroup(104) = 9
        RuleString(105) = "Flak assistance outside own hex modifier"
        If namesonly = False Then
            RuleVar(105) = 0.5
        End If
        RuleGroup(105) = 9
        RuleString(106) = "Attacker max readiness penalty if attacking"
        If namesonly = False Then
            RuleVar(106) = 1
        End If
        RuleGroup(106) = 9
        RuleString(107) = "Defender max readiness penalty if attacking"
        If namesonly = False Then
            RuleVar(107) = 0.5
        End If
        RuleGroup(107) = 9
        ' Defender multipliers by situation: land surprise 2, paradrop 3, amphibious assault 3,
        ' plus a rebel advantage of 2.
        RuleString(108) = "Landsurprise defender modifier"
        If namesonly = False Then
            RuleVar(108) = 2
        End If
        RuleGroup(108) = 9
        RuleString(109) = "Paradrop defender modifier"
        If namesonly = False Then
            RuleVar(109) = 3
        End If
        RuleGroup(109) = 9
        RuleString(110) = "Amphibious asault defender modifier"
        If namesonly = False Then
            RuleVar(110) = 3
        End If
        RuleGroup(110) = 9
        RuleString(111) = "Rebel Advantage modifier"
        If namesonly = False Then
            RuleVar(111) = 2
        End If
        RuleGroup(111) = 9
        ' Fire at units that are falling back: an orderly retreating attacker takes 0.25, a
        ' retreating defender 1, a panicking attacker 1 and a panicking defender 2.
        RuleString(112) = "Modifier if shooting at orderly retreating attacker"
        If namesonly = False Then
            RuleVar(112) = 0.25
        End If
        RuleGroup(112) = 9
        RuleString(113) = "Modifier if shooting at orderly retreating defender"
        If namesonly = False Then
            RuleVar(113) = 1
        End If
        RuleGroup(113) = 9
        RuleString(114) = "Modifier if shooting at panicking attacker"
        If namesonly = False Then
            RuleVar(114) = 1
        End If
        RuleGroup(114) = 9
        RuleString(115) = "Modifier if shooting at panicking defender"
        If namesonly = False Then
            RuleVar(115) = 2
        End If
        RuleGroup(115) = 9
        RuleString(116) = "Max readiness penalty on hitpoints for defending individual"
        If namesonly = False Then
            RuleVar(116) = 0.25
        End If
        RuleGroup(116) = 9
        ' Rules 117 and 118 bound the XP modifier from power point difference. It runs from a low
        ' of 0.1 to a high of 3, and the minimum must stay below the maximum.
        RuleString(117) = "Minimal xp modifier due to powerpoint difference"
        If namesonly = False Then
            RuleVar(117) = 0.1
        End If
        RuleGroup(117) = 9
        RuleString(118) = "Maximal xp modifier due to powerpoint difference"
        If namesonly = False Then
            RuleVar(118) = 3
        End If
        RuleGroup(118) = 9
        ' Battle outcomes. A kill gives 30 XP and a retreat 10, while being pinned gives none.
        ' Retreat costs 50% readiness, 25% morale and 100% entrenchment; being pinned costs 50%,
        ' 10% and 50%.
        RuleString(119) = "Score Kill gives XP pts"
        If namesonly = False Then
            RuleVar(119) = 30
        End If
        RuleGroup(119) = 9
        RuleString(120) = "Score Retreat gives XP pts"
        If namesonly = False Then
            RuleVar(120) = 10
        End If
        RuleGroup(120) = 9
        RuleString(121) = "Score Pinned gives XP pts"
        If namesonly = False Then
            RuleVar(121) = 0
        End If
        RuleGroup(121) = 9
        RuleString(122) = "Score Retreat Readiness loss %"
        If namesonly = False Then
            RuleVar(122) = 50
        End If
        RuleGroup(122) = 9
        RuleString(123) = "Score Pinned Readiness loss %"
        If namesonly = False Then
            RuleVar(123) = 50
        End If
        RuleGroup(123) = 9
        RuleString(124) = "Score Retreat Morale loss %"
        If namesonly = False Then
            RuleVar(124) = 25
        End If
        RuleGroup(124) = 9
        RuleString(125) = "Score Pinned Morale loss %"
        If namesonly = False Then
            RuleVar(125) = 10
        End If
        RuleGroup(125) = 9
        RuleString(126) = "Score Retreat Entrench loss %"
        If namesonly = False Then
            RuleVar(126) = 100
        End If
        RuleGroup(126) = 9
        RuleString(127) = "Score Pinned Entrench loss %"
        If namesonly = False Then
            RuleVar(127) = 50
        End If
        RuleGroup(127) = 9
        RuleString(128) = "If Air and not a bombing mission anti-struc pts damage done modifier"
        If namesonly = False Then
            RuleVar(128) = 0.25
        End If
        RuleGroup(128) = 9
        RuleString(129) = "Morale % penalty if individual panics"
        If namesonly = False Then
            RuleVar(129) = 50
        End If
        RuleGroup(129) = 9
        RuleString(130) = "Max Supply Consume modifier"
        If namesonly = False Then
            RuleVar(130) = 0.75
        End If
        RuleGroup(130) = 9
        ' The eight concentric attack steps store their labelled percentage as a fraction, so each
        ' label equals its value times 100: 0.1 for 10%, 0.25 for 25%, up to 2.5 for 250%. A new
        ' step should follow the same scale.
        RuleString(132) = "Concentric Attack Default 10% bonus"
        If namesonly = False Then
            RuleVar(132) = 0.1
        End If
        RuleGroup(132) = 9
        RuleString(133) = "Concentric Attack Default 25% bonus"
        If namesonly = False Then
            RuleVar(133) = 0.25
        End If
        RuleGroup(133) = 9
        RuleString(134) = "Concentric Attack Default 50% bonus"
        If namesonly = False Then
            RuleVar(134) = 0.5
        End If
        RuleGroup(134) = 9
        RuleString(135) = "Concentric Attack Default 75% bonus"
        If namesonly = False Then
            RuleVar(135) = 0.75
        End If
        RuleGroup(135) = 9
        RuleString(136) = "Concentric Attack Default 100% bonus"
        If namesonly = False Then
            RuleVar(136) = 1
        End If
        RuleGroup(136) = 9
        RuleString(137) = "Concentric Attack Default 150% bonus"
        If namesonly = False Then
            RuleVar(137) = 1.5
        End If
        RuleGroup(137) = 9
        RuleString(138) = "Concentric Attack Default 200% bonus"
        If namesonly = False Then
            RuleVar(138) = 2
        End If
        RuleGroup(138) = 9
        RuleString(139) = "Concentric Attack Default 250% bonus"
        If namesonly = False Then
            RuleVar(139) = 2.5
        End If
        RuleGroup(139) = 9
        RuleString(142) = "Allow artillery to fireback if artillery attack."
        If namesonly = False Then
            RuleVar(142) = 0
        End If
        RuleGroup(142) = 9
        ' Rule 147 scales intercept range by 0.5. For a normal range of 10 hexes, interception
        ' then reaches 5.
        RuleString(147) = "Intercept range as 0.x of normal range"
        If namesonly = False Then
            RuleVar(147) = 0.5
        End If
        RuleGroup(147) = 9
        ' The index comes from ItemGroup1 rather than a literal. If it matches another index
        ' written in this method, whichever line runs later decides the value. The default divisor
        ' is 3.
        RuleString(ItemGroup1) = "Max division of attackval due to maxattacked"
        If namesonly = False Then
            RuleVar(ItemGroup1) = 3
        End If
        RuleGroup(ItemGroup1) = 9
        RuleString(301) = "If retreat with rdn <x chance for surrender (0=never)"
        If namesonly = False Then
            RuleVar(301) = 25
        End If
        RuleGroup(301) = 9
        RuleString(316) = "Non Artillery Land Attacks 1st round modifier. <1 is a penalty. 1=normal"
        If namesonly = False Then
            RuleVar(316) = 25
        End If
        RuleGroup(316) = 9
        RuleString(317) = "Non Artillery Land Attacks 2nd round modifier. <1 is a penalty. 1=normal"
        If namesonly = False Then
            RuleVar(317) = 25
        End If
        RuleGroup(317) = 9
        RuleString(318) = "Do airstrike on empty hex? 1=yes 0=no"
        If namesonly = False Then
            RuleVar(318) = 0
        End If
        RuleGroup(318) = 9
        ' Rule 325 is 0, so combat rounds add no AP cost. Per its text, a non-zero value applies
        ' per round fought with 100 stack points and is capped at ten times the value.
        RuleString(325) = "Extra AP cost per combat round (fought with 100 stack points). Max 10 times this value."
        If namesonly = False Then
            RuleVar(325) = 0
        End If
        RuleGroup(325) = 9
        RuleString(341) = "Airstrike always fights up all its action points like bombing attack (0=no 1=yes) "
        If namesonly = False Then
            RuleVar(341) = 0
        End If
        RuleGroup(341) = 9
        RuleString(807) = "No counterattacks. 1=disable counter attacks. 0=keep counterattacks "
        If namesonly = False Then
            RuleVar(807) = 0
        End If
        RuleGroup(807) = 9
        ' Frontage caps for air-to-ground and artillery attacks on a hex both default to 100, and
        ' 0 switches either cap off.
        RuleString(833) = "AttackMax in FrontagePts for Air to Ground battle in hex. 0=not active"
        If namesonly = False Then
            RuleVar(833) = 100
        End If
        RuleGroup(833) = 9
        RuleString(834) = "AttackMax in FrontagePts for Artillery attack on hex. 0=not active"
        If namesonly = False Then
            RuleVar(834) = 100
        End If
        RuleGroup(834) = 9
        ' Rules 835–836 go together. 835 is the starting attack power cut for a surprised airfield
        ' and 836 how much that cut shrinks each round. Both default to 0, so the rule is
        ' inactive.
        RuleString(835) = "Airfield suprise start reduce attackpower % in combat. 0=none/rule not active"
        If namesonly = False Then
            RuleVar(835) = 0
        End If
        RuleGroup(835) = 9
        RuleString(836) = "Airfield suprise reducement diminishment every round."
        If namesonly = False Then
            RuleVar(836) = 0
        End If
        RuleGroup(836) = 9
        ' Rules 837–838 give the percentage chance that an interception fails, at the edge of the
        ' radius and at distance 0. Both at 0 disables the rule, per the texts.
        RuleString(837) = "Intercept Chance Rule. Percentage chance of fail to intercept at edge of radius. 0=dont use rule"
        If namesonly = False Then
            RuleVar(837) = 0
        End If
        RuleGroup(837) = 9
        RuleString(838) = "Intercept Chance Rule. Percentage chance of fail to intercept at theoretical 0 distance. 0=dont use rule"
        If namesonly = False Then
            RuleVar(838) = 0
        End If
        RuleGroup(838) = 9
        RuleString(841) = "Put combat kills/loss statistics in the round they happened (as opposed to round they get reported in). 1=yes."
        If namesonly = False Then
            RuleVar(841) = 0
        End If
        RuleGroup(841) = 9
        ' Rules 326, 328 and 342 join rule 818 in group 15 and start as 0. Their RuleVersion is
        ' also set to 0 here. The opening sweep never touches RuleVersion, so only the rules named
        ' with it get that reset.
        RuleString(326) = "Navy movement can get ambushed. 0=no 25 ap losee. 1=yes battle."
        If namesonly = False Then
            RuleVar(326) = 0
        End If
        RuleGroup(326) = 15
        RuleVersion(326) = 0
        RuleString(328) = "Allies share recon. 0=no 1=yes."
        If namesonly = False Then
            RuleVar(328) = 0
        End If
        RuleGroup(328) = 15
        RuleVersion(328) = 0
        RuleString(342) = "Allies support ally vs other ally. 0=no 1=yes."
        If namesonly = False Then
            RuleVar(342) = 0
        End If
        RuleGroup(342) = 15
        RuleVersion(342) = 0
        ' Group 14 holds display options, and each of these is a 0/1 switch defaulting to 0. Watch
        ' the sense: some read 1 as hide (327, 329, 334, 352), 330 reads 1 as show, and 353 reads
        ' 1 as disabling shroud setting.
        RuleString(327) = "Dont show counters under producing locations. 1=dont show. 0=show"
        If namesonly = False Then
            RuleVar(327) = 0
        End If
        RuleGroup(327) = 14
        RuleVersion(327) = 0
        RuleString(329) = "Dont show map looping even if it is looped 1=dont show. 0=show"
        If namesonly = False Then
            RuleVar(329) = 0
        End If
        RuleGroup(329) = 14
        RuleVersion(329) = 0
        RuleString(330) = "Show map border. 0=dont show. 1=show"
        If namesonly = False Then
            RuleVar(330) = 0
        End If
        RuleGroup(330) = 14
        RuleVersion(330) = 0
        RuleString(334) = "Dont show readyness + supplystatus on counter. 0=do show. 1=hide"
        If namesonly = False Then
            RuleVar(334) = 0
        End If
        RuleGroup(334) = 14
        RuleVersion(334) = 0
        RuleString(352) = "Dont show labels in zoomed in mode. 0=do show. 1=hide"
        If namesonly = False Then
            RuleVar(352) = 0
        End If
        RuleGroup(352) = 14
        RuleVersion(352) = 0
        RuleString(353) = "Allow setting of Shrowd. 0=yes allow. 1=disable"
        If namesonly = False Then
            RuleVar(353) = 0
        End If
        RuleGroup(353) = 14
        RuleVersion(353) = 0
        RuleString(860) = "Show locations HQ on map with color code. 1=yes, 0=no."
        If namesonly = False Then
            RuleVar(860) = 0
        End If
        RuleGroup(860) = 14
        RuleVersion(860) = 0
        ' Group 10 holds the AI tuning values. Rule 152 is a large starting weight of 2000, and
        ' rule 151 doubles fuzzy VP weight at land front attack stands.
        RuleString(151) = "AI: FuzzyVP Weigth * X in LANDFRONT attack stand."
        If namesonly = False Then
            RuleVar(151) = 2
        End If
        RuleGroup(151) = 10
        RuleString(152) = "AI: Matrix start Weight"
        If namesonly = False Then
            RuleVar(152) = 2000
        End If
        RuleGroup(152) = 10
        ' The AI mobilises 20% of defenders and 50% of attackers. Rules 164–165 always mobilise
        ' armour but not artillery.
        RuleString(153) = "AI: Mobilize % defenders"
        If namesonly = False Then
            RuleVar(153) = 20
        End If
        RuleGroup(153) = 10
        RuleString(154) = "AI: Mobilize % attackers"
        If namesonly = False Then
            RuleVar(154) = 50
        End If
        RuleGroup(154) = 10
        RuleString(164) = "AI: Always mobilize armour (1=yes)"
        If namesonly = False Then
            RuleVar(164) = 1
        End If
        RuleGroup(164) = 10
        RuleString(165) = "AI: Always mobilize artillery (1=yes)"
        If namesonly = False Then
            RuleVar(165) = 0
        End If
        RuleGroup(165) = 10
        ' Rules 155–158 are percentages. Front occupation and the three unit ratios all default to
        ' 75.
        RuleString(155) = "AI: Frontoccupation %"
        If namesonly = False Then
            RuleVar(155) = 75
        End If
        RuleGroup(155) = 10
        RuleString(156) = "AI: Infantry(x%): Support ratio"
        If namesonly = False Then
            RuleVar(156) = 75
        End If
        RuleGroup(156) = 10
        RuleString(157) = "AI: Armours(x%) :Infantry ratio"
        If namesonly = False Then
            RuleVar(157) = 75
        End If
        RuleGroup(157) = 10
        RuleString(158) = "AI: Arty's(x%): Infantry ratio"
        If namesonly = False Then
            RuleVar(158) = 75
        End If
        RuleGroup(158) = 10
        ' Each of the two land plan triples sums to 100: defence 0 + 80 + 20 and attack 50 + 30 +
        ' 20. Keeping that total when changing one share keeps each plan a full split.
        RuleString(161) = "AI: Land Def Plan: Armour Goal%"
        If namesonly = False Then
            RuleVar(161) = 0
        End If
        RuleGroup(161) = 10
        RuleString(162) = "AI: Land Def Plan: Infantry Goal%"
        If namesonly = False Then
            RuleVar(162) = 80
        End If
        RuleGroup(162) = 10
        RuleString(163) = "AI: Land Def Plan: Artillery Goal%"
        If namesonly = False Then
            RuleVar(163) = 20
        End If
        RuleGroup(163) = 10
        RuleString(171) = "AI: Land Att Plan: Armour Goal%"
        If namesonly = False Then
            RuleVar(171) = 50
        End If
        RuleGroup(171) = 10
        RuleString(172) = "AI: Land Att Plan: Infantry Goal%"
        If namesonly = False Then
            RuleVar(172) = 30
        End If
        RuleGroup(172) = 10
        RuleString(173) = "AI: Land Att Plan: Artillery Goal%"
        If namesonly = False Then
            RuleVar(173) = 20
        End If
        RuleGroup(173) = 10
        ' Rules 181–184 are floors and caps. There is a 10 political point floor and unit sizes of
        ' 10–100 stack points; rule 247 later asks for an optimal 20.
        RuleString(181) = "AI: Pol.Pts minimum"
        If namesonly = False Then
            RuleVar(181) = 10
        End If
        RuleGroup(181) = 10
        RuleString(182) = "AI: Minimum stackpts in Unit"
        If namesonly = False Then
            RuleVar(182) = 10
        End If
        RuleGroup(182) = 10
        RuleString(183) = "AI: Enemy Unit Gets full danger score /seen for full"
        If namesonly = False Then
            RuleVar(183) = 10
        End If
        RuleGroup(183) = 10
        RuleString(184) = "AI: Max stack points per unit"
        If namesonly = False Then
            RuleVar(184) = 100
        End If
        RuleGroup(184) = 10
        ' Rule 191 keeps AI units within 6 hexes of their HQ. Rule 201 counts each 1000 production
        ' points as one AI victory point.
        RuleString(191) = "AI: Max Distance From HQ"
        If namesonly = False Then
            RuleVar(191) = 6
        End If
        RuleGroup(191) = 10
        RuleString(201) = "AI: Each X prodpts is 1 AIVP"
        If namesonly = False Then
            RuleVar(201) = 1000
        End If
        RuleGroup(201) = 10
        ' Entries whose text starts with "!!!" (211, 221, 226, 227, 245) are the main AI switches
        ' or shares, as their texts show. All are 1 except 226.
        RuleString(211) = "!!! AI: Do engineer brige/road plans? 0=no, 1=yes"
        If namesonly = False Then
            RuleVar(211) = 1
        End If
        RuleGroup(211) = 10
        RuleString(212) = "AI: Engineer Calcs Virtual Bridge Calculations AP"
        If namesonly = False Then
            RuleVar(212) = 5
        End If
        RuleGroup(212) = 10
        RuleString(213) = "AI: Engineer Calcs Virtual Road Multiplicator"
        If namesonly = False Then
            RuleVar(213) = 1.5
        End If
        RuleGroup(213) = 10
        RuleString(214) = "AI: Try to mobilize engineers? (1=yes)"
        If namesonly = False Then
            RuleVar(214) = 1
        End If
        RuleGroup(214) = 10
        RuleString(215) = "AI: Max amount of EP in engineer unit.. then mobilize"
        If namesonly = False Then
            RuleVar(215) = 40
        End If
        RuleGroup(215) = 10
        ' Engineers move only when the improvement is at least 50 AP at the land front or 25 AP in
        ' back areas. Rule 215 mobilises an engineer unit once it holds 40 EP.
        RuleString(216) = "AI: Minimum AP improvement before engineers at LANDFRONT"
        If namesonly = False Then
            RuleVar(216) = 50
        End If
        RuleGroup(216) = 10
        RuleString(217) = "AI: Minimum AP improvement before engineers at BACKPLAN"
        If namesonly = False Then
            RuleVar(217) = 25
        End If
        RuleGroup(217) = 10
        RuleString(221) = "!!! AI: Do Air? 0=no, 1=yes"
        If namesonly = False Then
            RuleVar(221) = 1
        End If
        RuleGroup(221) = 10
        RuleString(222) = "AI: Backbench multiplier for what to produce algorithm"
        If namesonly = False Then
            RuleVar(222) = 5
        End If
        RuleGroup(222) = 10
        RuleString(223) = "AI: Hex Radius for air ops in theory calcs"
        If namesonly = False Then
            RuleVar(223) = 10
        End If
        RuleGroup(223) = 10
        RuleString(224) = "AI: Air to land ratio in powerpoints"
        If namesonly = False Then
            RuleVar(224) = 0.2
        End If
        RuleGroup(224) = 10
        RuleString(225) = "AI: Focus on destroying units level 0=normal ,1=focus or 2"
        If namesonly = False Then
            RuleVar(225) = 0
        End If
        RuleGroup(225) = 10
        ' Rule 226 is a fraction from 0 (no research) to 1 (everything). The default of 0.05 puts
        ' 5% into research.
        RuleString(226) = "!!! AI: Research investment 0=nothing.. 1=everything"
        If namesonly = False Then
            RuleVar(226) = 0.05
        End If
        RuleGroup(226) = 10
        RuleString(227) = "!!! AI: Do Naval AI.. 1=yes.. 0=no "
        If namesonly = False Then
            RuleVar(227) = 1
        End If
        RuleGroup(227) = 10
        ' Naval goals come in triples of raiders, naval war and cargo, and each default triple
        ' sums to 100. Raid is 60/20/20, sea supply 20/40/40, amphibious 0/50/50 and home 50/50/0.
        RuleString(230) = "AI: Raidgoal... Raiders %"
        If namesonly = False Then
            RuleVar(230) = 60
        End If
        RuleGroup(230) = 10
        RuleString(231) = "AI: Raidgoal... NavWar %"
        If namesonly = False Then
            RuleVar(231) = 20
        End If
        RuleGroup(231) = 10
        RuleString(232) = "AI: Raidgoal... Cargo %"
        If namesonly = False Then
            RuleVar(232) = 20
        End If
        RuleGroup(232) = 10
        RuleString(233) = "AI: SeaSupgoal... Raiders %"
        If namesonly = False Then
            RuleVar(233) = 20
        End If
        RuleGroup(233) = 10
        RuleString(234) = "AI: SeaSupgoal... NavWar %"
        If namesonly = False Then
            RuleVar(234) = 40
        End If
        RuleGroup(234) = 10
        RuleString(235) = "AI: SeaSupgoal... Cargo %"
        If namesonly = False Then
            RuleVar(235) = 40
        End If
        RuleGroup(235) = 10
        RuleString(236) = "AI: Amphgoal... Raiders %"
        If namesonly = False Then
            RuleVar(236) = 0
        End If
        RuleGroup(236) = 10
        RuleString(237) = "AI: Amphgoal... NavWar %"
        If namesonly = False Then
            RuleVar(237) = 50
        End If
        RuleGroup(237) = 10
        RuleString(238) = "AI: Amphgoal... Cargo %"
        If namesonly = False Then
            RuleVar(238) = 50
        End If
        RuleGroup(238) = 10
        ' Rule 239 sets the ideal fleet size for an operation at distance 10. Its default is 5
        ' units.
        RuleString(239) = "AI: Ideal naval units in a operation if distance = 10"
        If namesonly = False Then
            RuleVar(239) = 5
        End If
        RuleGroup(239) = 10
        RuleString(240) = "AI: NavHome... Raiders %"
        If namesonly = False Then
            RuleVar(240) = 50
        End If
        RuleGroup(240) = 10
        RuleString(241) = "AI: NavHome... NavWar %"
        If namesonly = False Then
            RuleVar(241) = 50
        End If
        RuleGroup(241) = 10
        RuleString(242) = "AI: NavHome... Cargo %"
        If namesonly = False Then
            RuleVar(242) = 0
        End If
        RuleGroup(242) = 10
        ' Rule 243 sits in group 0 with a value of 100, even though it falls inside the AI range.
        ' It is not listed with group 10.
        RuleString(243) = "Obsolete Rulevar"
        If namesonly = False Then
            RuleVar(243) = 100
        End If
        RuleGroup(243) = 0
        RuleString(244) = "AI: Behind Lines Continent Reserve %"
        If namesonly = False Then
            RuleVar(244) = 25
        End If
        RuleGroup(244) = 10
        RuleString(245) = "!!! AI: Blow Bridges without having engineers there (1=yes 0=no)"
        If namesonly = False Then
            RuleVar(245) = 1
        End If
        RuleGroup(245) = 10
        ' Rule 246 scales neutral forces by 0.2 in the AI's view. Rule 244 holds 25% back as a
        ' continent reserve behind the lines.
        RuleString(246) = "AI: Neutral forces are modified by"
        If namesonly = False Then
            RuleVar(246) = 0.2
        End If
        RuleGroup(246) = 10
        RuleString(247) = "AI: Minimum Stack Points in Unit Optimally"
        If namesonly = False Then
            RuleVar(247) = 20
        End If
        RuleGroup(247) = 10
        ' Rules 248–257 are switches and multipliers, so check each text for its sense. In 253, 0
        ' means the AI transfers for free. In 257, 0 keeps the AI's sea-to-land supply advantage.
        ' Rule 256 defends production towns of at least 10000 points.
        RuleString(248) = "AI: Random AI Personality on.. 1=yes.. 0=no"
        If namesonly = False Then
            RuleVar(248) = 1
        End If
        RuleGroup(248) = 10
        RuleString(249) = "AI: Block the AI of creating new units.. 0=no.. 1=yes"
        If namesonly = False Then
            RuleVar(249) = 0
        End If
        RuleGroup(249) = 10
        RuleString(250) = "AI: Give AI free autorepair of 33% per turn. 0=no, 1=yes"
        If namesonly = False Then
            RuleVar(250) = 1
        End If
        RuleGroup(250) = 10
        RuleString(251) = "AI: Garrison Modifier. 1=normal. 0=none. 0.5=half. 2=double."
        If namesonly = False Then
            RuleVar(251) = 1
        End If
        RuleGroup(251) = 10
        RuleString(252) = "AI: Defense in Depth 0=no, >0 area distance from frontline."
        If namesonly = False Then
            RuleVar(252) = 1
        End If
        RuleGroup(252) = 10
        RuleString(253) = "AI: AIs free land transfer. 0=free, 1=normal rules also for AI"
        If namesonly = False Then
            RuleVar(253) = 0
        End If
        RuleGroup(253) = 10
        RuleString(254) = "AI: Set Defense in Depth Strength modifier. 1=normal. 0.5=half 2=double."
        If namesonly = False Then
            RuleVar(254) = 1
        End If
        RuleGroup(254) = 10
        RuleString(255) = "AI: Disable use of staff and tactical HQs for AI. 0=no 1=disable"
        If namesonly = False Then
            RuleVar(255) = 0
        End If
        RuleGroup(255) = 10
        RuleString(256) = "AI: Defend highest ProdPoint towns always. production towns prodpts => X"
        If namesonly = False Then
            RuleVar(256) = 10000
        End If
        RuleGroup(256) = 10
        RuleString(257) = "AI: Disable that AI gets no supply penalty for supply fom sea to land (0=ai cheat, 1=disable) "
        If namesonly = False Then
            RuleVar(257) = 0
        End If
        RuleGroup(257) = 10
        ' The AI drops its air campaign for anti-air when its friendly-to-enemy air ratio falls
        ' below 0.25. It only checks this from round 6 onward.
        RuleString(258) = "AI: Below air ratio friendly / enemy we stop the air campaign and go for AA. "
        If namesonly = False Then
            RuleVar(258) = 0.25
        End If
        RuleGroup(258) = 10
        RuleString(259) = "AI: we only consider stopping the air campaign and switching to flak after round X. "
        If namesonly = False Then
            RuleVar(259) = 6
        End If
        RuleGroup(259) = 10
        ' Rules 260, 261 and 262 carry the same text and differ only by index, so each is a
        ' separate movement type slot. All default to 0 even though their text gives -1 as none.
        RuleString(260) = "AI: Always mobilize SFTypes of this movement type in Infantry units. (-1=none)"
        If namesonly = False Then
            RuleVar(260) = 0
        End If
        RuleGroup(260) = 10
        RuleString(261) = "AI: Always mobilize SFTypes of this movement type in Infantry units. (-1=none)"
        If namesonly = False Then
            RuleVar(261) = 0
        End If
        RuleGroup(261) = 10
        RuleString(262) = "AI: Always mobilize SFTypes of this movement type in Infantry units. (-1=none) "
        If namesonly = False Then
            RuleVar(262) = 0
        End If
        RuleGroup(262) = 10
        RuleString(263) = "AI: Take Sleeping regimes seriously (0=no, 1=yes) "
        If namesonly = False Then
            RuleVar(263) = 0
        End If
        RuleGroup(263) = 10
        RuleString(264) = "AI: Disallow AI to make 'friendlier' with some other AIs. (0=keep as is, 1=disallow) "
        If namesonly = False Then
            RuleVar(264) = 0
        End If
        RuleGroup(264) = 10
        ' Rule 903 is a chance from 1 to 100 for the AI to declare war. The default of 0 means the
        ' AI never declares war, and its RuleVersion is reset as well.
        RuleString(903) = "AI. Allow AI to declare war. 0=no. 1-100 = chance. 1=super peacefull. 100=very warlike"
        If namesonly = False Then
            RuleVar(903) = 0
        End If
        RuleGroup(903) = 10
        RuleVersion(903) = 0
        ' Group 11 configures random map creation. Most entries are type indices (LT for landscape
        ' type, river, road, location and SF type) that default to 0. Water is the one exception,
        ' defaulting to landscape type 1.
        RuleString(401) = "Water LT"
        If namesonly = False Then
            RuleVar(401) = 1
        End If
        RuleGroup(401) = 11
        RuleString(402) = "Land LT"
        If namesonly = False Then
            RuleVar(402) = 0
        End If
        RuleGroup(402) = 11
        RuleString(403) = "Highmountain LT"
        If namesonly = False Then
            RuleVar(403) = 0
        End If
        RuleGroup(403) = 11
        RuleString(404) = "Lowmountain LT"
        If namesonly = False Then
            RuleVar(404) = 0
        End If
        RuleGroup(404) = 11
        RuleString(405) = "Lightforest LT"
        If namesonly = False Then
            RuleVar(405) = 0
        End If
        RuleGroup(405) = 11
        RuleString(406) = "Heavyforest LT"
        If namesonly = False Then
            RuleVar(406) = 0
        End If
        RuleGroup(406) = 11
        RuleString(407) = "Smallriver is river#"
        If namesonly = False Then
            RuleVar(407) = 0
        End If
        RuleGroup(407) = 11
        RuleString(408) = "Bigriver is river#"
        If namesonly = False Then
            RuleVar(408) = 0
        End If
        RuleGroup(408) = 11
        RuleString(409) = "Roadtype"
        If namesonly = False Then
            RuleVar(409) = 0
        End If
        RuleGroup(409) = 11
        RuleString(410) = "Regime capitol LocTyp"
        If namesonly = False Then
            RuleVar(410) = 0
        End If
        RuleGroup(410) = 11
        RuleString(411) = "Start Sftype"
        If namesonly = False Then
            RuleVar(411) = 0
        End If
        RuleGroup(411) = 11
        ' The starting force is 5 of the SF type in rule 411.
        RuleString(412) = "Start Sftype QTY"
        If namesonly = False Then
            RuleVar(412) = 5
        End If
        RuleGroup(412) = 11
        RuleString(413) = "Town1"
        If namesonly = False Then
            RuleVar(413) = 0
        End If
        RuleGroup(413) = 11
        RuleString(414) = "Town2"
        If namesonly = False Then
            RuleVar(414) = 0
        End If
        RuleGroup(414) = 11
        RuleString(415) = "Town3"
        If namesonly = False Then
            RuleVar(415) = 0
        End If
        RuleGroup(415) = 11
        RuleString(416) = "Town4"
        If namesonly = False Then
            RuleVar(416) = 0
        End If
        RuleGroup(416) = 11
        RuleString(417) = "Swamp"
        If namesonly = False Then
            RuleVar(417) = 0
        End If
        RuleGroup(417) = 11
        RuleString(418) = "Can be used for random game (0=no 1=yes)"
        If namesonly = False Then
            RuleVar(418) = 0
        End If
        RuleGroup(418) = 11
        RuleString(419) = "Set Autolabels (0=no 1-5=yes different colors)"
        If namesonly = False Then
            RuleVar(419) = 0
        End If
        RuleGroup(419) = 11
        RuleString(420) = "Use SFType # for garrison units of Old Empire"
        If namesonly = False Then
            RuleVar(420) = 0
        End If
        RuleGroup(420) = 11
        RuleString(421) = "Use QTY for garrison units of Old Empire"
        If namesonly = False Then
            RuleVar(421) = 0
        End If
        RuleGroup(421) = 11
        ' Each regime class has its own run of slots for extra graphic, name list and people. A–C
        ' use 423/424, 428/429 and 433/434, with people in 458–460. D, E, F, G and H each use
        ' three in a row: 467–469, 483–485, 487–489, 491–493 and 495–497. Per rule 423's text, a 0
        ' there randomises graphics for all classes.
        RuleString(423) = "Regime Class A - Extra Graphic Use (!! 0=random for all regimes classes)"
        If namesonly = False Then
            RuleVar(423) = 0
        End If
        RuleGroup(423) = 11
        RuleString(424) = "Regime Class A - Name StringList ID"
        If namesonly = False Then
            RuleVar(424) = 0
        End If
        RuleGroup(424) = 11
        RuleString(428) = "Regime Class B - Extra Graphic Use"
        If namesonly = False Then
            RuleVar(428) = 0
        End If
        RuleGroup(428) = 11
        RuleString(429) = "Regime Class B - Name StringList ID"
        If namesonly = False Then
            RuleVar(429) = 0
        End If
        RuleGroup(429) = 11
        RuleString(433) = "Regime Class C - Extra Graphic Use"
        If namesonly = False Then
            RuleVar(433) = 0
        End If
        RuleGroup(433) = 11
        RuleString(434) = "Regime Class C - Name StringList ID"
        If namesonly = False Then
            RuleVar(434) = 0
        End If
        RuleGroup(434) = 11
        RuleString(440) = "Town 1 - StringList ID"
        If namesonly = False Then
            RuleVar(440) = 0
        End If
        RuleGroup(440) = 11
        RuleString(441) = "Town 2 - StringList ID"
        If namesonly = False Then
            RuleVar(441) = 0
        End If
        RuleGroup(441) = 11
        RuleString(442) = "Town 3 - StringList ID"
        If namesonly = False Then
            RuleVar(442) = 0
        End If
        RuleGroup(442) = 11
        RuleString(443) = "Town 4 - StringList ID"
        If namesonly = False Then
            RuleVar(443) = 0
        End If
        RuleGroup(443) = 11
        RuleString(444) = "Urban LT (0=none)"
        If namesonly = False Then
            RuleVar(444) = 0
        End If
        RuleGroup(444) = 11
        RuleString(445) = "Light Urban LT (0=none)"
        If namesonly = False Then
            RuleVar(445) = 0
        End If
        RuleGroup(445) = 11
        RuleString(446) = "Farmland LT (0=none)"
        If namesonly = False Then
            RuleVar(446) = 0
        End If
        RuleGroup(446) = 11
        RuleString(447) = "Urban LT sprite use"
        If namesonly = False Then
            RuleVar(447) = 0
        End If
        RuleGroup(447) = 11
        RuleString(448) = "Always surround hvy forest with light forest (1=yeS)"
        If namesonly = False Then
            RuleVar(448) = 0
        End If
        RuleGroup(448) = 11
        RuleString(449) = "Always surround hvy mountain with light mountain (1=yeS)"
        If namesonly = False Then
            RuleVar(449) = 0
        End If
        RuleGroup(449) = 11
        RuleString(450) = "Alternate river algorithm (1=yes)"
        If namesonly = False Then
            RuleVar(450) = 0
        End If
        RuleGroup(450) = 11
        RuleString(451) = "Dont assure port towns (1=dont assure)"
        If namesonly = False Then
            RuleVar(451) = 0
        End If
        RuleGroup(451) = 11
        RuleString(452) = "Put extragraphics on some map hexes. Use simplelist ID # (0=none) "
        If namesonly = False Then
            RuleVar(452) = 0
        End If
        RuleGroup(452) = 11
        ' Rules 453–456 share one text but are four separate extra unit slots in index order. Each
        ' holds a predef number, with 0 meaning none.
        RuleString(453) = "Extra unit 1 predef # (0=none) "
        If namesonly = False Then
            RuleVar(453) = 0
        End If
        RuleGroup(453) = 11
        RuleString(454) = "Extra unit 1 predef # (0=none) "
        If namesonly = False Then
            RuleVar(454) = 0
        End If
        RuleGroup(454) = 11
        RuleString(455) = "Extra unit 1 predef # (0=none) "
        If namesonly = False Then
            RuleVar(455) = 0
        End If
        RuleGroup(455) = 11
        RuleString(456) = "Extra unit 1 predef # (0=none) "
        If namesonly = False Then
            RuleVar(456) = 0
        End If
        RuleGroup(456) = 11
        ' Per its text, 0 stands for the default start of 20 production points. A value above 0 is
        ' used as it stands.
        RuleString(457) = "Start PP (if 0 its default & will be set to 20) "
        If namesonly = False Then
            RuleVar(457) = 0
        End If
        RuleGroup(457) = 11
        RuleString(458) = "People for Regimeclass A"
        If namesonly = False Then
            RuleVar(458) = 0
        End If
        RuleGroup(458) = 11
        RuleString(459) = "People for Regimeclass B"
        If namesonly = False Then
            RuleVar(459) = 0
        End If
        RuleGroup(459) = 11
        RuleString(460) = "People for Regimeclass C"
        If namesonly = False Then
            RuleVar(460) = 0
        End If
        RuleGroup(460) = 11
        RuleString(461) = "Auto-Countries (0=no,1=yes)"
        If namesonly = False Then
            RuleVar(461) = 0
        End If
        RuleGroup(461) = 11
        RuleString(462) = "Garrison Unit for Auto-Country (0=none,>0 is predef #)"
        If namesonly = False Then
            RuleVar(462) = 0
        End If
        RuleGroup(462) = 11
        RuleString(463) = "Set People in Slot# (0=dont,>0=do) (only in combi with auto-countries)"
        If namesonly = False Then
            RuleVar(463) = 0
        End If
        RuleGroup(463) = 11
        ' Rules 464 and 465 also treat 0 as "use the default", which is 150000 production points
        ' and a cost of 1 per their texts.
        RuleString(464) = "Research point in masterfile optimized for X prodpoints. (0=default=> 150.000)"
        If namesonly = False Then
            RuleVar(464) = 0
        End If
        RuleGroup(464) = 11
        RuleString(465) = "ResmodCost. (0=default=> 1)"
        If namesonly = False Then
            RuleVar(465) = 0
        End If
        RuleGroup(465) = 11
        RuleString(467) = "Regime Class D - Extra graphic use"
        If namesonly = False Then
            RuleVar(467) = 0
        End If
        RuleGroup(467) = 11
        RuleString(468) = "Regime Class D - Name Stringlist ID"
        If namesonly = False Then
            RuleVar(468) = 0
        End If
        RuleGroup(468) = 11
        RuleString(469) = "Regime Class D - People"
        If namesonly = False Then
            RuleVar(469) = 0
        End If
        RuleGroup(469) = 11
        RuleString(470) = "Garrison Unit for Auto-Country 2 (0=none,>0 is predef #)"
        If namesonly = False Then
            RuleVar(470) = 0
        End If
        RuleGroup(470) = 11
        RuleString(471) = "Garrison Unit for Auto-Country 3 (0=none,>0 is predef #)"
        If namesonly = False Then
            RuleVar(471) = 0
        End If
        RuleGroup(471) = 11
        RuleString(472) = "Garrison Unit for Auto-Country 4 (0=none,>0 is predef #)"
        If namesonly = False Then
            RuleVar(472) = 0
        End If
        RuleGroup(472) = 11
        RuleString(474) = "Fuller 1st Road Network (0=no, 1=yes)"
        If namesonly = False Then
            RuleVar(474) = 0
        End If
        RuleGroup(474) = 11
        RuleString(476) = "Extra SFType at central HQ (0=none)"
        If namesonly = False Then
            RuleVar(476) = 0
        End If
        RuleGroup(476) = 11
        RuleString(477) = "Extra Qty at central HQ(see 476 for type)"
        If namesonly = False Then
            RuleVar(477) = 0
        End If
        RuleGroup(477) = 11
        RuleString(478) = "Use RoadType (0=default) for road calcs"
        If namesonly = False Then
            RuleVar(478) = 0
        End If
        RuleGroup(478) = 11
        ' Rule 479 is 0 for no blank spots. Per the text, a value above 1 gives the number of
        ' placement tries.
        RuleString(479) = "Allow blank spots (true random) 0=no. >1 is number of tries. "
        If namesonly = False Then
            RuleVar(479) = 0
        End If
        RuleGroup(479) = 11
        RuleString(480) = "Event called at end of random creation process. 0=none."
        If namesonly = False Then
            RuleVar(480) = 0
        End If
        RuleGroup(480) = 11
        RuleString(481) = "Climate areaslot to use. 0=none, >0 use climate"
        If namesonly = False Then
            RuleVar(481) = 0
        End If
        RuleGroup(481) = 11
        RuleString(483) = "Regime Class E - Extra graphic use"
        If namesonly = False Then
            RuleVar(483) = 0
        End If
        RuleGroup(483) = 11
        RuleString(484) = "Regime Class E - Name Stringlist ID"
        If namesonly = False Then
            RuleVar(484) = 0
        End If
        RuleGroup(484) = 11
        RuleString(485) = "Regime Class E - People"
        If namesonly = False Then
            RuleVar(485) = 0
        End If
        RuleGroup(485) = 11
        RuleString(487) = "Regime Class F - Extra graphic use"
        If namesonly = False Then
            RuleVar(487) = 0
        End If
        RuleGroup(487) = 11
        RuleString(488) = "Regime Class F - Name Stringlist ID"
        If namesonly = False Then
            RuleVar(488) = 0
        End If
        RuleGroup(488) = 11
        RuleString(489) = "Regime Class F - People"
        If namesonly = False Then
            RuleVar(489) = 0
        End If
        RuleGroup(489) = 11
        RuleString(491) = "Regime Class G - Extra graphic use"
        If namesonly = False Then
            RuleVar(491) = 0
        End If
        RuleGroup(491) = 11
        RuleString(492) = "Regime Class G - Name Stringlist ID"
        If namesonly = False Then
            RuleVar(492) = 0
        End If
        RuleGroup(492) = 11
        RuleString(493) = "Regime Class G - People"
        If namesonly = False Then
            RuleVar(493) = 0
        End If
        RuleGroup(493) = 11
        RuleString(495) = "Extra Regime Class (H) - Extra graphic use "
        If namesonly = False Then
            RuleVar(495) = 0
        End If
        RuleGroup(495) = 11
        RuleString(496) = "Extra Regime Class (H) - Name Stringlist ID (must be >0 in order to use it for AI regime)"
        If namesonly = False Then
            RuleVar(496) = 0
        End If
        RuleGroup(496) = 11
        RuleString(497) = "Extra Regime Class (H) - People"
        If namesonly = False Then
            RuleVar(497) = 0
        End If
        RuleGroup(497) = 11
        ' Rules 498, 499 and 560 each name a game variable to set to 1 after random creation, and
        ' 0 leaves game variables alone.
        RuleString(498) = "If No Seasons specified in Random2.0 set which gamevar to 1? (0=dont use this)"
        If namesonly = False Then
            RuleVar(498) = 0
        End If
        RuleGroup(498) = 11
        RuleString(499) = "If created a random game then set which gamevar to 1? (0=dont use this)"
        If namesonly = False Then
            RuleVar(499) = 0
        End If
        RuleGroup(499) = 11
        RuleString(560) = "If No Crates specified in Random2.0 set which gamevar to 1? (0=dont use this)"
        If namesonly = False Then
            RuleVar(560) = 0
        End If
        RuleGroup(560) = 11
        ' The index comes from LocTypeGroup1. Its entry stores a string list ID for capital names,
        ' defaulting to 0.
        RuleString(LocTypeGroup1) = "Capitol names use stringlist ID#"
        If namesonly = False Then
            RuleVar(LocTypeGroup1) = 0
        End If
        RuleGroup(LocTypeGroup1) = 11
        ' Group 12 holds feature switches. In the "Disable" entries 1 turns the feature off; the
        ' "Enable" entries further down use the opposite sense, where 1 turns it on. All default
        ' to 0, so every feature stays available and every optional one stays off.
        RuleString(501) = "Disable Research (0=no 1=yes)"
        If namesonly = False Then
            RuleVar(501) = 0
        End If
        RuleGroup(501) = 12
        RuleString(502) = "Disable Action Cards (0=no 1=yes)"
        If namesonly = False Then
            RuleVar(502) = 0
        End If
        RuleGroup(502) = 12
        RuleString(503) = "Disable Build Infra (0=no 1=yes)"
        If namesonly = False Then
            RuleVar(503) = 0
        End If
        RuleGroup(503) = 12
        RuleString(504) = "Disable Build/Repair Location (0=no 1=yes)"
        If namesonly = False Then
            RuleVar(504) = 0
        End If
        RuleGroup(504) = 12
        RuleString(505) = "Disable Blow Bridge(0=no 1=yes)"
        If namesonly = False Then
            RuleVar(505) = 0
        End If
        RuleGroup(505) = 12
        RuleString(506) = "Disable Blow Location (0=no 1=yes)"
        If namesonly = False Then
            RuleVar(506) = 0
        End If
        RuleGroup(506) = 12
        RuleString(507) = "Disable Load & Unload (0=no 1=yes)"
        If namesonly = False Then
            RuleVar(507) = 0
        End If
        RuleGroup(507) = 12
        ' Rules 508 and 514 sit in group 0 amid the disable switches. They keep value 0 and are
        ' not listed with group 12.
        RuleString(508) = "Obsolete"
        If namesonly = False Then
            RuleVar(508) = 0
        End If
        RuleGroup(508) = 0
        RuleString(509) = "Disable Rail Cap"
        If namesonly = False Then
            RuleVar(509) = 0
        End If
        RuleGroup(509) = 12
        RuleString(510) = "Disable Active Cards"
        If namesonly = False Then
            RuleVar(510) = 0
        End If
        RuleGroup(510) = 12
        RuleString(511) = "Disable Naval artillery and attacks"
        If namesonly = False Then
            RuleVar(511) = 0
        End If
        RuleGroup(511) = 12
        RuleString(512) = "Disable add unit"
        If namesonly = False Then
            RuleVar(512) = 0
        End If
        RuleGroup(512) = 12
        RuleString(513) = "Disable production"
        If namesonly = False Then
            RuleVar(513) = 0
        End If
        RuleGroup(513) = 12
        RuleString(514) = "OBSOLETE"
        If namesonly = False Then
            RuleVar(514) = 0
        End If
        RuleGroup(514) = 0
        RuleString(515) = "Disable paradrop"
        If namesonly = False Then
            RuleVar(515) = 0
        End If
        RuleGroup(515) = 12
        RuleString(516) = "Disable air supply"
        If namesonly = False Then
            RuleVar(516) = 0
        End If
        RuleGroup(516) = 12
        RuleString(517) = "Disable strategic bombing"
        If namesonly = False Then
            RuleVar(517) = 0
        End If
        RuleGroup(517) = 12
        RuleString(518) = "Disable disband"
        If namesonly = False Then
            RuleVar(518) = 0
        End If
        RuleGroup(518) = 12
        RuleString(519) = "Disable transfer"
        If namesonly = False Then
            RuleVar(519) = 0
        End If
        RuleGroup(519) = 12
        RuleString(520) = "Disable strategic transfer"
        If namesonly = False Then
            RuleVar(520) = 0
        End If
        RuleGroup(520) = 12
        RuleString(521) = "Disable change HQ"
        If namesonly = False Then
            RuleVar(521) = 0
        End If
        RuleGroup(521) = 12
        RuleString(522) = "Disable Air Recon"
        If namesonly = False Then
            RuleVar(522) = 0
        End If
        RuleGroup(522) = 12
        RuleString(523) = "Disable Supply Layer button"
        If namesonly = False Then
            RuleVar(523) = 0
        End If
        RuleGroup(523) = 12
        ' The ally-sharing switches (524, 525, 528–530) also reset their RuleVersion to 0, like
        ' the other versioned entries.
        RuleString(524) = "Enable Allied Diplomatics"
        If namesonly = False Then
            RuleVar(524) = 0
        End If
        RuleGroup(524) = 12
        RuleVersion(524) = 0
        RuleString(525) = "Enable Neutral Sea Hex Sharing"
        If namesonly = False Then
            RuleVar(525) = 0
        End If
        RuleGroup(525) = 12
        RuleVersion(525) = 0
        RuleString(528) = "Enable Giving of Unit to Ally"
        If namesonly = False Then
            RuleVar(528) = 0
        End If
        RuleGroup(528) = 12
        RuleVersion(528) = 0
        RuleString(529) = "Enable Giving of Hex to Ally"
        If namesonly = False Then
            RuleVar(529) = 0
        End If
        RuleGroup(529) = 12
        RuleVersion(529) = 0
        RuleString(530) = "Enable Giving of Research to Ally"
        If namesonly = False Then
            RuleVar(530) = 0
        End If
        RuleGroup(530) = 12
        RuleVersion(530) = 0
        RuleString(859) = "Disable battlestack remember use for land/air/art (1=disabled)"
        If namesonly = False Then
            RuleVar(859) = 0
        End If
        RuleGroup(859) = 12
        RuleVersion(859) = 0
        RuleString(861) = "Enable reclaim resources on disband. 0.x-1 is part returned, 0=no (uses first itemtype with sftype spec.)"
        If namesonly = False Then
            RuleVar(861) = 0
        End If
        RuleGroup(861) = 12
        RuleString(862) = "Enable prevent inland port building (1=no inland port building, 0=build everywhere)"
        If namesonly = False Then
            RuleVar(862) = 0
        End If
        RuleGroup(862) = 12
        ' Rule 808 stays in group 12 with a versioned reset. Rule 816 is written here but filed
        ' under group 2 with the recon rules.
        RuleString(808) = "Enable Resource Window (1=yes) "
        If namesonly = False Then
            RuleVar(808) = 0
        End If
        RuleGroup(808) = 12
        RuleVersion(808) = 0
        RuleString(816) = "Full Hide Enemy Option "
        If namesonly = False Then
            RuleVar(816) = 0
        End If
        RuleGroup(816) = 2
        RuleVersion(816) = 0
        ' Rule 850 picks the zoom level for screenshots: 0 zooms in, 1 stays regular, 2 zooms out.
        ' It is listed under the display group.
        RuleString(850) = "Do screenshot in zoom mode. 0=zoom in, 1=regular, 2=zoom out"
        If namesonly = False Then
            RuleVar(850) = 0
        End If
        RuleGroup(850) = 14
        RuleVersion(850) = 0
        ' Group 13 holds statistics. Rules 650–652 each name a regime variable to show as an extra
        ' statistic, with the display names in strings 700–702, and 0 hides the slot.
        RuleString(650) = "Extra Statistic 1. (see string 700 for name) 0=no, >0 = regimevar #"
        If namesonly = False Then
            RuleVar(650) = 0
        End If
        RuleGroup(650) = 13
        RuleString(651) = "Extra Statistic 2. (see string 701 for name) 0=no, >0 = regimevar #"
        If namesonly = False Then
            RuleVar(651) = 0
        End If
        RuleGroup(651) = 13
        RuleString(652) = "Extra Statistic 3. (see string 702 for name) 0=no, >0 = regimevar #"
        If namesonly = False Then
            RuleVar(652) = 0
        End If
        RuleGroup(652) = 13
        ' Rule 313 is the last default written. When set to 1, statistics show regardless of fog
        ' of war or shroud; the default of 0 leaves them hidden.
        RuleString(313) = "Always show all statistics no matter of FOW or Shrowd setting. 0=off, 1=rule in effect."
        If namesonly = False Then
            RuleVar(313) = 0
        End If
        RuleGroup(313) = 13
    End Sub

End Class
