Imports System.Runtime.Serialization

''' <summary>
''' A location (town, factory, port ...) on hex X, Y of map Map. Type indexes Data.LocTypeObj and
''' HQ is the unit that receives its production, -1 for none. It has four production slots, 0 to
''' 3: the item type built (-1 for none), its share in percent and the points left over.
''' TempProdPredict is the forecast of a turn and is not saved.
''' </summary>
<Serializable()> _
Public Class LocationClass
    Implements ISerializable

    Public Name As String
    Public Type As Integer
    Public X As Integer
    Public Y As Integer
    Public Map As Integer
    Public People As Integer
    Public HQ As Integer
    Public StructuralPts As Integer
    Public Production(3) As Integer
    Public ProdPercent(3) As Integer
    Public ProdPointRemainder(3) As Integer

    'not saved
    Public TempProdPredict(3) As Integer

    ''' <summary>
    ''' The argument is ignored. Type 0, people 0, no HQ and four empty production slots; AddLoc
    ''' sets X, Y and Map.
    ''' </summary>
    Public Sub New(ByVal hardcoded As Integer)
        Dim a As Integer
        Name = ""
        HQ = -1
        For a = 0 To 3
            Production(a) = -1
        Next
    End Sub

    ''' <summary>
    ''' A location holds no bitmaps; it is drawn through its type.
    ''' </summary>
    Public Sub Kill()
    End Sub

    Public Sub LoadSprites()
    End Sub

    Public Overridable Sub GetObjectData(ByVal info As SerializationInfo, ByVal context As StreamingContext) Implements ISerializable.GetObjectData
        info.AddValue("Name", Name)
        info.AddValue("Type", Type)
        info.AddValue("X", X)
        info.AddValue("Y", Y)
        info.AddValue("Map", Map)
        info.AddValue("People", People)
        info.AddValue("HQ", HQ)
        info.AddValue("StructuralPts", StructuralPts)
        info.AddValue("Production", Production)
        info.AddValue("ProdPercent", ProdPercent)
        info.AddValue("ProdPointRemainder", ProdPointRemainder)
    End Sub

    Protected Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)
        Name = info.GetString("Name")
        Type = info.GetInt32("Type")
        X = info.GetInt32("X")
        Y = info.GetInt32("Y")
        Map = info.GetInt32("Map")
        People = info.GetInt32("People")
        HQ = info.GetInt32("HQ")
        StructuralPts = info.GetInt32("StructuralPts")
        Production = CType(info.GetValue("Production", Production.GetType), Integer())
        ProdPercent = CType(info.GetValue("ProdPercent", ProdPercent.GetType), Integer())
        ProdPointRemainder = CType(info.GetValue("ProdPointRemainder", ProdPointRemainder.GetType), Integer())
    End Sub
End Class
