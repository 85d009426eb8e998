Imports System.Runtime.Serialization

''' <summary>
''' The one bridge type of a scenario (DataClass.BridgeObj(0)). There is one sprite per hex side,
''' 0 to 5, plus an alternate upper-layer sprite per side, drawn when both ends of the bridge carry
''' road type AlternateIfRoadType. Only file names and settings are saved; LoadSprites rebuilds the
''' IDs.
''' </summary>
<Serializable()> _
Public Class BridgeClass
    Implements ISerializable
    Public BasicSpriteFileName(5) As String
    Public BasicSpriteID(5) As Integer
    Public AlternateSpriteFileName(5) As String
    Public AlternateSpriteID(5) As Integer
    ''' <summary>
    ''' Road type that switches on the alternate sprites; -1 turns them off.
    ''' </summary>
    Public AlternateIfRoadType As Integer
    ''' <summary>
    ''' Engineering points to build a bridge, scaled by the landscape's RoadCostModifier and the
    ''' river's BridgeCostModifier.
    ''' </summary>
    Public EPCost As Integer

    Public Overridable Sub GetObjectData(ByVal info As SerializationInfo, ByVal context As StreamingContext) Implements ISerializable.GetObjectData
        info.AddValue("BasicSpriteFileName", BasicSpriteFileName)
        info.AddValue("AlternateSpriteFileName", AlternateSpriteFileName)
        info.AddValue("AlternateIfRoadType", AlternateIfRoadType)
        info.AddValue("EPCost", EPCost)
    End Sub
    Protected Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)
        BasicSpriteFileName = CType(info.GetValue("BasicSpriteFileName", BasicSpriteFileName.GetType), String())
        AlternateSpriteFileName = CType(info.GetValue("AlternateSpriteFileName", AlternateSpriteFileName.GetType), String())
        AlternateIfRoadType = info.GetInt32("AlternateIfRoadType")
        EPCost = info.GetInt32("EPCost")
    End Sub
    ''' <summary>
    ''' Every hardcoded value gives transparent sprites on all six sides and no alternate road type.
    ''' </summary>
    Public Sub New(ByVal hardcoded As Integer)
        Dim a As Integer
        For a = 0 To 5
            BasicSpriteFileName(a) = "systemgraphics/trans.bmp"
            AlternateSpriteFileName(a) = "systemgraphics/trans.bmp"
        Next
        AlternateIfRoadType = -1
    End Sub
    ''' <summary>
    ''' Adds both sprite sets to BitmapStore; needed after New, loading or cloning.
    ''' </summary>
    Public Sub LoadSprites()
        Dim a As Integer
        For a = 0 To 5
            BasicSpriteID(a) = BitmapStore.AddFile(BasicSpriteFileName(a), False, True)
            AlternateSpriteID(a) = BitmapStore.AddFile(AlternateSpriteFileName(a), False, True)
        Next
    End Sub
End Class
