Imports System.Runtime.Serialization

''' <summary>
''' One record of a regime's history replay: what hex (X, Y, Map) looked like after step StepNr of
''' Regime's turn. Force, SFType, Ownership, His and Depth are the values the replay writes into its
''' per-hex grids. AttackOtherType above -1 marks a battle, fought from the hexsides whose
''' AttackDirection is above 0. LossCounter is the highest index of the Loss* arrays, -1 when the
''' record holds no losses. Serialized by name, as regimes save their history.
''' </summary>
<Serializable()> _
Public Class HistoryStepClass
    Implements ISerializable

    Public StepNr As Integer
    Public Regime As Integer
    Public X As Integer
    Public Y As Integer
    Public Map As Integer
    Public Force As Integer
    Public SFType As Integer
    Public Ownership As Integer
    Public His As Integer
    Public Depth As Integer
    Public InfoString As String
    Public AttackOtherType As Integer
    Public AttackDirection(5) As Integer

    Public LossCounter As Integer
    ''' <summary>
    ''' Per loss entry: 1 for the attacker's side, 0 for the defender's.
    ''' </summary>
    Public LossAttacker(0) As Integer
    Public LossSFType(0) As Integer
    Public LossOK(0) As Integer
    Public LossDEAD(0) As Integer
    Public LossRegimeWin As Integer
    Public LossAttReg As Integer
    Public LossDefReg As Integer

    Public Sub New()
        Regime = -1
        Force = -1
        SFType = -1
        Ownership = -1
        His = -1
        InfoString = ""
        AttackOtherType = -1
        LossCounter = -1
        LossRegimeWin = -1
        LossAttReg = -1
        LossDefReg = -1
    End Sub

    Public Overridable Sub GetObjectData(ByVal info As SerializationInfo, ByVal context As StreamingContext) Implements ISerializable.GetObjectData
        info.AddValue("StepNr", StepNr)
        info.AddValue("Regime", Regime)
        info.AddValue("X", X)
        info.AddValue("Y", Y)
        info.AddValue("Map", Map)
        info.AddValue("Force", Force)
        info.AddValue("SFType", SFType)
        info.AddValue("Ownership", Ownership)
        info.AddValue("His", His)
        info.AddValue("Depth", Depth)
        info.AddValue("InfoString", InfoString)
        info.AddValue("AttackOtherType", AttackOtherType)
        info.AddValue("AttackDirection", AttackDirection)
        info.AddValue("LossCounter", LossCounter)
        info.AddValue("LossAttacker", LossAttacker)
        info.AddValue("LossSFType", LossSFType)
        info.AddValue("LossOK", LossOK)
        info.AddValue("LossDEAD", LossDEAD)
        info.AddValue("LossRegimeWin", LossRegimeWin)
        info.AddValue("LossAttReg", LossAttReg)
        info.AddValue("LossDefReg", LossDefReg)
    End Sub

    Protected Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)
        StepNr = info.GetInt32("StepNr")
        Regime = info.GetInt32("Regime")
        X = info.GetInt32("X")
        Y = info.GetInt32("Y")
        Map = info.GetInt32("Map")
        Force = info.GetInt32("Force")
        SFType = info.GetInt32("SFType")
        Ownership = info.GetInt32("Ownership")
        His = info.GetInt32("His")
        Depth = info.GetInt32("Depth")
        InfoString = info.GetString("InfoString")
        AttackOtherType = info.GetInt32("AttackOtherType")
        AttackDirection = info.GetValue("AttackDirection", AttackDirection.GetType)
        LossCounter = info.GetInt32("LossCounter")
        LossAttacker = info.GetValue("LossAttacker", LossAttacker.GetType)
        LossSFType = info.GetValue("LossSFType", LossSFType.GetType)
        LossOK = info.GetValue("LossOK", LossOK.GetType)
        LossDEAD = info.GetValue("LossDEAD", LossDEAD.GetType)
        LossRegimeWin = info.GetInt32("LossRegimeWin")
        LossAttReg = info.GetInt32("LossAttReg")
        LossDefReg = info.GetInt32("LossDefReg")
    End Sub
End Class
