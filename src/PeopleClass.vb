Imports System.Runtime.Serialization

''' <summary>
''' A people (nationality) that subformations, locations and regimes refer to by index. Per
''' people-group values are kept in arrays indexed 0 to 99 by the PeopleGroup of the other side.
''' Only file names and settings are saved; LoadSprites rebuilds the sprite IDs.
''' </summary>
<Serializable()> _
Public Class PeopleClass
    Implements ISerializable
    Public Name As String
    Public PeopleGroup As Integer
    ''' <summary>
    ''' Morale a subformation of this people recovers towards, per people group of its regime.
    ''' </summary>
    Public BaseMorale(99) As Integer
    ''' <summary>
    ''' Combat factor (1 = normal) when fighting for a regime of the given people group.
    ''' </summary>
    Public BattleForMod(99) As Single
    ''' <summary>
    ''' Combat factor (1 = normal) when fighting against the given people group.
    ''' </summary>
    Public BattleVSMod(99) As Single
    ''' <summary>
    ''' Production factor (1 = normal) when produced by the given people group.
    ''' </summary>
    Public ProdMod(99) As Single
    ''' <summary>
    ''' Counter tint; Red -1 means the regime colour is used instead.
    ''' </summary>
    Public Red As Integer
    Public Green As Integer
    Public Blue As Integer
    ''' <summary>
    ''' Regime whose counter art, icon and colours this people's units borrow; -1 for none.
    ''' </summary>
    Public RegCol As Integer
    ''' <summary>
    ''' Extra graphic code matched against SFTypeClass.ExtraCode; -1 for none.
    ''' </summary>
    Public ExtraGraphicUse As Integer
    ''' <summary>
    ''' National icon; the transparent bitmap name means the regime's icon is shown instead.
    ''' </summary>
    Public NationalFileName As String
    Public NationalSpriteID As Integer
    Public SidewaysFileName As String
    Public SidewaysSpriteID As Integer

    Public Overridable Sub GetObjectData(ByVal info As SerializationInfo, ByVal context As StreamingContext) Implements ISerializable.GetObjectData
        info.AddValue("Name", Name)
        info.AddValue("PeopleGroup", PeopleGroup)
        info.AddValue("BaseMorale", BaseMorale)
        info.AddValue("BattleForMod", BattleForMod)
        info.AddValue("BattleVSMod", BattleVSMod)
        info.AddValue("ProdMod", ProdMod)
        info.AddValue("Red", Red)
        info.AddValue("Green", Green)
        info.AddValue("Blue", Blue)
        info.AddValue("RegCol", RegCol)
        info.AddValue("ExtraGraphicUse", ExtraGraphicUse)
        info.AddValue("NationalFileName", NationalFileName)
        info.AddValue("SidewaysFileName", SidewaysFileName)
    End Sub
    Protected Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)
        Name = info.GetString("Name")
        PeopleGroup = info.GetInt32("PeopleGroup")
        BaseMorale = CType(info.GetValue("BaseMorale", BaseMorale.GetType), Integer())
        BattleForMod = CType(info.GetValue("BattleForMod", BattleForMod.GetType), Single())
        BattleVSMod = CType(info.GetValue("BattleVSMod", BattleVSMod.GetType), Single())
        ProdMod = CType(info.GetValue("ProdMod", ProdMod.GetType), Single())
        Red = info.GetInt32("Red")
        Green = info.GetInt32("Green")
        Blue = info.GetInt32("Blue")
        RegCol = info.GetInt32("RegCol")
        ExtraGraphicUse = info.GetInt32("ExtraGraphicUse")
        NationalFileName = info.GetString("NationalFileName")
        SidewaysFileName = info.GetString("SidewaysFileName")
    End Sub
    ''' <summary>
    ''' Every hardcoded value gives people group 0, morale 50 and factors of 1 towards every group,
    ''' no own colour, no regime colour and transparent sprites.
    ''' </summary>
    Public Sub New(ByVal hardcoded As Integer)
        Dim a As Integer
        Name = "Default People"
        For a = 0 To 99
            BaseMorale(a) = 50
            BattleForMod(a) = 1
            BattleVSMod(a) = 1
            ProdMod(a) = 1
        Next
        Red = -1
        Green = -1
        Blue = -1
        RegCol = -1
        ExtraGraphicUse = -1
        NationalFileName = "systemgraphics/trans.bmp"
        SidewaysFileName = "systemgraphics/trans.bmp"
    End Sub
    Public Sub Kill()
        BitmapStore.RemoveBitmapNr(NationalSpriteID)
        BitmapStore.RemoveBitmapNr(SidewaysSpriteID)
    End Sub
    ''' <summary>
    ''' Adds both sprites to BitmapStore; needed after New, loading or cloning.
    ''' </summary>
    Public Sub LoadSprites()
        NationalSpriteID = BitmapStore.AddFile(NationalFileName, False, True)
        SidewaysSpriteID = BitmapStore.AddFile(SidewaysFileName, False, False)
    End Sub
End Class
