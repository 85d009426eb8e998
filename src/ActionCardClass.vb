Imports System.Runtime.Serialization
Imports System.IO
Imports System.Runtime.Serialization.Formatters.Binary

''' <summary>
''' An action card that regimes hold in their hand (RegimeClass.ActionCard) and play for PPCost
''' resource points. Playing runs ExecuteEvent with TempVar0 and TempVar1; PreExecuteEvent runs
''' before a target is chosen, and AILabel is the event the AI runs to judge the card.
''' </summary>
<Serializable()> _
Public Class ActionCardClass
    Implements ISerializable
    Public Title As String
    Public Text As String
    Public MouseOver As String
    ''' <summary>
    ''' -1 is shown as N/A, 0 as FREE.
    ''' </summary>
    Public PPCost As Integer
    Public ExecuteEvent As Integer
    Public PreExecuteEvent As Integer
    Public AILabel As Integer
    Public TempVar0 As Integer
    Public TempVar1 As Integer
    ''' <summary>
    ''' Index into DataClass.EventPicNr, -1 for no picture.
    ''' </summary>
    Public EventPicNr As Integer
    ''' <summary>
    ''' Index into GameClass.NATO, -1 for no symbol.
    ''' </summary>
    Public Nato As Integer
    ''' <summary>
    ''' Card frame colours; 0 or below is the first scheme.
    ''' </summary>
    Public ColorScheme As Integer
    ''' <summary>
    ''' When both are above -1 the card targets a hex whose AreaCode(AreaSlot) = AreaValue.
    ''' </summary>
    Public AreaSlot As Integer
    Public AreaValue As Integer
    ''' <summary>
    ''' The card targets a selected unit.
    ''' </summary>
    Public UnitSelect As Boolean

    Public Overridable Sub GetObjectData(ByVal info As SerializationInfo, ByVal context As StreamingContext) Implements ISerializable.GetObjectData
        info.AddValue("Title", Title)
        info.AddValue("Text", Text)
        info.AddValue("MouseOver", MouseOver)
        info.AddValue("PPCost", PPCost)
        info.AddValue("ExecuteEvent", ExecuteEvent)
        info.AddValue("PreExecuteEvent", PreExecuteEvent)
        info.AddValue("AILabel", AILabel)
        info.AddValue("TempVar0", TempVar0)
        info.AddValue("TempVar1", TempVar1)
        info.AddValue("EventPicNr", EventPicNr)
        info.AddValue("Nato", Nato)
        info.AddValue("ColorScheme", ColorScheme)
        info.AddValue("AreaSlot", AreaSlot)
        info.AddValue("AreaValue", AreaValue)
        info.AddValue("UnitSelect", UnitSelect)
    End Sub
    Protected Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)
        Title = info.GetString("Title")
        Text = info.GetString("Text")
        MouseOver = info.GetString("MouseOver")
        PPCost = info.GetInt32("PPCost")
        ExecuteEvent = info.GetInt32("ExecuteEvent")
        PreExecuteEvent = info.GetInt32("PreExecuteEvent")
        AILabel = info.GetInt32("AILabel")
        TempVar0 = info.GetInt32("TempVar0")
        TempVar1 = info.GetInt32("TempVar1")
        EventPicNr = info.GetInt32("EventPicNr")
        Nato = info.GetInt32("Nato")
        ColorScheme = info.GetInt32("ColorScheme")
        AreaSlot = info.GetInt32("AreaSlot")
        AreaValue = info.GetInt32("AreaValue")
        UnitSelect = info.GetBoolean("UnitSelect")
    End Sub
    ''' <summary>
    ''' A free card with no events, picture, symbol or target.
    ''' </summary>
    Public Sub New()
        Title = "New Card"
        Text = ""
        MouseOver = ""
        ExecuteEvent = -1
        PreExecuteEvent = -1
        AILabel = -1
        EventPicNr = -1
        Nato = -1
        AreaSlot = -1
        AreaValue = -1
    End Sub
    ''' <summary>
    ''' Deep copy by a BinaryFormatter round trip.
    ''' </summary>
    Public Function Clone() As ActionCardClass
        Dim bf As New BinaryFormatter
        Dim ms As New MemoryStream
        bf.Serialize(ms, Me)
        ms.Position = 0
        Return DirectCast(bf.Deserialize(ms), ActionCardClass)
    End Function
End Class
