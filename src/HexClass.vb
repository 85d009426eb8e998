Imports System.Runtime.Serialization

''' <summary>
''' One hex of a map: its terrain, owner, location, roads and rivers per hexside, area slots, the
''' units standing on it, links to other maps and a set of values kept per regime. The per-regime
''' arrays run 0 To RegimeCounter and grow and shrink with addnewregime and removeregime.
''' Serialized by name through ISerializable; the Temp* fields are not saved.
''' </summary>
<Serializable()> _
Public Class HexClass
    Implements ISerializable

    Public Name As String
    Public LandscapeType As Integer
    Public SpriteNr As Integer
    ''' <summary>
    ''' A second landscape type drawn over the hex, with its sprite; -1 means none.
    ''' </summary>
    Public SpecialType As Integer
    Public SpecialSprite As Integer
    ''' <summary>
    ''' Owning regime, -1 for none. OrigOwner is the regime that owned it at the start, -1 if
    ''' unset.
    ''' </summary>
    Public Regime As Integer
    Public OrigOwner As Integer
    ''' <summary>
    ''' Location index on this hex, -1 for none.
    ''' </summary>
    Public Location As Integer
    Public VP As Integer
    ''' <summary>
    ''' Action card played when the hex is conquered, -1 for none.
    ''' </summary>
    Public CardUponConquest As Integer

    ''' <summary>
    ''' One entry per hexside 0 to 5 (direction 1 to 6 minus one). Road and river types are -1
    ''' where there is none.
    ''' </summary>
    Public RoadType(5) As Integer
    Public RiverType(5) As Integer
    Public Bridge(5) As Boolean

    ''' <summary>
    ''' Area slots 0 to 9, each holding the hex's code in that slot.
    ''' </summary>
    Public AreaCode(9) As Integer

    Public LabelText1 As String
    Public LabelText2 As String
    Public LabelType1 As Integer
    Public LabelType2 As Integer

    Public DammageToInfra As Integer
    Public DammageVisible As Integer
    ''' <summary>
    ''' Highest recon any regime has on this hex; not per regime.
    ''' </summary>
    Public MaxRecon As Integer

    ''' <summary>
    ''' Units on the hex. UnitCounter is the highest used index, -1 when empty.
    ''' </summary>
    Public UnitCounter As Integer
    Public UnitList(0) As Integer

    ''' <summary>
    ''' Links from this hex to hexes on other maps. ConnectionCount is the highest used index,
    ''' -1 when there are none.
    ''' </summary>
    Public ConnectionCount As Integer
    Public ConnectionX(0) As Integer
    Public ConnectionY(0) As Integer
    Public ConnectionMap(0) As Integer

    ''' <summary>
    ''' Per regime, indexed 0 To RegimeCounter. LastLT, LastReg and LastSpr are what the regime last
    ''' saw of the hex (landscape, owner, sprite), -1 when never seen.
    ''' </summary>
    Public SeeNow(0) As Integer
    Public ReconPts(0) As Integer
    Public ZOCPts(0) As Integer
    Public LastLT(0) As Integer
    Public LastReg(0) As Integer
    Public LastSpr(0) As Integer
    Public APPenalty(0) As Integer
    Public BattlePenalty(0) As Integer
    Public BattleStack(0) As Integer
    Public BattleStackArt(0) As Integer
    Public BattleStackAir(0) As Integer
    Public DammagePerRegime(0) As Integer
    Public PowerPointsLost(0) As Integer
    Public PowerPointsKilled(0) As Integer
    Public SupplyLost(0) As Integer
    Public SupplyKilled(0) As Integer

    ''' <summary>
    ''' Not saved. TempOwner holds the true owner while SetUberOn is in force, -1 otherwise.
    ''' </summary>
    Public TempOwner As Integer
    Public TempPowerAbove As Integer
    Public TempPowerMulti As Integer

    ''' <summary>
    ''' hardcoded is not used; the per-regime arrays are sized 0 To regcounter.
    ''' </summary>
    Public Sub New(ByVal hardcoded As Integer, ByVal regcounter As Integer)
        Dim i As Integer
        Name = ""
        LabelText1 = ""
        LabelText2 = ""
        LandscapeType = 0
        SpriteNr = 0
        SpecialType = -1
        SpecialSprite = -1
        Regime = -1
        OrigOwner = -1
        Location = -1
        CardUponConquest = -1
        For i = 0 To 5
            RoadType(i) = -1
            RiverType(i) = -1
        Next
        UnitCounter = -1
        ConnectionCount = -1
        TempOwner = -1

        ReDim SeeNow(regcounter)
        ReDim ReconPts(regcounter)
        ReDim ZOCPts(regcounter)
        ReDim LastLT(regcounter)
        ReDim LastReg(regcounter)
        ReDim LastSpr(regcounter)
        ReDim APPenalty(regcounter)
        ReDim BattlePenalty(regcounter)
        ReDim BattleStack(regcounter)
        ReDim BattleStackArt(regcounter)
        ReDim BattleStackAir(regcounter)
        ReDim DammagePerRegime(regcounter)
        ReDim PowerPointsLost(regcounter)
        ReDim PowerPointsKilled(regcounter)
        ReDim SupplyLost(regcounter)
        ReDim SupplyKilled(regcounter)
        For i = 0 To regcounter
            LastLT(i) = -1
            LastReg(i) = -1
            LastSpr(i) = -1
        Next
    End Sub

    Public Overridable Sub GetObjectData(ByVal info As SerializationInfo, ByVal context As StreamingContext) Implements ISerializable.GetObjectData
        info.AddValue("Name", Name)
        info.AddValue("LandscapeType", LandscapeType)
        info.AddValue("SpriteNr", SpriteNr)
        info.AddValue("SpecialType", SpecialType)
        info.AddValue("SpecialSprite", SpecialSprite)
        info.AddValue("Regime", Regime)
        info.AddValue("OrigOwner", OrigOwner)
        info.AddValue("Location", Location)
        info.AddValue("VP", VP)
        info.AddValue("CardUponConquest", CardUponConquest)
        info.AddValue("RoadType", RoadType)
        info.AddValue("RiverType", RiverType)
        info.AddValue("Bridge", Bridge)
        info.AddValue("AreaCode", AreaCode)
        info.AddValue("LabelText1", LabelText1)
        info.AddValue("LabelText2", LabelText2)
        info.AddValue("LabelType1", LabelType1)
        info.AddValue("LabelType2", LabelType2)
        info.AddValue("DammageToInfra", DammageToInfra)
        info.AddValue("DammageVisible", DammageVisible)
        info.AddValue("MaxRecon", MaxRecon)
        info.AddValue("UnitCounter", UnitCounter)
        info.AddValue("UnitList", UnitList)
        info.AddValue("ConnectionCount", ConnectionCount)
        info.AddValue("ConnectionX", ConnectionX)
        info.AddValue("ConnectionY", ConnectionY)
        info.AddValue("ConnectionMap", ConnectionMap)
        info.AddValue("SeeNow", SeeNow)
        info.AddValue("ReconPts", ReconPts)
        info.AddValue("ZOCPts", ZOCPts)
        info.AddValue("LastLT", LastLT)
        info.AddValue("LastReg", LastReg)
        info.AddValue("LastSpr", LastSpr)
        info.AddValue("APPenalty", APPenalty)
        info.AddValue("BattlePenalty", BattlePenalty)
        info.AddValue("BattleStack", BattleStack)
        info.AddValue("BattleStackArt", BattleStackArt)
        info.AddValue("BattleStackAir", BattleStackAir)
        info.AddValue("DammagePerRegime", DammagePerRegime)
        info.AddValue("PowerPointsLost", PowerPointsLost)
        info.AddValue("PowerPointsKilled", PowerPointsKilled)
        info.AddValue("SupplyLost", SupplyLost)
        info.AddValue("SupplyKilled", SupplyKilled)
    End Sub

    ''' <summary>
    ''' Reads the names GetObjectData writes. TempOwner comes back as -1, the others Temp* as 0.
    ''' </summary>
    Protected Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)
        Name = info.GetString("Name")
        LandscapeType = info.GetInt32("LandscapeType")
        SpriteNr = info.GetInt32("SpriteNr")
        SpecialType = info.GetInt32("SpecialType")
        SpecialSprite = info.GetInt32("SpecialSprite")
        Regime = info.GetInt32("Regime")
        OrigOwner = info.GetInt32("OrigOwner")
        Location = info.GetInt32("Location")
        VP = info.GetInt32("VP")
        CardUponConquest = info.GetInt32("CardUponConquest")
        RoadType = info.GetValue("RoadType", RoadType.GetType)
        RiverType = info.GetValue("RiverType", RiverType.GetType)
        Bridge = info.GetValue("Bridge", Bridge.GetType)
        AreaCode = info.GetValue("AreaCode", AreaCode.GetType)
        LabelText1 = info.GetString("LabelText1")
        LabelText2 = info.GetString("LabelText2")
        LabelType1 = info.GetInt32("LabelType1")
        LabelType2 = info.GetInt32("LabelType2")
        DammageToInfra = info.GetInt32("DammageToInfra")
        DammageVisible = info.GetInt32("DammageVisible")
        MaxRecon = info.GetInt32("MaxRecon")
        UnitCounter = info.GetInt32("UnitCounter")
        UnitList = info.GetValue("UnitList", UnitList.GetType)
        ConnectionCount = info.GetInt32("ConnectionCount")
        ConnectionX = info.GetValue("ConnectionX", ConnectionX.GetType)
        ConnectionY = info.GetValue("ConnectionY", ConnectionY.GetType)
        ConnectionMap = info.GetValue("ConnectionMap", ConnectionMap.GetType)
        SeeNow = info.GetValue("SeeNow", SeeNow.GetType)
        ReconPts = info.GetValue("ReconPts", ReconPts.GetType)
        ZOCPts = info.GetValue("ZOCPts", ZOCPts.GetType)
        LastLT = info.GetValue("LastLT", LastLT.GetType)
        LastReg = info.GetValue("LastReg", LastReg.GetType)
        LastSpr = info.GetValue("LastSpr", LastSpr.GetType)
        APPenalty = info.GetValue("APPenalty", APPenalty.GetType)
        BattlePenalty = info.GetValue("BattlePenalty", BattlePenalty.GetType)
        BattleStack = info.GetValue("BattleStack", BattleStack.GetType)
        BattleStackArt = info.GetValue("BattleStackArt", BattleStackArt.GetType)
        BattleStackAir = info.GetValue("BattleStackAir", BattleStackAir.GetType)
        DammagePerRegime = info.GetValue("DammagePerRegime", DammagePerRegime.GetType)
        PowerPointsLost = info.GetValue("PowerPointsLost", PowerPointsLost.GetType)
        PowerPointsKilled = info.GetValue("PowerPointsKilled", PowerPointsKilled.GetType)
        SupplyLost = info.GetValue("SupplyLost", SupplyLost.GetType)
        SupplyKilled = info.GetValue("SupplyKilled", SupplyKilled.GetType)
        TempOwner = -1
    End Sub

    ''' <summary>
    ''' Appends unr to the end of UnitList.
    ''' </summary>
    Public Sub AddUnitToList(ByVal unr As Integer)
        UnitCounter = UnitCounter + 1
        ReDim Preserve UnitList(UnitCounter)
        UnitList(UnitCounter) = unr
    End Sub

    ''' <summary>
    ''' Takes the first entry equal to unr out of UnitList, moving the later entries down one; does
    ''' nothing when unr is not on the hex.
    ''' </summary>
    Public Sub RemoveUnitFromList(ByVal unr As Integer)
        Dim i, found As Integer
        found = -1
        For i = 0 To UnitCounter
            If UnitList(i) = unr Then
                found = i
                Exit For
            End If
        Next
        If found = -1 Then Exit Sub
        For i = found To UnitCounter - 1
            UnitList(i) = UnitList(i + 1)
        Next
        UnitCounter = UnitCounter - 1
        If UnitCounter > -1 Then
            ReDim Preserve UnitList(UnitCounter)
        Else
            ReDim UnitList(0)
        End If
    End Sub

    ''' <summary>
    ''' Removes connection nr, moving the later connections down one.
    ''' </summary>
    Public Sub RemoveConnection(ByVal nr As Integer)
        Dim i As Integer
        For i = nr To ConnectionCount - 1
            ConnectionX(i) = ConnectionX(i + 1)
            ConnectionY(i) = ConnectionY(i + 1)
            ConnectionMap(i) = ConnectionMap(i + 1)
        Next
        ConnectionCount = ConnectionCount - 1
        If ConnectionCount > -1 Then
            ReDim Preserve ConnectionX(ConnectionCount)
            ReDim Preserve ConnectionY(ConnectionCount)
            ReDim Preserve ConnectionMap(ConnectionCount)
        Else
            ReDim ConnectionX(0)
            ReDim ConnectionY(0)
            ReDim ConnectionMap(0)
        End If
    End Sub

    ''' <summary>
    ''' Adds one slot at the end of every per-regime array for a regime appended to the list. The
    ''' new slot starts at 0, and at -1 (never seen) in LastLT, LastReg and LastSpr.
    ''' </summary>
    Public Sub addnewregime()
        Dim nr As Integer = UBound(SeeNow) + 1
        ReDim Preserve SeeNow(nr)
        ReDim Preserve ReconPts(nr)
        ReDim Preserve ZOCPts(nr)
        ReDim Preserve LastLT(nr)
        ReDim Preserve LastReg(nr)
        ReDim Preserve LastSpr(nr)
        ReDim Preserve APPenalty(nr)
        ReDim Preserve BattlePenalty(nr)
        ReDim Preserve BattleStack(nr)
        ReDim Preserve BattleStackArt(nr)
        ReDim Preserve BattleStackAir(nr)
        ReDim Preserve DammagePerRegime(nr)
        ReDim Preserve PowerPointsLost(nr)
        ReDim Preserve PowerPointsKilled(nr)
        ReDim Preserve SupplyLost(nr)
        ReDim Preserve SupplyKilled(nr)
        LastLT(nr) = -1
        LastReg(nr) = -1
        LastSpr(nr) = -1
    End Sub

    ''' <summary>
    ''' Drops slot nr from every per-regime array; the slots above it move down one, so they keep
    ''' matching the regimes after the removal.
    ''' </summary>
    Public Sub removeregime(ByVal nr As Integer)
        RemoveSlot(SeeNow, nr)
        RemoveSlot(ReconPts, nr)
        RemoveSlot(ZOCPts, nr)
        RemoveSlot(LastLT, nr)
        RemoveSlot(LastReg, nr)
        RemoveSlot(LastSpr, nr)
        RemoveSlot(APPenalty, nr)
        RemoveSlot(BattlePenalty, nr)
        RemoveSlot(BattleStack, nr)
        RemoveSlot(BattleStackArt, nr)
        RemoveSlot(BattleStackAir, nr)
        RemoveSlot(DammagePerRegime, nr)
        RemoveSlot(PowerPointsLost, nr)
        RemoveSlot(PowerPointsKilled, nr)
        RemoveSlot(SupplyLost, nr)
        RemoveSlot(SupplyKilled, nr)
    End Sub

    Private Sub RemoveSlot(ByRef arr() As Integer, ByVal nr As Integer)
        Dim i As Integer
        Dim last As Integer = UBound(arr)
        For i = nr To last - 1
            arr(i) = arr(i + 1)
        Next
        ReDim Preserve arr(last - 1)
    End Sub
End Class
