Imports System.Math
Partial Public Class DataClass
    Inherits Object
    Implements System.Runtime.Serialization.ISerializable



    ''' <summary>
    ''' Blanks entries 0 to StringCounter. TempString must already be sized to at least
    ''' StringCounter.
    ''' </summary>
    Public Sub SetDefaultTempStrings()
        Dim z As Integer
        For z = 0 To StringCounter
            TempString(z) = ""
        Next
    End Sub

    ''' <summary>
    ''' Makes a deep copy by serializing the whole object graph into memory and reading it back.
    ''' What gets copied is decided by the class's ISerializable implementation, and every object it
    ''' writes must itself be serializable.
    ''' </summary>
    Public Function Clone() As DataClass        'clone the whole data class
        Dim bf As New System.Runtime.Serialization.Formatters.Binary.BinaryFormatter
        Dim ms As New System.IO.MemoryStream
        bf.Serialize(ms, Me)
        ms.Position = 0
        Return CType(bf.Deserialize(ms), DataClass)
    End Function

    ''' <summary>
    ''' Appends a unit at index UnitCounter+1 and returns that index; with three units (counter 2)
    ''' the new one gets 3. A negative x means an off-map unit: X, Y and Map keep the constructor's
    ''' values and no hex list is touched.
    ''' </summary>
    Public Function AddUnit(ByVal x As Integer, ByVal y As Integer, ByVal map As Integer) As Integer

        UnitCounter += 1
        ReDim Preserve UnitObj(UnitCounter)
        UnitObj(UnitCounter) = New UnitClass(0)
        If x > -1 Then
            UnitObj(UnitCounter).X = x
            UnitObj(UnitCounter).Y = y
            UnitObj(UnitCounter).Map = map
        End If
        UnitObj(UnitCounter).LoadSprites()
        ' Registers the new index in the unit list of the hex at x, y on the given map, so the map
        ' can find the unit.
        If x > -1 Then MapObj(map).HexObj(x, y).AddUnitToList(UnitCounter)
        Return UnitCounter
    End Function

    ''' <summary>
    ''' Deletes unit nr and closes the gap by moving every later unit down one slot, renumbering all
    ''' references as it goes. When tgame is supplied, recon and zone of control are updated, and
    ''' the editor selection and AI plan references are renumbered too.
    ''' </summary>
    Public Sub RemoveUnit(ByVal nr As Integer, Optional ByRef tgame As GameClass = Nothing)

        ' For an on-map unit with a game, this runs before anything is removed. It passes the
        ' unit's current position, regime and index, with -1 as destination coordinates.
        If UnitObj(nr).X > -1 And IsNothing(tgame) = False Then
            tgame.HandyFunctionsObj.SetHexReconAndZOCUnitMoves(UnitObj(nr).X, UnitObj(nr).Y, UnitObj(nr).Map, -1, -1, -1, UnitObj(nr).Regime, nr, True, False, True)
        End If

        Dim x As Integer
        Dim y As Integer
        Dim z As Integer
        Dim sf As Integer
        Dim i As Integer


        x = UnitObj(nr).X
        y = UnitObj(nr).Y
        z = UnitObj(nr).Map

        'correct regime prod points if HU in pool was killed
        If UnitObj(nr).Historical > -1 AndAlso HistoricalUnitObj(UnitObj(nr).Historical).Pool = False AndAlso Len(HistoricalUnitObj(UnitObj(nr).Historical).CommanderName) > 0 Then
            ' A negative PP of the historical unit is charged to research points. It goes to the
            ' UberRegime when the regime has one, otherwise to the regime itself; PP -5 on ResPts
            ' 20 leaves 15.
            If HistoricalUnitObj(UnitObj(nr).Historical).PP < 0 Then
                If RegimeObj(UnitObj(nr).Regime).UberRegime > -1 Then
                    RegimeObj(RegimeObj(UnitObj(nr).Regime).UberRegime).ResPts += HistoricalUnitObj(UnitObj(nr).Historical).PP
                Else
                    RegimeObj(UnitObj(nr).Regime).ResPts += HistoricalUnitObj(UnitObj(nr).Historical).PP
                End If
            End If
            ' The historical unit returns to the pool. TempRegime records the owner, with the
            ' UberRegime taking precedence when there is one.
            HistoricalUnitObj(UnitObj(nr).Historical).Pool = True
            HistoricalUnitObj(UnitObj(nr).Historical).TempRegime = UnitObj(nr).Regime
            If RegimeObj(UnitObj(nr).Regime).UberRegime > -1 Then
                HistoricalUnitObj(UnitObj(nr).Historical).TempRegime = RegimeObj(UnitObj(nr).Regime).UberRegime
            End If
        End If

        ' Sub-formations are removed from the end of the unit's list backwards. Each RemoveSF
        ' drops its entry from this list, and walking down keeps the lower positions still to be
        ' read where they were.
        If UnitObj(nr).SFCount > -1 Then
            For i = UnitObj(nr).SFCount To 0 Step -1
                sf = UnitObj(nr).SFList(i)
                RemoveSF(sf)
            Next
        End If

        ' References to nr are cleared to -1 before any shifting. This way the shifted units'
        ' renumbering below cannot collide with stale references to the deleted unit.
        UnitObj(nr).Kill()
        ChangeUnitNr(nr, -1, tgame, False)

        ' Each later unit moves down and its references follow in ascending order. Removing 2 when
        ' the counter is 4 maps 3 to 2 and 4 to 3, then the counter becomes 3.
        If nr < UnitCounter Then
            For x = nr To UnitCounter - 1
                UnitObj(x) = UnitObj(x + 1)
                ChangeUnitNr(x + 1, x, tgame, False)
            Next
        End If

        UnitCounter -= 1
        If UnitCounter < -1 Then UnitCounter = -1

        ' When the last unit goes, the array keeps its old size, and UnitCounter -1 alone marks
        ' the list as empty.
        If UnitCounter <> -1 Then ReDim Preserve UnitObj(UnitCounter)

    End Sub

    ''' <summary>
    ''' Rewrites every reference to unit Oldnr as Newnr. A Newnr of -1 means removal: hex and
    ''' passenger list entries are deleted rather than rewritten, and single-valued fields become
    ''' -1. skipmap True skips the full scan of every hex on every map.
    ''' </summary>
    Public Sub ChangeUnitNr(ByVal Oldnr As Integer, ByVal Newnr As Integer, ByRef tgame As GameClass, ByVal skipmap As Boolean)
        Dim x, y, m, c, a, j As Integer
        If IsNothing(tgame) = False Then
            If tgame.EditObj.UnitSelected > -1 AndAlso Oldnr = tgame.EditObj.UnitSelected Then tgame.EditObj.UnitSelected = Newnr
        End If
        ' Only on removal, slots 0 to 9 of each historical unit's SubParts that point at this
        ' unit's PreDef are cleared to -1.
        If UnitObj(Oldnr).PreDef > -1 And Newnr = -1 Then
            For x = 0 To HistoricalUnitCounter
                For y = 0 To 9
                    If HistoricalUnitObj(x).SubParts(y) = UnitObj(Oldnr).PreDef Then
                        HistoricalUnitObj(x).SubParts(y) = -1
                    End If
                Next
            Next
        End If

        If skipmap = False Then
            For m = 0 To MapCounter
                For x = 0 To MapObj(m).MapWidth
                    For y = 0 To MapObj(m).MapHeight
                        If x > -1 And y > -1 And m > -1 Then
                            If MapObj(m).HexObj(x, y).UnitCounter > -1 Then
                                For c = 0 To MapObj(m).HexObj(x, y).UnitCounter
                                    ' Stops at the first match in each hex, so a unit is taken to
                                    ' appear at most once in a hex's list.
                                    If MapObj(m).HexObj(x, y).UnitList(c) = Oldnr Then
                                        If Newnr = -1 Then
                                            MapObj(m).HexObj(x, y).RemoveUnitFromList(Oldnr)
                                        Else : MapObj(m).HexObj(x, y).UnitList(c) = Newnr
                                        End If
                                        Exit For
                                    End If
                                Next
                            End If
                        End If
                    Next
                Next
            Next
        End If

        ' Covers every unit, including the one being renumbered, because a unit's HQ, TempCapHQ,
        ' OnBoard and passenger fields can point at any other unit.
        For a = 0 To UnitCounter
            If UnitObj(a).HQ = Oldnr Then
                UnitObj(a).HQ = Newnr
            End If
            If UnitObj(a).TempCapHQ = Oldnr Then
                UnitObj(a).TempCapHQ = Newnr
            End If
            If UnitObj(a).OnBoard = Oldnr Then
                UnitObj(a).OnBoard = Newnr
            End If


            If UnitObj(a).PassengerCounter > -1 Then
                For j = 0 To UnitObj(a).PassengerCounter
                    If UnitObj(a).PassengerList(j) = Oldnr Then
                        If Newnr = -1 Then
                            UnitObj(a).RemovePassenger(Oldnr)
                        Else
                            UnitObj(a).PassengerList(j) = Newnr
                        End If
                    End If
                Next
            End If

            ' AIPlanRef may be Nothing, so it is checked before its HQ is read.
            If Not IsNothing(UnitObj(a).AIPlanRef) AndAlso UnitObj(a).AIPlanRef.HQ = Oldnr Then
                UnitObj(a).AIPlanRef.HQ = Newnr
            End If
        Next

        If IsNothing(tgame) = False Then
            ' Plans in tgame.AIObj may be Nothing slots, which are skipped. Only the HQ reference
            ' is updated.
            For a = 0 To tgame.AIObj.TPlanCount
                If IsNothing(tgame.AIObj.TPlanObj(a)) = False Then
                    If tgame.AIObj.TPlanObj(a).HQ = Oldnr Then
                        tgame.AIObj.TPlanObj(a).HQ = Newnr
                    End If
                End If
            Next

            ' Only slots 1 to 90 of the two NewAIObj unit matrices are scanned.
            For a = 1 To 90
                If tgame.NewAIObj.MoveMatrixUnit(a) = Oldnr Then tgame.NewAIObj.MoveMatrixUnit(a) = Newnr
                If tgame.NewAIObj.EnemyMatrixUnit(a) = Oldnr Then tgame.NewAIObj.EnemyMatrixUnit(a) = Newnr
            Next

        End If

        ' A location's HQ is also a unit index and must follow the renumbering.
        For a = 0 To LocCounter
            If LocObj(a).HQ = Oldnr Then
                LocObj(a).HQ = Newnr
            End If
        Next
    End Sub

    ''' <summary>
    ''' Appends a new sub-formation at SFCounter+1, adds its index to unit unr's list and returns
    ''' it. unr must be a valid unit index.
    ''' </summary>
    Public Function AddSF(ByVal unr As Integer) As Integer
        SFCounter += 1
        ReDim Preserve SFObj(SFCounter)
        SFObj(SFCounter) = New SFClass(0)
        SFObj(SFCounter).LoadSprites()
        UnitObj(unr).AddSF(SFCounter)
        Return SFCounter
    End Function

    ''' <summary>
    ''' Kills SF nr and detaches it from its owning unit, then moves later entries down. Instead of
    ''' renumbering each shifted entry one by one, a single MassChangeSFNr pass lowers every list
    ''' reference above nr.
    ''' </summary>
    Public Sub RemoveSF(ByVal nr As Integer)
        SFObj(nr).Kill()
        ChangeSFNr(nr, -1)
        Dim x As Integer
        If nr < SFCounter Then
            For x = nr To SFCounter - 1
                SFObj(x) = SFObj(x + 1)
            Next
            ' Removing SF 4 when the counter is 7 moves objects 5 to 7 into slots 4 to 6. Unit
            ' lists holding 5, 6 or 7 then read 4, 5 or 6.
            MassChangeSFNr(nr + 1)
        End If
        SFCounter -= 1
        If SFCounter <> -1 Then ReDim Preserve SFObj(SFCounter)
    End Sub

    ''' <summary>
    ''' Decrements every SFList entry that is at or above FromNr. This is only correct right after
    ''' the array has been shifted down by one from FromNr-1.
    ''' </summary>
    Public Sub MassChangeSFNr(ByVal FromNr As Integer)
        If UnitCounter > -1 Then
            Dim a, b As Integer
            For a = 0 To UnitCounter
                If UnitObj(a).SFCount > -1 Then
                    For b = 0 To UnitObj(a).SFCount
                        If UnitObj(a).SFList(b) >= FromNr Then
                            UnitObj(a).SFList(b) = UnitObj(a).SFList(b) - 1
                        End If
                    Next
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Handles only the first unit list found to contain Oldnr and then exits, so a sub-formation
    ''' is taken to belong to exactly one unit.
    ''' </summary>
    Public Sub ChangeSFNr(ByVal Oldnr As Integer, ByVal Newnr As Integer)
        If UnitCounter > -1 Then
            Dim a, b As Integer
            For a = 0 To UnitCounter
                If UnitObj(a).SFCount > -1 Then
                    For b = 0 To UnitObj(a).SFCount
                        If UnitObj(a).SFList(b) = Oldnr Then
                            If Newnr = -1 Then
                                UnitObj(a).RemoveSF(Oldnr)
                                Exit Sub
                            Else
                                UnitObj(a).SFList(b) = Newnr
                                Exit Sub
                            End If
                        End If
                    Next
                End If
            Next
        End If

    End Sub

    ''' <summary>
    ''' Appends a sub-formation type, passing the current landscape and research counters to its
    ''' constructor. Once the game has turns, it widens each regime's per-type statistics.
    ''' </summary>
    Public Sub AddSFType()
        SFTypeCounter += 1
        ReDim Preserve SFTypeObj(SFTypeCounter)
        SFTypeObj(SFTypeCounter) = New SFTypeClass(0, LandscapeTypeCounter, ResearchCounter)
        SFTypeObj(SFTypeCounter).LoadSprites()

        If Round > 0 Then   'redim sf arrays
            Dim x, z, w As Integer
            ' The temporary arrays are Object and sized for the new counter, so any slot not
            ' copied stays Nothing. CInt turns Nothing into 0, which gives the new type's row
            ' zeros.
            Dim k(SFTypeCounter, Round + 1), b(SFTypeCounter, Round + 1), bb(SFTypeCounter, Round + 1), V(SFTypeCounter) As Object
            For w = 0 To RegimeCounter
                ' The old number of types is read from the upper bound of SKills's first dimension,
                ' because the statistics arrays are still at their old size here.
                For z = 0 To RegimeObj(w).SKills.GetUpperBound(0)
                    For x = 0 To Round + 1
                        k(z, x) = RegimeObj(w).SKills(z, x)
                        b(z, x) = RegimeObj(w).SLoss(z, x)
                        bb(z, x) = RegimeObj(w).SPresent(z, x)
                    Next
                    V(z) = RegimeObj(w).SASKilled(z)
                Next

                ' A plain ReDim is needed: Preserve can only resize the last dimension of a
                ' multidimensional array, and here the first (type) dimension grows. The old
                ' values are restored from the copies below.
                ReDim RegimeObj(w).SKills(SFTypeCounter, Round + 1)
                ReDim RegimeObj(w).SLoss(SFTypeCounter, Round + 1)
                ReDim RegimeObj(w).SPresent(SFTypeCounter, Round + 1)
                ReDim RegimeObj(w).SASKilled(SFTypeCounter)

                For z = 0 To SFTypeCounter - 1
                    For x = 0 To Round + 1
                        RegimeObj(w).SKills(z, x) = CInt(k(z, x))
                        RegimeObj(w).SLoss(z, x) = CInt(b(z, x))
                        RegimeObj(w).SPresent(z, x) = CInt(bb(z, x))
                    Next
                    RegimeObj(w).SASKilled(z) = CInt(V(z))
                Next
            Next
        End If
    End Sub

    ''' <summary>
    ''' Removing type nr first deletes every sub-formation of that type through ChangeSFTypeNr. The
    ''' remaining types then shift down and references to them are renumbered.
    ''' </summary>
    Public Sub RemoveSFType(ByVal nr As Integer)
        SFTypeObj(nr).Kill()
        ChangeSFTypeNr(nr, -1)
        Dim x As Integer
        If nr < SFTypeCounter Then
            For x = nr To SFTypeCounter - 1
                SFTypeObj(x) = SFTypeObj(x + 1)
                ChangeSFTypeNr(x + 1, x)
            Next
        End If
        SFTypeCounter -= 1
        If SFTypeCounter <> -1 Then ReDim Preserve SFTypeObj(SFTypeCounter)
    End Sub

    Public Sub ChangeSFTypeNr(ByVal Oldnr As Integer, ByVal Newnr As Integer)
        Dim x As Integer
        ' Walks downward because RemoveSF moves later sub-formations down. Going from the top
        ' keeps every index not yet visited in place.
        For x = SFCounter To 0 Step -1
            If SFObj(x).Type = Oldnr Then
                If Newnr = -1 Then
                    RemoveSF(x)
                Else : SFObj(x).Type = Newnr
                End If
            End If
        Next

        ' Research pictures, item types and the CopyDataFrom, UpgradeToo and ArtSFType links all
        ' hold type indices. They are set to Newnr, or to -1 on removal.
        For x = ResearchCounter To 0 Step -1
            If ResearchObj(x).SFTypePic = Oldnr Then
                ResearchObj(x).SFTypePic = Newnr
            End If
        Next

        For x = ItemTypeCounter To 0 Step -1
            If ItemTypeObj(x).IsSFType = Oldnr Then
                ItemTypeObj(x).IsSFType = Newnr
            End If
        Next

        For x = SFTypeCounter To 0 Step -1
            If SFTypeObj(x).CopyDataFrom = Oldnr Then SFTypeObj(x).CopyDataFrom = Newnr
        Next

        For x = SFTypeCounter To 0 Step -1
            If SFTypeObj(x).UpgradeToo = Oldnr Then SFTypeObj(x).UpgradeToo = Newnr
            If SFTypeObj(x).ArtSFType = Oldnr Then SFTypeObj(x).ArtSFType = Newnr
        Next
    End Sub

    ''' <summary>
    ''' Appends a landscape type and grows every sub-formation type's per-landscape arrays by one.
    ''' The new column starts with attack and defence modifiers of 1 and extra recon of 0.
    ''' </summary>
    Public Sub AddLandscapeType()
        LandscapeTypeCounter += 1
        ReDim Preserve LandscapeTypeObj(LandscapeTypeCounter)
        LandscapeTypeObj(LandscapeTypeCounter) = New LandscapeTypeClass(0)
        LandscapeTypeObj(LandscapeTypeCounter).LoadSprites()

        Dim a As Integer
        For a = 0 To SFTypeCounter
            ReDim Preserve SFTypeObj(a).CombatModAtt(LandscapeTypeCounter)
            ReDim Preserve SFTypeObj(a).CombatModDef(LandscapeTypeCounter)
            ReDim Preserve SFTypeObj(a).ExtraRecon(LandscapeTypeCounter)
            SFTypeObj(a).CombatModAtt(LandscapeTypeCounter) = 1
            SFTypeObj(a).CombatModDef(LandscapeTypeCounter) = 1
            SFTypeObj(a).ExtraRecon(LandscapeTypeCounter) = 0
        Next
    End Sub

    ''' <summary>
    ''' The order matters here. Hexes using nr are set to -1 with sprite 0, then later types shift
    ''' and renumber, then each sub-formation type's per-landscape arrays shift and shrink. Finally
    ''' the orphaned hexes fall back to type 0.
    ''' </summary>
    Public Sub RemoveLandscapeType(ByVal nr As Integer)
        LandscapeTypeObj(nr).Kill()
        ChangeLandscapeNr(nr, -1)
        Dim a, b, c, d, e As Integer
        'renum all above landscapetype
        If nr < LandscapeTypeCounter Then
            For a = nr To LandscapeTypeCounter - 1
                LandscapeTypeObj(a) = LandscapeTypeObj(a + 1)
                ChangeLandscapeNr(a + 1, a)
            Next
        End If

        'remove normal as well as extra att and def mods
        For a = 0 To SFTypeCounter
            ' Removing landscape 1 when the counter is 3 copies columns 2 and 3 into 1 and 2. The
            ' arrays are then cut to 0 to 2.
            If nr < LandscapeTypeCounter Then
                For e = nr To LandscapeTypeCounter - 1
                    SFTypeObj(a).CombatModAtt(e) = SFTypeObj(a).CombatModAtt(e + 1)
                    SFTypeObj(a).CombatModDef(e) = SFTypeObj(a).CombatModDef(e + 1)
                    SFTypeObj(a).ExtraRecon(e) = SFTypeObj(a).ExtraRecon(e + 1)
                Next
            End If
        Next

        LandscapeTypeCounter -= 1

        For a = 0 To SFTypeCounter
            If LandscapeTypeCounter > -1 Then
                ReDim Preserve SFTypeObj(a).CombatModAtt(LandscapeTypeCounter)
                ReDim Preserve SFTypeObj(a).CombatModDef(LandscapeTypeCounter)
                ReDim Preserve SFTypeObj(a).ExtraRecon(LandscapeTypeCounter)
            End If
        Next

        If LandscapeTypeCounter <> -1 Then ReDim Preserve LandscapeTypeObj(LandscapeTypeCounter)


        For d = 0 To MapCounter
            For b = 0 To MapObj(d).MapWidth
                For c = 0 To MapObj(d).MapHeight
                    ' Hexes cleared to -1 during removal get landscape 0, which is the first type
                    ' after renumbering. Their sprite was already reset to 0.
                    If MapObj(d).HexObj(b, c).LandscapeType = -1 Then MapObj(d).HexObj(b, c).LandscapeType = 0
                Next
            Next
        Next

    End Sub

    ''' <summary>
    ''' Rewrites references to landscape Oldnr as Newnr. This covers both a hex's base and special
    ''' type, location type overdraw, override lists and ExtraExterior. On removal, the matching
    ''' sprite numbers drop to 0.
    ''' </summary>
    Public Sub ChangeLandscapeNr(ByVal Oldnr As Integer, ByVal Newnr As Integer)
        Dim a, b, c, m, sfcount As Integer
        For m = 0 To MapCounter
            For b = 0 To MapObj(m).MapWidth
                For c = 0 To MapObj(m).MapHeight
                    If MapObj(m).HexObj(b, c).LandscapeType = Oldnr Then
                        MapObj(m).HexObj(b, c).LandscapeType = Newnr
                        If Newnr = -1 Then MapObj(m).HexObj(b, c).SpriteNr = 0
                    End If
                    If MapObj(m).HexObj(b, c).SpecialType = Oldnr Then
                        MapObj(m).HexObj(b, c).SpecialType = Newnr
                        If Newnr = -1 Then MapObj(m).HexObj(b, c).SpecialSprite = 0
                    End If
                Next
            Next
        Next

        For a = 0 To LocTypeCounter
            If LocTypeObj(a).OverdrawLTNr = Oldnr Then
                LocTypeObj(a).OverdrawLTNr = Newnr
                If Newnr = -1 Then LocTypeObj(a).OverdrawSpriteNr = 0
            End If
        Next

        For a = 0 To LandscapeTypeCounter
            ' Override lists are walked downward because RemoveOverride deletes entries and would
            ' shift any positions not yet visited.
            For sfcount = LandscapeTypeObj(a).OverridesCount To 0 Step -1
                If LandscapeTypeObj(a).OverridesType(sfcount) = Oldnr Then
                    If Newnr = -1 Then
                        LandscapeTypeObj(a).RemoveOverride(sfcount)
                    Else : LandscapeTypeObj(a).OverridesType(sfcount) = Newnr
                    End If
                End If
            Next
            For sfcount = LandscapeTypeObj(a).OverridesCount2 To 0 Step -1
                If LandscapeTypeObj(a).OverridesType2(sfcount) = Oldnr Then
                    If Newnr = -1 Then
                        LandscapeTypeObj(a).RemoveOverride2(sfcount)
                    Else : LandscapeTypeObj(a).OverridesType2(sfcount) = Newnr
                    End If
                End If
            Next
        Next


        For a = 0 To LandscapeTypeCounter
            If LandscapeTypeObj(a).ExtraExterior = Oldnr Then
                LandscapeTypeObj(a).ExtraExterior = Newnr
            End If
            If LandscapeTypeObj(a).OverridesCount > -1 Then
                For sfcount = LandscapeTypeObj(a).OverridesCount To 0 Step -1
                    If LandscapeTypeObj(a).OverridesType(sfcount) = Oldnr Then
                        If Newnr = -1 Then
                            LandscapeTypeObj(a).RemoveOverride(sfcount)
                        Else : LandscapeTypeObj(a).OverridesType(sfcount) = Newnr
                        End If
                    End If
                Next
            End If
        Next
    End Sub

    ''' <summary>
    ''' Clears basic sprite nr of landscape ltnr and frees its bitmaps from BitmapStore. Hexes using
    ''' that sprite fall back to sprite 0, later sprites shift down with their hex references
    ''' renumbered, and the parallel arrays shrink.
    ''' </summary>
    Public Sub RemoveLandscapeBasicSprite(ByVal ltnr As Integer, ByVal nr As Integer)
        LandscapeTypeObj(ltnr).BasicSpriteFileName(nr) = ""
        LandscapeTypeObj(ltnr).BasicSpriteFileName2(nr) = ""
        LandscapeTypeObj(ltnr).BasicPicFileName(nr) = ""
        BitmapStore.RemoveBitmapNr(LandscapeTypeObj(ltnr).BasicSpriteID(nr))
        BitmapStore.RemoveBitmapNr(LandscapeTypeObj(ltnr).BasicSpriteID2(nr))
        BitmapStore.RemoveBitmapNr(LandscapeTypeObj(ltnr).BasicPicID(nr))
        LandscapeTypeObj(ltnr).BasicSpriteID(nr) = -1
        LandscapeTypeObj(ltnr).BasicPicID(nr) = -1
        LandscapeTypeObj(ltnr).PlotLast(nr) = False

        ChangeLandscapeSpriteNr(ltnr, nr, -1)

        ' Removing sprite 1 when the counter is 3 moves entries 2 and 3 into 1 and 2. Hexes of
        ' this type showing sprite 2 then show 1, and those showing 3 show 2.
        If nr < LandscapeTypeObj(ltnr).BasicSpriteCounter Then
            Dim e As Integer
            For e = nr To LandscapeTypeObj(ltnr).BasicSpriteCounter - 1
                LandscapeTypeObj(ltnr).BasicSpriteFileName(e) = LandscapeTypeObj(ltnr).BasicSpriteFileName(e + 1)
                LandscapeTypeObj(ltnr).BasicSpriteFileName2(e) = LandscapeTypeObj(ltnr).BasicSpriteFileName2(e + 1)
                LandscapeTypeObj(ltnr).BasicSpriteID(e) = LandscapeTypeObj(ltnr).BasicSpriteID(e + 1)
                LandscapeTypeObj(ltnr).BasicSpriteID2(e) = LandscapeTypeObj(ltnr).BasicSpriteID2(e + 1)
                LandscapeTypeObj(ltnr).BasicPicFileName(e) = LandscapeTypeObj(ltnr).BasicPicFileName(e + 1)
                LandscapeTypeObj(ltnr).BasicPicID(e) = LandscapeTypeObj(ltnr).BasicPicID(e + 1)
                LandscapeTypeObj(ltnr).PlotLast(e) = LandscapeTypeObj(ltnr).PlotLast(e + 1)
                ChangeLandscapeSpriteNr(ltnr, e + 1, e)
            Next
        End If
        LandscapeTypeObj(ltnr).BasicSpriteCounter -= 1
        ' All seven parallel sprite arrays must keep the same upper bound, BasicSpriteCounter,
        ' because they are indexed together.
        ReDim Preserve LandscapeTypeObj(ltnr).BasicSpriteFileName(LandscapeTypeObj(ltnr).BasicSpriteCounter)
        ReDim Preserve LandscapeTypeObj(ltnr).BasicSpriteFileName2(LandscapeTypeObj(ltnr).BasicSpriteCounter)
        ReDim Preserve LandscapeTypeObj(ltnr).BasicSpriteID(LandscapeTypeObj(ltnr).BasicSpriteCounter)
        ReDim Preserve LandscapeTypeObj(ltnr).BasicSpriteID2(LandscapeTypeObj(ltnr).BasicSpriteCounter)
        ReDim Preserve LandscapeTypeObj(ltnr).BasicPicFileName(LandscapeTypeObj(ltnr).BasicSpriteCounter)
        ReDim Preserve LandscapeTypeObj(ltnr).BasicPicID(LandscapeTypeObj(ltnr).BasicSpriteCounter)
        ReDim Preserve LandscapeTypeObj(ltnr).PlotLast(LandscapeTypeObj(ltnr).BasicSpriteCounter)
    End Sub

    ''' <summary>
    ''' Sprite numbers are local to a landscape type, so a hex matches only when its type and its
    ''' sprite both match. This is checked separately for the base and special layers, and for
    ''' location overdraw; -1 resets the sprite to 0.
    ''' </summary>
    Public Sub ChangeLandscapeSpriteNr(ByVal LTnr As Integer, ByVal OldNr As Integer, ByVal NewNr As Integer)
        Dim a, b, c, x As Integer
        For a = 0 To MapCounter
            For b = 0 To MapObj(a).MapWidth
                For c = 0 To MapObj(a).MapHeight
                    If MapObj(a).HexObj(b, c).LandscapeType = LTnr And MapObj(a).HexObj(b, c).SpriteNr = OldNr Then
                        If NewNr = -1 Then
                            MapObj(a).HexObj(b, c).SpriteNr = 0
                        Else
                            MapObj(a).HexObj(b, c).SpriteNr = NewNr
                        End If
                    End If
                    If MapObj(a).HexObj(b, c).SpecialType = LTnr And MapObj(a).HexObj(b, c).SpecialSprite = OldNr Then
                        If NewNr = -1 Then
                            MapObj(a).HexObj(b, c).SpecialSprite = 0
                        Else
                            MapObj(a).HexObj(b, c).SpecialSprite = NewNr
                        End If
                    End If
                Next
            Next
        Next

        For x = 0 To LocTypeCounter
            If LocTypeObj(x).OverdrawLTNr = LTnr And LocTypeObj(x).OverdrawSpriteNr = OldNr Then
                If NewNr = -1 Then
                    LocTypeObj(x).OverdrawSpriteNr = 0
                Else : LocTypeObj(x).OverdrawSpriteNr = NewNr
                End If
            End If
        Next
    End Sub


    ''' <summary>
    ''' Appends a road type at index RoadTypeCounter+1 and loads its sprites.
    ''' </summary>
    Public Sub AddRoadType()
        RoadTypeCounter += 1
        ReDim Preserve RoadTypeObj(RoadTypeCounter)
        RoadTypeObj(RoadTypeCounter) = New RoadTypeClass(0)
        RoadTypeObj(RoadTypeCounter).LoadSprites()
    End Sub

    ''' <summary>
    ''' This follows the same pattern as the other removals: references to nr are cleared first,
    ''' then later road types shift down and their references are renumbered one by one.
    ''' </summary>
    Public Sub RemoveRoadType(ByVal nr As Integer)
        RoadTypeObj(nr).Kill()
        ChangeRoadNr(nr, -1)
        Dim x As Integer
        If nr < RoadTypeCounter Then
            For x = nr To RoadTypeCounter - 1
                RoadTypeObj(x) = RoadTypeObj(x + 1)
                ChangeRoadNr(x + 1, x)
            Next
        End If
        RoadTypeCounter -= 1
        If RoadTypeCounter <> -1 Then ReDim Preserve RoadTypeObj(RoadTypeCounter)
    End Sub


End Class
