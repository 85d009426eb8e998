''' <summary>
''' A growing list of coordinates in the order they were added. counter is the highest used
''' index, -1 when empty.
''' </summary>
Public Class CoordList
    Public counter As Integer
    Public coord(0) As Coordinate

    Public Sub New()
        counter = -1
    End Sub

    ''' <summary>
    ''' Appends (x, y, map) as an on-map coordinate.
    ''' </summary>
    Public Sub AddCoord(ByVal x As Integer, ByVal y As Integer, ByVal map As Integer)
        counter = counter + 1
        ReDim Preserve coord(counter)
        coord(counter).x = x
        coord(counter).y = y
        coord(counter).map = map
        coord(counter).onmap = True
    End Sub

    ''' <summary>
    ''' True when (x, y, map) is in the list.
    ''' </summary>
    Public Function Exists(ByVal x As Integer, ByVal y As Integer, ByVal map As Integer) As Boolean
        Dim i As Integer
        For i = 0 To counter
            If coord(i).x = x And coord(i).y = y And coord(i).map = map Then Return True
        Next
        Return False
    End Function
End Class
