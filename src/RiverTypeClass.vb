Imports System.Runtime.Serialization

''' <summary>
''' A river type drawn on hex sides. Like RoadTypeClass it has six side sprites (0 to 5) and, when
''' SpecialLayer is True, 64 combined layer sprites (slots 1 to 64) picked through GameClass.SPRITE64.
''' Only file names and settings are saved; LoadSprites rebuilds the IDs.
''' </summary>
<Serializable()> _
Public Class RiverTypeClass
    Implements ISerializable
    Public Name As String
    Public BasicSpriteFileName(5) As String
    Public BasicSpriteID(5) As Integer
    Public LayerSpriteFileName(64) As String
    Public LayerSpriteID(64) As Integer
    Public SpecialLayer As Boolean
    ''' <summary>
    ''' Fraction of attack power lost when attacking across this river, per unit group 0 to 99.
    ''' </summary>
    Public AttackPenalty(99) As Single
    ''' <summary>
    ''' Multiplies the bridge's EPCost and the bridge damage when blowing a bridge over this river.
    ''' </summary>
    Public BridgeCostModifier As Single

    Public Overridable Sub GetObjectData(ByVal info As SerializationInfo, ByVal context As StreamingContext) Implements ISerializable.GetObjectData
        info.AddValue("Name", Name)
        info.AddValue("BasicSpriteFileName", BasicSpriteFileName)
        info.AddValue("LayerSpriteFileName", LayerSpriteFileName)
        info.AddValue("SpecialLayer", SpecialLayer)
        info.AddValue("AttackPenalty", AttackPenalty)
        info.AddValue("BridgeCostModifier", BridgeCostModifier)
    End Sub
    Protected Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)
        Name = info.GetString("Name")
        BasicSpriteFileName = CType(info.GetValue("BasicSpriteFileName", BasicSpriteFileName.GetType), String())
        LayerSpriteFileName = CType(info.GetValue("LayerSpriteFileName", LayerSpriteFileName.GetType), String())
        SpecialLayer = info.GetBoolean("SpecialLayer")
        AttackPenalty = CType(info.GetValue("AttackPenalty", AttackPenalty.GetType), Single())
        ReDim Preserve AttackPenalty(99)
        BridgeCostModifier = info.GetSingle("BridgeCostModifier")
    End Sub
    ''' <summary>
    ''' Every hardcoded value gives a plain river with transparent sprites, no attack penalty and a
    ''' bridge cost modifier of 1.
    ''' </summary>
    Public Sub New(ByVal hardcoded As Integer)
        Dim a As Integer
        Name = "Default River"
        For a = 0 To 5
            BasicSpriteFileName(a) = "systemgraphics/trans.bmp"
        Next
        For a = 1 To 64
            LayerSpriteFileName(a) = "systemgraphics/trans.bmp"
        Next
        BridgeCostModifier = 1
    End Sub
    ''' <summary>
    ''' Frees the bitmaps taken by LoadSprites; layer sprites only while SpecialLayer is True.
    ''' </summary>
    Public Sub Kill()
        Dim a As Integer
        For a = 0 To 5
            BitmapStore.RemoveBitmapNr(BasicSpriteID(a))
        Next
        If SpecialLayer = True Then
            For a = 1 To 64
                BitmapStore.RemoveBitmapNr(LayerSpriteID(a))
            Next
        End If
    End Sub
    ''' <summary>
    ''' Adds the six side sprites and, when SpecialLayer is True, the 64 layer sprites.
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
