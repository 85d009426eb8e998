''' <summary>
''' A list of records, each an Id with a Weight and five data values, kept in parallel arrays.
''' Counter is the highest used index, -1 when empty. Sort orders by Weight, lowest first, and
''' ReverseSort highest first; both keep the order of records with equal weight.
''' </summary>
Public Class SimpleList
    Public Counter As Integer
    Public Id(0) As Integer
    Public Weight(0) As Integer
    Public Data1(0) As Integer
    Public Data2(0) As Integer
    Public Data3(0) As Integer
    Public Data4(0) As Integer
    Public Data5(0) As Integer

    Public Sub New()
        Counter = -1
    End Sub

    ''' <summary>
    ''' Appends a record at Counter + 1. With CheckExistence True, a record with the same Id and the
    ''' same five data values that is already listed gets tweight added to its Weight instead, and
    ''' nothing is appended. Records that share only the Id stay apart.
    ''' </summary>
    Public Sub Add(ByVal tid As Integer, ByVal tweight As Integer, ByVal tdata1 As Integer, ByVal tdata2 As Integer, ByVal tdata3 As Integer, ByVal tdata4 As Integer, ByVal tdata5 As Integer, ByVal CheckExistence As Boolean)
        Dim i As Integer
        If CheckExistence Then
            For i = 0 To Counter
                If Id(i) = tid And Data1(i) = tdata1 And Data2(i) = tdata2 And Data3(i) = tdata3 And Data4(i) = tdata4 And Data5(i) = tdata5 Then
                    Weight(i) = Weight(i) + tweight
                    Exit Sub
                End If
            Next
        End If
        Counter = Counter + 1
        ReDim Preserve Id(Counter)
        ReDim Preserve Weight(Counter)
        ReDim Preserve Data1(Counter)
        ReDim Preserve Data2(Counter)
        ReDim Preserve Data3(Counter)
        ReDim Preserve Data4(Counter)
        ReDim Preserve Data5(Counter)
        Id(Counter) = tid
        Weight(Counter) = tweight
        Data1(Counter) = tdata1
        Data2(Counter) = tdata2
        Data3(Counter) = tdata3
        Data4(Counter) = tdata4
        Data5(Counter) = tdata5
    End Sub

    ''' <summary>
    ''' Returns the index of the first record with this Id whose data values match every one of
    ''' tdata1 to tdata5 that is not -1, or -1 when there is none. An id of -1 matches any Id.
    ''' </summary>
    Public Function FindNr(ByVal tid As Integer, ByVal tdata1 As Integer, ByVal tdata2 As Integer, ByVal tdata3 As Integer, ByVal tdata4 As Integer, ByVal tdata5 As Integer) As Integer
        Dim i As Integer
        For i = 0 To Counter
            If (tid = -1 Or Id(i) = tid) And (tdata1 = -1 Or Data1(i) = tdata1) And (tdata2 = -1 Or Data2(i) = tdata2) And (tdata3 = -1 Or Data3(i) = tdata3) And (tdata4 = -1 Or Data4(i) = tdata4) And (tdata5 = -1 Or Data5(i) = tdata5) Then
                Return i
            End If
        Next
        Return -1
    End Function

    ''' <summary>
    ''' Removes the first record with this Id; nothing happens when there is none.
    ''' </summary>
    Public Sub Remove(ByVal tid As Integer)
        Dim i As Integer
        For i = 0 To Counter
            If Id(i) = tid Then
                RemoveNr(i)
                Exit Sub
            End If
        Next
    End Sub

    ''' <summary>
    ''' Removes the record at index nr; the later records move down one.
    ''' </summary>
    Public Sub RemoveNr(ByVal nr As Integer)
        Dim i As Integer
        For i = nr To Counter - 1
            Id(i) = Id(i + 1)
            Weight(i) = Weight(i + 1)
            Data1(i) = Data1(i + 1)
            Data2(i) = Data2(i + 1)
            Data3(i) = Data3(i + 1)
            Data4(i) = Data4(i + 1)
            Data5(i) = Data5(i + 1)
        Next
        Counter = Counter - 1
        If Counter > -1 Then
            ReDim Preserve Id(Counter)
            ReDim Preserve Weight(Counter)
            ReDim Preserve Data1(Counter)
            ReDim Preserve Data2(Counter)
            ReDim Preserve Data3(Counter)
            ReDim Preserve Data4(Counter)
            ReDim Preserve Data5(Counter)
        End If
    End Sub

    ''' <summary>
    ''' Orders the records by Weight, lowest first.
    ''' </summary>
    Public Sub Sort()
        DoSort(False)
    End Sub

    ''' <summary>
    ''' Orders the records by Weight, highest first.
    ''' </summary>
    Public Sub ReverseSort()
        DoSort(True)
    End Sub

    ''' <summary>
    ''' Insertion sort: stable, and quick on a list that is already nearly sorted, as the AI's
    ''' score list is after each single add.
    ''' </summary>
    Private Sub DoSort(ByVal highfirst As Boolean)
        Dim i, j As Integer
        Dim tid, tw, t1, t2, t3, t4, t5 As Integer
        For i = 1 To Counter
            tid = Id(i) : tw = Weight(i) : t1 = Data1(i) : t2 = Data2(i) : t3 = Data3(i) : t4 = Data4(i) : t5 = Data5(i)
            j = i - 1
            Do While j >= 0
                If highfirst Then
                    If Weight(j) >= tw Then Exit Do
                Else
                    If Weight(j) <= tw Then Exit Do
                End If
                Id(j + 1) = Id(j)
                Weight(j + 1) = Weight(j)
                Data1(j + 1) = Data1(j)
                Data2(j + 1) = Data2(j)
                Data3(j + 1) = Data3(j)
                Data4(j + 1) = Data4(j)
                Data5(j + 1) = Data5(j)
                j = j - 1
            Loop
            Id(j + 1) = tid : Weight(j + 1) = tw : Data1(j + 1) = t1 : Data2(j + 1) = t2 : Data3(j + 1) = t3 : Data4(j + 1) = t4 : Data5(j + 1) = t5
        Next
    End Sub
End Class
