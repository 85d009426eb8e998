Option Strict On
Imports System.Runtime.Serialization

Partial Public Class DataClass
    Implements ISerializable


    ''' <summary>
    ''' Rewrites every reference to map Oldnr as Newnr, or, when Newnr is -1, removes what depended
    ''' on it. It never moves or resizes MapObj itself, so any shifting of map entries is left to
    ''' the caller.
    ''' </summary>
    Public Sub ChangeMapNr(ByVal Oldnr As Integer, ByVal Newnr As Integer)
        Dim c As Integer
        Dim wc As Integer
        Dim hc As Integer
        Dim stc As Integer

        c = UnitCounter
        While c >= 0
            ' Only units whose Map equals Oldnr are moved, or with Newnr -1 removed.
            If UnitObj(c).Map = Oldnr And Newnr > -1 Then
                UnitObj(c).Map = Newnr
            End If
            If UnitObj(c).Map = Oldnr And Newnr = -1 Then
                RemoveUnit(c, Nothing)
            End If
            c -= 1
        End While
        c = LocCounter
        While c >= 0
            If LocObj(c).Map = Oldnr And Newnr > -1 Then
                LocObj(c).Map = Newnr
            End If
            If LocObj(c).Map = Oldnr And Newnr = -1 Then
                RemoveLoc(c)
            End If
            c -= 1
        End While
        ' Connections live on hexes of every map, including maps other than Oldnr, so all maps,
        ' all hexes and every connection slot are scanned. Slots are walked from ConnectionCount
        ' down, so a removal at stc happens only after all higher slots have been checked.
        For c = 0 To MapCounter
            For wc = 0 To MapObj(c).MapWidth
                For hc = 0 To MapObj(c).MapHeight
                    For stc = MapObj(c).HexObj(wc, hc).ConnectionCount To 0 Step -1
                        If MapObj(c).HexObj(wc, hc).ConnectionMap(stc) = Oldnr Then
                            If Newnr > -1 Then
                                MapObj(c).HexObj(wc, hc).ConnectionMap(stc) = Newnr
                            Else
                                MapObj(c).HexObj(wc, hc).RemoveConnection(stc)
                            End If
                        End If
                    Next
                Next
            Next
        Next
    End Sub

    ''' <summary>
    ''' Appends a blank item type and grows each regime's SProd table by one item row. SProd is a
    ''' two-dimensional item-by-round array with columns 0 To Round + 1. ReDim Preserve can only
    ''' change the last dimension of a multi-dimensional array, so the table is copied out to SPOrg,
    ''' reallocated at the new size and copied back.
    ''' </summary>
    Public Sub AddItemType()
        Dim rc As Integer
        Dim wc As Integer
        Dim hc As Integer
        Dim SPOrg(,,) As Object

        For rc = 0 To RegimeCounter
            ReDim Preserve RegimeObj(rc).SProd(ItemTypeCounter, Round + 1)
            ReDim Preserve RegimeObj(rc).SASProdLost(ItemTypeCounter)
        Next

        ' Raised before SPOrg is sized, so SPOrg already has the extra item row that the copy-back
        ' loop reads.
        ItemTypeCounter += 1
        ReDim Preserve ItemTypeObj(ItemTypeCounter)

        ItemTypeObj(ItemTypeCounter) = New ItemTypeClass(0)
        ItemTypeObj(ItemTypeCounter).LoadSprites()

        ' SPOrg is an Object array, so slots that are never filled stay Nothing, and CInt(Nothing)
        ' gives 0 in the copy-back. Example with ItemTypeCounter 2 and Round 5: rows 0 to 2,
        ' columns 0 to 5 are copied out, and row 3 plus column 6 come back as zero.
        ReDim SPOrg(RegimeCounter, ItemTypeCounter, Round + 1)
        For rc = 0 To RegimeCounter
            ' Bounded by SProd's own upper bound, which still reflects the old item count here, so
            ' no row past the existing ones is read.
            For wc = 0 To RegimeObj(rc).SProd.GetUpperBound(0)
                For hc = 0 To Round
                    SPOrg(rc, wc, hc) = RegimeObj(rc).SProd(wc, hc)
                Next
            Next
        Next

        For rc = 0 To RegimeCounter
            ReDim RegimeObj(rc).SProd(ItemTypeCounter, Round + 1)
            ' SASProdLost is one-dimensional, so Preserve works directly and extends it by one
            ' slot for the new item type.
            ReDim Preserve RegimeObj(rc).SASProdLost(ItemTypeCounter)
        Next

        For rc = 0 To RegimeCounter
            For wc = 0 To ItemTypeCounter
                For hc = 0 To Round + 1
                    RegimeObj(rc).SProd(wc, hc) = CInt(SPOrg(rc, wc, hc))
                Next
            Next
        Next
    End Sub

    ''' <summary>
    ''' Deletes item type nr and closes the gap. References to nr are set to -1 first. Then each
    ''' later entry moves down one slot and its references are renumbered, lowest index first, so no
    ''' reference is renumbered twice. Example with ItemTypeCounter 3 and nr 1: references to 1
    ''' become -1, 2 becomes 1, 3 becomes 2, and the array is trimmed to indices 0 to 2.
    ''' </summary>
    Public Sub RemoveItemType(ByVal nr As Integer)
        Dim c As Integer

        ' Called while the object still sits at index nr, before the shift overwrites that slot.
        ItemTypeObj(nr).Kill()
        ChangeItemTypeNr(nr, -1)
        If nr < ItemTypeCounter Then
            For c = nr To ItemTypeCounter - 1
                ItemTypeObj(c) = ItemTypeObj(c + 1)
                ChangeItemTypeNr(c + 1, c)
            Next
        End If
        ItemTypeCounter -= 1
        ' When the last remaining type is removed, the counter drops to -1 and the array is left
        ' at its old size.
        If ItemTypeCounter <> -1 Then ReDim Preserve ItemTypeObj(ItemTypeCounter)
    End Sub
    ''' <summary>
    ''' Item types are referenced by index from two places: another item type's Blocks field and an
    ''' SF type's ModelItemType. With Newnr -1, both simply become -1 rather than being deleted.
    ''' </summary>
    Public Sub ChangeItemTypeNr(ByVal Oldnr As Integer, ByVal Newnr As Integer)
        Dim c As Integer

        For c = 0 To ItemTypeCounter
            If ItemTypeObj(c).Blocks = Oldnr Then
                ItemTypeObj(c).Blocks = Newnr
            End If
        Next
        For c = 0 To SFTypeCounter
            If SFTypeObj(c).ModelItemType = Oldnr Then
                SFTypeObj(c).ModelItemType = Newnr
            End If
        Next

    End Sub

    ''' <summary>
    ''' Appends a blank card at the new top index. No regime list is touched here, so nothing refers
    ''' to the card yet.
    ''' </summary>
    Public Sub AddActionCard()
        ActionCardCounter += 1
        ReDim Preserve ActionCardObj(ActionCardCounter)
        ActionCardObj(ActionCardCounter) = New ActionCardClass()
    End Sub
    ''' <summary>
    ''' Same removal pattern as RemoveItemType. Holders of card nr drop it, then later cards shift
    ''' down and every regime's card list is renumbered from the lowest moved index upward.
    ''' </summary>
    Public Sub RemoveActionCard(ByVal nr As Integer)
        Dim c As Integer

        ChangeActionCardNr(nr, -1)
        If nr < ActionCardCounter Then
            For c = nr To ActionCardCounter - 1
                ActionCardObj(c) = ActionCardObj(c + 1)
                ChangeActionCardNr(c + 1, c)
            Next
        End If
        ActionCardCounter -= 1
        If ActionCardCounter <> -1 Then ReDim Preserve ActionCardObj(ActionCardCounter)
    End Sub
    ''' <summary>
    ''' Regimes hold cards as indices in their ActionCard list. A non-negative Newnr rewrites
    ''' matching entries in place. A Newnr of -1 removes each hand slot holding Oldnr through the
    ''' regime's own RemoveActionCard instead of leaving -1 in the list; the slots are walked from
    ''' the top, so a removal never shifts a slot that is still to be checked.
    ''' </summary>
    Public Sub ChangeActionCardNr(ByVal Oldnr As Integer, ByVal Newnr As Integer)
        Dim c1 As Integer
        Dim c2 As Integer

        For c1 = 0 To RegimeCounter
            For c2 = RegimeObj(c1).ActionCardCounter To 0 Step -1
                If Newnr > -1 Then
                    If RegimeObj(c1).ActionCard(c2) = Oldnr Then
                        RegimeObj(c1).ActionCard(c2) = Newnr
                    End If
                ElseIf RegimeObj(c1).ActionCard(c2) = Oldnr Then
                    RegimeObj(c1).RemoveActionCard(c2)
                End If
            Next
        Next
    End Sub


    ''' <summary>
    ''' Called by the formatter when the state is serialized. Every value is stored under a string
    ''' key, so the loading side must ask for these exact strings, including spellings such as
    ''' "AsOn" and "RegimeSlotnato" that differ from the field names. Object arrays are written as
    ''' whole graphs, so every class they hold must itself be serializable.
    ''' </summary>
    Public Overridable Sub GetObjectData(ByVal info As SerializationInfo, ByVal context As StreamingContext) Implements System.Runtime.Serialization.ISerializable.GetObjectData

        Version = CONSTVERSION

        info.AddValue("Name", Name)
        info.AddValue("Description", Description)

        info.AddValue("Turn", Turn)
        info.AddValue("StepNr", StepNr)
        info.AddValue("Round", Round)

        ' The top-level size fields, and MapLoop further down, are copied from map 0 just before
        ' writing, so a save records the first map's values. MapObj(0) must exist or this throws.
        MapWidth = MapObj(0).MapWidth
        MapHeight = MapObj(0).MapHeight
        info.AddValue("MapWidth", MapWidth)
        info.AddValue("MapHeight", MapHeight)

        info.AddValue("ShrowdOn", ShrowdOn)
        info.AddValue("FOWOn", FOWOn)
        info.AddValue("ResMod", ResMod)

        ' This is the class-level grid. Each map also carries a HexObj of its own, which is
        ' written as part of MapObj below.
        info.AddValue("HexObj", HexObj)
        info.AddValue("LandscapeTypeCounter", LandscapeTypeCounter)
        info.AddValue("LandscapeTypeObj", LandscapeTypeObj)
        info.AddValue("RoadTypeCounter", RoadTypeCounter)
        info.AddValue("RoadTypeObj", RoadTypeObj)
        info.AddValue("RegimeCounter", RegimeCounter)
        info.AddValue("RegimeObj", RegimeObj)
        info.AddValue("UnitCounter", UnitCounter)
        info.AddValue("UnitObj", UnitObj)
        info.AddValue("SFCounter", SFCounter)
        info.AddValue("SFObj", SFObj)
        info.AddValue("SFTypeCounter", SFTypeCounter)
        info.AddValue("SFTypeObj", SFTypeObj)
        info.AddValue("StringCounter", StringCounter)
        info.AddValue("TempString", TempString)
        info.AddValue("LocTypeCounter", LocTypeCounter)
        info.AddValue("LocTypeObj", LocTypeObj)
        info.AddValue("LocCounter", LocCounter)
        info.AddValue("LocObj", LocObj)
        info.AddValue("ItemTypeCounter", ItemTypeCounter)
        info.AddValue("ItemTypeObj", ItemTypeObj)
        info.AddValue("PeopleCounter", PeopleCounter)
        info.AddValue("PeopleObj", PeopleObj)
        info.AddValue("GameSlot", GameSlot)
        info.AddValue("GameSlotName", GameSlotName)
        info.AddValue("RegimeSlotName", RegimeSlotName)
        info.AddValue("RuleCounter", RuleCounter)
        info.AddValue("RuleVar", RuleVar)
        info.AddValue("RuleGroup", RuleGroup)
        info.AddValue("RiverTypeCounter", RiverTypeCounter)
        info.AddValue("RiverTypeObj", RiverTypeObj)
        info.AddValue("HistoricalUnitCounter", HistoricalUnitCounter)
        info.AddValue("HistoricalUnitObj", HistoricalUnitObj)
        info.AddValue("HistoricalIDCounter", HistoricalIDCounter)
        info.AddValue("AreaCounter", AreaCounter)
        info.AddValue("AreaObj", AreaObj)
        info.AddValue("AreaIDCounter", AreaIDCounter)
        info.AddValue("BridgeObj", BridgeObj)
        info.AddValue("ActionCardCounter", ActionCardCounter)
        info.AddValue("ActionCardObj", ActionCardObj)
        info.AddValue("MapCounter", MapCounter)
        info.AddValue("MapObj", MapObj)
        info.AddValue("SaveCount", SaveCount)
        info.AddValue("MasterFileSaveNumber", MasterFileSaveNumber)
        info.AddValue("ResearchCounter", ResearchCounter)
        info.AddValue("ResearchObj", ResearchObj)
        info.AddValue("EventCounter", EventCounter)
        info.AddValue("EventObj", EventObj)
        info.AddValue("EventPicCounter", EventPicCounter)
        info.AddValue("EventPicName", EventPicName)
        info.AddValue("EventPicNr", EventPicNr)

        info.AddValue("LoadPass", LoadPass)
        info.AddValue("EditPass", EditPass)
        info.AddValue("MasterFile", MasterFile)
        info.AddValue("VPWin", VPWin)
        info.AddValue("Winner", Winner)
        info.AddValue("PasswordsOn", PasswordsOn)
        info.AddValue("InTurn", InTurn)
        info.AddValue("Version", Version)
        info.AddValue("AlternateRound", AlternateRound)
        info.AddValue("StartData", StartData)
        info.AddValue("AutoCombat", AutoCombat)
        info.AddValue("ResCostMod", ResCostMod)
        info.AddValue("SupplyMultiplier", SupplyMultiplier)
        info.AddValue("PPMultiplier", PPMultiplier)
        info.AddValue("AsOn", ASOn)
        info.AddValue("RegimeSlotShow", RegimeSlotShow)
        info.AddValue("RegimeSlotShow2", RegimeSlotShow2)
        info.AddValue("RegimeSlotnato", RegimeSlotNato)
        info.AddValue("GameSlotShow", GameSlotShow)
        info.AddValue("GameSlotShow2", GameSlotShow2)
        info.AddValue("GameSlotNato", GameSlotNato)
        info.AddValue("NoPlayChoice", NoPlayChoice)
        info.AddValue("NoAIAdvice", NoAIAdvice)
        info.AddValue("PBEM", PBEM)
        info.AddValue("ScreenShotOn", ScreenShotOn)
        info.AddValue("CreatedWithShrowd", CreatedWithShrowd)
        info.AddValue("ShrowdPeek", ShrowdPeek)
        info.AddValue("Variants", Variants)
        info.AddValue("MoveTypePenalty", MoveTypePenalty)
        info.AddValue("UnitTypePenalty", UnitTypePenalty)
        info.AddValue("WheaterColor", WheaterColor)
        info.AddValue("Designer", Designer)
        info.AddValue("Designer2", Designer2)
        info.AddValue("MasterfileReadPeople", MasterfileReadPeople)
        info.AddValue("GameID", GameID)
        info.AddValue("AutoSave", AutoSave)
        MapLoop = MapObj(0).MapLoop
        info.AddValue("MapLoop", MapLoop)

        info.AddValue("LoadGame", LoadGame)
        info.AddValue("UseAI", UseAI)
        info.AddValue("SystemGfx", SystemGfx)
        info.AddValue("ScenarioDir", ScenarioDir)
        info.AddValue("SoundDir", SoundDir)
        info.AddValue("CampaignRoom", CampaignRoom)
        info.AddValue("DontShowAIMove", DontShowAIMove)

        info.AddValue("StringListCounter", StringListCounter)
        info.AddValue("StringIDCounter", StringIDCounter)
        info.AddValue("StringListObj", StringListObj)

        info.AddValue("VariantEvent", VariantEvent)
        info.AddValue("Product", Product)
        info.AddValue("SFModelIDCounter", SFModelIDCounter)
        info.AddValue("TurnString", TurnString)
        info.AddValue("Loadable", Loadable)
        info.AddValue("Verify1", Verify1)
        info.AddValue("Verify2", Verify2)
        info.AddValue("Website", Website)

        info.AddValue("RuleSetName", RuleSetName)
    End Sub


End Class
