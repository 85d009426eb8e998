''' <summary>
''' A hex position: x, y and map. onmap is False when the position lies off the map or nothing was
''' found. A Structure, so it is copied on assignment and usable without New.
''' </summary>
<Serializable()> _
Public Structure Coordinate
    Public x As Integer
    Public y As Integer
    Public map As Integer
    Public onmap As Boolean
End Structure
