Imports System.Runtime.Serialization

''' <summary>
''' An Integer per hex of one map: Value(0 To width, 0 To height), where width and height are the
''' map's MapWidth and MapHeight (highest indexes). Serialized by name, as regimes keep such grids.
''' </summary>
<Serializable()> _
Public Class MapMatrix2
    Implements ISerializable
    Public Value(,) As Integer

    Public Sub New(ByVal width As Integer, ByVal height As Integer)
        ReDim Value(width, height)
    End Sub

    ''' <summary>
    ''' A copy with its own Value grid.
    ''' </summary>
    Public Function Clone() As MapMatrix2
        Dim copy As New MapMatrix2(UBound(Value, 1), UBound(Value, 2))
        copy.Value = Value.Clone()
        Return copy
    End Function

    Public Overridable Sub GetObjectData(ByVal info As SerializationInfo, ByVal context As StreamingContext) Implements ISerializable.GetObjectData
        info.AddValue("Value", Value)
    End Sub

    Protected Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)
        Dim dummy(0, 0) As Integer
        Value = info.GetValue("Value", dummy.GetType)
    End Sub
End Class
