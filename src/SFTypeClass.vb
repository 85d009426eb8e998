' Holds one troop type: its combat and supply values, graphics file names and model (design) data,
' saved and loaded through ISerializable as name-keyed values. The public constructor builds a
' fresh type whose per-landscape and per-research arrays are sized from counters the caller
' passes; AddResField and RemoveResField keep the per-research arrays aligned with the research
' list afterwards. After either constructor, the caller runs LoadSprites to turn file names into
' bitmap IDs, and Kill frees those IDs again. Clone makes a deep copy by serializing and
' deserializing. The Temp* fields are filled by the design panel's cost pass (SetCosts) right
' before that panel reads them.
Imports System.Runtime.Serialization
Imports System.IO
Imports System.Runtime.Serialization.Formatters.Binary

''' <summary>
''' A sub-formation type (a kind of troop or equipment). Per-target combat arrays run 0 to 99,
''' the per-landscape arrays (CombatModAtt, CombatModDef, ExtraRecon) have one entry per
''' landscape type and the per-research arrays (ModelImproveEvent, ModelLastState,
''' ModelPossibleImp, ModelAutoImprovement) one entry per research field; DataClass keeps both
''' in step through its landscape and research add/remove routines. Index links use -1 for none.
''' Sprite IDs are rebuilt by LoadSprites and the Temp* costs are working values; neither is
''' saved.
''' </summary>
<Serializable()> _
Public Class SFTypeClass
    Implements ISerializable

    Public Name As String
    Public Description As String
    ''' <summary>
    ''' The troop type window shows 0, 1 and 2 as land, navy and air, and any other value as a plain
    ''' number.
    ''' </summary>
    Public Theater As Integer
    ''' <summary>
    ''' Used as an index into the 0 to 99 per-target arrays of other types. The troop type window
    ''' lists each distinct UnitGroup once, sorted, and shows only groups in 0 to 99.
    ''' </summary>
    Public UnitGroup As Integer
    Public ReinforcementType As Integer
    ''' <summary>
    ''' When it is in 0 to 99, the troop type window also shows the non-empty TempString entry at
    ''' this index as the movement type's name.
    ''' </summary>
    Public MoveType As Integer
    Public MoveRedux As Integer
    Public PowerPts As Integer
    Public StaffPts As Integer
    Public StaffCombatMod As Single
    Public ApMod As Single
    Public AirAPRule As Integer
    Public ReadinessLoss As Integer
    Public EntrenchPower As Single
    Public EP As Integer

    'combat
    Public DefPower As Integer
    Public Attacks As Integer
    Public MaxAttacked As Integer
    Public ArtRange As Integer
    Public ArtSFType As Integer
    Public AntiStrucPts As Integer
    Public AntiSupplyRange As Integer
    Public BackBench As Boolean
    ''' <summary>
    ''' Indexed by target group, 0 to 99.
    ''' </summary>
    Public AttackPower(99) As Integer
    ''' <summary>
    ''' Defending counterpart of AttackPower, indexed the same way. The troop type window shows each
    ''' pair as attacking / defending.
    ''' </summary>
    Public AttackPowerDef(99) As Integer
    Public AttackArt(99) As Integer
    ''' <summary>
    ''' Hit points against each target group when attacking; HitPointsDef is the defending
    ''' counterpart.
    ''' </summary>
    Public HitPoints(99) As Integer
    Public HitPointsDef(99) As Integer
    ''' <summary>
    ''' Percentage weight of the type in each AI group role, 0 to 49.
    ''' </summary>
    Public AIRoleScore(49) As Integer
    ''' <summary>
    ''' Per landscape type, 0 to LandscapeTypeCounter.
    ''' </summary>
    Public CombatModAtt(0) As Single
    Public CombatModDef(0) As Single
    Public ExtraRecon(0) As Integer

    'supply and transport
    Public BasicSupplyNeed As Integer
    Public SupplyCarry As Integer
    Public CarryCap As Integer
    Public Weight As Integer
    Public Cap As Integer
    Public RailCap As Integer
    Public DontReturnFromHQ As Boolean
    Public FuelForMove As Integer
    Public FuelForAttack As Integer
    ''' <summary>
    ''' Regime slot that holds the fuel, -1 for none.
    ''' </summary>
    Public FuelRegimeVar As Integer

    'display
    Public Ratio As Integer
    Public Unique As Boolean
    Public SymbolGroup As Integer
    Public SymbolWeight As Integer
    Public SymbolOverrule As Boolean
    Public UsePeopleGraphics As Integer
    Public SymbolFileName As String
    Public SymbolSpriteID As Integer
    Public PicFileName As String
    Public PicSpriteID As Integer
    Public SidewaysFileName As String
    Public SidewaysSpriteID As Integer
    ''' <summary>
    ''' Alternative graphics and names, 0 to ExtraCounter (-1 for none), used when the regime's or
    ''' people's ExtraGraphicUse equals ExtraCode.
    ''' </summary>
    Public ExtraCounter As Integer
    ''' <summary>
    ''' Entries 0 to ExtraCounter are used. A new type keeps one unused slot with ExtraCounter at
    ''' -1, and the load constructor replaces these arrays with the saved ones.
    ''' </summary>
    Public ExtraCode(0) As Integer
    Public ExtraName(0) As String
    Public ExtraSymbolFileName(0) As String
    ''' <summary>
    ''' The sprite-ID arrays are not saved. The load constructor and LoadSprites resize them to
    ''' ExtraCounter.
    ''' </summary>
    Public ExtraSymbolSpriteID(0) As Integer
    Public ExtraPicFileName(0) As String
    Public ExtraPicSpriteID(0) As Integer
    Public LogoString(99) As String
    Public SFTypeVar(99) As Integer

    'links
    Public CopyDataFrom As Integer
    ''' <summary>
    ''' Index of another type, or -1. The troop type window names the target only when the index is
    ''' in 0 to SFTypeCounter, and shows UpgradeCost in brackets after it.
    ''' </summary>
    Public UpgradeToo As Integer
    Public UpgradeCost As Integer

    'models
    Public ModelID As Integer
    Public ModelName As String
    ''' <summary>
    ''' The design panel refuses a new model when GetStringListByID returns -1 for this value.
    ''' </summary>
    Public ModelNameList As Integer
    ''' <summary>
    ''' The design panel offers a new model only from types where this is True.
    ''' </summary>
    Public ModelIsBase As Boolean
    Public ModelBaseModel As Integer
    Public ModelLevel As Integer
    Public ModelMark As Integer
    Public ModelVersion As Integer
    ''' <summary>
    ''' A type counts as the regime's own model, which can be improved or upgraded, only when
    ''' ModelID is above 0 and this equals the regime whose turn it is.
    ''' </summary>
    Public ModelRegime As Integer
    ''' <summary>
    ''' When -1, design steps are paid in the regime's research points (ResPts); otherwise this is
    ''' the regime slot index that pays, and the design panel shows that slot's name.
    ''' </summary>
    Public ModelCostType As Integer
    Public ModelItemType As Integer
    Public ModelNewEvent As Integer
    Public ModelInitialEvent As Integer
    Public ModelInitialForAll As Boolean
    Public ModelSFTypeUpgrade As Single
    ''' <summary>
    ''' Ten research fields, 0 to 9, tied to the model.
    ''' </summary>
    Public ModelResearch(9) As Integer
    ''' <summary>
    ''' Per research field, 0 to ResearchCounter.
    ''' </summary>
    Public ModelImproveEvent(0) As Integer
    ''' <summary>
    ''' The improvement cost counts research field f only when this entry is 0, ModelImproveEvent(f)
    ''' is above 0, and the regime has researched f.
    ''' </summary>
    Public ModelLastState(0) As Integer
    Public ModelPossibleImp(0) As Integer
    Public ModelAutoImprovement(0) As Boolean
    Public ModelVariantCounter As Integer
    Public ModelVariantCheck(0) As Integer
    Public ModelVariantExec(0) As Integer

    'not saved
    Public TempNewCost As Integer
    Public TempNewLevels As Integer
    Public TempImproveCost As Integer
    Public TempUpgradeCost As Integer
    Public TempUpgradeLevels As Integer

    ''' <summary>
    ''' The first argument is ignored. The per-landscape arrays get landscapecounter + 1 entries
    ''' (modifiers 1, recon 0) and the per-research arrays researchcounter + 1 entries (no event,
    ''' state 0), so with no research yet they are empty.
    ''' </summary>
    Public Sub New(ByVal hardcoded As Integer, ByVal landscapecounter As Integer, ByVal researchcounter As Integer)
        Dim a As Integer
        Name = "New SFType"
        Description = ""
        ModelName = ""
        SymbolFileName = "systemgraphics/trans.bmp"
        PicFileName = "systemgraphics/trans.bmp"
        SidewaysFileName = "systemgraphics/trans.bmp"
        StaffCombatMod = 1
        ApMod = 1
        ArtSFType = -1
        FuelRegimeVar = -1
        ExtraCounter = -1
        CopyDataFrom = -1
        UpgradeToo = -1
        ModelID = -1
        ModelNameList = -1
        ModelBaseModel = -1
        ModelRegime = -1
        ModelCostType = -1
        ModelItemType = -1
        ModelNewEvent = -1
        ModelInitialEvent = -1
        ModelVariantCounter = -1

        ' ReDim without Preserve gives landscapecounter + 1 zeroed entries. ExtraRecon stays at 0,
        ' and the loop below sets the combat modifiers to 1 (no change).
        ReDim CombatModAtt(landscapecounter)
        ReDim CombatModDef(landscapecounter)
        ReDim ExtraRecon(landscapecounter)
        For a = 0 To landscapecounter
            CombatModAtt(a) = 1
            CombatModDef(a) = 1
        Next

        For a = 0 To 9
            ' A -1 entry falls outside 0 to ResearchCounter, so the design panel's cost pass skips
            ' it.
            ModelResearch(a) = -1
        Next
        ' With researchcounter at -1, ReDim(-1) makes zero-length arrays. AddResField then reads
        ' an upper bound of -1 and adds entry 0.
        ReDim ModelImproveEvent(researchcounter)
        ReDim ModelLastState(researchcounter)
        ReDim ModelPossibleImp(researchcounter)
        ReDim ModelAutoImprovement(researchcounter)
        For a = 0 To researchcounter
            ModelImproveEvent(a) = -1
        Next
    End Sub

    ''' <summary>
    ''' Adds the entry of a new research field at the end of the per-research arrays.
    ''' </summary>
    Public Sub AddResField()
        ' The new upper bound is the old one plus 1. Example: with fields 0 to 3, n is 4; with an
        ' empty array, n is 0.
        Dim n As Integer = ModelImproveEvent.GetUpperBound(0) + 1
        ReDim Preserve ModelImproveEvent(n)
        ReDim Preserve ModelLastState(n)
        ReDim Preserve ModelPossibleImp(n)
        ReDim Preserve ModelAutoImprovement(n)
        ' The new field starts with -1 (no improve event). ReDim Preserve leaves the other arrays'
        ' new entries at 0 or False.
        ModelImproveEvent(n) = -1
    End Sub

    ''' <summary>
    ''' Drops the entry of research field nr from the per-research arrays; later fields move down
    ''' one place, as the research list itself does.
    ''' </summary>
    Public Sub RemoveResField(ByVal nr As Integer)
        Dim a As Integer
        ' n is the current last index. Example: with n at 4 and nr at 1, entries 2 to 4 move to 1
        ' to 3, and the trim keeps 0 to 3. With nr equal to n, nothing moves and only the trim
        ' runs.
        Dim n As Integer = ModelImproveEvent.GetUpperBound(0)
        For a = nr To n - 1
            ModelImproveEvent(a) = ModelImproveEvent(a + 1)
            ModelLastState(a) = ModelLastState(a + 1)
            ModelPossibleImp(a) = ModelPossibleImp(a + 1)
            ModelAutoImprovement(a) = ModelAutoImprovement(a + 1)
        Next
        ' Drops the last entry, which the shift has left as a duplicate. With n at 0, the arrays
        ' become zero-length.
        ReDim Preserve ModelImproveEvent(n - 1)
        ReDim Preserve ModelLastState(n - 1)
        ReDim Preserve ModelPossibleImp(n - 1)
        ReDim Preserve ModelAutoImprovement(n - 1)
    End Sub

    ''' <summary>
    ''' Deep copy by a round trip through GetObjectData and the load constructor. The copy's
    ''' sprite IDs are 0 and its Temp* values 0 until the caller runs LoadSprites.
    ''' </summary>
    Public Function Clone() As SFTypeClass
        Dim formatter As New BinaryFormatter()
        Dim stream As New MemoryStream()
        formatter.Serialize(stream, Me)
        ' The stream must be rewound after Serialize, or Deserialize would start reading at the
        ' end of the written data.
        stream.Position = 0
        ' Deserialize runs the protected load constructor, which builds new arrays from the
        ' stream. The copy therefore shares no array with this instance.
        Return CType(formatter.Deserialize(stream), SFTypeClass)
    End Function

    ''' <summary>
    ''' Frees every bitmap LoadSprites took: symbol, picture, sideways picture and the extra
    ''' symbols and pictures.
    ''' </summary>
    Public Sub Kill()
        Dim a As Integer
        ' Releases the IDs LoadSprites stored. Running LoadSprites again without Kill adds the
        ' files once more.
        BitmapStore.RemoveBitmapNr(SymbolSpriteID)
        BitmapStore.RemoveBitmapNr(PicSpriteID)
        BitmapStore.RemoveBitmapNr(SidewaysSpriteID)
        ' With ExtraCounter at -1 the loop does not run, so only the three main bitmaps are
        ' released.
        For a = 0 To ExtraCounter
            BitmapStore.RemoveBitmapNr(ExtraSymbolSpriteID(a))
            BitmapStore.RemoveBitmapNr(ExtraPicSpriteID(a))
        Next
    End Sub

    ''' <summary>
    ''' Turns every file name into a bitmap ID. Symbols are sprites, pictures are not.
    ''' </summary>
    Public Sub LoadSprites()
        Dim a As Integer
        SymbolSpriteID = BitmapStore.AddFile(SymbolFileName, False, True)
        ' The middle argument is False for every file here. The last argument is True only for the
        ' symbol sprites.
        PicSpriteID = BitmapStore.AddFile(PicFileName, False, False)
        SidewaysSpriteID = BitmapStore.AddFile(SidewaysFileName, False, False)
        ' The ReDim drops any IDs already held and sizes the arrays to ExtraCounter, matching the
        ' loop below. With ExtraCounter at -1, the arrays are kept and the loop does not run.
        If ExtraCounter > -1 Then
            ReDim ExtraSymbolSpriteID(ExtraCounter)
            ReDim ExtraPicSpriteID(ExtraCounter)
        End If
        For a = 0 To ExtraCounter
            ExtraSymbolSpriteID(a) = BitmapStore.AddFile(ExtraSymbolFileName(a), False, True)
            ExtraPicSpriteID(a) = BitmapStore.AddFile(ExtraPicFileName(a), False, False)
        Next
    End Sub

    ''' <summary>
    ''' Each key must match the name the load constructor reads, so a new saved field needs a line
    ''' both here and there. SerializationInfo throws when a loaded save lacks a key the constructor
    ''' asks for. Sprite IDs and Temp* values are left out.
    ''' </summary>
    Public Overridable Sub GetObjectData(ByVal info As SerializationInfo, ByVal context As StreamingContext) Implements ISerializable.GetObjectData
        info.AddValue("Name", Name)
        info.AddValue("Description", Description)
        info.AddValue("Theater", Theater)
        info.AddValue("UnitGroup", UnitGroup)
        info.AddValue("ReinforcementType", ReinforcementType)
        info.AddValue("MoveType", MoveType)
        info.AddValue("MoveRedux", MoveRedux)
        info.AddValue("PowerPts", PowerPts)
        info.AddValue("StaffPts", StaffPts)
        info.AddValue("StaffCombatMod", StaffCombatMod)
        info.AddValue("ApMod", ApMod)
        info.AddValue("AirAPRule", AirAPRule)
        info.AddValue("ReadinessLoss", ReadinessLoss)
        info.AddValue("EntrenchPower", EntrenchPower)
        info.AddValue("EP", EP)
        info.AddValue("DefPower", DefPower)
        info.AddValue("Attacks", Attacks)
        info.AddValue("MaxAttacked", MaxAttacked)
        info.AddValue("ArtRange", ArtRange)
        info.AddValue("ArtSFType", ArtSFType)
        info.AddValue("AntiStrucPts", AntiStrucPts)
        info.AddValue("AntiSupplyRange", AntiSupplyRange)
        info.AddValue("BackBench", BackBench)
        info.AddValue("AttackPower", AttackPower)
        info.AddValue("AttackPowerDef", AttackPowerDef)
        info.AddValue("AttackArt", AttackArt)
        info.AddValue("HitPoints", HitPoints)
        info.AddValue("HitPointsDef", HitPointsDef)
        info.AddValue("AIRoleScore", AIRoleScore)
        ' The per-landscape arrays are saved at their current length, so a loaded type has as many
        ' entries as there were landscape types when it was saved.
        info.AddValue("CombatModAtt", CombatModAtt)
        info.AddValue("CombatModDef", CombatModDef)
        info.AddValue("ExtraRecon", ExtraRecon)
        info.AddValue("BasicSupplyNeed", BasicSupplyNeed)
        info.AddValue("SupplyCarry", SupplyCarry)
        info.AddValue("CarryCap", CarryCap)
        info.AddValue("Weight", Weight)
        info.AddValue("Cap", Cap)
        info.AddValue("RailCap", RailCap)
        info.AddValue("DontReturnFromHQ", DontReturnFromHQ)
        info.AddValue("FuelForMove", FuelForMove)
        info.AddValue("FuelForAttack", FuelForAttack)
        info.AddValue("FuelRegimeVar", FuelRegimeVar)
        info.AddValue("Ratio", Ratio)
        info.AddValue("Unique", Unique)
        info.AddValue("SymbolGroup", SymbolGroup)
        info.AddValue("SymbolWeight", SymbolWeight)
        info.AddValue("SymbolOverrule", SymbolOverrule)
        info.AddValue("UsePeopleGraphics", UsePeopleGraphics)
        info.AddValue("SymbolFileName", SymbolFileName)
        info.AddValue("PicFileName", PicFileName)
        info.AddValue("SidewaysFileName", SidewaysFileName)
        info.AddValue("ExtraCounter", ExtraCounter)
        info.AddValue("ExtraCode", ExtraCode)
        info.AddValue("ExtraName", ExtraName)
        info.AddValue("ExtraSymbolFileName", ExtraSymbolFileName)
        info.AddValue("ExtraPicFileName", ExtraPicFileName)
        info.AddValue("LogoString", LogoString)
        info.AddValue("SFTypeVar", SFTypeVar)
        info.AddValue("CopyDataFrom", CopyDataFrom)
        info.AddValue("UpgradeToo", UpgradeToo)
        info.AddValue("UpgradeCost", UpgradeCost)
        info.AddValue("ModelID", ModelID)
        info.AddValue("ModelName", ModelName)
        info.AddValue("ModelNameList", ModelNameList)
        info.AddValue("ModelIsBase", ModelIsBase)
        info.AddValue("ModelBaseModel", ModelBaseModel)
        info.AddValue("ModelLevel", ModelLevel)
        info.AddValue("ModelMark", ModelMark)
        info.AddValue("ModelVersion", ModelVersion)
        info.AddValue("ModelRegime", ModelRegime)
        info.AddValue("ModelCostType", ModelCostType)
        info.AddValue("ModelItemType", ModelItemType)
        info.AddValue("ModelNewEvent", ModelNewEvent)
        info.AddValue("ModelInitialEvent", ModelInitialEvent)
        info.AddValue("ModelInitialForAll", ModelInitialForAll)
        info.AddValue("ModelSFTypeUpgrade", ModelSFTypeUpgrade)
        info.AddValue("ModelResearch", ModelResearch)
        ' The per-research arrays are saved at their current length, which AddResField and
        ' RemoveResField keep aligned with the research list.
        info.AddValue("ModelImproveEvent", ModelImproveEvent)
        info.AddValue("ModelLastState", ModelLastState)
        info.AddValue("ModelPossibleImp", ModelPossibleImp)
        info.AddValue("ModelAutoImprovement", ModelAutoImprovement)
        info.AddValue("ModelVariantCounter", ModelVariantCounter)
        info.AddValue("ModelVariantCheck", ModelVariantCheck)
        info.AddValue("ModelVariantExec", ModelVariantExec)
    End Sub

    ''' <summary>
    ''' Reads back the names GetObjectData writes and sizes the extra sprite-ID arrays to
    ''' ExtraCounter for LoadSprites.
    ''' </summary>
    Protected Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)
        Name = info.GetString("Name")
        Description = info.GetString("Description")
        Theater = info.GetInt32("Theater")
        UnitGroup = info.GetInt32("UnitGroup")
        ReinforcementType = info.GetInt32("ReinforcementType")
        MoveType = info.GetInt32("MoveType")
        MoveRedux = info.GetInt32("MoveRedux")
        PowerPts = info.GetInt32("PowerPts")
        StaffPts = info.GetInt32("StaffPts")
        StaffCombatMod = info.GetSingle("StaffCombatMod")
        ApMod = info.GetSingle("ApMod")
        AirAPRule = info.GetInt32("AirAPRule")
        ReadinessLoss = info.GetInt32("ReadinessLoss")
        EntrenchPower = info.GetSingle("EntrenchPower")
        EP = info.GetInt32("EP")
        DefPower = info.GetInt32("DefPower")
        Attacks = info.GetInt32("Attacks")
        MaxAttacked = info.GetInt32("MaxAttacked")
        ArtRange = info.GetInt32("ArtRange")
        ArtSFType = info.GetInt32("ArtSFType")
        AntiStrucPts = info.GetInt32("AntiStrucPts")
        AntiSupplyRange = info.GetInt32("AntiSupplyRange")
        BackBench = info.GetBoolean("BackBench")
        ' The default array only supplies the element type. The loaded array replaces it, so its
        ' length is whatever was saved.
        AttackPower = CType(info.GetValue("AttackPower", AttackPower.GetType), Integer())
        AttackPowerDef = CType(info.GetValue("AttackPowerDef", AttackPowerDef.GetType), Integer())
        AttackArt = CType(info.GetValue("AttackArt", AttackArt.GetType), Integer())
        HitPoints = CType(info.GetValue("HitPoints", HitPoints.GetType), Integer())
        HitPointsDef = CType(info.GetValue("HitPointsDef", HitPointsDef.GetType), Integer())
        AIRoleScore = CType(info.GetValue("AIRoleScore", AIRoleScore.GetType), Integer())
        ' These arrays come back at their saved length and are not resized to the current
        ' landscape count here.
        CombatModAtt = CType(info.GetValue("CombatModAtt", CombatModAtt.GetType), Single())
        CombatModDef = CType(info.GetValue("CombatModDef", CombatModDef.GetType), Single())
        ExtraRecon = CType(info.GetValue("ExtraRecon", ExtraRecon.GetType), Integer())
        BasicSupplyNeed = info.GetInt32("BasicSupplyNeed")
        SupplyCarry = info.GetInt32("SupplyCarry")
        CarryCap = info.GetInt32("CarryCap")
        Weight = info.GetInt32("Weight")
        Cap = info.GetInt32("Cap")
        RailCap = info.GetInt32("RailCap")
        DontReturnFromHQ = info.GetBoolean("DontReturnFromHQ")
        FuelForMove = info.GetInt32("FuelForMove")
        FuelForAttack = info.GetInt32("FuelForAttack")
        FuelRegimeVar = info.GetInt32("FuelRegimeVar")
        Ratio = info.GetInt32("Ratio")
        Unique = info.GetBoolean("Unique")
        SymbolGroup = info.GetInt32("SymbolGroup")
        SymbolWeight = info.GetInt32("SymbolWeight")
        SymbolOverrule = info.GetBoolean("SymbolOverrule")
        UsePeopleGraphics = info.GetInt32("UsePeopleGraphics")
        SymbolFileName = info.GetString("SymbolFileName")
        PicFileName = info.GetString("PicFileName")
        SidewaysFileName = info.GetString("SidewaysFileName")
        ' ExtraCounter is read first because the two ReDims below size the unsaved sprite-ID
        ' arrays from it.
        ExtraCounter = info.GetInt32("ExtraCounter")
        ExtraCode = CType(info.GetValue("ExtraCode", ExtraCode.GetType), Integer())
        ExtraName = CType(info.GetValue("ExtraName", ExtraName.GetType), String())
        ExtraSymbolFileName = CType(info.GetValue("ExtraSymbolFileName", ExtraSymbolFileName.GetType), String())
        ExtraPicFileName = CType(info.GetValue("ExtraPicFileName", ExtraPicFileName.GetType), String())
        ' With ExtraCounter at -1, the one-slot sprite-ID arrays from the field declarations stay
        ' as they are.
        If ExtraCounter > -1 Then
            ReDim ExtraSymbolSpriteID(ExtraCounter)
            ReDim ExtraPicSpriteID(ExtraCounter)
        End If
        LogoString = CType(info.GetValue("LogoString", LogoString.GetType), String())
        SFTypeVar = CType(info.GetValue("SFTypeVar", SFTypeVar.GetType), Integer())
        CopyDataFrom = info.GetInt32("CopyDataFrom")
        UpgradeToo = info.GetInt32("UpgradeToo")
        UpgradeCost = info.GetInt32("UpgradeCost")
        ModelID = info.GetInt32("ModelID")
        ModelName = info.GetString("ModelName")
        ModelNameList = info.GetInt32("ModelNameList")
        ModelIsBase = info.GetBoolean("ModelIsBase")
        ModelBaseModel = info.GetInt32("ModelBaseModel")
        ModelLevel = info.GetInt32("ModelLevel")
        ModelMark = info.GetInt32("ModelMark")
        ModelVersion = info.GetInt32("ModelVersion")
        ModelRegime = info.GetInt32("ModelRegime")
        ModelCostType = info.GetInt32("ModelCostType")
        ModelItemType = info.GetInt32("ModelItemType")
        ModelNewEvent = info.GetInt32("ModelNewEvent")
        ModelInitialEvent = info.GetInt32("ModelInitialEvent")
        ModelInitialForAll = info.GetBoolean("ModelInitialForAll")
        ModelSFTypeUpgrade = info.GetSingle("ModelSFTypeUpgrade")
        ModelResearch = CType(info.GetValue("ModelResearch", ModelResearch.GetType), Integer())
        ' The per-research arrays are restored at their saved length. RemoveResField and
        ' AddResField index them by research field number.
        ModelImproveEvent = CType(info.GetValue("ModelImproveEvent", ModelImproveEvent.GetType), Integer())
        ModelLastState = CType(info.GetValue("ModelLastState", ModelLastState.GetType), Integer())
        ModelPossibleImp = CType(info.GetValue("ModelPossibleImp", ModelPossibleImp.GetType), Integer())
        ModelAutoImprovement = CType(info.GetValue("ModelAutoImprovement", ModelAutoImprovement.GetType), Boolean())
        ModelVariantCounter = info.GetInt32("ModelVariantCounter")
        ModelVariantCheck = CType(info.GetValue("ModelVariantCheck", ModelVariantCheck.GetType), Integer())
        ModelVariantExec = CType(info.GetValue("ModelVariantExec", ModelVariantExec.GetType), Integer())
    End Sub
End Class
