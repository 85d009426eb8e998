Imports System.Runtime.Serialization

''' <summary>
''' Something a location can produce: supply, research points, a regime slot amount or troops
''' of one sub-formation type (IsSFType). Index links (Blocks, IsSFType, IsRegimeSlot,
''' RegimeSpecific, PeopleMod, MoveTypeMod, cost slots and research fields) use -1 for none.
''' </summary>
<Serializable()> _
Public Class ItemTypeClass
    Implements ISerializable

    Public Name As String
    Public ItemGroup As Integer
    ''' <summary>
    ''' The item type this one replaces in production slots, -1 for none.
    ''' </summary>
    Public Blocks As Integer
    Public IsSFType As Integer
    Public IsSupply As Boolean
    Public IsResPt As Boolean
    Public IsRegimeSlot As Integer
    ''' <summary>
    ''' Only this regime may build it; -1 means any regime.
    ''' </summary>
    Public RegimeSpecific As Integer
    ''' <summary>
    ''' Units delivered per production step.
    ''' </summary>
    Public Multiplier As Integer
    ''' <summary>
    ''' Production points one unit costs.
    ''' </summary>
    Public ProdWeight As Integer
    ''' <summary>
    ''' People of new troops: -1 the location's, -2 the regime's, otherwise that people.
    ''' </summary>
    Public PeopleMod As Integer
    Public MoveTypeMod As Integer
    Public XpMod As Integer
    ''' <summary>
    ''' One flag per people group, 0 to 99: whether that group may produce the item.
    ''' </summary>
    Public PeopleGroup(99) As Boolean
    ''' <summary>
    ''' Five cost slots, 0 to 4: the regime slot charged (-1 unused) and the quantity per unit.
    ''' </summary>
    Public RegimeSlotsCost(4) As Integer
    Public RegimeSlotsCostQty(4) As Integer
    Public ResFieldNeeded(4) As Integer

    ''' <summary>
    ''' The argument is ignored. A new item type produces one unit per step for every people
    ''' group and links to nothing.
    ''' </summary>
    Public Sub New(ByVal hardcoded As Integer)
        Dim a As Integer
        Name = "New Item Type"
        Blocks = -1
        IsSFType = -1
        IsRegimeSlot = -1
        RegimeSpecific = -1
        Multiplier = 1
        ProdWeight = 1
        PeopleMod = -1
        MoveTypeMod = -1
        For a = 0 To 99
            PeopleGroup(a) = True
        Next
        For a = 0 To 4
            RegimeSlotsCost(a) = -1
            ResFieldNeeded(a) = -1
        Next
    End Sub

    ''' <summary>
    ''' MemberwiseClone plus copies of the four arrays, so the copy shares nothing with the
    ''' original.
    ''' </summary>
    Public Function Clone() As ItemTypeClass
        Dim c As ItemTypeClass = CType(Me.MemberwiseClone(), ItemTypeClass)
        c.PeopleGroup = CType(PeopleGroup.Clone(), Boolean())
        c.RegimeSlotsCost = CType(RegimeSlotsCost.Clone(), Integer())
        c.RegimeSlotsCostQty = CType(RegimeSlotsCostQty.Clone(), Integer())
        c.ResFieldNeeded = CType(ResFieldNeeded.Clone(), Integer())
        Return c
    End Function

    ''' <summary>
    ''' An item type holds no bitmaps.
    ''' </summary>
    Public Sub Kill()
    End Sub

    Public Sub LoadSprites()
    End Sub

    Public Overridable Sub GetObjectData(ByVal info As SerializationInfo, ByVal context As StreamingContext) Implements ISerializable.GetObjectData
        info.AddValue("Name", Name)
        info.AddValue("ItemGroup", ItemGroup)
        info.AddValue("Blocks", Blocks)
        info.AddValue("IsSFType", IsSFType)
        info.AddValue("IsSupply", IsSupply)
        info.AddValue("IsResPt", IsResPt)
        info.AddValue("IsRegimeSlot", IsRegimeSlot)
        info.AddValue("RegimeSpecific", RegimeSpecific)
        info.AddValue("Multiplier", Multiplier)
        info.AddValue("ProdWeight", ProdWeight)
        info.AddValue("PeopleMod", PeopleMod)
        info.AddValue("MoveTypeMod", MoveTypeMod)
        info.AddValue("XpMod", XpMod)
        info.AddValue("PeopleGroup", PeopleGroup)
        info.AddValue("RegimeSlotsCost", RegimeSlotsCost)
        info.AddValue("RegimeSlotsCostQty", RegimeSlotsCostQty)
        info.AddValue("ResFieldNeeded", ResFieldNeeded)
    End Sub

    Protected Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)
        Name = info.GetString("Name")
        ItemGroup = info.GetInt32("ItemGroup")
        Blocks = info.GetInt32("Blocks")
        IsSFType = info.GetInt32("IsSFType")
        IsSupply = info.GetBoolean("IsSupply")
        IsResPt = info.GetBoolean("IsResPt")
        IsRegimeSlot = info.GetInt32("IsRegimeSlot")
        RegimeSpecific = info.GetInt32("RegimeSpecific")
        Multiplier = info.GetInt32("Multiplier")
        ProdWeight = info.GetInt32("ProdWeight")
        PeopleMod = info.GetInt32("PeopleMod")
        MoveTypeMod = info.GetInt32("MoveTypeMod")
        XpMod = info.GetInt32("XpMod")
        PeopleGroup = CType(info.GetValue("PeopleGroup", PeopleGroup.GetType), Boolean())
        RegimeSlotsCost = CType(info.GetValue("RegimeSlotsCost", RegimeSlotsCost.GetType), Integer())
        RegimeSlotsCostQty = CType(info.GetValue("RegimeSlotsCostQty", RegimeSlotsCostQty.GetType), Integer())
        ResFieldNeeded = CType(info.GetValue("ResFieldNeeded", ResFieldNeeded.GetType), Integer())
    End Sub
End Class
