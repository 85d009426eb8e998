Imports System.Runtime.Serialization

''' <summary>
''' A kind of location. It is drawn through landscape type OverdrawLTNr with sprite
''' OverdrawSpriteNr (and a NATO sign ExtraGraphic), so it holds no bitmaps itself. Index links
''' use -1 for none. Building costs up to five regime slot amounts (VarType/VarQty) and up to five
''' research fields, all indexed 0 to 4.
''' </summary>
<Serializable()> _
Public Class LocationTypeClass
    Implements ISerializable

    Public Name As String
    Public LocTypeGroup As Integer
    Public StructuralPts As Integer
    Public AutoRecoverPts As Integer
    Public Invincible As Boolean
    Public MaxProd As Integer
    ''' <summary>
    ''' Item type that a new location of this type produces at 100 percent in slot 0, -1 none.
    ''' </summary>
    Public AutoProd As Integer
    Public NoHQ As Boolean
    Public IsPort As Boolean
    Public IsAirfield As Boolean
    Public ZOrder As Integer
    Public SetPeopleToSlotX As Integer

    'drawing
    Public OverdrawLTNr As Integer
    Public OverdrawSpriteNr As Integer
    Public PictureLT As Integer
    Public ExtraGraphic As Integer
    ''' <summary>
    ''' Landscape type and sprite the hex becomes when the location is destroyed; -1 leaves the
    ''' hex, -2 has its own meaning in the destruction code.
    ''' </summary>
    Public OnDestructLT As Integer
    Public OnDestructSpriteNr As Integer

    'building
    Public Buildable As Boolean
    Public PPCost As Integer
    Public EPCost As Integer
    Public SupplyCost As Integer
    Public VarType(4) As Integer
    Public VarQty(4) As Integer
    Public Research(4) As Integer
    ''' <summary>
    ''' One flag per landscape build-ground value, 0 to 99: whether the type may be built there.
    ''' </summary>
    Public BuildgroundType(99) As Boolean
    ''' <summary>
    ''' Minimum distance to a location of each location-type group, 0 to 99; -1 means no rule.
    ''' </summary>
    Public MinDistance(99) As Integer
    ''' <summary>
    ''' Area slot the hex must hold SlotValue in, -1 for no condition.
    ''' </summary>
    Public SlotType As Integer
    Public SlotValue As Integer

    'ai
    Public AICanBuild As Boolean
    Public AIPriority As Integer
    Public AIEvent As Integer
    Public AILocEvent As Integer

    ''' <summary>
    ''' The argument is ignored. All links, costs slots, research needs and distance rules start
    ''' empty (-1).
    ''' </summary>
    Public Sub New(ByVal hardcoded As Integer)
        Dim a As Integer
        Name = "New Location Type"
        AutoProd = -1
        SetPeopleToSlotX = -1
        OverdrawLTNr = -1
        PictureLT = -1
        ExtraGraphic = -1
        OnDestructLT = -1
        For a = 0 To 4
            VarType(a) = -1
            Research(a) = -1
        Next
        For a = 0 To 99
            MinDistance(a) = -1
        Next
        SlotType = -1
        AIEvent = -1
        AILocEvent = -1
    End Sub

    ''' <summary>
    ''' A location type holds no bitmaps of its own.
    ''' </summary>
    Public Sub Kill()
    End Sub

    Public Sub LoadSprites()
    End Sub

    Public Overridable Sub GetObjectData(ByVal info As SerializationInfo, ByVal context As StreamingContext) Implements ISerializable.GetObjectData
        info.AddValue("Name", Name)
        info.AddValue("LocTypeGroup", LocTypeGroup)
        info.AddValue("StructuralPts", StructuralPts)
        info.AddValue("AutoRecoverPts", AutoRecoverPts)
        info.AddValue("Invincible", Invincible)
        info.AddValue("MaxProd", MaxProd)
        info.AddValue("AutoProd", AutoProd)
        info.AddValue("NoHQ", NoHQ)
        info.AddValue("IsPort", IsPort)
        info.AddValue("IsAirfield", IsAirfield)
        info.AddValue("ZOrder", ZOrder)
        info.AddValue("SetPeopleToSlotX", SetPeopleToSlotX)
        info.AddValue("OverdrawLTNr", OverdrawLTNr)
        info.AddValue("OverdrawSpriteNr", OverdrawSpriteNr)
        info.AddValue("PictureLT", PictureLT)
        info.AddValue("ExtraGraphic", ExtraGraphic)
        info.AddValue("OnDestructLT", OnDestructLT)
        info.AddValue("OnDestructSpriteNr", OnDestructSpriteNr)
        info.AddValue("Buildable", Buildable)
        info.AddValue("PPCost", PPCost)
        info.AddValue("EPCost", EPCost)
        info.AddValue("SupplyCost", SupplyCost)
        info.AddValue("VarType", VarType)
        info.AddValue("VarQty", VarQty)
        info.AddValue("Research", Research)
        info.AddValue("BuildgroundType", BuildgroundType)
        info.AddValue("MinDistance", MinDistance)
        info.AddValue("SlotType", SlotType)
        info.AddValue("SlotValue", SlotValue)
        info.AddValue("AICanBuild", AICanBuild)
        info.AddValue("AIPriority", AIPriority)
        info.AddValue("AIEvent", AIEvent)
        info.AddValue("AILocEvent", AILocEvent)
    End Sub

    Protected Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)
        Name = info.GetString("Name")
        LocTypeGroup = info.GetInt32("LocTypeGroup")
        StructuralPts = info.GetInt32("StructuralPts")
        AutoRecoverPts = info.GetInt32("AutoRecoverPts")
        Invincible = info.GetBoolean("Invincible")
        MaxProd = info.GetInt32("MaxProd")
        AutoProd = info.GetInt32("AutoProd")
        NoHQ = info.GetBoolean("NoHQ")
        IsPort = info.GetBoolean("IsPort")
        IsAirfield = info.GetBoolean("IsAirfield")
        ZOrder = info.GetInt32("ZOrder")
        SetPeopleToSlotX = info.GetInt32("SetPeopleToSlotX")
        OverdrawLTNr = info.GetInt32("OverdrawLTNr")
        OverdrawSpriteNr = info.GetInt32("OverdrawSpriteNr")
        PictureLT = info.GetInt32("PictureLT")
        ExtraGraphic = info.GetInt32("ExtraGraphic")
        OnDestructLT = info.GetInt32("OnDestructLT")
        OnDestructSpriteNr = info.GetInt32("OnDestructSpriteNr")
        Buildable = info.GetBoolean("Buildable")
        PPCost = info.GetInt32("PPCost")
        EPCost = info.GetInt32("EPCost")
        SupplyCost = info.GetInt32("SupplyCost")
        VarType = CType(info.GetValue("VarType", VarType.GetType), Integer())
        VarQty = CType(info.GetValue("VarQty", VarQty.GetType), Integer())
        Research = CType(info.GetValue("Research", Research.GetType), Integer())
        BuildgroundType = CType(info.GetValue("BuildgroundType", BuildgroundType.GetType), Boolean())
        MinDistance = CType(info.GetValue("MinDistance", MinDistance.GetType), Integer())
        SlotType = info.GetInt32("SlotType")
        SlotValue = info.GetInt32("SlotValue")
        AICanBuild = info.GetBoolean("AICanBuild")
        AIPriority = info.GetInt32("AIPriority")
        AIEvent = info.GetInt32("AIEvent")
        AILocEvent = info.GetInt32("AILocEvent")
    End Sub
End Class
