Imports System.Runtime.Serialization
Imports System.IO
Imports System.Runtime.Serialization.Formatters.Binary

''' <summary>
''' A scripted event: a list of CommandClass lines run by EventRelatedClass. CheckMode says when
''' the event is checked, Category lets rule 815 restrict which events run, and Blocked stops an
''' event from being checked again.
''' </summary>
<Serializable()> _
Public Class EventClass
    Implements ISerializable
    Public Name As String
    Public CheckMode As Integer
    Public Category As Integer
    Public Blocked As Boolean
    ''' <summary>
    ''' Highest used index in CommandList, -1 when the event has no lines.
    ''' </summary>
    Public CommandCounter As Integer
    Public CommandList(0) As CommandClass

    Public Overridable Sub GetObjectData(ByVal info As SerializationInfo, ByVal context As StreamingContext) Implements ISerializable.GetObjectData
        info.AddValue("Name", Name)
        info.AddValue("CheckMode", CheckMode)
        info.AddValue("Category", Category)
        info.AddValue("Blocked", Blocked)
        info.AddValue("CommandCounter", CommandCounter)
        info.AddValue("CommandList", CommandList)
    End Sub
    Protected Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)
        Name = info.GetString("Name")
        CheckMode = info.GetInt32("CheckMode")
        Category = info.GetInt32("Category")
        Blocked = info.GetBoolean("Blocked")
        CommandCounter = info.GetInt32("CommandCounter")
        CommandList = CType(info.GetValue("CommandList", CommandList.GetType), CommandClass())
    End Sub
    ''' <summary>
    ''' Every hardcoded value gives an empty, unblocked event with check mode and category 0.
    ''' </summary>
    Public Sub New(ByVal hardcoded As Integer)
        Name = "New Event"
        CommandCounter = -1
    End Sub
    ''' <summary>
    ''' Deep copy by a BinaryFormatter round trip, command lines included.
    ''' </summary>
    Public Function Clone() As EventClass
        Dim bf As New BinaryFormatter
        Dim ms As New MemoryStream
        bf.Serialize(ms, Me)
        ms.Position = 0
        Return DirectCast(bf.Deserialize(ms), EventClass)
    End Function
End Class
