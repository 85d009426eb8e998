Option Strict On

Imports System.Runtime.Serialization

<Serializable()> Public Class SFClass
    Implements System.Runtime.Serialization.ISerializable
    Public Type As Integer
    Public Qty As Integer
    Public Ap As Integer 'Action Points
    Public Rdn As Integer
    Public Xp As Integer
    Public People As Integer
    Public CurrentEntrench As Integer

    Public Mor As Integer

    Public EP As Integer

    Public OffMod As Integer
    Public DefMod As Integer

    Public MoveType As Integer

    ''' <summary>
    ''' MemberwiseClone copies each field, and every field here is an Integer, so the copy shares
    ''' nothing with the original.
    ''' </summary>
    Public Function Clone() As SFClass
        Return CType(Me.MemberwiseClone(), SFClass)
    End Function

    Public Overridable Sub GetObjectData(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext) Implements System.Runtime.Serialization.ISerializable.GetObjectData
        info.AddValue("Type", Type)
        info.AddValue("Qty", Qty)
        info.AddValue("Ap", Ap)
        info.AddValue("Rdn", Rdn)
        info.AddValue("Xp", Xp)
        info.AddValue("People", People)
        info.AddValue("CurrentEntrench", CurrentEntrench)
        info.AddValue("Mor", Mor)
        info.AddValue("EP", EP)
        info.AddValue("OffMod", OffMod)
        info.AddValue("DefMod", DefMod)
        info.AddValue("MoveType", MoveType)
    End Sub
    ''' <summary>
    ''' Reads the same names that GetObjectData writes. The first nine have no fallback, so a
    ''' missing one makes loading throw.
    ''' </summary>
    Protected Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)
        Type = info.GetInt32("Type")
        Qty = info.GetInt32("Qty")
        Ap = info.GetInt32("Ap")
        Rdn = info.GetInt32("Rdn")
        Xp = info.GetInt32("Xp")
        People = info.GetInt32("People")
        CurrentEntrench = info.GetInt32("CurrentEntrench")
        Mor = info.GetInt32("Mor")
        EP = info.GetInt32("EP")

        ' The version held in DrawMod.TGame.Data picks which names are read, so it must be set
        ' before this record is deserialized. Below 110, OffMod and DefMod are not read and start
        ' at 0, and MoveType is read in every branch. From 110 up, the result matches the
        ' 158-and-above branch.
        If DrawMod.TGame.Data.Version < 158 Then
            If DrawMod.TGame.Data.Version >= 110 Then
                OffMod = info.GetInt32("OffMod")
                DefMod = info.GetInt32("DefMod")
            Else
                OffMod = 0
                DefMod = 0
            End If
            MoveType = info.GetInt32("MoveType")
        Else
            OffMod = info.GetInt32("OffMod")
            DefMod = info.GetInt32("DefMod")
            MoveType = info.GetInt32("MoveType")
        End If

    End Sub
    ''' <summary>
    ''' The argument is ignored: Type and MoveType start at -1 and all other values at 0.
    ''' </summary>
    Public Sub New(ByVal hardcoded As Integer)
        Type = -1
        MoveType = -1
    End Sub
    Public Sub Kill()
    End Sub

    Public Sub LoadSprites()
    End Sub
End Class
