''' <summary>
''' What an order returns. OK tells whether it went through, ErrorString why not, Data a number the
''' order produced (such as a new unit), CList the hexes to redraw. BattleUnit is -1 unless a move
''' ran into a battle, which then lies at BattleX, BattleY on BattleMap.
''' </summary>
Public Class OrderResult
    Public OK As Boolean
    Public ErrorString As String
    Public Data As Integer
    Public CList As CoordList
    Public BattleUnit As Integer
    Public BattleX As Integer
    Public BattleY As Integer
    Public BattleMap As Integer

    Public Sub New()
        OK = False
        ErrorString = ""
        Data = -1
        CList = New CoordList
        BattleUnit = -1
        BattleX = -1
        BattleY = -1
        BattleMap = -1
    End Sub
End Class
