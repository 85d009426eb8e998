Imports System.Runtime.Serialization
Imports System.IO
Imports System.Runtime.Serialization.Formatters.Binary

''' <summary>
''' One side of the scenario: its looks, diplomacy, resources and statistics, its message queue,
''' action cards, AI memory and the history its turn replay is built from. Per-regime arrays
''' (RegimeRel, RegimeOffer) have one entry per regime, ResField one per research field, and the
''' per-map arrays (AIVP, AIPower, AIDefense, OldAINarrow, History*) one MapMatrix2 per map; DataClass
''' keeps them in step through AddRegime/Removeregime, AddResField/RemoveResField and
''' AddMap/RemoveMap. Temp* fields and sprite IDs are not saved.
''' </summary>
<Serializable()> _
Public Class RegimeClass
    Implements ISerializable

    Public Name As String
    ''' <summary>
    ''' Counter colour (0 to 255 per channel).
    ''' </summary>
    Public Red As Integer
    Public Green As Integer
    Public Blue As Integer
    ''' <summary>
    ''' Colour of the symbols and text drawn on the counter.
    ''' </summary>
    Public Red2 As Integer
    Public Green2 As Integer
    Public Blue2 As Integer
    Public HQSpriteFileName As String
    Public HQSpriteNr As Integer
    ''' <summary>
    ''' True draws the HQ sprite untinted.
    ''' </summary>
    Public HQSpriteOverrule As Boolean
    Public NationalIconFileName As String
    Public NationalIconSprite As Integer
    ''' <summary>
    ''' Draws the unit symbols mirrored.
    ''' </summary>
    Public Mirror As Boolean
    ''' <summary>
    ''' Extra graphic code matched against SFTypeClass.ExtraCode; -1 for none.
    ''' </summary>
    Public ExtraGraphicUse As Integer
    Public People As Integer
    ''' <summary>
    ''' The regime this one is a puppet of, -1 for none.
    ''' </summary>
    Public UberRegime As Integer
    Public AI As Boolean
    Public Sleep As Boolean
    Public DipBlock As Boolean
    ''' <summary>
    ''' Name part and running number for new units ("12th Division") and HQs.
    ''' </summary>
    Public UnitName As String
    Public UnitNumber As Integer
    Public HQName As String
    Public HQNumber As Integer
    ''' <summary>
    ''' Index of the string list commanders are named from, -1 for none.
    ''' </summary>
    Public OfficerPool As Integer
    ''' <summary>
    ''' Percent applied to the people's base morale.
    ''' </summary>
    Public BaseMorale As Integer
    ''' <summary>
    ''' Production bonus in percent while the regime is AI controlled.
    ''' </summary>
    Public ProdBonus As Integer
    Public ResPts As Integer

    ''' <summary>
    ''' Relation towards each regime: 0 war, 1 peace, 2 alliance.
    ''' </summary>
    Public RegimeRel(0) As Integer
    ''' <summary>
    ''' Pending diplomatic offer towards each regime, 0 for none.
    ''' </summary>
    Public RegimeOffer(0) As Integer
    ''' <summary>
    ''' True for each research field the regime has.
    ''' </summary>
    Public ResField(0) As Boolean

    Public RegimeSlot(499) As Integer
    Public LastTempRegimeSlotPredict(499) As Integer
    Public TempRegimeSlotPredict(499) As Integer
    Public TempRegimeSlotIncrease(499) As Integer

    ''' <summary>
    ''' Statistics per round: SProd(itemtype, round); SKills, SLoss, SPresent (sftype, round);
    ''' ExtraStat(0 to 2, round) holds the regime slots named by rules 650 to 652.
    ''' </summary>
    Public SProd(0, 0) As Integer
    Public SKills(0, 0) As Integer
    Public SLoss(0, 0) As Integer
    Public SPresent(0, 0) As Integer
    Public ExtraStat(2, 0) As Integer
    ''' <summary>
    ''' Anti-supply totals: kills per sftype, production lost per item type, supply lost.
    ''' </summary>
    Public SASKilled(0) As Integer
    Public SASProdLost(0) As Integer
    Public SASSupplyLost As Integer

    ''' <summary>
    ''' Message queue; MessCounter is the highest index, -1 when empty. The Mes* arrays are grown
    ''' with the Mess* arrays by the callers.
    ''' </summary>
    Public MessCounter As Integer
    Public MessString(0) As String
    Public MessBackPic(0) As Integer
    Public MessFrontPic(0) As Integer
    Public MessWav(0) As String
    Public MesStyle(0) As Integer
    Public MesNote(0) As String
    Public MesNote2(0) As String

    ''' <summary>
    ''' Action cards in hand, as indices into DataClass.ActionCardObj; -1 counter means none.
    ''' </summary>
    Public ActionCardCounter As Integer
    Public ActionCard(0) As Integer
    ''' <summary>
    ''' Cards recorded as played, with the round each was recorded in.
    ''' </summary>
    Public ActionCardHistoryCounter As Integer
    Public ActionCardHistory(0) As Integer
    Public ActionCardHistoryRound(0) As Integer

    ''' <summary>
    ''' AI settings: AIConservative is a factor (1 = normal), AIHelpCombat a combat bonus percent.
    ''' </summary>
    Public AIConservative As Single
    Public AIHelpCombat As Integer
    Public AIStance As Integer
    ''' <summary>
    ''' Per map. AIDefense stays Nothing until a script sets a value.
    ''' </summary>
    Public AIVP(0) As MapMatrix2
    Public AIPower(0) As MapMatrix2
    Public AIDefense(0) As MapMatrix2
    Public OldAINarrow(0) As MapMatrix2
    ''' <summary>
    ''' AI groups kept between turns, indices 0 to AIGroupCounter.
    ''' </summary>
    Public AIGroupCounter As Integer
    Public AIGroupType(0) As Integer
    Public AIGroupName(0) As String
    Public AIGroupHis(0) As Integer
    Public AIGroupLastAttack(0) As Integer
    Public AIGroupLastDefend(0) As Integer
    Public AIGroupLastFollowUp(0) As Integer
    Public AIGroupLastFallBack(0) As Integer

    ''' <summary>
    ''' Transfers from another scenario asked for by load events.
    ''' </summary>
    Public LoadTransferUnit As Boolean
    Public LoadAreaSlot As Integer
    Public LoadPerHex As Integer
    Public LoadResearchTransfer As Boolean
    Public LoadTransferHistorical As Boolean

    ''' <summary>
    ''' Replay: the situation per map at the start (force, sftype, owner, historical unit, depth
    ''' per hex), then the recorded hex changes HistoryStep(0 to HistoryStepCounter).
    ''' </summary>
    Public HistoryForce(0) As MapMatrix2
    Public HistorySFType(0) As MapMatrix2
    Public HistoryOwner(0) As MapMatrix2
    Public HistoryHis(0) As MapMatrix2
    Public HistoryDepth(0) As MapMatrix2
    Public HistoryStepCounter As Integer
    Public HistoryStep(0) As HistoryStepClass

    ''' <summary>
    ''' Counter backgrounds in the regime colour, built on first use by the DoTempCounter* subs.
    ''' </summary>
    Public TempCounter As Bitmap
    Public TempCounterHigh As Bitmap
    Public TempCounterBig As Bitmap
    Public TempCounterBigHigh As Bitmap
    Public TempCountersmall As Bitmap
    Public TempCountersmallHigh As Bitmap

    ''' <summary>
    ''' Sizes the per-regime arrays to regcounter, ResField to rescounter, the statistics to the
    ''' scenario's item and sf types and round, and builds the per-map matrices from data's maps.
    ''' </summary>
    Public Sub New(ByVal hardcoded As Integer, ByVal regcounter As Integer, ByVal rescounter As Integer, ByVal data As DataClass)
        Dim m As Integer
        Name = "New Regime"
        Red = 128
        Green = 128
        Blue = 128
        Red2 = 255
        Green2 = 255
        Blue2 = 255
        HQSpriteFileName = "systemgraphics/trans.bmp"
        NationalIconFileName = "systemgraphics/trans.bmp"
        ExtraGraphicUse = -1
        UberRegime = -1
        UnitName = "Division"
        HQName = "Corps"
        OfficerPool = -1
        BaseMorale = 100
        AIConservative = 1
        MessCounter = -1
        ActionCardCounter = -1
        ActionCardHistoryCounter = -1
        AIGroupCounter = -1
        HistoryStepCounter = -1

        ReDim RegimeRel(regcounter)
        ReDim RegimeOffer(regcounter)
        ReDim ResField(rescounter)
        ' DataClass's constructor makes regime 0 before it sets ItemTypeCounter to -1; SProd's
        ' item rows must match ItemTypeCounter, as AddItemType can only ReDim Preserve its rounds.
        Dim items As Integer = data.ItemTypeCounter
        If items > -1 AndAlso IsNothing(data.ItemTypeObj(items)) Then items = -1
        ReDim SProd(items, data.Round + 1)
        ReDim SASProdLost(items)
        ReDim SKills(data.SFTypeCounter, data.Round + 1)
        ReDim SLoss(data.SFTypeCounter, data.Round + 1)
        ReDim SPresent(data.SFTypeCounter, data.Round + 1)
        ReDim SASKilled(data.SFTypeCounter)
        ReDim ExtraStat(2, data.Round + 1)

        ReDim AIVP(data.MapCounter)
        ReDim AIPower(data.MapCounter)
        ReDim AIDefense(data.MapCounter)
        ReDim OldAINarrow(data.MapCounter)
        ReDim HistoryForce(data.MapCounter)
        ReDim HistorySFType(data.MapCounter)
        ReDim HistoryOwner(data.MapCounter)
        ReDim HistoryHis(data.MapCounter)
        ReDim HistoryDepth(data.MapCounter)
        For m = 0 To data.MapCounter
            SetMapMatrices(m, data.MapObj(m).MapWidth, data.MapObj(m).MapHeight)
        Next
    End Sub

    ''' <summary>
    ''' Fills map slot m of every per-map array except AIDefense with a blank matrix of w by h.
    ''' </summary>
    Private Sub SetMapMatrices(ByVal m As Integer, ByVal w As Integer, ByVal h As Integer)
        AIVP(m) = New MapMatrix2(w, h)
        AIPower(m) = New MapMatrix2(w, h)
        OldAINarrow(m) = New MapMatrix2(w, h)
        HistoryForce(m) = New MapMatrix2(w, h)
        HistorySFType(m) = New MapMatrix2(w, h)
        HistoryOwner(m) = New MapMatrix2(w, h)
        HistoryHis(m) = New MapMatrix2(w, h)
        HistoryDepth(m) = New MapMatrix2(w, h)
    End Sub

    Public Overridable Sub GetObjectData(ByVal info As SerializationInfo, ByVal context As StreamingContext) Implements ISerializable.GetObjectData
        info.AddValue("Name", Name)
        info.AddValue("Red", Red)
        info.AddValue("Green", Green)
        info.AddValue("Blue", Blue)
        info.AddValue("Red2", Red2)
        info.AddValue("Green2", Green2)
        info.AddValue("Blue2", Blue2)
        info.AddValue("HQSpriteFileName", HQSpriteFileName)
        info.AddValue("HQSpriteOverrule", HQSpriteOverrule)
        info.AddValue("NationalIconFileName", NationalIconFileName)
        info.AddValue("Mirror", Mirror)
        info.AddValue("ExtraGraphicUse", ExtraGraphicUse)
        info.AddValue("People", People)
        info.AddValue("UberRegime", UberRegime)
        info.AddValue("AI", AI)
        info.AddValue("Sleep", Sleep)
        info.AddValue("DipBlock", DipBlock)
        info.AddValue("UnitName", UnitName)
        info.AddValue("UnitNumber", UnitNumber)
        info.AddValue("HQName", HQName)
        info.AddValue("HQNumber", HQNumber)
        info.AddValue("OfficerPool", OfficerPool)
        info.AddValue("BaseMorale", BaseMorale)
        info.AddValue("ProdBonus", ProdBonus)
        info.AddValue("ResPts", ResPts)

        info.AddValue("RegimeRel", RegimeRel)
        info.AddValue("RegimeOffer", RegimeOffer)
        info.AddValue("ResField", ResField)
        info.AddValue("RegimeSlot", RegimeSlot)
        info.AddValue("LastTempRegimeSlotPredict", LastTempRegimeSlotPredict)

        info.AddValue("SProd", SProd)
        info.AddValue("SKills", SKills)
        info.AddValue("SLoss", SLoss)
        info.AddValue("SPresent", SPresent)
        info.AddValue("ExtraStat", ExtraStat)
        info.AddValue("SASKilled", SASKilled)
        info.AddValue("SASProdLost", SASProdLost)
        info.AddValue("SASSupplyLost", SASSupplyLost)

        info.AddValue("MessCounter", MessCounter)
        info.AddValue("MessString", MessString)
        info.AddValue("MessBackPic", MessBackPic)
        info.AddValue("MessFrontPic", MessFrontPic)
        info.AddValue("MessWav", MessWav)
        info.AddValue("MesStyle", MesStyle)
        info.AddValue("MesNote", MesNote)
        info.AddValue("MesNote2", MesNote2)

        info.AddValue("ActionCardCounter", ActionCardCounter)
        info.AddValue("ActionCard", ActionCard)
        info.AddValue("ActionCardHistoryCounter", ActionCardHistoryCounter)
        info.AddValue("ActionCardHistory", ActionCardHistory)
        info.AddValue("ActionCardHistoryRound", ActionCardHistoryRound)

        info.AddValue("AIConservative", AIConservative)
        info.AddValue("AIHelpCombat", AIHelpCombat)
        info.AddValue("AIStance", AIStance)
        info.AddValue("AIVP", AIVP)
        info.AddValue("AIPower", AIPower)
        info.AddValue("AIDefense", AIDefense)
        info.AddValue("OldAINarrow", OldAINarrow)
        info.AddValue("AIGroupCounter", AIGroupCounter)
        info.AddValue("AIGroupType", AIGroupType)
        info.AddValue("AIGroupName", AIGroupName)
        info.AddValue("AIGroupHis", AIGroupHis)
        info.AddValue("AIGroupLastAttack", AIGroupLastAttack)
        info.AddValue("AIGroupLastDefend", AIGroupLastDefend)
        info.AddValue("AIGroupLastFollowUp", AIGroupLastFollowUp)
        info.AddValue("AIGroupLastFallBack", AIGroupLastFallBack)

        info.AddValue("LoadTransferUnit", LoadTransferUnit)
        info.AddValue("LoadAreaSlot", LoadAreaSlot)
        info.AddValue("LoadPerHex", LoadPerHex)
        info.AddValue("LoadResearchTransfer", LoadResearchTransfer)
        info.AddValue("LoadTransferHistorical", LoadTransferHistorical)

        info.AddValue("HistoryForce", HistoryForce)
        info.AddValue("HistorySFType", HistorySFType)
        info.AddValue("HistoryOwner", HistoryOwner)
        info.AddValue("HistoryHis", HistoryHis)
        info.AddValue("HistoryDepth", HistoryDepth)
        info.AddValue("HistoryStepCounter", HistoryStepCounter)
        info.AddValue("HistoryStep", HistoryStep)
    End Sub

    ''' <summary>
    ''' Reads back every key GetObjectData writes. The Temp* slot arrays come back zeroed and the
    ''' counter bitmaps Nothing; LoadSprites rebuilds the sprite IDs.
    ''' </summary>
    Protected Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)
        Name = info.GetString("Name")
        Red = info.GetInt32("Red")
        Green = info.GetInt32("Green")
        Blue = info.GetInt32("Blue")
        Red2 = info.GetInt32("Red2")
        Green2 = info.GetInt32("Green2")
        Blue2 = info.GetInt32("Blue2")
        HQSpriteFileName = info.GetString("HQSpriteFileName")
        HQSpriteOverrule = info.GetBoolean("HQSpriteOverrule")
        NationalIconFileName = info.GetString("NationalIconFileName")
        Mirror = info.GetBoolean("Mirror")
        ExtraGraphicUse = info.GetInt32("ExtraGraphicUse")
        People = info.GetInt32("People")
        UberRegime = info.GetInt32("UberRegime")
        AI = info.GetBoolean("AI")
        Sleep = info.GetBoolean("Sleep")
        DipBlock = info.GetBoolean("DipBlock")
        UnitName = info.GetString("UnitName")
        UnitNumber = info.GetInt32("UnitNumber")
        HQName = info.GetString("HQName")
        HQNumber = info.GetInt32("HQNumber")
        OfficerPool = info.GetInt32("OfficerPool")
        BaseMorale = info.GetInt32("BaseMorale")
        ProdBonus = info.GetInt32("ProdBonus")
        ResPts = info.GetInt32("ResPts")

        RegimeRel = CType(info.GetValue("RegimeRel", RegimeRel.GetType), Integer())
        RegimeOffer = CType(info.GetValue("RegimeOffer", RegimeOffer.GetType), Integer())
        ResField = CType(info.GetValue("ResField", ResField.GetType), Boolean())
        RegimeSlot = CType(info.GetValue("RegimeSlot", RegimeSlot.GetType), Integer())
        LastTempRegimeSlotPredict = CType(info.GetValue("LastTempRegimeSlotPredict", LastTempRegimeSlotPredict.GetType), Integer())

        SProd = CType(info.GetValue("SProd", SProd.GetType), Integer(,))
        SKills = CType(info.GetValue("SKills", SKills.GetType), Integer(,))
        SLoss = CType(info.GetValue("SLoss", SLoss.GetType), Integer(,))
        SPresent = CType(info.GetValue("SPresent", SPresent.GetType), Integer(,))
        ExtraStat = CType(info.GetValue("ExtraStat", ExtraStat.GetType), Integer(,))
        SASKilled = CType(info.GetValue("SASKilled", SASKilled.GetType), Integer())
        SASProdLost = CType(info.GetValue("SASProdLost", SASProdLost.GetType), Integer())
        SASSupplyLost = info.GetInt32("SASSupplyLost")

        MessCounter = info.GetInt32("MessCounter")
        MessString = CType(info.GetValue("MessString", MessString.GetType), String())
        MessBackPic = CType(info.GetValue("MessBackPic", MessBackPic.GetType), Integer())
        MessFrontPic = CType(info.GetValue("MessFrontPic", MessFrontPic.GetType), Integer())
        MessWav = CType(info.GetValue("MessWav", MessWav.GetType), String())
        MesStyle = CType(info.GetValue("MesStyle", MesStyle.GetType), Integer())
        MesNote = CType(info.GetValue("MesNote", MesNote.GetType), String())
        MesNote2 = CType(info.GetValue("MesNote2", MesNote2.GetType), String())

        ActionCardCounter = info.GetInt32("ActionCardCounter")
        ActionCard = CType(info.GetValue("ActionCard", ActionCard.GetType), Integer())
        ActionCardHistoryCounter = info.GetInt32("ActionCardHistoryCounter")
        ActionCardHistory = CType(info.GetValue("ActionCardHistory", ActionCardHistory.GetType), Integer())
        ActionCardHistoryRound = CType(info.GetValue("ActionCardHistoryRound", ActionCardHistoryRound.GetType), Integer())

        AIConservative = info.GetSingle("AIConservative")
        AIHelpCombat = info.GetInt32("AIHelpCombat")
        AIStance = info.GetInt32("AIStance")
        AIVP = CType(info.GetValue("AIVP", AIVP.GetType), MapMatrix2())
        AIPower = CType(info.GetValue("AIPower", AIPower.GetType), MapMatrix2())
        AIDefense = CType(info.GetValue("AIDefense", AIDefense.GetType), MapMatrix2())
        OldAINarrow = CType(info.GetValue("OldAINarrow", OldAINarrow.GetType), MapMatrix2())
        AIGroupCounter = info.GetInt32("AIGroupCounter")
        AIGroupType = CType(info.GetValue("AIGroupType", AIGroupType.GetType), Integer())
        AIGroupName = CType(info.GetValue("AIGroupName", AIGroupName.GetType), String())
        AIGroupHis = CType(info.GetValue("AIGroupHis", AIGroupHis.GetType), Integer())
        AIGroupLastAttack = CType(info.GetValue("AIGroupLastAttack", AIGroupLastAttack.GetType), Integer())
        AIGroupLastDefend = CType(info.GetValue("AIGroupLastDefend", AIGroupLastDefend.GetType), Integer())
        AIGroupLastFollowUp = CType(info.GetValue("AIGroupLastFollowUp", AIGroupLastFollowUp.GetType), Integer())
        AIGroupLastFallBack = CType(info.GetValue("AIGroupLastFallBack", AIGroupLastFallBack.GetType), Integer())

        LoadTransferUnit = info.GetBoolean("LoadTransferUnit")
        LoadAreaSlot = info.GetInt32("LoadAreaSlot")
        LoadPerHex = info.GetInt32("LoadPerHex")
        LoadResearchTransfer = info.GetBoolean("LoadResearchTransfer")
        LoadTransferHistorical = info.GetBoolean("LoadTransferHistorical")

        HistoryForce = CType(info.GetValue("HistoryForce", HistoryForce.GetType), MapMatrix2())
        HistorySFType = CType(info.GetValue("HistorySFType", HistorySFType.GetType), MapMatrix2())
        HistoryOwner = CType(info.GetValue("HistoryOwner", HistoryOwner.GetType), MapMatrix2())
        HistoryHis = CType(info.GetValue("HistoryHis", HistoryHis.GetType), MapMatrix2())
        HistoryDepth = CType(info.GetValue("HistoryDepth", HistoryDepth.GetType), MapMatrix2())
        HistoryStepCounter = info.GetInt32("HistoryStepCounter")
        HistoryStep = CType(info.GetValue("HistoryStep", HistoryStep.GetType), HistoryStepClass())
    End Sub

    ''' <summary>
    ''' Deep copy by a BinaryFormatter round trip: only saved fields are copied, so the copy has
    ''' no counter bitmaps and needs LoadSprites.
    ''' </summary>
    Public Function Clone() As RegimeClass
        Dim bf As New BinaryFormatter
        Dim ms As New MemoryStream
        bf.Serialize(ms, Me)
        ms.Position = 0
        Return DirectCast(bf.Deserialize(ms), RegimeClass)
    End Function

    Public Sub Kill()
        BitmapStore.RemoveBitmapNr(HQSpriteNr)
        BitmapStore.RemoveBitmapNr(NationalIconSprite)
    End Sub

    ''' <summary>
    ''' Adds the HQ sprite and national icon to BitmapStore; needed after New, loading or cloning.
    ''' </summary>
    Public Sub LoadSprites()
        HQSpriteNr = BitmapStore.AddFile(HQSpriteFileName, False, True)
        NationalIconSprite = BitmapStore.AddFile(NationalIconFileName, False, True)
    End Sub

    ''' <summary>
    ''' Builds TempCounter and TempCounterHigh from the default counter tinted in Red, Green, Blue
    ''' (the high one 0.4 brighter per channel, before dividing by 256).
    ''' </summary>
    Public Sub DoTempCounter()
        TempCounter = TintCounter(DrawMod.TGame.DEFAULTCOUNTER, 0)
        TempCounterHigh = TintCounter(DrawMod.TGame.DEFAULTCOUNTER, 0.4)
    End Sub
    Public Sub DoTempCounterBig()
        TempCounterBig = TintCounter(DrawMod.TGame.DEFAULTCOUNTERBIG, 0)
        TempCounterBigHigh = TintCounter(DrawMod.TGame.DEFAULTCOUNTERBIG, 0.4)
    End Sub
    Public Sub DoTempCounterSmall()
        TempCountersmall = TintCounter(DrawMod.TGame.DEFAULTCOUNTERSMALL, 0)
        TempCountersmallHigh = TintCounter(DrawMod.TGame.DEFAULTCOUNTERSMALL, 0.4)
    End Sub

    ''' <summary>
    ''' Draws sprite spritenr into a new bitmap of its size with each channel scaled to
    ''' (extra + colour) / 256, clamped to 0..1, the same tint the counter drawing uses.
    ''' </summary>
    Private Function TintCounter(ByVal spritenr As Integer, ByVal extra As Single) As Bitmap
        Dim src As Bitmap = BitmapStore.GetBitmap(spritenr, 0)
        Dim bmp As New Bitmap(src.Width, src.Height, Imaging.PixelFormat.Format32bppPArgb)
        bmp.SetResolution(DrawMod.DPIx, DrawMod.DPIy)
        Dim g As Graphics = Graphics.FromImage(bmp)
        Dim rr As Single = Math.Min(1, Math.Max(0, (extra + Red) / 256))
        Dim gg As Single = Math.Min(1, Math.Max(0, (extra + Green) / 256))
        Dim bb As Single = Math.Min(1, Math.Max(0, (extra + Blue) / 256))
        DrawMod.Draw(g, src, 0, 0, -1 + rr, -1 + gg, -1 + bb, 1)
        g.Dispose()
        Return bmp
    End Function

    ''' <summary>
    ''' Gives the regime an entry for the regime just added at the end (relation 0, no offer).
    ''' </summary>
    Public Sub AddRegime()
        Dim n As Integer = RegimeRel.GetUpperBound(0) + 1
        ReDim Preserve RegimeRel(n)
        ReDim Preserve RegimeOffer(n)
    End Sub

    ''' <summary>
    ''' Drops the entry of removed regime nr; entries above it move down one.
    ''' </summary>
    Public Sub Removeregime(ByVal nr As Integer)
        Dim c As Integer
        Dim n As Integer = RegimeRel.GetUpperBound(0)
        For c = nr To n - 1
            RegimeRel(c) = RegimeRel(c + 1)
            RegimeOffer(c) = RegimeOffer(c + 1)
        Next
        ReDim Preserve RegimeRel(n - 1)
        ReDim Preserve RegimeOffer(n - 1)
    End Sub

    ''' <summary>
    ''' Adds a research field, not yet known, at the end.
    ''' </summary>
    Public Sub AddResField()
        ReDim Preserve ResField(ResField.GetUpperBound(0) + 1)
    End Sub

    ''' <summary>
    ''' Drops research field nr; fields above it move down one.
    ''' </summary>
    Public Sub RemoveResField(ByVal nr As Integer)
        Dim c As Integer
        Dim n As Integer = ResField.GetUpperBound(0)
        For c = nr To n - 1
            ResField(c) = ResField(c + 1)
        Next
        ReDim Preserve ResField(n - 1)
    End Sub

    ''' <summary>
    ''' Adds blank per-map matrices of w by h for a map added at the end.
    ''' </summary>
    Public Sub AddMap(ByVal w As Integer, ByVal h As Integer)
        Dim m As Integer = AIVP.GetUpperBound(0) + 1
        ReDim Preserve AIVP(m)
        ReDim Preserve AIPower(m)
        ReDim Preserve AIDefense(m)
        ReDim Preserve OldAINarrow(m)
        ReDim Preserve HistoryForce(m)
        ReDim Preserve HistorySFType(m)
        ReDim Preserve HistoryOwner(m)
        ReDim Preserve HistoryHis(m)
        ReDim Preserve HistoryDepth(m)
        SetMapMatrices(m, w, h)
    End Sub

    ''' <summary>
    ''' Drops the matrices of removed map nr; maps above it move down one.
    ''' </summary>
    Public Sub RemoveMap(ByVal nr As Integer)
        RemoveMatrix(AIVP, nr)
        RemoveMatrix(AIPower, nr)
        RemoveMatrix(AIDefense, nr)
        RemoveMatrix(OldAINarrow, nr)
        RemoveMatrix(HistoryForce, nr)
        RemoveMatrix(HistorySFType, nr)
        RemoveMatrix(HistoryOwner, nr)
        RemoveMatrix(HistoryHis, nr)
        RemoveMatrix(HistoryDepth, nr)
    End Sub
    Private Sub RemoveMatrix(ByRef mats() As MapMatrix2, ByVal nr As Integer)
        Dim c As Integer
        Dim n As Integer = mats.GetUpperBound(0)
        For c = nr To n - 1
            mats(c) = mats(c + 1)
        Next
        ReDim Preserve mats(n - 1)
    End Sub

    ''' <summary>
    ''' Puts card cardnr into the hand at the end.
    ''' </summary>
    Public Sub AddActionCard(ByVal cardnr As Integer)
        ActionCardCounter = ActionCardCounter + 1
        ReDim Preserve ActionCard(ActionCardCounter)
        ActionCard(ActionCardCounter) = cardnr
    End Sub

    ''' <summary>
    ''' Removes hand slot nr; later slots move down one. The array keeps one slot when the hand
    ''' becomes empty.
    ''' </summary>
    Public Sub RemoveActionCard(ByVal nr As Integer)
        Dim c As Integer
        For c = nr To ActionCardCounter - 1
            ActionCard(c) = ActionCard(c + 1)
        Next
        ActionCardCounter = ActionCardCounter - 1
        If ActionCardCounter > -1 Then ReDim Preserve ActionCard(ActionCardCounter)
    End Sub

    ''' <summary>
    ''' Records card cardnr as played in round tround.
    ''' </summary>
    Public Sub AddActionCardHistory(ByVal cardnr As Integer, ByVal tround As Integer)
        ActionCardHistoryCounter = ActionCardHistoryCounter + 1
        ReDim Preserve ActionCardHistory(ActionCardHistoryCounter)
        ReDim Preserve ActionCardHistoryRound(ActionCardHistoryCounter)
        ActionCardHistory(ActionCardHistoryCounter) = cardnr
        ActionCardHistoryRound(ActionCardHistoryCounter) = tround
    End Sub
End Class
