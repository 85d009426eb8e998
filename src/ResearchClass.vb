Option Strict On

Imports System.Runtime.Serialization

<Serializable()> Public Class ResearchClass
    Implements System.Runtime.Serialization.ISerializable
    Public Name As String
    Public Text As String
    ''' <summary>
    ''' Holds 100 cost entries, indices 0 to 99, and the load constructor pads or trims saved arrays
    ''' back to this size.
    ''' </summary>
    Public PointCost(99) As Integer
    Public SFTypePic As Integer
    Public PreReq As Integer
    Public PreReq2 As Integer
    Public Blocks As Integer
    Public TechLevel As Integer
    Public CostType As Integer
    Public UpgradeCost As Integer


    Public Overridable Sub GetObjectData(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext) Implements System.Runtime.Serialization.ISerializable.GetObjectData
        info.AddValue("Name", Name)
        info.AddValue("Text", Text)
        info.AddValue("PointCost", PointCost)
        info.AddValue("SFTypePic", SFTypePic)
        info.AddValue("PreReq", PreReq)
        info.AddValue("PreReq2", PreReq2)
        info.AddValue("Blocks", Blocks)
        info.AddValue("TechLevel", TechLevel)
        info.AddValue("CostType", CostType)
        info.AddValue("UpgradeCost", UpgradeCost)
    End Sub
    Protected Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)
        Name = info.GetString("Name")
        Text = info.GetString("Text")
        PointCost = CType(info.GetValue("PointCost", PointCost.GetType), Integer())
        ' ReDim Preserve resizes whatever length was saved to 100 slots: a saved 20-entry array
        ' keeps its 20 values and gains 80 zeros, and a longer one loses the entries past index
        ' 99.
        ReDim Preserve PointCost(99)
        SFTypePic = info.GetInt32("SFTypePic")
        PreReq = info.GetInt32("PreReq")
        PreReq2 = info.GetInt32("PreReq2")
        Blocks = info.GetInt32("Blocks")
        TechLevel = info.GetInt32("TechLevel")
        ' GetInt32 throws when the name was never written, so files saved without CostType or
        ' UpgradeCost load with -1 in those fields instead of failing.
        Try
            CostType = info.GetInt32("CostType")
        Catch
            CostType = -1
        End Try
        Try
            UpgradeCost = info.GetInt32("UpgradeCost")
        Catch
            UpgradeCost = -1
        End Try
    End Sub
    ''' <summary>
    ''' Only a value of 0 fills in defaults, and any other value leaves both strings Nothing and all
    ''' numbers 0. With 0, just PointCost(0) to PointCost(19) become 10, entries 20 to 99 stay 0,
    ''' and every other number field is set to -1.
    ''' </summary>
    Public Sub New(ByVal hardcoded As Integer)
        If hardcoded = 0 Then
            Name = "A default Research Field"
            Text = "Description..."
            Dim a As Integer
            For a = 0 To 19
                PointCost(a) = 10
            Next

            SFTypePic = -1
            UpgradeCost = -1
            PreReq = -1
            PreReq2 = -1
            CostType = -1
            Blocks = -1
            TechLevel = -1
        End If
    End Sub
    Public Sub Kill()
    End Sub

    Public Sub LoadSprites()

    End Sub

End Class
