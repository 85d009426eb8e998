''' <summary>
''' A Coordinate per hex: Value(0 To width, 0 To height), such as the hex a path came from.
''' </summary>
Public Class MapMatrix2Coordinate
    Public Value(,) As Coordinate

    Public Sub New(ByVal width As Integer, ByVal height As Integer)
        ReDim Value(width, height)
    End Sub
End Class
