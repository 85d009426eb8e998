''' <summary>
''' One value per hexside 0 to 5, for instance the directions a battle was fought from.
''' </summary>
Public Class Neighbours
    Public data(5) As Integer
End Class
