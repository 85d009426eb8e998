''' <summary>
''' The rows shown by a ListSubPartClass: a name, a data number returned when the row is picked,
''' up to four value columns and a colour flag (below 0 draws the name plain, otherwise
''' highlighted). ListCount is the highest used index, -1 when empty.
''' </summary>
Public Class ListClass
    Public ListCount As Integer
    Public ListName(0) As String
    Public ListData(0) As Integer
    Public ListValue(0) As String
    Public ListValue2(0) As String
    Public ListValue3(0) As String
    Public ListValue4(0) As String
    Public ListColor(0) As Integer

    Public Sub New()
        ListCount = -1
    End Sub

    Public Sub add(ByVal tname As String, ByVal tdata As Integer, Optional ByVal tvalue As String = "", Optional ByVal tvalue2 As String = "", Optional ByVal tvalue3 As String = "", Optional ByVal tvalue4 As String = "", Optional ByVal tcolor As Integer = -1)
        ListCount = ListCount + 1
        ReDim Preserve ListName(ListCount)
        ReDim Preserve ListData(ListCount)
        ReDim Preserve ListValue(ListCount)
        ReDim Preserve ListValue2(ListCount)
        ReDim Preserve ListValue3(ListCount)
        ReDim Preserve ListValue4(ListCount)
        ReDim Preserve ListColor(ListCount)
        ListName(ListCount) = tname
        ListData(ListCount) = tdata
        ListValue(ListCount) = tvalue
        ListValue2(ListCount) = tvalue2
        ListValue3(ListCount) = tvalue3
        ListValue4(ListCount) = tvalue4
        ListColor(ListCount) = tcolor
    End Sub
End Class
