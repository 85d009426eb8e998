''' <summary>
''' A compact Coordinate for the large AI came-from matrices: x, y and map fit in a Byte each.
''' </summary>
Public Structure sCoordinate
    Public x As Byte
    Public y As Byte
    Public map As Byte
    Public onmap As Boolean
End Structure
