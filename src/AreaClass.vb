Imports System.Runtime.Serialization

''' <summary>
''' A named area: the hexes whose AreaCode(Slot) equals Code. ID is the fixed number scripts use
''' to find the area, handed out by DataClass.AddArea from AreaIDCounter.
''' </summary>
<Serializable()> _
Public Class AreaClass
    Implements ISerializable
    Public Name As String
    Public ID As Integer
    ''' <summary>
    ''' Index into a hex's AreaCode array.
    ''' </summary>
    Public Slot As Integer
    ''' <summary>
    ''' The AreaCode value in that slot that marks a hex as part of this area.
    ''' </summary>
    Public Code As Integer

    Public Overridable Sub GetObjectData(ByVal info As SerializationInfo, ByVal context As StreamingContext) Implements ISerializable.GetObjectData
        info.AddValue("Name", Name)
        info.AddValue("ID", ID)
        info.AddValue("Slot", Slot)
        info.AddValue("Code", Code)
    End Sub
    Protected Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)
        Name = info.GetString("Name")
        ID = info.GetInt32("ID")
        Slot = info.GetInt32("Slot")
        Code = info.GetInt32("Code")
    End Sub
    ''' <summary>
    ''' A new area covers slot 0, code 0; the caller sets ID.
    ''' </summary>
    Public Sub New()
        Name = "New Area"
    End Sub
End Class
