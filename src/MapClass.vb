Imports System.Runtime.Serialization

''' <summary>
''' One map of the scenario: a grid of hexes HexObj(0 To MapWidth, 0 To MapHeight). MapWidth and
''' MapHeight are the highest indexes, not counts. Serialized by name through ISerializable.
''' </summary>
<Serializable()> _
Public Class MapClass
    Implements ISerializable

    Public Name As String
    Public MapWidth As Integer
    Public MapHeight As Integer
    Public HexObj(0, 0) As HexClass
    ''' <summary>
    ''' True when the map wraps around left to right.
    ''' </summary>
    Public MapLoop As Boolean
    ''' <summary>
    ''' Whether the regime last checked by the recon pass knows or sees any hex of this map.
    ''' </summary>
    Public CanSee As Boolean

    ''' <summary>
    ''' hardcoded is not used. Builds a w by h grid (highest indexes) of new hexes whose per-regime
    ''' data is sized for regcounter, the current RegimeCounter.
    ''' </summary>
    Public Sub New(ByVal hardcoded As Integer, ByVal regcounter As Integer, ByVal w As Integer, ByVal h As Integer)
        Dim x, y As Integer
        Name = "New Map"
        MapWidth = w
        MapHeight = h
        ReDim HexObj(w, h)
        For x = 0 To w
            For y = 0 To h
                HexObj(x, y) = New HexClass(0, regcounter)
            Next
        Next
    End Sub

    Public Overridable Sub GetObjectData(ByVal info As SerializationInfo, ByVal context As StreamingContext) Implements ISerializable.GetObjectData
        info.AddValue("Name", Name)
        info.AddValue("MapWidth", MapWidth)
        info.AddValue("MapHeight", MapHeight)
        info.AddValue("MapLoop", MapLoop)
        info.AddValue("CanSee", CanSee)
        info.AddValue("HexObj", HexObj)
    End Sub

    Protected Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)
        Name = info.GetString("Name")
        MapWidth = info.GetInt32("MapWidth")
        MapHeight = info.GetInt32("MapHeight")
        MapLoop = info.GetBoolean("MapLoop")
        CanSee = info.GetBoolean("CanSee")
        HexObj = info.GetValue("HexObj", HexObj.GetType)
    End Sub
End Class
