Option Strict Off
Option Explicit On
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.IO.Directory
Imports System.IO.Stream

Partial Public Class DataClass
    Implements System.Runtime.Serialization.ISerializable

    ''' <summary>
    ''' Rewrites every one of the six RoadType entries on every hex of every map that equals Oldnr;
    ''' the width and height bounds are inclusive, so each map's hex array must be sized to MapWidth
    ''' and MapHeight, not one less.
    ''' </summary>
    Public Sub ChangeRoadNr(ByVal Oldnr As Integer, ByVal Newnr As Integer)
        Dim x, y, rnr As Integer
        Dim mnr As Integer
        For mnr = 0 To MapCounter
            For x = 0 To MapObj(mnr).MapWidth
                For y = 0 To MapObj(mnr).MapHeight
                    For rnr = 0 To 5
                        If MapObj(mnr).HexObj(x, y).RoadType(rnr) = Oldnr Then MapObj(mnr).HexObj(x, y).RoadType(rnr) = Newnr
                    Next rnr
                Next y
            Next x
        Next mnr
    End Sub

    ''' <summary>
    ''' Appends a default river type at the new last index; no hex refers to it yet, so nothing
    ''' needs renumbering.
    ''' </summary>
    Public Sub AddRiverType()
        RiverTypeCounter = RiverTypeCounter + 1
        ReDim Preserve RiverTypeObj(RiverTypeCounter)
        RiverTypeObj(RiverTypeCounter) = New RiverTypeClass(0)
        RiverTypeObj(RiverTypeCounter).LoadSprites()
    End Sub
    ''' <summary>
    ''' Standard removal: references to nr are first set to -1, then each later entry shifts down
    ''' one slot and its references move with it, lowest first. For types 0..3 removing 1: refs 1 to
    ''' -1, 2 to 1, 3 to 2. Ascending order matters, since going downward would turn refs to 3 into
    ''' 2 and then on into 1.
    ''' </summary>
    Public Sub RemoveRiverType(ByVal nr As Integer)
        Dim counter As Integer
        RiverTypeObj(nr).Kill()
        ChangeRiverNr(nr, -1)
        If nr < RiverTypeCounter Then
            For counter = nr To RiverTypeCounter - 1
                RiverTypeObj(counter) = RiverTypeObj(counter + 1)
                ChangeRiverNr(counter + 1, counter)
            Next counter
        End If
        RiverTypeCounter = RiverTypeCounter - 1
        If RiverTypeCounter <> -1 Then ReDim Preserve RiverTypeObj(RiverTypeCounter)
    End Sub
    ''' <summary>
    ''' Same whole-map scan as ChangeRoadNr, applied to the six RiverType entries of each hex.
    ''' </summary>
    Public Sub ChangeRiverNr(ByVal Oldnr As Integer, ByVal Newnr As Integer)
        Dim x, y, rnr As Integer
        Dim mnr As Integer
        For mnr = 0 To MapCounter
            For x = 0 To MapObj(mnr).MapWidth
                For y = 0 To MapObj(mnr).MapHeight
                    For rnr = 0 To 5
                        If MapObj(mnr).HexObj(x, y).RiverType(rnr) = Oldnr Then MapObj(mnr).HexObj(x, y).RiverType(rnr) = Newnr
                    Next rnr
                Next y
            Next x
        Next mnr
    End Sub


    ''' <summary>
    ''' Appends a new area with a fresh ID taken from AreaIDCounter.
    ''' </summary>
    Sub AddArea()
        AreaCounter = AreaCounter + 1
        ReDim Preserve AreaObj(AreaCounter)
        AreaObj(AreaCounter) = New AreaClass
        AreaIDCounter = AreaIDCounter + 1
        AreaObj(AreaCounter).ID = AreaIDCounter
    End Sub
    ''' <summary>
    ''' Shifts later areas down over slot nr; no other collection's references are rewritten, so
    ''' only the array position changes.
    ''' </summary>
    Sub RemoveArea(ByVal nr As Integer)
        Dim counter As Integer
        If nr < AreaCounter Then
            For counter = nr To AreaCounter - 1
                AreaObj(counter) = AreaObj(counter + 1)
            Next counter
        End If
        AreaCounter = AreaCounter - 1
        If AreaCounter <> -1 Then ReDim Preserve AreaObj(AreaCounter)
    End Sub
    ''' <summary>
    ''' The new unit is created before the scan, so the loop covers it as well as the existing units
    ''' when finding the highest ID.
    ''' </summary>
    Sub AddHistoricalUnit()
        Dim counter As Integer
        HistoricalUnitCounter = HistoricalUnitCounter + 1
        ReDim Preserve HistoricalUnitObj(HistoricalUnitCounter)
        HistoricalUnitObj(HistoricalUnitCounter) = New HistoricalUnitClass
        For counter = 0 To HistoricalUnitCounter
            If HistoricalUnitObj(counter).ID > HistoricalIDCounter Then HistoricalIDCounter = HistoricalUnitObj(counter).ID
        Next counter
        HistoricalIDCounter = HistoricalIDCounter + 1
        HistoricalUnitObj(HistoricalUnitCounter).ID = HistoricalIDCounter
    End Sub
    ''' <summary>
    ''' Same ordering as RemoveRiverType: references to nr become -1 before the shift renumbers
    ''' later units one by one.
    ''' </summary>
    Sub RemoveHistoricalUnit(ByVal nr As Integer)
        Dim counter As Integer
        ChangeHistoricalUnitNr(nr, -1)
        If nr < HistoricalUnitCounter Then
            For counter = nr To HistoricalUnitCounter - 1
                HistoricalUnitObj(counter) = HistoricalUnitObj(counter + 1)
                ChangeHistoricalUnitNr(counter + 1, counter)
            Next counter
        End If
        HistoricalUnitCounter = HistoricalUnitCounter - 1
        If HistoricalUnitCounter <> -1 Then ReDim Preserve HistoricalUnitObj(HistoricalUnitCounter)
    End Sub
    ''' <summary>
    ''' Both loops run downward, and all they touch is the Historical field of units and the
    ''' ModelMaster field of historical units.
    ''' </summary>
    Sub ChangeHistoricalUnitNr(ByVal Oldnr As Integer, ByVal Newnr As Integer)
        Dim counter As Integer
        For counter = UnitCounter To 0 Step -1
            If UnitObj(counter).Historical = Oldnr Then UnitObj(counter).Historical = Newnr
        Next counter
        For counter = HistoricalUnitCounter To 0 Step -1
            If HistoricalUnitObj(counter).ModelMaster = Oldnr Then HistoricalUnitObj(counter).ModelMaster = Newnr
        Next counter
    End Sub


    ''' <summary>
    ''' The new regime gets index RegimeCounter; every hex and every older regime must grow their
    ''' per-regime data to match, or later per-regime indexing at this index would run past their
    ''' arrays.
    ''' </summary>
    Sub AddRegime() 'Adds only one regime, new regime is added at the end
        RegimeCounter = RegimeCounter + 1
        ReDim Preserve RegimeObj(RegimeCounter)
        RegimeObj(RegimeCounter) = New RegimeClass(0, RegimeCounter, ResearchCounter, Me)
        RegimeObj(RegimeCounter).LoadSprites()
        Dim y, x As Integer
        Dim mnr As Integer
        For mnr = 0 To MapCounter
            For x = 0 To MapObj(mnr).MapWidth
                For y = 0 To MapObj(mnr).MapHeight
                    ' addnewregime must grow the hex's per-regime arrays first, since the next
                    ' three lines write to index RegimeCounter in them.
                    MapObj(mnr).HexObj(x, y).addnewregime()

                    MapObj(mnr).HexObj(x, y).LastLT(RegimeCounter) = -1
                    MapObj(mnr).HexObj(x, y).LastReg(RegimeCounter) = -1
                    MapObj(mnr).HexObj(x, y).LastSpr(RegimeCounter) = -1
                Next y
            Next x
        Next mnr
        Dim counter As Integer
        ' Only the regimes that existed before are told to add a slot; the new one is built with
        ' RegimeCounter already passed to its constructor.
        If RegimeCounter > 0 Then
            For counter = 0 To RegimeCounter - 1
                RegimeObj(counter).AddRegime()
            Next counter
        End If
    End Sub
    ''' <summary>
    ''' Swaps regimes regnr and regnr + 1 by borrowing a temporary slot at the end. For regimes 0..3
    ''' and regnr 1: AddRegime makes slot 4; regime 2 and its refs go to 4, refs to 1 go to 2 and
    ''' regime 1 moves there, refs to 4 come back as 1 with the old regime 2, then slot 4 is
    ''' removed.
    ''' </summary>
    Public Sub MoveRegimeHigher(ByVal regnr As Integer)
        Dim y, as1 As Integer
        AddRegime()
        ' When regnr is already the last original regime no swap happens, and the temporary slot
        ' is just added and removed again.
        If regnr < RegimeCounter - 1 Then
            RegimeObj(RegimeCounter) = RegimeObj(regnr + 1)
            ChangeRegimeNr(regnr + 1, RegimeCounter)
            ChangeRegimeNr(regnr, regnr + 1)
            RegimeObj(regnr + 1) = RegimeObj(regnr)
            ChangeRegimeNr(RegimeCounter, regnr)
            RegimeObj(regnr) = RegimeObj(RegimeCounter)
        End If
        ' After the swaps no reference holds the temporary index, so the ChangeRegimeNr(.., -1)
        ' inside RemoveRegime finds no units or historical units to delete.
        RemoveRegime(RegimeCounter)
        RegimeObj(regnr).LoadSprites()
        RegimeObj(regnr + 1).LoadSprites()
        'reswitch some things that needed to change 
        For y = 0 To RegimeCounter
            as1 = RegimeObj(y).RegimeRel(regnr + 1)
            RegimeObj(y).RegimeRel(regnr + 1) = RegimeObj(y).RegimeRel(regnr)
            RegimeObj(y).RegimeRel(regnr) = as1
        Next y
    End Sub
    ''' <summary>
    ''' Mirror of MoveRegimeHigher, swapping regnr with regnr - 1 through the same temporary end
    ''' slot; with regnr 0 the swap is skipped.
    ''' </summary>
    Public Sub MoveRegimeLower(ByVal regnr As Integer)
        Dim y, as1 As Integer
        AddRegime()
        If regnr > 0 Then
            RegimeObj(RegimeCounter) = RegimeObj(regnr - 1)
            ChangeRegimeNr(regnr - 1, RegimeCounter)
            ChangeRegimeNr(regnr, regnr - 1)
            RegimeObj(regnr - 1) = RegimeObj(regnr)
            ChangeRegimeNr(RegimeCounter, regnr)
            RegimeObj(regnr) = RegimeObj(RegimeCounter)
        End If
        RemoveRegime(RegimeCounter)
        RegimeObj(regnr).LoadSprites()
        RegimeObj(regnr - 1).LoadSprites()
        'reswitch some things that needed to change 
        For y = 0 To RegimeCounter
            as1 = RegimeObj(y).RegimeRel(regnr - 1)
            RegimeObj(y).RegimeRel(regnr - 1) = RegimeObj(y).RegimeRel(regnr)
            RegimeObj(y).RegimeRel(regnr) = as1
        Next y
    End Sub
    ''' <summary>
    ''' Deleting a regime cascades: ChangeRegimeNr with -1 removes every unit and historical unit of
    ''' that regime, and the rest follow the shift-and-renumber pattern before the per-regime slot
    ''' nr is dropped from each hex and regime.
    ''' </summary>
    Public Sub RemoveRegime(ByVal nr As Integer)
        Dim counter, ycounter, xcounter, mnr As Integer
        RegimeObj(nr).Kill()
        ChangeRegimeNr(nr, -1)
        If nr < RegimeCounter Then
            For counter = nr To RegimeCounter - 1
                RegimeObj(counter) = RegimeObj(counter + 1)
                ChangeRegimeNr(counter + 1, counter)
            Next counter
        End If
        RegimeCounter = RegimeCounter - 1
        ' Runs after the decrement, and every hex drops its data for index nr, the position the
        ' removed regime held before the shift.
        For mnr = 0 To MapCounter
            For xcounter = 0 To MapObj(mnr).MapWidth
                For ycounter = 0 To MapObj(mnr).MapHeight
                    MapObj(mnr).HexObj(xcounter, ycounter).removeregime(nr)
                Next ycounter
            Next xcounter
        Next mnr

        For counter = 0 To RegimeCounter
            RegimeObj(counter).Removeregime(nr)
        Next counter
        If RegimeCounter <> -1 Then ReDim Preserve RegimeObj(RegimeCounter)
    End Sub
    ''' <summary>
    ''' Rewrites every reference to regime Oldnr: hex owners, UberRegime, unit regimes,
    ''' regime-specific item types, historical unit TempRegime and people RegCol. With Newnr -1,
    ''' owned units and historical units are deleted, not just relabelled.
    ''' </summary>
    Public Sub ChangeRegimeNr(ByVal Oldnr As Integer, ByVal Newnr As Integer)
        Dim counter, ycounter, xcounter, mnr As Integer
        For mnr = 0 To MapCounter
            For xcounter = 0 To MapObj(mnr).MapWidth
                For ycounter = 0 To MapObj(mnr).MapHeight
                    If MapObj(mnr).HexObj(xcounter, ycounter).Regime = Oldnr Then MapObj(mnr).HexObj(xcounter, ycounter).Regime = Newnr
                Next ycounter
            Next xcounter
        Next mnr
        For counter = RegimeCounter To 0 Step -1
            If RegimeObj(counter).UberRegime = Oldnr Then RegimeObj(counter).UberRegime = Newnr
        Next counter
        ' Downward, because RemoveUnit shifts later units down; indexes not yet visited are below
        ' the removed one and keep their positions.
        For counter = UnitCounter To 0 Step -1
            If UnitObj(counter).Regime = Oldnr Then
                If Newnr = -1 Then
                    RemoveUnit(counter, Nothing)
                Else
                    UnitObj(counter).Regime = Newnr
                End If
            End If
        Next counter
        For counter = 0 To ItemTypeCounter
            ' The > -1 test means an item type with RegimeSpecific -1 is never rewritten, even
            ' when Oldnr is -1.
            If ItemTypeObj(counter).RegimeSpecific > -1 And ItemTypeObj(counter).RegimeSpecific = Oldnr Then ItemTypeObj(counter).RegimeSpecific = Newnr
        Next counter
        ' Downward for the same reason as the unit loop, since RemoveHistoricalUnit shifts the
        ' entries above counter.
        For counter = HistoricalUnitCounter To 0 Step -1
            If HistoricalUnitObj(counter).TempRegime = Oldnr Then
                If Newnr = -1 Then
                    RemoveHistoricalUnit(counter)
                Else
                    HistoricalUnitObj(counter).TempRegime = Newnr
                End If
            End If
        Next counter
        For counter = 0 To PeopleCounter
            If PeopleObj(counter).RegCol = Oldnr Then PeopleObj(counter).RegCol = Newnr
        Next counter
    End Sub

    ''' <summary>
    ''' Appends a list whose ID comes from the incremented StringIDCounter.
    ''' </summary>
    Public Sub AddStringList()
        StringListCounter = StringListCounter + 1
        StringIDCounter = StringIDCounter + 1
        ReDim Preserve StringListObj(StringListCounter)
        StringListObj(StringListCounter) = New StringListClass(StringIDCounter)
    End Sub
    ''' <summary>
    ''' Regimes whose OfficerPool equals nr are set to -1 before the shift; no other OfficerPool
    ''' value is changed here.
    ''' </summary>
    Public Sub RemoveStringList(ByVal nr As Integer)
        Dim counter As Integer
        For counter = 0 To RegimeCounter
            If RegimeObj(counter).OfficerPool = nr Then RegimeObj(counter).OfficerPool = -1
        Next counter
        If nr < StringListCounter Then
            For counter = nr To StringListCounter - 1
                StringListObj(counter) = StringListObj(counter + 1)
            Next counter
        End If
        StringListCounter = StringListCounter - 1
        If StringListCounter <> -1 Then ReDim Preserve StringListObj(StringListCounter)
    End Sub

    ''' <summary>
    ''' Each regime and subforce type also gets a new research field so their per-field data keeps
    ''' one entry per ResearchObj.
    ''' </summary>
    Sub AddResearch() 'increments the counter by one and reallocates the array to a larger size. The last one is created with default values
        ResearchCounter = ResearchCounter + 1
        ReDim Preserve ResearchObj(ResearchCounter)
        ResearchObj(ResearchCounter) = New ResearchClass(0)
        ResearchObj(ResearchCounter).LoadSprites()
        Dim regcounter As Integer
        Dim sftcounter As Integer
        For regcounter = 0 To RegimeCounter
            RegimeObj(regcounter).AddResField()
        Next regcounter
        For sftcounter = 0 To SFTypeCounter
            SFTypeObj(sftcounter).AddResField()
        Next sftcounter
    End Sub
    ''' <summary>
    ''' Research references are renumbered with the usual order; each regime and subforce type then
    ''' drops field nr, after the counter has been lowered.
    ''' </summary>
    Sub RemoveResearch(ByVal nr As Integer)
        Dim counter As Integer
        Dim regcounter As Integer
        Dim sftcounter As Integer
        ResearchObj(nr).Kill()
        ChangeResearchNr(nr, -1)
        If nr < ResearchCounter Then
            For counter = nr To ResearchCounter - 1
                ResearchObj(counter) = ResearchObj(counter + 1)
                ChangeResearchNr(counter + 1, counter)
            Next counter
        End If

        ResearchCounter = ResearchCounter - 1
        For regcounter = 0 To RegimeCounter
            RegimeObj(regcounter).RemoveResField(nr)
        Next regcounter

        For sftcounter = 0 To SFTypeCounter
            SFTypeObj(sftcounter).RemoveResField(nr)
        Next sftcounter

        If ResearchCounter <> -1 Then ReDim Preserve ResearchObj(ResearchCounter)
    End Sub
    ''' <summary>
    ''' Rewrites research references in five ResFieldNeeded slots per item type, both prerequisites
    ''' of every field, and ten ModelResearch slots per subforce type.
    ''' </summary>
    Sub ChangeResearchNr(ByVal Oldnr As Integer, ByVal Newnr As Integer)
        Dim counter As Integer
        Dim as1 As Integer
        For counter = 0 To ItemTypeCounter
            For as1 = 0 To 4
                If ItemTypeObj(counter).ResFieldNeeded(as1) = Oldnr Then ItemTypeObj(counter).ResFieldNeeded(as1) = Newnr
            Next as1
        Next counter
        For counter = 0 To ResearchCounter
            If ResearchObj(counter).PreReq = Oldnr Then ResearchObj(counter).PreReq = Newnr
            If ResearchObj(counter).PreReq2 = Oldnr Then ResearchObj(counter).PreReq2 = Newnr
        Next counter
        For counter = 0 To SFTypeCounter
            For as1 = 0 To 9
                If SFTypeObj(counter).ModelResearch(as1) = Oldnr Then SFTypeObj(counter).ModelResearch(as1) = Newnr
            Next as1
        Next counter

    End Sub
    ''' <summary>
    ''' Appends a default location type at the new last index.
    ''' </summary>
    Sub AddLocType()
        LocTypeCounter = LocTypeCounter + 1
        ReDim Preserve LocTypeObj(LocTypeCounter)
        LocTypeObj(LocTypeCounter) = New LocationTypeClass(0)
        LocTypeObj(LocTypeCounter).LoadSprites()
    End Sub
    ''' <summary>
    ''' Since ChangeLocTypeNr deletes locations whose type becomes -1, removing a type also removes
    ''' every location of that type.
    ''' </summary>
    Sub RemoveLocType(ByVal nr As Integer)
        Dim counter As Integer
        LocTypeObj(nr).Kill()
        ChangeLocTypeNr(nr, -1)
        If nr < LocTypeCounter Then
            For counter = nr To LocTypeCounter - 1
                LocTypeObj(counter) = LocTypeObj(counter + 1)
                ChangeLocTypeNr(counter + 1, counter)
            Next counter
        End If

        LocTypeCounter = LocTypeCounter - 1
        If LocTypeCounter <> -1 Then ReDim Preserve LocTypeObj(LocTypeCounter)
    End Sub

    ''' <summary>
    ''' Runs downward because RemoveLoc shifts later locations down. Any location whose Type is -1
    ''' after the rewrite is removed, including one that already held -1.
    ''' </summary>
    Sub ChangeLocTypeNr(ByVal Oldnr As Integer, ByVal Newnr As Integer)
        Dim counter As Integer
        For counter = LocCounter To 0 Step -1
            If LocObj(counter).Type = Oldnr Then LocObj(counter).Type = Newnr
            If LocObj(counter).Type = -1 Then RemoveLoc(counter)
        Next counter
    End Sub

    ''' <summary>
    ''' Appends a location at the given hex and map; no hex Location field is set here.
    ''' </summary>
    Sub AddLoc(ByVal x As Integer, ByVal y As Integer, ByVal map As Integer)
        LocCounter = LocCounter + 1
        ReDim Preserve LocObj(LocCounter)
        LocObj(LocCounter) = New LocationClass(0)
        LocObj(LocCounter).LoadSprites()
        LocObj(LocCounter).X = x
        LocObj(LocCounter).Y = y
        LocObj(LocCounter).Map = map
    End Sub
    ''' <summary>
    ''' Renumbers hex Location references in the same order as the other removals, so hexes of the
    ''' removed location end up at -1.
    ''' </summary>
    Sub RemoveLoc(ByVal nr As Integer)
        Dim counter As Integer
        LocObj(nr).Kill()
        ChangeLocNr(nr, -1)
        If nr < LocCounter Then
            For counter = nr To LocCounter - 1
                LocObj(counter) = LocObj(counter + 1)
                ChangeLocNr(counter + 1, counter)
            Next counter
        End If

        LocCounter = LocCounter - 1
        If LocCounter <> -1 Then ReDim Preserve LocObj(LocCounter)
    End Sub

    ''' <summary>
    ''' Scans every hex of every map, comparing its Location field with Oldnr.
    ''' </summary>
    Sub ChangeLocNr(ByVal Oldnr As Integer, ByVal Newnr As Integer)
        Dim y, x As Integer
        Dim mnr As Integer
        For mnr = 0 To MapCounter
            For x = 0 To MapObj(mnr).MapWidth
                For y = 0 To MapObj(mnr).MapHeight
                    If MapObj(mnr).HexObj(x, y).Location = Oldnr Then MapObj(mnr).HexObj(x, y).Location = Newnr
                Next y
            Next x
        Next mnr
    End Sub

    ''' <summary>
    ''' Appends an event, or, when insert is a valid index below the second-last slot, opens a gap
    ''' right after insert. For events 0..4 and insert 1: counter becomes 5, events 4, 3, 2 move up
    ''' to 5, 4, 3 with their refs, and slot 2 gets a fresh event.
    ''' </summary>
    Public Sub AddEvent(Optional ByVal insert As Integer = -1)
        Dim counter As Integer
        EventCounter = EventCounter + 1
        ReDim Preserve EventObj(EventCounter)
        EventObj(EventCounter) = New EventClass(0)
        ' When insert is the old last index the appended event already sits at insert + 1, so no
        ' shifting is needed.
        If insert > -1 AndAlso insert < EventCounter - 1 Then
            ' Shifts run from the top down so each reference is moved only once; going upward
            ' would push a ref from 2 to 3 and then on to 4.
            For counter = EventCounter To insert + 2 Step -1
                EventObj(counter) = EventObj(counter - 1)
                ChangeEventNr2(counter - 1, counter)
            Next counter
            EventObj(insert + 1) = New EventClass(0)
        End If
    End Sub
    ''' <summary>
    ''' One-way rename of event references in action cards, the VariantEvent slots, historical unit
    ''' auto events and subforce type model events; a reference already equal to toonr is left as
    ''' is.
    ''' </summary>
    Public Sub ChangeEventNr2(ByVal fromnr As Integer, ByVal toonr As Integer)
        Dim counter As Integer
        Dim as1 As Integer
        For counter = 0 To ActionCardCounter
            If ActionCardObj(counter).ExecuteEvent = fromnr Then ActionCardObj(counter).ExecuteEvent = toonr
            If ActionCardObj(counter).PreExecuteEvent = fromnr Then ActionCardObj(counter).PreExecuteEvent = toonr
        Next counter
        ' Only the first ten VariantEvent slots are checked.
        For counter = 0 To 9
            If VariantEvent(counter) = fromnr Then VariantEvent(counter) = toonr
        Next counter
        For counter = 0 To HistoricalUnitCounter
            For as1 = 0 To HistoricalUnitObj(counter).AutoEventCounter
                If HistoricalUnitObj(counter).AutoEvent(as1) = fromnr Then HistoricalUnitObj(counter).AutoEvent(as1) = toonr
            Next as1
        Next counter
        For counter = 0 To SFTypeCounter
            If SFTypeObj(counter).ModelNewEvent = fromnr Then SFTypeObj(counter).ModelNewEvent = toonr
            For as1 = 0 To SFTypeObj(counter).ModelImproveEvent.GetUpperBound(0)
                If SFTypeObj(counter).ModelImproveEvent(as1) = fromnr Then SFTypeObj(counter).ModelImproveEvent(as1) = toonr
            Next as1
            If SFTypeObj(counter).ModelInitialEvent = fromnr Then SFTypeObj(counter).ModelInitialEvent = toonr
            For as1 = 0 To SFTypeObj(counter).ModelVariantCounter
                If SFTypeObj(counter).ModelVariantCheck(as1) = fromnr Then SFTypeObj(counter).ModelVariantCheck(as1) = toonr
                If SFTypeObj(counter).ModelVariantExec(as1) = fromnr Then SFTypeObj(counter).ModelVariantExec(as1) = toonr
            Next as1
        Next counter
    End Sub

    ''' <summary>
    ''' Exchanges two event numbers wherever they are referenced. The ElseIf makes each value flip
    ''' once: with fromnr 3 and toonr 4, a 3 becomes 4 and a 4 becomes 3, whereas two plain Ifs
    ''' would turn the new 4 straight back into 3.
    ''' </summary>
    Public Sub ChangeEventSwitchNr(ByVal fromnr As Integer, ByVal toonr As Integer)
        Dim counter As Integer
        Dim as1 As Integer
        For counter = 0 To ActionCardCounter
            If ActionCardObj(counter).ExecuteEvent = fromnr Then
                ActionCardObj(counter).ExecuteEvent = toonr
            ElseIf ActionCardObj(counter).ExecuteEvent = toonr Then
                ActionCardObj(counter).ExecuteEvent = fromnr
            End If
            If ActionCardObj(counter).PreExecuteEvent = fromnr Then
                ActionCardObj(counter).PreExecuteEvent = toonr
            ElseIf ActionCardObj(counter).PreExecuteEvent = toonr Then
                ActionCardObj(counter).PreExecuteEvent = fromnr
            End If
        Next counter
        For counter = 0 To 9
            If VariantEvent(counter) = fromnr Then
                VariantEvent(counter) = toonr
            ElseIf VariantEvent(counter) = toonr Then
                VariantEvent(counter) = fromnr
            End If
        Next counter
        For counter = 0 To HistoricalUnitCounter
            For as1 = 0 To HistoricalUnitObj(counter).AutoEventCounter
                If HistoricalUnitObj(counter).AutoEvent(as1) = fromnr Then
                    HistoricalUnitObj(counter).AutoEvent(as1) = toonr
                ElseIf HistoricalUnitObj(counter).AutoEvent(as1) = toonr Then
                    HistoricalUnitObj(counter).AutoEvent(as1) = fromnr
                End If
            Next as1
        Next counter
        For counter = 0 To SFTypeCounter
            If SFTypeObj(counter).ModelNewEvent = fromnr Then
                SFTypeObj(counter).ModelNewEvent = toonr
            ElseIf SFTypeObj(counter).ModelNewEvent = toonr Then
                SFTypeObj(counter).ModelNewEvent = fromnr
            End If
            ' This loop's bound is ResearchCounter, unlike ChangeEventNr2, which uses the array's
            ' own upper bound.
            For as1 = 0 To ResearchCounter
                If SFTypeObj(counter).ModelImproveEvent(as1) = fromnr Then
                    SFTypeObj(counter).ModelImproveEvent(as1) = toonr
                ElseIf SFTypeObj(counter).ModelImproveEvent(as1) = toonr Then
                    SFTypeObj(counter).ModelImproveEvent(as1) = fromnr
                End If
            Next as1
            If SFTypeObj(counter).ModelInitialEvent = fromnr Then
                SFTypeObj(counter).ModelInitialEvent = toonr
            ElseIf SFTypeObj(counter).ModelInitialEvent = toonr Then
                SFTypeObj(counter).ModelInitialEvent = fromnr
            End If
            For as1 = 0 To SFTypeObj(counter).ModelVariantCounter
                If SFTypeObj(counter).ModelVariantCheck(as1) = fromnr Then
                    SFTypeObj(counter).ModelVariantCheck(as1) = toonr
                ElseIf SFTypeObj(counter).ModelVariantCheck(as1) = toonr Then
                    SFTypeObj(counter).ModelVariantCheck(as1) = fromnr
                End If
                If SFTypeObj(counter).ModelVariantExec(as1) = fromnr Then
                    SFTypeObj(counter).ModelVariantExec(as1) = toonr
                ElseIf SFTypeObj(counter).ModelVariantExec(as1) = toonr Then
                    SFTypeObj(counter).ModelVariantExec(as1) = fromnr
                End If
            Next as1
        Next counter
    End Sub

    ''' <summary>
    ''' Clears refs to nr first, then shifts events down over nr, renumbering refs upward from
    ''' nr + 1. For events 0..3 removing 1: refs 1 become -1, 2 become 1 and 3 become 2.
    ''' </summary>
    Sub RemoveEvent(ByVal nr As Integer)
        Dim counter As Integer
        ChangeEventNr2(nr, -1)
        If nr < EventCounter Then
            For counter = nr To EventCounter - 1
                EventObj(counter) = EventObj(counter + 1)
                ChangeEventNr2(counter + 1, counter)
            Next counter
        End If
        EventCounter = EventCounter - 1
        If EventCounter <> -1 Then
            ReDim Preserve EventObj(EventCounter)
        End If
    End Sub
    ''' <summary>
    ''' Swaps event nr with nr + 1 through Clone, so each slot ends up with a copy and not the same
    ''' object as before; the guard skips the last event and negative indexes.
    ''' </summary>
    Sub eventdown(ByVal nr As Integer)
        Dim et As EventClass
        If nr < EventCounter And nr > -1 Then
            et = EventObj(nr).Clone()
            EventObj(nr) = EventObj(nr + 1).Clone()
            EventObj(nr + 1) = et
            ' Swaps the two numbers in every reference so callers keep pointing at the same event
            ' after the move.
            ChangeEventSwitchNr(nr, nr + 1)
        End If
    End Sub
    ''' <summary>
    ''' Swaps event nr with nr - 1; only nr of 0 or below is refused, so the caller must keep nr
    ''' within EventCounter.
    ''' </summary>
    Sub eventup(ByVal nr As Integer)
        Dim et As EventClass
        If nr > 0 Then
            et = EventObj(nr).Clone()
            EventObj(nr) = EventObj(nr - 1).Clone()
            EventObj(nr - 1) = et
            ChangeEventSwitchNr(nr, nr - 1)
        End If
    End Sub

    ''' <summary>
    ''' Appends a default people entry at the new last index.
    ''' </summary>
    Sub AddPeople()
        PeopleCounter = PeopleCounter + 1
        ReDim Preserve PeopleObj(PeopleCounter)
        PeopleObj(PeopleCounter) = New PeopleClass(0)
        PeopleObj(PeopleCounter).LoadSprites()
    End Sub
    ''' <summary>
    ''' Follows the shift-and-renumber order, except that ChangePeopleNr turns the -1 into 0.
    ''' </summary>
    Sub RemovePeople(ByVal nr As Integer)
        Dim counter As Integer
        PeopleObj(nr).Kill()
        ChangePeopleNr(nr, -1)
        If nr < PeopleCounter Then
            For counter = nr To PeopleCounter - 1
                PeopleObj(counter) = PeopleObj(counter + 1)
                ChangePeopleNr(counter + 1, counter)
            Next counter
        End If

        PeopleCounter = PeopleCounter - 1
        If PeopleCounter <> -1 Then ReDim Preserve PeopleObj(PeopleCounter)
    End Sub


    Sub ChangePeopleNr(ByVal Oldnr As Integer, ByVal Newnr As Integer)
        ' Removal references are mapped to people 0 rather than -1. Removing people 2 from 0..3:
        ' refs to 2 become 0, then 3 becomes 2.
        If Newnr = -1 Then Newnr = 0
        Dim counter As Integer
        ' Rewrites people references in locations, subforces, regimes and item type PeopleMod.
        For counter = 0 To LocCounter
            If LocObj(counter).People = Oldnr Then LocObj(counter).People = Newnr
        Next counter
        For counter = 0 To SFCounter
            If SFObj(counter).People = Oldnr Then SFObj(counter).People = Newnr
        Next counter
        For counter = 0 To RegimeCounter
            If RegimeObj(counter).People = Oldnr Then RegimeObj(counter).People = Newnr
        Next counter
        For counter = 0 To ItemTypeCounter
            If ItemTypeObj(counter).PeopleMod = Oldnr Then ItemTypeObj(counter).PeopleMod = Newnr
        Next counter
    End Sub

    ''' <summary>
    ''' Appends a map of size w by h built with the current RegimeCounter, and every regime adds
    ''' matching per-map data, so regime and map counts stay in step.
    ''' </summary>
    Public Sub AddMap(ByVal w As Integer, ByVal h As Integer)
        MapCounter = MapCounter + 1
        ReDim Preserve MapObj(MapCounter)
        MapObj(MapCounter) = New MapClass(0, RegimeCounter, w, h)
        Dim counter As Integer
        For counter = 0 To RegimeCounter
            RegimeObj(counter).AddMap(w, h)
        Next counter
    End Sub

    ''' <summary>
    ''' Map references are renumbered with the usual order first; each regime then drops its data
    ''' for map nr once MapCounter has been lowered.
    ''' </summary>
    Sub RemoveMap(ByVal nr As Integer)
        Dim counter As Integer
        ChangeMapNr(nr, -1)
        If nr < MapCounter Then
            For counter = nr To MapCounter - 1
                MapObj(counter) = MapObj(counter + 1)
                ChangeMapNr(counter + 1, counter)
            Next counter
        End If
        MapCounter = MapCounter - 1
        If MapCounter <> -1 Then ReDim Preserve MapObj(MapCounter)
        For counter = 0 To RegimeCounter
            RegimeObj(counter).RemoveMap(nr)
        Next counter
    End Sub
End Class
