Imports System.Runtime.Serialization

''' <summary>
''' One unit on the map (or off it, with X -1). Its sub-formations are indices into Data.SFObj,
''' held in SFList with SFCount as the highest used index (-1 for none); PassengerList holds the
''' unit numbers it carries in the same way. Temp* fields and AIPlanRef are working values of a
''' turn and are not saved, except TempOwner, which SetUberOff needs to give units back.
''' </summary>
<Serializable()> _
Public Class UnitClass
    Implements ISerializable

    Public Name As String
    Public X As Integer
    Public Y As Integer
    Public Map As Integer
    Public Regime As Integer
    ''' <summary>
    ''' Unit number of the HQ this unit answers to, -1 for none.
    ''' </summary>
    Public HQ As Integer
    Public IsHQ As Boolean
    ''' <summary>
    ''' Above -1 the unit is a predefined template that events copy; -1 for a normal unit.
    ''' </summary>
    Public PreDef As Integer
    ''' <summary>
    ''' Index into Data.HistoricalUnitObj, -1 for none, and the slot (0 to 9) of that record's
    ''' SubParts this unit fills.
    ''' </summary>
    Public Historical As Integer
    Public HistoricalSubPart As Integer

    Public SFCount As Integer
    Public SFList(0) As Integer

    ''' <summary>
    ''' The unit carrying this one, -1 when it is not on board anything.
    ''' </summary>
    Public OnBoard As Integer
    Public PassengerCounter As Integer
    Public PassengerList(0) As Integer

    Public Supply As Integer
    Public SupplyIn As Integer
    Public SupplyInReq As Integer
    Public SupplyOut As Integer
    Public SupplyReq As Integer
    Public SupplyLost As Integer
    Public SupplyConsume As Integer
    Public Reserve As Integer
    Public LastSupplyPercent As Integer

    Public DidMove As Boolean
    Public DidAttack As Boolean
    Public LastAP As Integer
    ''' <summary>
    ''' 1 makes the next turn start set the AP of the unit's sub-formations to 0.
    ''' </summary>
    Public SetAPToZero As Integer
    Public UnitIsGiven As Boolean
    Public IsVirtual As Boolean
    Public StartPower As Integer
    Public FuelUsedMove As Integer

    Public Red As Integer
    Public Green As Integer
    Public Blue As Integer

    'standing orders
    Public SODefendPercent As Integer
    Public SOSupReqPercent As Integer
    Public SOInterceptRdnStop As Integer
    Public SOReplacementPercent As Integer

    'ai
    Public AIGroup As Integer
    Public AIAttack As Integer
    Public AIDefend As Integer
    Public AIFallback As Integer
    Public AIFollowup As Integer
    Public AIAttackStyle As Integer
    Public AILeftFlank As Integer
    Public AIRightFlank As Integer
    Public AIUnitGoal As Integer
    Public AIPlanRef As AIPlanClass
    Public LandCap As Integer
    Public NavyCap As Integer
    Public AirCap As Integer
    Public FinalX As Integer
    Public FinalY As Integer
    Public OldX As Integer
    Public OldY As Integer
    Public FreeCombatX As Integer
    Public FreeCombatY As Integer
    Public FreeCombatMap As Integer

    Public TempOwner As Integer

    'not saved
    Public TempAIString As String
    Public TempArtDam As Integer
    Public TempAttacked As Boolean
    Public TempCapHQ As Integer
    Public TempCapType As Integer
    Public TempCategory As Integer
    Public TempCombatImprovePercent As Integer
    Public TempEncircled As Integer
    Public TempGroup As Integer
    Public TempSlot As Integer
    Public TempStrategic As Boolean
    Public TempTheater As Integer
    Public TempType As Integer
    Public TempTypeRoad As Integer
    Public TempUnitPower As Integer
    Public TempUnitSelectable As Boolean
    Public TempX As Integer
    Public TempY As Integer

    ''' <summary>
    ''' The argument is ignored. The unit starts off-map (X and Y -1, map 0) with no regime, HQ,
    ''' template, historical record, sub-formations or passengers.
    ''' </summary>
    Public Sub New(ByVal hardcoded As Integer)
        Name = "New Unit"
        X = -1
        Y = -1
        Map = 0
        Regime = -1
        HQ = -1
        PreDef = -1
        Historical = -1
        HistoricalSubPart = -1
        SFCount = -1
        OnBoard = -1
        PassengerCounter = -1
        LastSupplyPercent = -1
        LastAP = -1
        SODefendPercent = 50
        SOSupReqPercent = 100
        SOInterceptRdnStop = 100
        SOReplacementPercent = 100
        SupplyConsume = 100
        AIGroup = -1
        AIAttack = -1
        AIDefend = -1
        AIFallback = -1
        AIFollowup = -1
        AILeftFlank = -1
        AIRightFlank = -1
        FinalX = -1
        FinalY = -1
        OldX = -1
        OldY = -1
        FreeCombatX = -1
        FreeCombatY = -1
        FreeCombatMap = -1
        TempOwner = -1
        TempCapHQ = -1
        TempGroup = -1
        TempSlot = -1
        TempX = -1
        TempY = -1
    End Sub

    ''' <summary>
    ''' Appends sub-formation number sfnr to SFList.
    ''' </summary>
    Public Sub AddSF(ByVal sfnr As Integer)
        SFCount += 1
        If SFCount > SFList.GetUpperBound(0) Then ReDim Preserve SFList(SFCount)
        SFList(SFCount) = sfnr
    End Sub

    ''' <summary>
    ''' Drops the first entry equal to sfnr and closes the gap. The array keeps its length, so a
    ''' caller's loop up to the old SFCount stays inside it; the freed last slot becomes -1.
    ''' </summary>
    Public Sub RemoveSF(ByVal sfnr As Integer)
        Dim a, b As Integer
        For a = 0 To SFCount
            If SFList(a) = sfnr Then
                For b = a To SFCount - 1
                    SFList(b) = SFList(b + 1)
                Next
                SFList(SFCount) = -1
                SFCount -= 1
                Exit Sub
            End If
        Next
    End Sub

    ''' <summary>
    ''' Appends unit number unr to PassengerList.
    ''' </summary>
    Public Sub AddPassegner(ByVal unr As Integer)
        PassengerCounter += 1
        If PassengerCounter > PassengerList.GetUpperBound(0) Then ReDim Preserve PassengerList(PassengerCounter)
        PassengerList(PassengerCounter) = unr
    End Sub

    ''' <summary>
    ''' Same as RemoveSF for the passenger list: ChangeUnitNr calls it from inside a loop bounded
    ''' by the old PassengerCounter.
    ''' </summary>
    Public Sub RemovePassenger(ByVal unr As Integer)
        Dim a, b As Integer
        For a = 0 To PassengerCounter
            If PassengerList(a) = unr Then
                For b = a To PassengerCounter - 1
                    PassengerList(b) = PassengerList(b + 1)
                Next
                PassengerList(PassengerCounter) = -1
                PassengerCounter -= 1
                Exit Sub
            End If
        Next
    End Sub

    ''' <summary>
    ''' A unit holds no bitmaps of its own (its counter is drawn from its sub-formation types), so
    ''' there is nothing to free or load.
    ''' </summary>
    Public Sub Kill()
    End Sub

    Public Sub LoadSprites()
    End Sub

    Public Overridable Sub GetObjectData(ByVal info As SerializationInfo, ByVal context As StreamingContext) Implements ISerializable.GetObjectData
        info.AddValue("Name", Name)
        info.AddValue("X", X)
        info.AddValue("Y", Y)
        info.AddValue("Map", Map)
        info.AddValue("Regime", Regime)
        info.AddValue("HQ", HQ)
        info.AddValue("IsHQ", IsHQ)
        info.AddValue("PreDef", PreDef)
        info.AddValue("Historical", Historical)
        info.AddValue("HistoricalSubPart", HistoricalSubPart)
        info.AddValue("SFCount", SFCount)
        info.AddValue("SFList", SFList)
        info.AddValue("OnBoard", OnBoard)
        info.AddValue("PassengerCounter", PassengerCounter)
        info.AddValue("PassengerList", PassengerList)
        info.AddValue("Supply", Supply)
        info.AddValue("SupplyIn", SupplyIn)
        info.AddValue("SupplyInReq", SupplyInReq)
        info.AddValue("SupplyOut", SupplyOut)
        info.AddValue("SupplyReq", SupplyReq)
        info.AddValue("SupplyLost", SupplyLost)
        info.AddValue("SupplyConsume", SupplyConsume)
        info.AddValue("Reserve", Reserve)
        info.AddValue("LastSupplyPercent", LastSupplyPercent)
        info.AddValue("DidMove", DidMove)
        info.AddValue("DidAttack", DidAttack)
        info.AddValue("LastAP", LastAP)
        info.AddValue("SetAPToZero", SetAPToZero)
        info.AddValue("UnitIsGiven", UnitIsGiven)
        info.AddValue("IsVirtual", IsVirtual)
        info.AddValue("StartPower", StartPower)
        info.AddValue("FuelUsedMove", FuelUsedMove)
        info.AddValue("Red", Red)
        info.AddValue("Green", Green)
        info.AddValue("Blue", Blue)
        info.AddValue("SODefendPercent", SODefendPercent)
        info.AddValue("SOSupReqPercent", SOSupReqPercent)
        info.AddValue("SOInterceptRdnStop", SOInterceptRdnStop)
        info.AddValue("SOReplacementPercent", SOReplacementPercent)
        info.AddValue("AIGroup", AIGroup)
        info.AddValue("AIAttack", AIAttack)
        info.AddValue("AIDefend", AIDefend)
        info.AddValue("AIFallback", AIFallback)
        info.AddValue("AIFollowup", AIFollowup)
        info.AddValue("AIAttackStyle", AIAttackStyle)
        info.AddValue("AILeftFlank", AILeftFlank)
        info.AddValue("AIRightFlank", AIRightFlank)
        info.AddValue("AIUnitGoal", AIUnitGoal)
        info.AddValue("LandCap", LandCap)
        info.AddValue("NavyCap", NavyCap)
        info.AddValue("AirCap", AirCap)
        info.AddValue("FinalX", FinalX)
        info.AddValue("FinalY", FinalY)
        info.AddValue("OldX", OldX)
        info.AddValue("OldY", OldY)
        info.AddValue("FreeCombatX", FreeCombatX)
        info.AddValue("FreeCombatY", FreeCombatY)
        info.AddValue("FreeCombatMap", FreeCombatMap)
        info.AddValue("TempOwner", TempOwner)
    End Sub

    ''' <summary>
    ''' Reads back the names GetObjectData writes. Of the fields not saved, the Temp* links and
    ''' coordinates get -1 as in New; AIPlanRef stays Nothing.
    ''' </summary>
    Protected Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)
        Name = info.GetString("Name")
        X = info.GetInt32("X")
        Y = info.GetInt32("Y")
        Map = info.GetInt32("Map")
        Regime = info.GetInt32("Regime")
        HQ = info.GetInt32("HQ")
        IsHQ = info.GetBoolean("IsHQ")
        PreDef = info.GetInt32("PreDef")
        Historical = info.GetInt32("Historical")
        HistoricalSubPart = info.GetInt32("HistoricalSubPart")
        SFCount = info.GetInt32("SFCount")
        SFList = CType(info.GetValue("SFList", SFList.GetType), Integer())
        OnBoard = info.GetInt32("OnBoard")
        PassengerCounter = info.GetInt32("PassengerCounter")
        PassengerList = CType(info.GetValue("PassengerList", PassengerList.GetType), Integer())
        Supply = info.GetInt32("Supply")
        SupplyIn = info.GetInt32("SupplyIn")
        SupplyInReq = info.GetInt32("SupplyInReq")
        SupplyOut = info.GetInt32("SupplyOut")
        SupplyReq = info.GetInt32("SupplyReq")
        SupplyLost = info.GetInt32("SupplyLost")
        SupplyConsume = info.GetInt32("SupplyConsume")
        Reserve = info.GetInt32("Reserve")
        LastSupplyPercent = info.GetInt32("LastSupplyPercent")
        DidMove = info.GetBoolean("DidMove")
        DidAttack = info.GetBoolean("DidAttack")
        LastAP = info.GetInt32("LastAP")
        SetAPToZero = info.GetInt32("SetAPToZero")
        UnitIsGiven = info.GetBoolean("UnitIsGiven")
        IsVirtual = info.GetBoolean("IsVirtual")
        StartPower = info.GetInt32("StartPower")
        FuelUsedMove = info.GetInt32("FuelUsedMove")
        Red = info.GetInt32("Red")
        Green = info.GetInt32("Green")
        Blue = info.GetInt32("Blue")
        SODefendPercent = info.GetInt32("SODefendPercent")
        SOSupReqPercent = info.GetInt32("SOSupReqPercent")
        SOInterceptRdnStop = info.GetInt32("SOInterceptRdnStop")
        SOReplacementPercent = info.GetInt32("SOReplacementPercent")
        AIGroup = info.GetInt32("AIGroup")
        AIAttack = info.GetInt32("AIAttack")
        AIDefend = info.GetInt32("AIDefend")
        AIFallback = info.GetInt32("AIFallback")
        AIFollowup = info.GetInt32("AIFollowup")
        AIAttackStyle = info.GetInt32("AIAttackStyle")
        AILeftFlank = info.GetInt32("AILeftFlank")
        AIRightFlank = info.GetInt32("AIRightFlank")
        AIUnitGoal = info.GetInt32("AIUnitGoal")
        LandCap = info.GetInt32("LandCap")
        NavyCap = info.GetInt32("NavyCap")
        AirCap = info.GetInt32("AirCap")
        FinalX = info.GetInt32("FinalX")
        FinalY = info.GetInt32("FinalY")
        OldX = info.GetInt32("OldX")
        OldY = info.GetInt32("OldY")
        FreeCombatX = info.GetInt32("FreeCombatX")
        FreeCombatY = info.GetInt32("FreeCombatY")
        FreeCombatMap = info.GetInt32("FreeCombatMap")
        TempOwner = info.GetInt32("TempOwner")
        TempCapHQ = -1
        TempGroup = -1
        TempSlot = -1
        TempX = -1
        TempY = -1
    End Sub
End Class
