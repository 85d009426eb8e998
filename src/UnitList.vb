''' <summary>
''' A list of unit numbers, for instance the units taking part in an attack. counter is the
''' highest used index, -1 when empty.
''' </summary>
Public Class UnitList
    Public counter As Integer
    Public unr(0) As Integer
    ''' <summary>
    ''' The second value given to add, kept beside each unit.
    ''' </summary>
    Public data(0) As Integer

    Public Sub New()
        counter = -1
    End Sub

    ''' <summary>
    ''' Appends tunr with tdata; does not check for doubles (callers use CheckIfPresent).
    ''' </summary>
    Public Sub add(ByVal tunr As Integer, ByVal tdata As Integer)
        counter = counter + 1
        ReDim Preserve unr(counter)
        ReDim Preserve data(counter)
        unr(counter) = tunr
        data(counter) = tdata
    End Sub

    Public Function CheckIfPresent(ByVal tunr As Integer) As Boolean
        Dim i As Integer
        For i = 0 To counter
            If unr(i) = tunr Then Return True
        Next
        Return False
    End Function
End Class
