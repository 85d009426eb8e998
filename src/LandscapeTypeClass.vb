Imports System.Runtime.Serialization

Imports System.IO 
Imports System.Runtime.Serialization.Formatters.Binary 


''' <summary>
''' The class implements ISerializable, so GetObjectData and the protected constructor decide the
''' saved form by hand. Only the named values are kept. No bitmap ID is ever stored, and neither is
''' TempHexBitmap, so LoadSprites must rebuild the IDs after loading or cloning.
''' </summary>
<Serializable()> _
Public Class LandscapeTypeClass
    Implements ISerializable
    Public Name As String

    ''' <summary>
    ''' This is the highest valid index of the Basic* arrays and PlotLast, not a count: 0 means one
    ''' entry. Loops run 0 To BasicSpriteCounter, and -1 makes them skip entirely.
    ''' </summary>
    Public BasicSpriteCounter As Integer
    Public BasicSpriteFileName(0) As String
    Public BasicSpriteID(0) As Integer

    ''' <summary>
    ''' Each entry has a second sprite. AddBasicSprite starts it as default/plain/plain.bmp until
    ''' ReplaceBasicSprite2 sets another file.
    ''' </summary>
    Public BasicSpriteFileName2(0) As String
    Public BasicSpriteID2(0) As Integer

    ''' <summary>
    ''' There is one value per basic sprite. It is -1 for entries made by New and for saves that
    ''' lack this key.
    ''' </summary>
    Public BasicSpriteRandom(0) As Integer


    Public BasicPicFileName(0) As String
    Public BasicPicID(0) As Integer
    ''' <summary>
    ''' Runs parallel to the basic arrays. It is sized and loaded with them and kept by the ReDim
    ''' Preserve in AddBasicSprite.
    ''' </summary>
    Public PlotLast(0) As Boolean

    Public SidewaysSpriteFileName1 As String
    Public SidewaysSPriteID1 As Integer

    Public SidewaysSpriteFileName2 As String
    Public SidewaysSPriteID2 As Integer

    Public SidewaysSpriteFileName3 As String
    Public SidewaysSPriteID3 As Integer

    ''' <summary>
    ''' Gates the 64 layer sprites: LoadSprites and Kill only touch LayerSpriteID when this is True.
    ''' </summary>
    Public SpecialLayer As Boolean
    Public SpecialLayer6 As Boolean
    ''' <summary>
    ''' Every loop here uses indices 1 to 64 and leaves slot 0 alone. An ID of 0 means the slot is
    ''' not yet loaded, and ReloadSpecialSprites depends on that.
    ''' </summary>
    Public LayerSpriteID(64) As Integer
    Public LayerSpriteFileName(64) As String

    ''' <summary>
    ''' Highest index in OverridesType, with -1 meaning an empty list; OverridesType still keeps one
    ''' slot when the list is empty.
    ''' </summary>
    Public OverridesCount As Integer
    Public OverridesType(0) As Integer
    ''' <summary>
    ''' Read back from a save only when the first override list is non-empty; otherwise it is reset
    ''' to 0.
    ''' </summary>
    Public OverridesZ As Integer

    ''' <summary>
    ''' Uses the same convention as OverridesCount, where -1 means empty, for OverridesType2.
    ''' </summary>
    Public OverridesCount2 As Integer
    Public OverridesType2(0) As Integer

    ''' <summary>
    ''' Holds 100 entries, indices 0 to 99. The constructors only fill 0 to 19.
    ''' </summary>
    Public MoveCost(99) As Integer
    Public BuildGround As Integer
    Public IsSea As Boolean
    ''' <summary>
    ''' On load, both defence arrays are forced back to 100 entries, like MoveCost.
    ''' </summary>
    Public DefBonus(99) As Single
    Public DefBonusMax(99) As Single
    Public CanBuildRoad As Boolean
    Public CanParadrop As Boolean
    Public CanAmph As Boolean

    Public RoadCostModifier As Single

    Public HidePts As Integer
    Public PreHexPicFileName As String
    Public PreHexPicID As Integer
    ''' <summary>
    ''' Not saved, so it is Nothing after Clone or after loading from a file.
    ''' </summary>
    Public TempHexBitmap As System.Drawing.Bitmap
    Public AIBlock As Integer

    ''' <summary>
    ''' When a save lacks these channels, all three are -1.
    ''' </summary>
    Public Red As Integer
    Public Blue As Integer
    Public Green As Integer

    Public Interior As Boolean
    ''' <summary>
    ''' Set to -1 when unset, both in New and for saves without the key.
    ''' </summary>
    Public ExtraExterior As Integer
    Public ExtraExteriorSame As Boolean

    Public BlackedOut As Boolean
    Public PreHexBorder As Integer
    ''' <summary>
    ''' Makes a deep copy by a round trip through GetObjectData and the protected constructor, so
    ''' the copy gets exactly the saved fields. All its sprite IDs are zero and TempHexBitmap is
    ''' Nothing, so LoadSprites is needed before the copy can be drawn.
    ''' </summary>
    Public Function Clone() As LandscapeTypeClass
        Dim formatter As New BinaryFormatter()
        Dim stream As New MemoryStream()
        formatter.Serialize(stream, Me)
        ' Rewinds so Deserialize reads from the start of what Serialize just wrote.
        stream.Position = 0
        Return CType(formatter.Deserialize(stream), LandscapeTypeClass)
    End Function
    ''' <summary>
    ''' Writes each field under a key named after it. The constructor below reads by the same keys,
    ''' so renaming a key here breaks loading of both saved files and clones.
    ''' </summary>
    Public Overridable Sub GetObjectData( _
  ByVal info As SerializationInfo, _
  ByVal context As StreamingContext) _
  Implements ISerializable.GetObjectData

        info.AddValue("Name", Name)
        info.AddValue("BasicSpriteCounter", BasicSpriteCounter)
        info.AddValue("BasicSpriteFileName", BasicSpriteFileName)
        info.AddValue("BasicSpriteFileName2", BasicSpriteFileName2)
        info.AddValue("BasicPicFileName", BasicPicFileName)

        info.AddValue("SpecialLayer", SpecialLayer)
        info.AddValue("SpecialLayer6", SpecialLayer6)
        info.AddValue("LayerSpriteFileName", LayerSpriteFileName)

        info.AddValue("OverridesCount", OverridesCount)
        info.AddValue("OverridesZ", OverridesZ)


        info.AddValue("OverridesType", OverridesType)


        info.AddValue("OverridesCount2", OverridesCount2)


        info.AddValue("OverridesType2", OverridesType2)

        ' MoveCost, DefBonus and DefBonusMax are written whole, whatever their current length.
        info.AddValue("MoveCost", MoveCost)
        info.AddValue("BuildGround", BuildGround)

        info.AddValue("PlotLast", PlotLast)

        info.AddValue("IsSea", IsSea)
        info.AddValue("DefBonus", DefBonus)
        info.AddValue("DefBonusMax", DefBonusMax)
        ' Written as a Boolean but read back with GetInt32, which converts it to 1 or 0 before it
        ' becomes a Boolean again.
        info.AddValue("CanBuildRoad", CanBuildRoad)
        info.AddValue("HidePts", HidePts)
        info.AddValue("RoadCostModifier", RoadCostModifier)
        info.AddValue("PreHexPicFileName", PreHexPicFileName)
        info.AddValue("AIBlock", AIBlock)
        info.AddValue("CanParadrop", CanParadrop)
        info.AddValue("BasicSpriteRandom", BasicSpriteRandom)
        info.AddValue("CanAmph", CanAmph)

        info.AddValue("Red", Red)
        info.AddValue("Blue", Blue)
        info.AddValue("Green", Green)

        info.AddValue("Interior", Interior)
        info.AddValue("ExtraExterior", ExtraExterior)
        info.AddValue("ExtraExteriorSame", ExtraExteriorSame)
        info.AddValue("BlackedOut", BlackedOut)
        info.AddValue("PreHexBorder", PreHexBorder)
        info.AddValue("SidewaysSpriteFileName1", SidewaysSpriteFileName1)
        info.AddValue("SidewaysSpriteFileName2", SidewaysSpriteFileName2)
        info.AddValue("SidewaysSpriteFileName3", SidewaysSpriteFileName3)


    End Sub
    ''' <summary>
    ''' Rebuilds an instance from saved data. Keys read inside a Try may be missing, and each then
    ''' falls back to the default in its Catch. Keys read outside a Try must be present or the load
    ''' fails.
    ''' </summary>
    Protected Sub New( _
    ByVal info As  _
    SerializationInfo, _
    ByVal context As  _
    StreamingContext)
        Name = info.GetString("Name")

        BasicSpriteCounter = info.GetInt32("BasicSpriteCounter")


        ' The ID arrays are not saved, so they are sized here to match the saved name arrays and
        ' stay zero until LoadSprites fills them. The ReDims of the saved arrays only give
        ' GetValue their type before being replaced.
        ReDim BasicSpriteFileName(BasicSpriteCounter)
        ReDim BasicSpriteFileName2(BasicSpriteCounter)
        ReDim BasicPicFileName(BasicSpriteCounter)
        ReDim BasicSpriteID(BasicSpriteCounter)
        ReDim BasicSpriteID2(BasicSpriteCounter)
        ReDim BasicPicID(BasicSpriteCounter)
        ReDim PlotLast(BasicSpriteCounter)
        ReDim BasicSpriteRandom(BasicSpriteCounter)
        PlotLast = info.GetValue("PlotLast", PlotLast.GetType)

        BasicSpriteFileName = info.GetValue("BasicSpriteFileName", BasicSpriteFileName.GetType)
        BasicSpriteFileName2 = info.GetValue("BasicSpriteFileName2", BasicSpriteFileName2.GetType)
        BasicPicFileName = info.GetValue("BasicPicFileName", BasicPicFileName.GetType)
        Dim index As Integer
        Try
            ' If the key is absent, the array sized by the ReDim above is kept, with
            ' BasicSpriteCounter + 1 slots, and every slot is set to -1.
            BasicSpriteRandom = info.GetValue("BasicSpriteRandom", BasicSpriteRandom.GetType)
        Catch ex As Exception
            For index = 0 To BasicSpriteCounter
                BasicSpriteRandom(index) = -1
            Next
        End Try

        Try
            ' Read before SpecialLayer and allowed to be missing, while SpecialLayer itself must
            ' be present.
            SpecialLayer6 = info.GetBoolean("SpecialLayer6")
        Catch
            SpecialLayer6 = False
        End Try
        SpecialLayer = info.GetBoolean("SpecialLayer")


        LayerSpriteFileName = info.GetValue("LayerSpriteFileName", LayerSpriteFileName.GetType)
        OverridesCount = info.GetInt32("OverridesCount")

        ' OverridesZ and OverridesType are only read when the saved list is non-empty. An empty
        ' list gets the single spare slot and OverridesZ 0.
        If OverridesCount > -1 Then
            ReDim OverridesType(OverridesCount)
            OverridesZ = info.GetInt32("OverridesZ")


            OverridesType = info.GetValue("OverridesType", OverridesType.GetType)
        Else
            ReDim OverridesType(0)
            OverridesZ = 0
        End If

        ' The whole second list is optional. If OverridesCount2 is missing it becomes -1, meaning
        ' empty, and OverridesType2 keeps its one-slot initial array.
        Try
            OverridesCount2 = info.GetInt32("OverridesCount2")

            If OverridesCount2 > -1 Then
                ReDim OverridesType2(OverridesCount2)
                OverridesType2 = info.GetValue("OverridesType2", OverridesType2.GetType)
            Else
                ReDim OverridesType2(0)
            End If
        Catch
            OverridesCount2 = -1
        End Try

        MoveCost = info.GetValue("MoveCost", MoveCost.GetType)
        ' Pads a shorter saved array with zeros, or cuts a longer one, so code can always index 0
        ' to 99.
        ReDim Preserve MoveCost(99)

        BuildGround = info.GetInt32("BuildGround")
        IsSea = info.GetBoolean("IsSea")
        DefBonus = info.GetValue("DefBonus", DefBonus.GetType)
        DefBonusMax = info.GetValue("DefBonusMax", DefBonusMax.GetType)

        ReDim Preserve DefBonus(99)
        ReDim Preserve DefBonusMax(99)

        ' The saved Boolean comes back through GetInt32 as 1 or 0 and is converted back to True or
        ' False.
        CanBuildRoad = info.GetInt32("CanBuildRoad")
        HidePts = info.GetInt32("HidePts")
        RoadCostModifier = info.GetSingle("RoadCostModifier")
        PreHexPicFileName = info.GetString("PreHexPicFileName")
        AIBlock = info.GetInt32("AIBlock")
        CanParadrop = info.GetBoolean("CanParadrop")
        Try
            CanAmph = info.GetBoolean("CanAmph")
        Catch ex As Exception
            ' Saves without this key default to True, unlike the other optional flags here, which
            ' default to False.
            CanAmph = True
        End Try

        Try
            ' All three channels share one Try. If any of them is missing, all three end as -1,
            ' even ones already read.
            Red = info.GetInt32("Red")
            Green = info.GetInt32("Green")
            Blue = info.GetInt32("Blue")
        Catch ex As Exception
            Red = -1
            Green = -1
            Blue = -1
        End Try

        Try
            Interior = info.GetBoolean("Interior")

        Catch
            Interior = False
        End Try

        Try
            ExtraExterior = info.GetInt32("ExtraExterior")

        Catch
            ExtraExterior = -1
        End Try
        Try

            ExtraExteriorSame = info.GetBoolean("ExtraExteriorSame")

        Catch
            ExtraExteriorSame = False
        End Try

        Try

            BlackedOut = info.GetBoolean("BlackedOut")
        Catch
            BlackedOut = False
        End Try
        Try

            PreHexBorder = info.GetInt32("PreHexBorder")
        Catch
            PreHexBorder = -1
        End Try


        Try
            ' If any of the three names is missing, all three fall back to the transparent bitmap
            ' name, the same default New gives.
            SidewaysSpriteFileName1 = info.GetString("SidewaysSpriteFileName1")
            SidewaysSpriteFileName2 = info.GetString("SidewaysSpriteFileName2")
            SidewaysSpriteFileName3 = info.GetString("SidewaysSpriteFileName3")
        Catch
            SidewaysSpriteFileName1 = "systemgraphics/trans.bmp"
            SidewaysSpriteFileName2 = "systemgraphics/trans.bmp"
            SidewaysSpriteFileName3 = "systemgraphics/trans.bmp"
        End Try

    End Sub

    ''' <summary>
    ''' Scans OverridesType(0 To OverridesCount) in order for lt, so duplicates do no harm. Example:
    ''' with OverridesType {3, 7}, OverridesCount 1 and lt 7 it returns True; with lt 5 it returns
    ''' False. An empty list (-1) returns False without reading the array.
    ''' </summary>
    Public Function CheckOverride(ByVal lt As Integer) As Boolean
        If OverridesCount > -1 Then
            Dim index As Integer
            Dim found As Integer = 0

            For index = 0 To OverridesCount
                If OverridesType(index) = lt Then found = 1
            Next


            If found = 1 Then Return True Else Return False
        Else
            Return False
        End If

    End Function

    ''' <summary>
    ''' Works the same way as CheckOverride, on OverridesType2 and OverridesCount2.
    ''' </summary>
    Public Function CheckOverride2(ByVal lt As Integer) As Boolean
        If OverridesCount2 > -1 Then
            Dim index As Integer
            Dim found As Integer = 0

            For index = 0 To OverridesCount2
                If OverridesType2(index) = lt Then found = 1
            Next


            If found = 1 Then Return True Else Return False
        Else
            Return False
        End If

    End Function

    ''' <summary>
    ''' Appends lt after clamping a count below -1 to -1, so the list grows correctly from empty:
    ''' count -1 becomes 0 and the array holds only lt. Duplicates are not checked.
    ''' </summary>
    Public Sub AddOverride(ByVal lt As Integer)
        If OverridesCount < -1 Then OverridesCount = -1
        OverridesCount = OverridesCount + 1
        ReDim Preserve OverridesType(OverridesCount)
        OverridesType(OverridesCount) = lt

    End Sub


    ''' <summary>
    ''' Removes position nr by shifting later entries down one, then drops the last slot. Example:
    ''' {3, 7, 9} with count 2 and nr 0 becomes {7, 9, 9}, then {7, 9} with count 1. When nr equals
    ''' OverridesCount no shift happens and only the last entry goes.
    ''' </summary>
    Public Sub RemoveOverride(ByVal nr As Integer)
        If nr < OverridesCount Then
            Dim index As Integer
            For index = nr To OverridesCount - 1
                OverridesType(index) = OverridesType(index + 1)
            Next
        End If

        OverridesCount = OverridesCount - 1
        ' When the list becomes empty (-1), the array keeps its old size. CheckOverride never
        ' reads it at -1, and AddOverride resizes it.
        If OverridesCount > -1 Then
            ReDim Preserve OverridesType(OverridesCount)
        End If
    End Sub


    ''' <summary>
    ''' Appends in the same way as AddOverride, on the second list.
    ''' </summary>
    Public Sub AddOverride2(ByVal lt As Integer)
        If OverridesCount2 < -1 Then OverridesCount2 = -1
        OverridesCount2 = OverridesCount2 + 1
        ReDim Preserve OverridesType2(OverridesCount2)
        OverridesType2(OverridesCount2) = lt

    End Sub


    ''' <summary>
    ''' Removes in the same way as RemoveOverride, on the second list.
    ''' </summary>
    Public Sub RemoveOverride2(ByVal nr As Integer)
        If nr < OverridesCount2 Then
            Dim index As Integer
            For index = nr To OverridesCount2 - 1
                OverridesType2(index) = OverridesType2(index + 1)
            Next
        End If

        OverridesCount2 = OverridesCount2 - 1
        If OverridesCount2 > -1 Then
            ReDim Preserve OverridesType2(OverridesCount2)
        End If
    End Sub

    ''' <summary>
    ''' A hardcoded value of 0 builds the default land type and 1 builds the sea type. Any other
    ''' value gets only the shared defaults set before the Ifs. Sprite IDs stay 0, so LoadSprites
    ''' must run before drawing.
    ''' </summary>
    Public Sub New(ByVal hardcoded As Integer)

        ExtraExterior = -1
        ExtraExteriorSame = False
        ' OverridesCount is not set here, so for any hardcoded value except 1 it keeps the Integer
        ' default 0: a one-entry list holding type 0.
        OverridesCount2 = -1
        SidewaysSpriteFileName1 = "systemgraphics/trans.bmp"
        SidewaysSpriteFileName2 = "systemgraphics/trans.bmp"
        SidewaysSpriteFileName3 = "systemgraphics/trans.bmp"

        Dim index As Integer


        If hardcoded = 0 Then
            SidewaysSpriteFileName1 = "systemgraphics/trans.bmp"
            SidewaysSpriteFileName2 = "systemgraphics/trans.bmp"
            SidewaysSpriteFileName3 = "systemgraphics/trans.bmp"


            Name = "Default Land"
            BasicSpriteCounter = 0

            BasicSpriteFileName(0) = "systemgraphics/trans.bmp"
            BasicSpriteFileName2(0) = "systemgraphics/trans.bmp"
            BasicPicFileName(0) = "systemgraphics/trans.bmp"
            PreHexPicFileName = "systemgraphics/trans.bmp"
            BasicSpriteRandom(0) = -1
            BasicSpriteID(0) = 0

            SpecialLayer = False

            ' Only the first 20 move-cost entries get 9999; entries 20 to 99 stay 0.
            For index = 0 To 19
                MoveCost(index) = 9999
            Next
            CanParadrop = True
        End If
        If hardcoded = 1 Then
            Name = "Sea"
            CanParadrop = True
            BasicSpriteCounter = 0

            BasicSpriteFileName(0) = "systemgraphics/trans.bmp"
            BasicSpriteFileName2(0) = "systemgraphics/trans.bmp"

            BasicPicFileName(0) = "systemgraphics/trans.bmp"
            PreHexPicFileName = "systemgraphics/trans.bmp"
            BasicSpriteRandom(0) = -1
            BasicSpriteID(0) = 0

            ' Sea turns on the special layer with all 64 slots named as the transparent bitmap, so
            ' LoadSprites and Kill handle every slot.
            SpecialLayer = True
            For index = 1 To 64
                LayerSpriteFileName(index) = "systemgraphics/trans.bmp"
            Next
            ' Gives a one-entry override list holding type 0, with OverridesZ 100.
            OverridesCount = 0
            OverridesType(0) = 0
            OverridesZ = 100
            RoadCostModifier = 1
            For index = 0 To 19
                MoveCost(index) = 999
            Next

        End If


    End Sub
    ''' <summary>
    ''' Fills the 64 layer slots from dirstring by a fixed naming scheme: a1, b1 to b6, c1 to c15,
    ''' d1 to d20, e1 to e15, f1 to f6 and g1, each followed by extstring. It then loads them.
    ''' Example: dirstring "x" with extstring ".png" puts "x/c3.png" in slot 10. SpecialLayer is not
    ''' changed here.
    ''' </summary>
    Public Sub AutoLoadSpecial(ByVal dirstring As String, ByVal extstring As String)

        LayerSpriteFileName(1) = dirstring + "/a1" + extstring
        LayerSpriteFileName(2) = dirstring + "/b1" + extstring
        LayerSpriteFileName(3) = dirstring + "/b2" + extstring
        LayerSpriteFileName(4) = dirstring + "/b3" + extstring
        LayerSpriteFileName(5) = dirstring + "/b4" + extstring
        LayerSpriteFileName(6) = dirstring + "/b5" + extstring
        LayerSpriteFileName(7) = dirstring + "/b6" + extstring
        LayerSpriteFileName(8) = dirstring + "/c1" + extstring
        LayerSpriteFileName(9) = dirstring + "/c2" + extstring
        LayerSpriteFileName(10) = dirstring + "/c3" + extstring
        LayerSpriteFileName(11) = dirstring + "/c4" + extstring
        LayerSpriteFileName(12) = dirstring + "/c5" + extstring
        LayerSpriteFileName(13) = dirstring + "/c6" + extstring
        LayerSpriteFileName(14) = dirstring + "/c7" + extstring
        LayerSpriteFileName(15) = dirstring + "/c8" + extstring
        LayerSpriteFileName(16) = dirstring + "/c9" + extstring
        LayerSpriteFileName(17) = dirstring + "/c10" + extstring
        LayerSpriteFileName(18) = dirstring + "/c11" + extstring
        LayerSpriteFileName(19) = dirstring + "/c12" + extstring
        LayerSpriteFileName(20) = dirstring + "/c13" + extstring
        LayerSpriteFileName(21) = dirstring + "/c14" + extstring
        LayerSpriteFileName(22) = dirstring + "/c15" + extstring
        LayerSpriteFileName(23) = dirstring + "/d1" + extstring
        LayerSpriteFileName(24) = dirstring + "/d2" + extstring
        LayerSpriteFileName(25) = dirstring + "/d3" + extstring
        LayerSpriteFileName(26) = dirstring + "/d4" + extstring
        LayerSpriteFileName(27) = dirstring + "/d5" + extstring
        LayerSpriteFileName(28) = dirstring + "/d6" + extstring
        LayerSpriteFileName(29) = dirstring + "/d7" + extstring
        LayerSpriteFileName(30) = dirstring + "/d8" + extstring
        LayerSpriteFileName(31) = dirstring + "/d9" + extstring
        LayerSpriteFileName(32) = dirstring + "/d10" + extstring
        LayerSpriteFileName(33) = dirstring + "/d11" + extstring
        LayerSpriteFileName(34) = dirstring + "/d12" + extstring
        LayerSpriteFileName(35) = dirstring + "/d13" + extstring
        LayerSpriteFileName(36) = dirstring + "/d14" + extstring
        LayerSpriteFileName(37) = dirstring + "/d15" + extstring
        LayerSpriteFileName(38) = dirstring + "/d16" + extstring
        LayerSpriteFileName(39) = dirstring + "/d17" + extstring
        LayerSpriteFileName(40) = dirstring + "/d18" + extstring
        LayerSpriteFileName(41) = dirstring + "/d19" + extstring
        LayerSpriteFileName(42) = dirstring + "/d20" + extstring
        LayerSpriteFileName(43) = dirstring + "/e1" + extstring
        LayerSpriteFileName(44) = dirstring + "/e2" + extstring
        LayerSpriteFileName(45) = dirstring + "/e3" + extstring
        LayerSpriteFileName(46) = dirstring + "/e4" + extstring
        LayerSpriteFileName(47) = dirstring + "/e5" + extstring
        LayerSpriteFileName(48) = dirstring + "/e6" + extstring
        LayerSpriteFileName(49) = dirstring + "/e7" + extstring
        LayerSpriteFileName(50) = dirstring + "/e8" + extstring
        LayerSpriteFileName(51) = dirstring + "/e9" + extstring
        LayerSpriteFileName(52) = dirstring + "/e10" + extstring
        LayerSpriteFileName(53) = dirstring + "/e11" + extstring
        LayerSpriteFileName(54) = dirstring + "/e12" + extstring
        LayerSpriteFileName(55) = dirstring + "/e13" + extstring
        LayerSpriteFileName(56) = dirstring + "/e14" + extstring
        LayerSpriteFileName(57) = dirstring + "/e15" + extstring
        LayerSpriteFileName(58) = dirstring + "/f1" + extstring
        LayerSpriteFileName(59) = dirstring + "/f2" + extstring
        LayerSpriteFileName(60) = dirstring + "/f3" + extstring
        LayerSpriteFileName(61) = dirstring + "/f4" + extstring
        LayerSpriteFileName(62) = dirstring + "/f5" + extstring
        LayerSpriteFileName(63) = dirstring + "/f6" + extstring
        LayerSpriteFileName(64) = dirstring + "/g1" + extstring
        ' Reloads slots that already have IDs and adds the rest.
        ReloadSpecialSprites()
    End Sub

    ''' <summary>
    ''' Frees both basic sprite bitmaps and the picture bitmap of every entry, plus the 64 layer
    ''' bitmaps when SpecialLayer is True or a slot holds a handle above 0 from
    ''' ReloadSpecialSprites. The ID values in these arrays are left as they were.
    ''' </summary>
    Public Sub Kill()
        Dim index As Integer
        If BasicSpriteCounter > -1 Then
            For index = 0 To BasicSpriteCounter
                BitmapStore.RemoveBitmapNr(BasicSpriteID(index))
                BitmapStore.RemoveBitmapNr(BasicSpriteID2(index))
                BitmapStore.RemoveBitmapNr(BasicPicID(index))


            Next
        End If
        For index = 1 To 64
            If SpecialLayer OrElse LayerSpriteID(index) > 0 Then
                BitmapStore.RemoveBitmapNr(LayerSpriteID(index))
            End If
        Next
    End Sub

    ''' <summary>
    ''' Grows all eight parallel arrays by one together, so they keep sharing BasicSpriteCounter as
    ''' their top index. It then fills the new entry and loads its three bitmaps. Example: counter 0
    ''' becomes 1 and the new entry is index 1.
    ''' </summary>
    Public Sub AddBasicSprite(ByVal filename As String, ByVal picfilename As String)

        BasicSpriteCounter = BasicSpriteCounter + 1
        ReDim Preserve BasicSpriteFileName(BasicSpriteCounter)
        ReDim Preserve BasicSpriteID(BasicSpriteCounter)
        ReDim Preserve BasicSpriteFileName2(BasicSpriteCounter)
        ReDim Preserve BasicSpriteID2(BasicSpriteCounter)
        ReDim Preserve BasicPicFileName(BasicSpriteCounter)
        ReDim Preserve BasicPicID(BasicSpriteCounter)
        ReDim Preserve PlotLast(BasicSpriteCounter)
        ReDim Preserve BasicSpriteRandom(BasicSpriteCounter)

        BasicSpriteFileName(BasicSpriteCounter) = filename
        BasicSpriteID(BasicSpriteCounter) = BitmapStore.AddFile(BasicSpriteFileName(BasicSpriteCounter), False, True)
        BasicSpriteFileName2(BasicSpriteCounter) = "default/plain/plain.bmp"
        BasicSpriteID2(BasicSpriteCounter) = BitmapStore.AddFile(BasicSpriteFileName2(BasicSpriteCounter), False, True)
        BasicPicFileName(BasicSpriteCounter) = picfilename
        ' Pictures are loaded with the last argument False and sprites with True, matching
        ' LoadSprites so later loads treat each kind the same.
        BasicPicID(BasicSpriteCounter) = BitmapStore.AddFile(BasicPicFileName(BasicSpriteCounter), False, False)

    End Sub
    ''' <summary>
    ''' Keeps the file name and bitmap ID in step: ReloadFile gets the old ID, and the ID it returns
    ''' is stored back. The saved name therefore matches what is shown. nr must be within 0 to
    ''' BasicSpriteCounter.
    ''' </summary>
    Public Sub ReplaceBasicSprite(ByVal nr As Integer, ByVal filename As String)

        BasicSpriteFileName(nr) = filename
        BasicSpriteID(nr) = BitmapStore.ReloadFile(BasicSpriteID(nr), filename, False, True)


    End Sub
    Public Sub ReplaceBasicSprite2(ByVal nr As Integer, ByVal filename As String)

        BasicSpriteFileName2(nr) = filename
        BasicSpriteID2(nr) = BitmapStore.ReloadFile(BasicSpriteID2(nr), filename, False, True)


    End Sub
    Public Sub ReplacePicSprite(ByVal nr As Integer, ByVal filename As String)

        BasicPicFileName(nr) = filename
        BasicPicID(nr) = BitmapStore.ReloadFile(BasicPicID(nr), filename, False, False)


    End Sub
    ''' <summary>
    ''' Swaps name and ID in the same way for the first sideways sprite. Sideways IDs are set only
    ''' by these methods and LoadSprites.
    ''' </summary>
    Public Sub ReplaceSidewaysSprite1(ByVal filename As String)


        SidewaysSpriteFileName1 = filename
        SidewaysSPriteID1 = BitmapStore.ReloadFile(SidewaysSPriteID1, SidewaysSpriteFileName1, False, False)


    End Sub
    Public Sub ReplaceSidewaysSprite2(ByVal filename As String)


        SidewaysSpriteFileName2 = filename
        SidewaysSPriteID2 = BitmapStore.ReloadFile(SidewaysSPriteID2, SidewaysSpriteFileName2, False, False)


    End Sub
    Public Sub ReplaceSidewaysSprite3(ByVal filename As String)


        SidewaysSpriteFileName3 = filename
        SidewaysSPriteID3 = BitmapStore.ReloadFile(SidewaysSPriteID3, SidewaysSpriteFileName3, False, False)

    End Sub
    Public Sub ReplacePreHexPicSprite(ByVal filename As String)

        PreHexPicFileName = filename
        PreHexPicID = BitmapStore.ReloadFile(PreHexPicID, filename, False, True)


    End Sub

    ''' <summary>
    ''' Follows the same name-and-ID pattern for one layer slot; every loop here uses only slots 1
    ''' to 64.
    ''' </summary>
    Public Sub ReplaceSpecialSprite(ByVal nr As Integer, ByVal filename As String)

        LayerSpriteFileName(nr) = filename
        LayerSpriteID(nr) = BitmapStore.ReloadFile(LayerSpriteID(nr), filename, False, True)


    End Sub

    ''' <summary>
    ''' Turns every saved file name into a bitmap ID through AddFile. It is needed after New, Clone
    ''' or loading from a file, because IDs are never saved. Layer sprites load only when
    ''' SpecialLayer is True.
    ''' </summary>
    Public Sub LoadSprites()
        Dim index As Integer
        If BasicSpriteCounter > -1 Then
            For index = 0 To BasicSpriteCounter
                BasicSpriteID(index) = BitmapStore.AddFile(BasicSpriteFileName(index), False, True)
                BasicSpriteID2(index) = BitmapStore.AddFile(BasicSpriteFileName2(index), False, True)
                BasicPicID(index) = BitmapStore.AddFile(BasicPicFileName(index), False, False)


            Next
        End If
        If SpecialLayer Then
            For index = 1 To 64
                LayerSpriteID(index) = BitmapStore.AddFile(LayerSpriteFileName(index), False, True)


            Next
        End If


        PreHexPicID = BitmapStore.AddFile(PreHexPicFileName, False, True)
        SidewaysSPriteID1 = BitmapStore.AddFile(SidewaysSpriteFileName1, False, False)
        SidewaysSPriteID2 = BitmapStore.AddFile(SidewaysSpriteFileName2, False, False)
        SidewaysSPriteID3 = BitmapStore.AddFile(SidewaysSpriteFileName3, False, False)
    End Sub

    ''' <summary>
    ''' An ID above 0 means the slot was loaded before, so its bitmap is reloaded in place. An ID of
    ''' 0, the starting value, means it was never loaded, so it is added. Runs over all 64 slots
    ''' regardless of SpecialLayer.
    ''' </summary>
    Public Sub ReloadSpecialSprites()
        Dim index As Integer
        For index = 1 To 64
            If LayerSpriteID(index) > 0 Then
                LayerSpriteID(index) = BitmapStore.ReloadFile(LayerSpriteID(index), LayerSpriteFileName(index), False, True)
            Else
                LayerSpriteID(index) = BitmapStore.AddFile(LayerSpriteFileName(index), False, True)
            End If

        Next
    End Sub

End Class
