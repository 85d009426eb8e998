''' <summary>
''' A Boolean per hex: Value(0 To width, 0 To height).
''' </summary>
Public Class MapMatrix2Boolean
    Public Value(,) As Boolean

    Public Sub New(ByVal width As Integer, ByVal height As Integer)
        ReDim Value(width, height)
    End Sub
End Class
