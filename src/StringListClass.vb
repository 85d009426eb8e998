Imports System.Runtime.Serialization

''' <summary>
''' A table of strings that scripts reach by its fixed ID. Data is indexed (row, column); Length
''' and Width are the highest row and column index, so a new list has one empty cell (0, 0).
''' ColName holds one title per column.
''' </summary>
<Serializable()> _
Public Class StringListClass
    Implements ISerializable
    Public ID As Integer
    Public Length As Integer
    Public Width As Integer
    Public Data(0, 0) As String
    Public ColName(0) As String

    Public Overridable Sub GetObjectData(ByVal info As SerializationInfo, ByVal context As StreamingContext) Implements ISerializable.GetObjectData
        info.AddValue("ID", ID)
        info.AddValue("Length", Length)
        info.AddValue("Width", Width)
        info.AddValue("Data", Data)
        info.AddValue("ColName", ColName)
    End Sub
    Protected Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)
        ID = info.GetInt32("ID")
        Length = info.GetInt32("Length")
        Width = info.GetInt32("Width")
        Data = CType(info.GetValue("Data", Data.GetType), String(,))
        ColName = CType(info.GetValue("ColName", ColName.GetType), String())
    End Sub
    Public Sub New(ByVal tid As Integer)
        ID = tid
        Length = 0
        Width = 0
        ColName(0) = "New Col"
    End Sub

    ''' <summary>
    ''' Inserts an empty row after row nr; rows above nr move up one. AddRow(Length) appends.
    ''' </summary>
    Public Sub AddRow(ByVal nr As Integer)
        Dim r, c As Integer
        Dim newdata(Length + 1, Width) As String
        For r = 0 To Length
            For c = 0 To Width
                If r <= nr Then
                    newdata(r, c) = Data(r, c)
                Else
                    newdata(r + 1, c) = Data(r, c)
                End If
            Next
        Next
        Length = Length + 1
        Data = newdata
    End Sub

    ''' <summary>
    ''' Inserts an empty column titled name after column nr; AddCol(Width, name) appends.
    ''' </summary>
    Public Sub AddCol(ByVal nr As Integer, ByVal name As String)
        Dim r, c As Integer
        Dim newdata(Length, Width + 1) As String
        Dim newname(Width + 1) As String
        For c = 0 To Width
            If c <= nr Then
                newname(c) = ColName(c)
            Else
                newname(c + 1) = ColName(c)
            End If
            For r = 0 To Length
                If c <= nr Then
                    newdata(r, c) = Data(r, c)
                Else
                    newdata(r, c + 1) = Data(r, c)
                End If
            Next
        Next
        newname(nr + 1) = name
        Width = Width + 1
        Data = newdata
        ColName = newname
    End Sub

    ''' <summary>
    ''' Deletes row nr; rows above it move down one.
    ''' </summary>
    Public Sub RemoveRow(ByVal nr As Integer)
        Dim r, c As Integer
        Dim newdata(Length - 1, Width) As String
        For r = 0 To Length
            For c = 0 To Width
                If r < nr Then
                    newdata(r, c) = Data(r, c)
                ElseIf r > nr Then
                    newdata(r - 1, c) = Data(r, c)
                End If
            Next
        Next
        Length = Length - 1
        Data = newdata
    End Sub

    ''' <summary>
    ''' Deletes column nr and its title; columns above it move down one.
    ''' </summary>
    Public Sub RemoveCol(ByVal nr As Integer)
        Dim r, c As Integer
        Dim newdata(Length, Width - 1) As String
        Dim newname(Width - 1) As String
        For c = 0 To Width
            If c < nr Then
                newname(c) = ColName(c)
            ElseIf c > nr Then
                newname(c - 1) = ColName(c)
            End If
            For r = 0 To Length
                If c < nr Then
                    newdata(r, c) = Data(r, c)
                ElseIf c > nr Then
                    newdata(r, c - 1) = Data(r, c)
                End If
            Next
        Next
        Width = Width - 1
        Data = newdata
        ColName = newname
    End Sub
End Class
