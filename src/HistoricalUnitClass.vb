Imports System.Runtime.Serialization

''' <summary>
''' A historical formation or commander record that units point at through Historical. It holds
''' the formation's ten template slots (SubParts and Designation), the commander's values and
''' three card lists: auto events with chances, deck cards with chances and hand cards. Each list
''' has a counter holding its highest used index, -1 when empty. The sprite IDs are rebuilt by
''' LoadSprites; TempAttack, TempDefend and TempStance are AI orders of the turn and are not
''' saved. TempRegime (the owner while pooled) and TempVar1 to TempVar3 are record data and are.
''' </summary>
<Serializable()> _
Public Class HistoricalUnitClass
    Implements ISerializable

    Public ID As Integer
    Public Name As String
    Public Type As Integer
    ''' <summary>
    ''' NATO counter symbol number; 0 means none.
    ''' </summary>
    Public Counter As Integer
    Public CounterString As String
    ''' <summary>
    ''' Number given to the next copy made from this template; -1 switches numbering off.
    ''' </summary>
    Public NameCounter As Integer
    Public Red As Integer
    Public Green As Integer
    Public Blue As Integer
    Public NoSplit As Boolean
    Public StartSize As Integer
    ''' <summary>
    ''' The template this record was copied from, -1 for none.
    ''' </summary>
    Public ModelMaster As Integer

    ''' <summary>
    ''' Ten slots, 0 to 9: the PreDef number of each part's template unit and its NATO designation,
    ''' -1 for an empty slot.
    ''' </summary>
    Public SubParts(9) As Integer
    Public Designation(9) As Integer

    'commander
    Public Pool As Boolean
    Public CommanderName As String
    Public CommanderFileName As String
    Public CommanderSpriteID As Integer
    Public OverdrawFileName As String
    Public OverdrawSpriteID As Integer
    Public Descript As String
    Public PP As Integer
    Public StaffSize As Integer
    Public CombatMod As Integer
    Public MoraleMod As Integer
    Public Xp As Integer
    Public TempRegime As Integer
    Public TempVar1 As Integer
    Public TempVar2 As Integer
    Public TempVar3 As Integer

    Public AutoEventCounter As Integer
    Public AutoEvent(0) As Integer
    Public AutoChance(0) As Integer
    Public DeckCardCounter As Integer
    Public DeckCard(0) As Integer
    Public DeckChance(0) As Integer
    Public HandCardCounter As Integer
    Public HandCard(0) As Integer

    'not saved
    Public TempAttack As Integer
    Public TempDefend As Integer
    Public TempStance As Integer

    ''' <summary>
    ''' An empty record: all slots, links and lists empty (-1), no sprites.
    ''' </summary>
    Public Sub New()
        Dim a As Integer
        Name = ""
        CounterString = ""
        CommanderName = ""
        CommanderFileName = ""
        OverdrawFileName = ""
        Descript = ""
        ModelMaster = -1
        For a = 0 To 9
            SubParts(a) = -1
            Designation(a) = -1
        Next
        TempRegime = -1
        CommanderSpriteID = -1
        OverdrawSpriteID = -1
        AutoEventCounter = -1
        DeckCardCounter = -1
        HandCardCounter = -1
        TempAttack = -1
        TempDefend = -1
        TempStance = -1
    End Sub

    ''' <summary>
    ''' MemberwiseClone plus a copy of each array, so the copy owns its lists and keeps the
    ''' original's sprite IDs (callers use the copy without calling LoadSprites).
    ''' </summary>
    Public Function Clone() As HistoricalUnitClass
        Dim c As HistoricalUnitClass = CType(Me.MemberwiseClone(), HistoricalUnitClass)
        c.SubParts = CType(SubParts.Clone(), Integer())
        c.Designation = CType(Designation.Clone(), Integer())
        c.AutoEvent = CType(AutoEvent.Clone(), Integer())
        c.AutoChance = CType(AutoChance.Clone(), Integer())
        c.DeckCard = CType(DeckCard.Clone(), Integer())
        c.DeckChance = CType(DeckChance.Clone(), Integer())
        c.HandCard = CType(HandCard.Clone(), Integer())
        Return c
    End Function

    ''' <summary>
    ''' Loads the commander portrait and the overdraw sprite; an empty file name gives ID -1.
    ''' </summary>
    Public Sub LoadSprites()
        If Len(CommanderFileName) > 0 Then
            CommanderSpriteID = BitmapStore.AddFile(CommanderFileName, False, False)
        Else
            CommanderSpriteID = -1
        End If
        If Len(OverdrawFileName) > 0 Then
            OverdrawSpriteID = BitmapStore.AddFile(OverdrawFileName, False, True)
        Else
            OverdrawSpriteID = -1
        End If
    End Sub

    Public Overridable Sub GetObjectData(ByVal info As SerializationInfo, ByVal context As StreamingContext) Implements ISerializable.GetObjectData
        info.AddValue("ID", ID)
        info.AddValue("Name", Name)
        info.AddValue("Type", Type)
        info.AddValue("Counter", Counter)
        info.AddValue("CounterString", CounterString)
        info.AddValue("NameCounter", NameCounter)
        info.AddValue("Red", Red)
        info.AddValue("Green", Green)
        info.AddValue("Blue", Blue)
        info.AddValue("NoSplit", NoSplit)
        info.AddValue("StartSize", StartSize)
        info.AddValue("ModelMaster", ModelMaster)
        info.AddValue("SubParts", SubParts)
        info.AddValue("Designation", Designation)
        info.AddValue("Pool", Pool)
        info.AddValue("CommanderName", CommanderName)
        info.AddValue("CommanderFileName", CommanderFileName)
        info.AddValue("OverdrawFileName", OverdrawFileName)
        info.AddValue("Descript", Descript)
        info.AddValue("PP", PP)
        info.AddValue("StaffSize", StaffSize)
        info.AddValue("CombatMod", CombatMod)
        info.AddValue("MoraleMod", MoraleMod)
        info.AddValue("Xp", Xp)
        info.AddValue("TempRegime", TempRegime)
        info.AddValue("TempVar1", TempVar1)
        info.AddValue("TempVar2", TempVar2)
        info.AddValue("TempVar3", TempVar3)
        info.AddValue("AutoEventCounter", AutoEventCounter)
        info.AddValue("AutoEvent", AutoEvent)
        info.AddValue("AutoChance", AutoChance)
        info.AddValue("DeckCardCounter", DeckCardCounter)
        info.AddValue("DeckCard", DeckCard)
        info.AddValue("DeckChance", DeckChance)
        info.AddValue("HandCardCounter", HandCardCounter)
        info.AddValue("HandCard", HandCard)
    End Sub

    Protected Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)
        ID = info.GetInt32("ID")
        Name = info.GetString("Name")
        Type = info.GetInt32("Type")
        Counter = info.GetInt32("Counter")
        CounterString = info.GetString("CounterString")
        NameCounter = info.GetInt32("NameCounter")
        Red = info.GetInt32("Red")
        Green = info.GetInt32("Green")
        Blue = info.GetInt32("Blue")
        NoSplit = info.GetBoolean("NoSplit")
        StartSize = info.GetInt32("StartSize")
        ModelMaster = info.GetInt32("ModelMaster")
        SubParts = CType(info.GetValue("SubParts", SubParts.GetType), Integer())
        Designation = CType(info.GetValue("Designation", Designation.GetType), Integer())
        Pool = info.GetBoolean("Pool")
        CommanderName = info.GetString("CommanderName")
        CommanderFileName = info.GetString("CommanderFileName")
        OverdrawFileName = info.GetString("OverdrawFileName")
        Descript = info.GetString("Descript")
        PP = info.GetInt32("PP")
        StaffSize = info.GetInt32("StaffSize")
        CombatMod = info.GetInt32("CombatMod")
        MoraleMod = info.GetInt32("MoraleMod")
        Xp = info.GetInt32("Xp")
        TempRegime = info.GetInt32("TempRegime")
        TempVar1 = info.GetInt32("TempVar1")
        TempVar2 = info.GetInt32("TempVar2")
        TempVar3 = info.GetInt32("TempVar3")
        AutoEventCounter = info.GetInt32("AutoEventCounter")
        AutoEvent = CType(info.GetValue("AutoEvent", AutoEvent.GetType), Integer())
        AutoChance = CType(info.GetValue("AutoChance", AutoChance.GetType), Integer())
        DeckCardCounter = info.GetInt32("DeckCardCounter")
        DeckCard = CType(info.GetValue("DeckCard", DeckCard.GetType), Integer())
        DeckChance = CType(info.GetValue("DeckChance", DeckChance.GetType), Integer())
        HandCardCounter = info.GetInt32("HandCardCounter")
        HandCard = CType(info.GetValue("HandCard", HandCard.GetType), Integer())
        CommanderSpriteID = -1
        OverdrawSpriteID = -1
        TempAttack = -1
        TempDefend = -1
        TempStance = -1
    End Sub
End Class
