''' <summary>
''' An entry for a Windows Forms ListBox: ID identifies what it stands for, Name is what the box
''' shows.
''' </summary>
Public Class ListItem
    Public ID As Integer
    Public Name As String
    Public Data As String

    Public Sub New(ByVal tid As Integer, ByVal tname As String, ByVal tdata As String)
        ID = tid
        Name = tname
        Data = tdata
    End Sub

    Public Overrides Function ToString() As String
        Return Name
    End Function
End Class
