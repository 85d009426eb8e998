' Restores the whole game state from a binary save or scenario stream and writes it back out.
' During deserialize, BinaryFormatter calls the protected constructor. It reads the stored Version
' first and copies it to TGame.Data so later branches can choose between older and newer layouts.
' It then reads each counter before its array and fills gaps in older files with defaults. Shared
' deserialize opens the file, routes every type lookup through SaveFileBinder, and after the
' constructor returns adjusts a rule value and resizes per-type model arrays to the research
' count. serialize increments SaveCount before writing the object.
Option Strict Off
Option Explicit On
Partial Public Class DataClass
    Implements System.Runtime.Serialization.ISerializable

    ''' <summary>
    ''' Fields are pulled from info by key in a fixed order. A key that an older file lacks makes
    ''' the read throw, so optional entries sit in Try blocks that substitute a default, while an
    ''' absent required entry lets the exception end the load.
    ''' </summary>
    Protected Sub New(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext)

        ' Version is read first because the layout branches below depend on it.
        Version = info.GetInt32("Version")
        Try
            ' Files without a Product entry get -1, which is not 1 and so fails the check below
            ' while ProdToLoad is 1.
            Product = info.GetInt32("Product")
        Catch
            Product = -1
        End Try

        Dim ProdToLoad As Integer = 1 ' 0=dc  1=nc  2=nc2  -1=all can be loaded

        If ProdToLoad = 0 Then

        End If

        ' With ProdToLoad fixed at 1, any file whose Product is not 1, including the -1 default,
        ' shows a message and ends the whole process with End instead of throwing back to the
        ' caller.
        If ProdToLoad = 1 Then
            If Not Product = ProdToLoad Then
                MsgBox("This file could not be loaded. We have to Quit the application due to this. ", MsgBoxStyle.OkOnly, "Decisive Campaigns: The Blitzkrieg From Warsaw To Paris")
                End
            End If
        End If

        ' Under setting 2, product 0 or 1 files are accepted only below Version 185 and are then
        ' relabelled as product 2. For example, Product 1 at Version 180 becomes 2, while at
        ' Version 190 the program quits.
        If ProdToLoad = 2 Then
            If Product = 1 Or Product = 0 Then
                If Version >= 185 Then
                    MsgBox("This file could not be loaded. We have to Quit the application due to this. ", MsgBoxStyle.OkOnly, "Decisive Campaigns: The Blitzkrieg From Warsaw To Paris")
                    End
                Else
                    Product = 2
                End If
            End If
        End If


        If Version < 140 Then
        End If

        ' TGame.Data.Version is set before the reads below, and the branch tests that follow check
        ' it rather than the local field.
        TGame.Data.Version = Version

        Name = info.GetString("Name")

        Description = info.GetString("Description")
        Turn = info.GetInt32("Turn")
        StepNr = info.GetInt32("StepNr")
        Round = info.GetInt32("Round")

        ' Before Version 181 a file may hold either a MapObj array or a single HexObj grid. The
        ' outer Catch handles the grid layout by wrapping the grid in one MapClass named Default
        ' Map.
        If TGame.Data.Version < 181 Then
            Try

                MapCounter = info.GetInt32("MapCounter")
                ' The ReDim gives the array a live instance so GetType() can be called on it.
                ' GetValue then replaces the whole array with the stored one, so the size given
                ' here does not limit what is loaded. A negative counter still gets one slot.
                If MapCounter > -1 Then
                    ReDim MapObj(MapCounter)
                Else
                    ReDim MapObj(0)
                End If

                MapObj = info.GetValue("MapObj", MapObj.GetType())

                ' Map size is optional in this layout. Without it, both values fall to 0 and
                ' TGame.Data keeps whatever width and height it held before.
                Try
                    MapWidth = info.GetInt32("MapWidth")
                    MapHeight = info.GetInt32("MapHeight")
                    TGame.Data.MapWidth = MapWidth
                    TGame.Data.MapHeight = MapHeight
                Catch
                    MapWidth = 0
                    MapHeight = 0
                End Try

            Catch
                MapCounter = 0
                ReDim MapObj(0)

                MapWidth = info.GetInt32("MapWidth")
                MapHeight = info.GetInt32("MapHeight")
                Try
                    ' This layout stores MapLoop as an integer, and any non-zero value counts as
                    ' true.
                    MapLoop = info.GetInt32("MapLoop") <> 0
                Catch
                    MapLoop = False
                End Try
                TGame.Data.MapWidth = MapWidth
                TGame.Data.MapHeight = MapHeight

                MapObj(0) = New MapClass(0, RegimeCounter, MapWidth, MapHeight)

                ReDim MapObj(0).HexObj(MapWidth, MapHeight)

                MapObj(0).HexObj = info.GetValue("HexObj", HexObj.GetType())
                MapObj(0).Name = "Default Map"
                MapObj(0).MapLoop = MapLoop
                MapObj(0).MapWidth = MapWidth
                MapObj(0).MapHeight = MapHeight


            End Try

        Else

            ' From Version 181 on, width, height and the map list are required, and a missing
            ' entry throws out of the constructor.
            MapWidth = info.GetInt32("MapWidth")
            MapHeight = info.GetInt32("MapHeight")
            TGame.Data.MapWidth = MapWidth
            TGame.Data.MapHeight = MapHeight

            MapCounter = info.GetInt32("MapCounter")
            If MapCounter > -1 Then
                ReDim MapObj(MapCounter)
            Else
                ReDim MapObj(0)
            End If

            MapObj = info.GetValue("MapObj", MapObj.GetType())

        End If

        ShrowdOn = info.GetBoolean("ShrowdOn")

        FOWOn = info.GetBoolean("FOWOn")
        ResMod = info.GetInt32("ResMod")

        ' String lists are required from Version 158. Older files without them start with an empty
        ' list (counter -1, ID counter 0).
        If TGame.Data.Version < 158 Then

            Try

                StringListCounter = info.GetInt32("StringListCounter")
                StringIDCounter = info.GetInt32("StringIDCounter")

                ReDim StringListObj(StringListCounter)
                StringListObj = info.GetValue("StringListObj", StringListObj.GetType())

            Catch

                StringListCounter = -1
                StringIDCounter = 0
                ReDim StringListObj(0)
            End Try

        Else

            StringListCounter = info.GetInt32("StringListCounter")
            StringIDCounter = info.GetInt32("StringIDCounter")

            ReDim StringListObj(StringListCounter)
            StringListObj = info.GetValue("StringListObj", StringListObj.GetType())

        End If

        ' The type tables below share one pattern: read the counter, size the array (one slot when
        ' the counter is -1 or less), then replace it with the stored array.
        LandscapeTypeCounter = info.GetInt32("LandscapeTypeCounter")
        If LandscapeTypeCounter > -1 Then
            ReDim LandscapeTypeObj(LandscapeTypeCounter)
        Else
            ReDim LandscapeTypeObj(0)
        End If

        LandscapeTypeObj = info.GetValue("LandscapeTypeObj", LandscapeTypeObj.GetType())

        RoadTypeCounter = info.GetInt32("RoadTypeCounter")
        If RoadTypeCounter > -1 Then
            ReDim RoadTypeObj(RoadTypeCounter)
        Else
            ReDim RoadTypeObj(0)
        End If
        RoadTypeObj = info.GetValue("RoadTypeObj", RoadTypeObj.GetType())

        RegimeCounter = info.GetInt32("RegimeCounter")

        If RegimeCounter > -1 Then
            ReDim RegimeObj(RegimeCounter)
        Else
            ReDim RegimeObj(0)
        End If

        RegimeObj = info.GetValue("RegimeObj", RegimeObj.GetType())

        UnitCounter = info.GetInt32("UnitCounter")

        If UnitCounter > -1 Then
            ReDim UnitObj(UnitCounter)

        Else
            ReDim UnitObj(0)
        End If

        UnitObj = info.GetValue("UnitObj", UnitObj.GetType())


        SFCounter = info.GetInt32("SFCounter")

        If SFCounter > -1 Then
            ReDim SFObj(SFCounter)
        Else
            ReDim SFObj(0)
        End If

        SFObj = info.GetValue("SFObj", SFObj.GetType())

        SFTypeCounter = info.GetInt32("SFTypeCounter")

        If SFTypeCounter > -1 Then
            ReDim SFTypeObj(SFTypeCounter)
        Else
            ReDim SFTypeObj(0)
        End If

        SFTypeObj = info.GetValue("SFTypeObj", SFTypeObj.GetType())

        Try
            ' This Boolean read overrides any MapLoop value taken from the integer entry above.
            ' When the Boolean entry is absent, MapLoop falls back to False even if the integer
            ' entry had set it.
            MapLoop = info.GetBoolean("MapLoop")
        Catch ex As Exception
            MapLoop = False
        End Try

        StringCounter = info.GetInt32("StringCounter")


        ' Unlike the lists above, these ReDim calls use the counter as is, so a counter of -1
        ' gives an empty array before GetValue replaces it.
        ReDim TempString(StringCounter)
        TempString = info.GetValue("TempString", TempString.GetType())


        LocTypeCounter = info.GetInt32("LocTypeCounter")
        ReDim LocTypeObj(LocTypeCounter)
        LocTypeObj = info.GetValue("LocTypeObj", LocTypeObj.GetType())


        LocCounter = info.GetInt32("LocCounter")
        ReDim LocObj(LocCounter)
        LocObj = info.GetValue("LocObj", LocObj.GetType())


        ActionCardCounter = info.GetInt32("ActionCardCounter")
        ' ActionCardObj is read only when its counter is at least 0. With -1 the stored entry is
        ' skipped and a one-slot array stands in.
        If ActionCardCounter > -1 Then
            ReDim ActionCardObj(ActionCardCounter)
            ActionCardObj = info.GetValue("ActionCardObj", ActionCardObj.GetType())
        Else
            ReDim ActionCardObj(0)
        End If


        ItemTypeCounter = info.GetInt32("ItemTypeCounter")
        ReDim ItemTypeObj(ItemTypeCounter)
        ItemTypeObj = info.GetValue("ItemTypeObj", ItemTypeObj.GetType())

        PeopleCounter = info.GetInt32("PeopleCounter")
        ReDim PeopleObj(PeopleCounter)
        PeopleObj = info.GetValue("PeopleObj", PeopleObj.GetType())

        GameSlot = info.GetValue("GameSlot", GameSlot.GetType())
        GameSlotName = info.GetValue("GameSlotName", GameSlotName.GetType())
        RegimeSlotName = info.GetValue("RegimeSlotName", RegimeSlotName.GetType())

        RiverTypeCounter = info.GetInt32("RiverTypeCounter")
        ReDim RiverTypeObj(RiverTypeCounter)
        RiverTypeObj = info.GetValue("RiverTypeObj", RiverTypeObj.GetType())

        ' BridgeObj has no counter, and the single slot exists only so GetType() has an instance
        ' to call.
        ReDim BridgeObj(0)

        BridgeObj = info.GetValue("BridgeObj", BridgeObj.GetType())


        ResearchCounter = info.GetInt32("ResearchCounter")

        If ResearchCounter > -1 Then
            ReDim ResearchObj(ResearchCounter)
        Else
            ReDim ResearchObj(0)
        End If


        ResearchObj = info.GetValue("ResearchObj", ResearchObj.GetType())

        ' Before Version 182, historical units, areas, the slot display arrays and the variants
        ' may each be missing and are defaulted one by one. From 182 on, all of them are required.
        If TGame.Data.Version < 182 Then

            Try

                HistoricalUnitCounter = info.GetInt32("HistoricalUnitCounter")

                If HistoricalUnitCounter > -1 Then
                    ReDim HistoricalUnitObj(HistoricalUnitCounter)
                Else
                    ReDim HistoricalUnitObj(0)
                End If


                HistoricalUnitObj = info.GetValue("HistoricalUnitObj", HistoricalUnitObj.GetType())

            Catch

                HistoricalUnitCounter = -1
                ReDim HistoricalUnitObj(0)

            End Try

            Try
                HistoricalIDCounter = info.GetInt32("HistoricalIDCounter")
            Catch
                HistoricalIDCounter = 0
            End Try

            Try

                AreaCounter = info.GetInt32("AreaCounter")

                If AreaCounter > -1 Then
                    ReDim AreaObj(AreaCounter)
                Else
                    ReDim AreaObj(0)
                End If

                AreaIDCounter = info.GetInt32("AreaIDCounter")

                AreaObj = info.GetValue("AreaObj", AreaObj.GetType())

            Catch

                AreaCounter = -1
                ReDim AreaObj(0)

                AreaIDCounter = 0
            End Try


            Try
                RegimeSlotShow2 = info.GetValue("RegimeSlotShow2", RegimeSlotShow2.GetType())
            Catch ex As Exception
                ' Each of the three slot-array fallbacks is sized with the same upper bound,
                ' LocTypeGroup1 - 1.
                ReDim RegimeSlotShow2(LocTypeGroup1 - 1)
            End Try

            Try
                RegimeSlotNato = info.GetValue("RegimeSlotnato", RegimeSlotNato.GetType())
            Catch
                ReDim RegimeSlotNato(LocTypeGroup1 - 1)
            End Try
            Try
                GameSlotNato = info.GetValue("GameSlotNato", GameSlotNato.GetType())
            Catch
                ReDim GameSlotNato(LocTypeGroup1 - 1)
            End Try
            GameSlotShow = info.GetValue("GameSlotShow", GameSlotShow.GetType())

            ' A missing GameSlotShow2 leaves the field as it was before this read.
            Try
                GameSlotShow2 = info.GetValue("GameSlotShow2", GameSlotShow2.GetType())
            Catch ex As Exception

            End Try

            ' If the stored arrays cannot be read as the field's current type, Variants is read as
            ' a ten-slot Integer array instead. If VariantEvent also fails, it gets -1 in each of
            ' slots 0 to 9.
            Try
                Variants = info.GetValue("Variants", Variants.GetType())
                VariantEvent = info.GetValue("VariantEvent", VariantEvent.GetType())
            Catch
                Dim TempUnit(9) As Integer
                ReDim Variants(9)
                ReDim VariantEvent(9)

                Variants = info.GetValue("Variants", TempUnit.GetType())
                Try
                    VariantEvent = info.GetValue("VariantEvent", TempUnit.GetType())
                Catch
                    For A As Integer = 0 To 9
                        VariantEvent(A) = -1
                    Next A
                End Try
            End Try

        Else

            HistoricalUnitCounter = info.GetInt32("HistoricalUnitCounter")

            If HistoricalUnitCounter > -1 Then
                ReDim HistoricalUnitObj(HistoricalUnitCounter)
            Else
                ReDim HistoricalUnitObj(0)
            End If


            HistoricalUnitObj = info.GetValue("HistoricalUnitObj", HistoricalUnitObj.GetType())

            HistoricalIDCounter = info.GetInt32("HistoricalIDCounter")
            AreaCounter = info.GetInt32("AreaCounter")

            If AreaCounter > -1 Then
                ReDim AreaObj(AreaCounter)
            Else
                ReDim AreaObj(0)
            End If

            AreaIDCounter = info.GetInt32("AreaIDCounter")

            AreaObj = info.GetValue("AreaObj", AreaObj.GetType())

            RegimeSlotShow2 = info.GetValue("RegimeSlotShow2", RegimeSlotShow2.GetType())
            RegimeSlotNato = info.GetValue("RegimeSlotnato", RegimeSlotNato.GetType())
            GameSlotNato = info.GetValue("GameSlotNato", GameSlotNato.GetType())

            GameSlotShow = info.GetValue("GameSlotShow", GameSlotShow.GetType())

            GameSlotShow2 = info.GetValue("GameSlotShow2", GameSlotShow2.GetType())
            Variants = info.GetValue("Variants", Variants.GetType())
            VariantEvent = info.GetValue("VariantEvent", VariantEvent.GetType())


        End If


        EventCounter = info.GetInt32("EventCounter")

        If EventCounter > -1 Then
            ReDim EventObj(EventCounter)
        Else
            ReDim EventObj(0)
        End If


        EventObj = info.GetValue("EventObj", EventObj.GetType())

        ' EventPicNr gets a fresh array of the same size as the names, but only EventPicName is
        ' restored from the stream.
        EventPicCounter = info.GetInt32("EventPicCounter")

        If EventPicCounter > -1 Then
            ReDim EventPicName(EventPicCounter)
            ReDim EventPicNr(EventPicCounter)
        Else
            ReDim EventPicName(0)
            ReDim EventPicNr(0)
        End If

        EventPicName = info.GetValue("EventPicName", EventPicName.GetType())
        LoadPass = info.GetString("LoadPass")
        EditPass = info.GetString("EditPass")
        MasterFile = info.GetString("MasterFile")

        VPWin = info.GetInt32("VPWin")
        Winner = info.GetInt32("Winner")

        RuleVar = info.GetValue("RuleVar", RuleVar.GetType())
        RuleGroup = info.GetValue("RuleGroup", RuleGroup.GetType())


        ' SetDefaultRules(True) runs right after the stored rule arrays are in place and before
        ' the version-based RuleVar adjustments below.
        SetDefaultRules(True)

        PasswordsOn = info.GetBoolean("PasswordsOn")
        InTurn = info.GetBoolean("InTurn")
        AlternateRound = info.GetInt32("AlternateRound")
        StartData = info.GetDateTime("StartData")

        AutoCombat = info.GetBoolean("AutoCombat")
        ResCostMod = info.GetSingle("ResCostMod")
        SupplyMultiplier = info.GetSingle("SupplyMultiplier")
        PPMultiplier = info.GetSingle("PPMultiplier")
        ASOn = info.GetBoolean("AsOn")
        RegimeSlotShow = info.GetValue("RegimeSlotShow", RegimeSlotShow.GetType())
        NoPlayChoice = info.GetBoolean("NoPlayChoice")
        NoAIAdvice = info.GetBoolean("NoAIAdvice")

        PBEM = info.GetBoolean("PBEM")

        ScreenShotOn = info.GetBoolean("ScreenShotOn")

        CreatedWithShrowd = info.GetBoolean("CreatedWithShrowd")

        ShrowdPeek = info.GetBoolean("ShrowdPeek")

        'Version 1.4011
        If Variants.GetUpperBound(0) <= 9 Or Version < 170 Then
            ' A ten-slot array from an older file (upper bound 9) triggers this growth to twelve
            ' slots. Preserve keeps slots 0 to 9, and the new slots 10 and 11 start at -1 in both
            ' arrays.
            ReDim Preserve Variants(11)
            ReDim Preserve VariantEvent(11)
            VariantEvent(10) = -1
            VariantEvent(11) = -1
            Variants(10) = -1
            Variants(11) = -1
        End If

        'Version 1.4022
        If Version < 174 Then
            RuleVar(820) = -1
            RuleVar(822) = -1
        End If

        If Version < 203 Then
            ' A zero in entry 857 or 858 is seeded from RuleVar(MoveGroup2) or RuleVar(3). A
            ' non-zero stored value is left alone.
            If RuleVar(857) = 0 Then RuleVar(857) = RuleVar(MoveGroup2)
            If RuleVar(858) = 0 Then RuleVar(858) = RuleVar(3)
        End If

        MoveTypePenalty = info.GetValue("MoveTypePenalty", MoveTypePenalty.GetType())
        UnitTypePenalty = info.GetValue("UnitTypePenalty", UnitTypePenalty.GetType())

        WheaterColor = info.GetValue("WheaterColor", WheaterColor.GetType())

        Designer = info.GetString("Designer")
        Designer2 = info.GetString("Designer2")

        MasterfileReadPeople = info.GetBoolean("MasterfileReadPeople")
        Try
            AutoSave = info.GetBoolean("AutoSave")
        Catch
            AutoSave = False
        End Try
        Try
            SystemGfx = info.GetString("SystemGfx")
        Catch
            SystemGfx = ""
        End Try
        Try
            ScenarioDir = info.GetString("ScenarioDir")
        Catch
            ScenarioDir = ""
        End Try

        Try
            SoundDir = info.GetString("SoundDir")
        Catch
            SoundDir = ""
        End Try
        Try
            TerrorMode = info.GetBoolean("TerrorMode")
        Catch ex As Exception
            TerrorMode = False
        End Try
        Try
            UseAI = info.GetInt32("UseAI")
        Catch
            UseAI = 0
        End Try
        Try
            DontShowAIMove = info.GetBoolean("DontShowAIMove")
        Catch
            DontShowAIMove = False
        End Try

        ' SetEventNames runs after the event list and the event picture names have been restored.
        SetEventNames()
        ' SaveCount and MasterFileSaveNumber share one Try, so if the second entry is absent both
        ' are reset to 0, even though SaveCount was read.
        Try
            SaveCount = info.GetInt32("SaveCount")
            MasterFileSaveNumber = info.GetInt32("MasterFileSaveNumber")
        Catch
            SaveCount = 0
            MasterFileSaveNumber = 0
        End Try
        Try
            GameID = info.GetInt32("GameID")
        Catch ex As Exception
            GameID = -1
        End Try

        Try
            LoadGame = info.GetString("LoadGame")
        Catch
            LoadGame = ""
        End Try
        Try
            CampaignRoom = info.GetInt32("CampaignRoom")
        Catch
            CampaignRoom = -1
        End Try

        Try
            SFModelIDCounter = info.GetInt32("SFModelIDCounter")
        Catch
            SFModelIDCounter = -1
        End Try

        Try
            TurnString = info.GetString("TurnString")
        Catch
            TurnString = ""
        End Try
        Try
            Loadable = info.GetBoolean("Loadable")
        Catch ex As Exception
            Loadable = False
        End Try
        ' RuleSetName and Website are likewise paired, so both become empty when either entry is
        ' absent.
        Try
            RuleSetName = info.GetString("RuleSetName")
            Website = info.GetString("Website")
        Catch ex As Exception
            RuleSetName = ""
            Website = ""
        End Try

        ' After a load, entries 316, 317 and 319 are never 0, because a stored 0 becomes 1.
        If RuleVar(316) = 0 Then RuleVar(316) = 1
        If RuleVar(317) = 0 Then RuleVar(317) = 1
        If RuleVar(319) = 0 Then RuleVar(319) = 1

        ' RuleVar(344) is read here from DrawMod.TGame.Data, not from the RuleVar just loaded on
        ' this instance. When that value is 1, the editor's HideUnit is set to 2.
        If DrawMod.TGame.Data.RuleVar(344) = 1 Then DrawMod.TGame.EditObj.HideUnit = 2

        ' Because Version is overwritten last, a file loaded from an older layout is written back
        ' with the current version number the next time it is saved.
        Version = CONSTVERSION

    End Sub

    ''' <summary>
    ''' SaveCount is incremented before the write, so the stored count includes this save.
    ''' FileMode.Create makes a new file or truncates an existing one.
    ''' </summary>
    Sub serialize(ByVal fileloc As String)
        Dim fs As New System.IO.FileStream(fileloc, System.IO.FileMode.Create, System.IO.FileAccess.Write, System.IO.FileShare.ReadWrite)
        Dim binaryWriter As New System.Runtime.Serialization.Formatters.Binary.BinaryFormatter


        SaveCount = SaveCount + 1

        binaryWriter.Serialize(fs, Me)

        fs.Close()

    End Sub


    ''' <summary>
    ''' BinaryFormatter calls the protected constructor above. The binder is attached first, so
    ''' every type name in the stream is checked before an object of that type is built.
    ''' </summary>
    Public Shared Function deserialize(ByVal fileloc As String) As DataClass
        Dim fs As New System.IO.FileStream(fileloc, System.IO.FileMode.Open, System.IO.FileAccess.Read, System.IO.FileShare.ReadWrite)
        Dim binaryReader As New System.Runtime.Serialization.Formatters.Binary.BinaryFormatter
        binaryReader.Binder = New SaveFileBinder

        Dim Obj As DataClass = binaryReader.Deserialize(fs)
        fs.Flush()
        fs.Close()

        ' A zero RuleVar(306) becomes 0.3 after the constructor has finished, on every file loaded
        ' this way.
        If Obj.RuleVar(306) = 0 Then Obj.RuleVar(306) = 0.3

        'patch 1.3078
        Dim D As Integer
        ' Each SFTypeObj entry's model arrays must reach index ResearchCounter. When
        ' ModelLastState falls short, all four arrays are grown with Preserve. For example, an
        ' upper bound of 40 with ResearchCounter 45 grows each array to 46 slots and keeps slots 0
        ' to 40.
        For D = 0 To Obj.SFTypeCounter
            If Obj.SFTypeObj(D).ModelLastState.GetUpperBound(0) < Obj.ResearchCounter Then
                ReDim Preserve Obj.SFTypeObj(D).ModelLastState(Obj.ResearchCounter)
                ReDim Preserve Obj.SFTypeObj(D).ModelPossibleImp(Obj.ResearchCounter)
                ReDim Preserve Obj.SFTypeObj(D).ModelImproveEvent(Obj.ResearchCounter)
                ReDim Preserve Obj.SFTypeObj(D).ModelAutoImprovement(Obj.ResearchCounter)
            End If

        Next D

        Return Obj
    End Function

    ''' <summary>
    ''' Lets a save or scenario file name only the program's own types and the primitives,
    ''' strings and arrays of them that these hold. Any other type is refused before an object of
    ''' it is made.
    ''' </summary>
    Private Class SaveFileBinder
        Inherits System.Runtime.Serialization.SerializationBinder
        Public Overrides Function BindToType(ByVal assemblyName As String, ByVal typeName As String) As Type
            ' Type.GetType returns Nothing when the combined name cannot be resolved, and the
            ' check below then refuses it.
            Dim t As Type = Type.GetType(typeName & ", " & assemblyName)
            Dim e As Type = t
            ' Arrays are unwrapped to their innermost element type, so an array of arrays of
            ' Integer is judged as Integer.
            While Not IsNothing(e) AndAlso e.IsArray
                e = e.GetElementType()
            End While
            ' The assembly test compares by reference with the one that holds DataClass. A type
            ' from any other assembly, such as a framework collection, fails unless it is
            ' primitive or String.
            If IsNothing(e) OrElse Not (e.Assembly Is GetType(DataClass).Assembly OrElse e.IsPrimitive OrElse e Is GetType(String)) Then
                Throw New System.Runtime.Serialization.SerializationException("A save file may not hold the type " & typeName & ".")
            End If
            Return t
        End Function
    End Class
End Class
