Option Strict On

Imports System.Runtime.Serialization

<Serializable()> Public Class RoadTypeClass
    Implements System.Runtime.Serialization.ISerializable
    Public Name As String
    ''' <summary>
    ''' Six base sprite file names, indices 0 to 5, whose bitmap handles are kept in BasicSpriteID
    ''' at the same index.
    ''' </summary>
    Public BasicSpriteFileName(5) As String
    Public BasicSpriteID(5) As Integer

    ''' <summary>
    ''' Stored at 100 entries, and the load constructor pads or trims any saved length back to
    ''' indices 0 to 99.
    ''' </summary>
    Public MoveCostOverrule(99) As Integer
    Public EPCost As Integer
    Public Thickness As Integer

    ''' <summary>
    ''' Layer slots are used from 1 to 64 only, and every loop over them skips index 0.
    ''' </summary>
    Public LayerSpriteID(64) As Integer
    Public LayerSpriteFileName(64) As String

    Public SpecialLayer As Boolean
    Public FirstDrawOther As Integer

    ''' <summary>
    ''' Only file names and settings are written. BasicSpriteID and LayerSpriteID are not saved, so
    ''' after loading they hold 0 until LoadSprites fetches the bitmaps again.
    ''' </summary>
    Public Overridable Sub GetObjectData(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext) Implements System.Runtime.Serialization.ISerializable.GetObjectData
        info.AddValue("Name", Name)
        info.AddValue("BasicSpriteFileName", BasicSpriteFileName)

        info.AddValue("MoveCostOverrule", MoveCostOverrule)
        info.AddValue("EPCost", EPCost)
        info.AddValue("Thickness", Thickness)
        info.AddValue("LayerSpriteFileName", LayerSpriteFileName)
        info.AddValue("SpecialLayer", SpecialLayer)
        info.AddValue("FirstDrawOther", FirstDrawOther)
    End Sub
    Protected Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)
        Name = info.GetString("Name")
        BasicSpriteFileName = CType(info.GetValue("BasicSpriteFileName", BasicSpriteFileName.GetType), String())

        MoveCostOverrule = CType(info.GetValue("MoveCostOverrule", MoveCostOverrule.GetType), Integer())
        ReDim Preserve MoveCostOverrule(99)
        EPCost = info.GetInt32("EPCost")
        ' A missing name makes the Get call throw, so each Try gives files written without these
        ' fields a default: Thickness 1, no layer, and FirstDrawOther -1.
        Try
            Thickness = info.GetInt32("Thickness")
        Catch ex As Exception
            Thickness = 1
        End Try

        ' The file names and the flag share one Try, so if either is missing both fall back: the
        ' names become 65 empty slots and the layer is switched off.
        Try
            LayerSpriteFileName = CType(info.GetValue("LayerSpriteFileName", LayerSpriteFileName.GetType), String())
            SpecialLayer = info.GetBoolean("SpecialLayer")
        Catch
            ReDim LayerSpriteFileName(64)
            SpecialLayer = False
        End Try
        Try
            FirstDrawOther = info.GetInt32("FirstDrawOther")
        Catch
            FirstDrawOther = -1
        End Try
    End Sub

    ''' <summary>
    ''' Fills all 64 layer slots with names built from a fixed pattern, then loads them at once.
    ''' With dirstring "roads/x" and extstring ".png", slot 1 becomes "roads/x/a1.png" and slot 8
    ''' becomes "roads/x/c1.png". The slots run a1, b1 to b6, c1 to c15, d1 to d20, e1 to e15, f1 to
    ''' f6 and g1. It does not set SpecialLayer, which LoadSprites and Kill both check.
    ''' </summary>
    Public Sub AutoLoadSpecial(ByVal dirstring As String, ByVal extstring As String)
        LayerSpriteFileName(1) = dirstring & "/a1" & extstring
        LayerSpriteFileName(2) = dirstring & "/b1" & extstring

        LayerSpriteFileName(3) = dirstring & "/b2" & extstring
        LayerSpriteFileName(4) = dirstring & "/b3" & extstring
        LayerSpriteFileName(5) = dirstring & "/b4" & extstring
        LayerSpriteFileName(6) = dirstring & "/b5" & extstring
        LayerSpriteFileName(7) = dirstring & "/b6" & extstring

        LayerSpriteFileName(8) = dirstring & "/c1" & extstring
        LayerSpriteFileName(9) = dirstring & "/c2" & extstring
        LayerSpriteFileName(10) = dirstring & "/c3" & extstring

        LayerSpriteFileName(11) = dirstring & "/c4" & extstring
        LayerSpriteFileName(12) = dirstring & "/c5" & extstring
        LayerSpriteFileName(13) = dirstring & "/c6" & extstring
        LayerSpriteFileName(14) = dirstring & "/c7" & extstring
        LayerSpriteFileName(15) = dirstring & "/c8" & extstring
        LayerSpriteFileName(16) = dirstring & "/c9" & extstring
        LayerSpriteFileName(17) = dirstring & "/c10" & extstring
        LayerSpriteFileName(18) = dirstring & "/c11" & extstring
        LayerSpriteFileName(19) = dirstring & "/c12" & extstring
        LayerSpriteFileName(20) = dirstring & "/c13" & extstring
        LayerSpriteFileName(21) = dirstring & "/c14" & extstring
        LayerSpriteFileName(22) = dirstring & "/c15" & extstring

        LayerSpriteFileName(23) = dirstring & "/d1" & extstring
        LayerSpriteFileName(24) = dirstring & "/d2" & extstring
        LayerSpriteFileName(25) = dirstring & "/d3" & extstring
        LayerSpriteFileName(26) = dirstring & "/d4" & extstring
        LayerSpriteFileName(27) = dirstring & "/d5" & extstring
        LayerSpriteFileName(28) = dirstring & "/d6" & extstring
        LayerSpriteFileName(29) = dirstring & "/d7" & extstring
        LayerSpriteFileName(30) = dirstring & "/d8" & extstring
        LayerSpriteFileName(31) = dirstring & "/d9" & extstring
        LayerSpriteFileName(32) = dirstring & "/d10" & extstring
        LayerSpriteFileName(33) = dirstring & "/d11" & extstring
        LayerSpriteFileName(34) = dirstring & "/d12" & extstring
        LayerSpriteFileName(35) = dirstring & "/d13" & extstring
        LayerSpriteFileName(36) = dirstring & "/d14" & extstring
        LayerSpriteFileName(37) = dirstring & "/d15" & extstring
        LayerSpriteFileName(38) = dirstring & "/d16" & extstring
        LayerSpriteFileName(39) = dirstring & "/d17" & extstring
        LayerSpriteFileName(40) = dirstring & "/d18" & extstring

        LayerSpriteFileName(41) = dirstring & "/d19" & extstring
        LayerSpriteFileName(42) = dirstring & "/d20" & extstring

        LayerSpriteFileName(43) = dirstring & "/e1" & extstring
        LayerSpriteFileName(44) = dirstring & "/e2" & extstring
        LayerSpriteFileName(45) = dirstring & "/e3" & extstring
        LayerSpriteFileName(46) = dirstring & "/e4" & extstring
        LayerSpriteFileName(47) = dirstring & "/e5" & extstring
        LayerSpriteFileName(48) = dirstring & "/e6" & extstring
        LayerSpriteFileName(49) = dirstring & "/e7" & extstring
        LayerSpriteFileName(50) = dirstring & "/e8" & extstring
        LayerSpriteFileName(51) = dirstring & "/e9" & extstring
        LayerSpriteFileName(52) = dirstring & "/e10" & extstring
        LayerSpriteFileName(53) = dirstring & "/e11" & extstring
        LayerSpriteFileName(54) = dirstring & "/e12" & extstring
        LayerSpriteFileName(55) = dirstring & "/e13" & extstring
        LayerSpriteFileName(56) = dirstring & "/e14" & extstring
        LayerSpriteFileName(57) = dirstring & "/e15" & extstring

        LayerSpriteFileName(58) = dirstring & "/f1" & extstring
        LayerSpriteFileName(59) = dirstring & "/f2" & extstring
        LayerSpriteFileName(60) = dirstring & "/f3" & extstring
        LayerSpriteFileName(61) = dirstring & "/f4" & extstring
        LayerSpriteFileName(62) = dirstring & "/f5" & extstring
        LayerSpriteFileName(63) = dirstring & "/f6" & extstring
        LayerSpriteFileName(64) = dirstring & "/g1" & extstring

        ' Runs even when SpecialLayer is False, so the slots receive bitmap handles whether or not
        ' the layer is switched on.
        ReloadSpecialSprites()
    End Sub

    ''' <summary>
    ''' FirstDrawOther is set to -1 for every argument, and only 0 also names the road and points
    ''' all six base sprites at the same file. EPCost becomes -1, while Thickness stays 0 here,
    ''' unlike the load default of 1.
    ''' </summary>
    Public Sub New(ByVal hardcoded As Integer)
        FirstDrawOther = -1
        If hardcoded = 0 Then
            Name = "Default Road"
            BasicSpriteFileName(0) = "systemgraphics/trans.bmp"
            BasicSpriteFileName(1) = "systemgraphics/trans.bmp"
            BasicSpriteFileName(2) = "systemgraphics/trans.bmp"
            BasicSpriteFileName(3) = "systemgraphics/trans.bmp"
            BasicSpriteFileName(4) = "systemgraphics/trans.bmp"
            BasicSpriteFileName(5) = "systemgraphics/trans.bmp"
            EPCost = -1
        End If
    End Sub
    ''' <summary>
    ''' Releases the bitmap handles taken by LoadSprites. Layer handles are released while
    ''' SpecialLayer is True, and also for any slot holding a handle above 0 from ReloadSpecialSprites.
    ''' </summary>
    Public Sub Kill()
        Dim a As Integer
        For a = 0 To 5
            BitmapStore.RemoveBitmapNr(BasicSpriteID(a))
        Next
        For a = 1 To 64
            If SpecialLayer = True OrElse LayerSpriteID(a) > 0 Then
                BitmapStore.RemoveBitmapNr(LayerSpriteID(a))
            End If
        Next
    End Sub
    ''' <summary>
    ''' nr must be 0 to 5. The new name is stored so that it is saved with the road, and ReloadFile
    ''' gets the old handle and returns the one that replaces BasicSpriteID(nr).
    ''' </summary>
    Public Sub ReplaceBasicSprite(ByVal nr As Integer, ByVal filename As String)
        BasicSpriteFileName(nr) = filename
        BasicSpriteID(nr) = BitmapStore.ReloadFile(BasicSpriteID(nr), filename, False, True)
    End Sub
    ''' <summary>
    ''' A handle above 0 is treated as already loaded and is reloaded with the current file name. A
    ''' value of 0 or below means the slot has none yet, so the file is added and the new handle
    ''' stored.
    ''' </summary>
    Public Sub ReloadSpecialSprites()
        Dim a As Integer
        For a = 1 To 64
            If LayerSpriteID(a) > 0 Then
                LayerSpriteID(a) = BitmapStore.ReloadFile(LayerSpriteID(a), LayerSpriteFileName(a), False, True)
            Else
                LayerSpriteID(a) = BitmapStore.AddFile(LayerSpriteFileName(a), False, True)
            End If
        Next
    End Sub
    ''' <summary>
    ''' Adds every base sprite and, when SpecialLayer is True, all 64 layer sprites. Any handles
    ''' already held are overwritten without being released first.
    ''' </summary>
    Public Sub LoadSprites()
        Dim a As Integer
        For a = 0 To 5
            BasicSpriteID(a) = BitmapStore.AddFile(BasicSpriteFileName(a), False, True)
        Next
        If SpecialLayer = True Then
            For a = 1 To 64
                LayerSpriteID(a) = BitmapStore.AddFile(LayerSpriteFileName(a), False, True)
            Next
        End If
    End Sub

End Class
