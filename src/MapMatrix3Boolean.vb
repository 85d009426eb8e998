''' <summary>
''' A True/False value for each hex of one map and each of a third index (the six hex sides of
''' EditClass.TempAttack).
''' </summary>
Public Class MapMatrix3Boolean
    Public Value(,,) As Boolean

    Public Sub New(ByVal width As Integer, ByVal height As Integer, ByVal depth As Integer)
        ReDim Value(width, height, depth)
    End Sub
End Class
