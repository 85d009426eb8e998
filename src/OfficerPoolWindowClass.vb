''' <summary>
''' Lower panel "Officer Pool": shows the officers waiting in the pool of the regime whose turn it
''' is. A click anywhere on it closes it, and the screen puts the unit panel back in its place.
''' </summary>
Public Class OfficerPoolWindowClass
    Inherits WindowClass

    Public Sub New(ByRef tgame As GameClass, ByVal screenbitmap As Bitmap, ByVal sx As Integer, ByVal sy As Integer)
        MyBase.New(tgame, 1024, 200, 150, -1, True, 160, True, "Officer Pool", False, screenbitmap, sx, sy)
        dostuff()
    End Sub

    Public Overrides Sub DoRefresh()
        dostuff()
    End Sub

    ''' <summary>
    ''' Draws the panel afresh from the game data.
    ''' </summary>
    Private Sub dostuff()
        NewBackGroundAndClearAll(OwnBitmap.Width, OwnBitmap.Height)
        Dim g As Graphics = Graphics.FromImage(OwnBitmap)
        Dim ty As Integer = 45
        Dim n As Integer = 0
        For i As Integer = 0 To game.Data.HistoricalUnitCounter
            With game.Data.HistoricalUnitObj(i)
                If .Pool And .TempRegime = game.Data.Turn And Len(.CommanderName) > 0 Then
                    n = n + 1
                    If ty < OwnBitmap.Height - 16 Then DrawLine(g, .CommanderName, ty)
                End If
            End With
        Next
        If n = 0 Then DrawLine(g, "No officers in the pool.", ty)
        g.Dispose()
    End Sub

    ''' <summary>
    ''' Draws one line of text at ty and moves ty to the next line.
    ''' </summary>
    Private Sub DrawLine(ByVal g As Graphics, ByVal s As String, ByRef ty As Integer)
        DrawMod.DrawTextColoured(g, s, New Font("Arial", 13, FontStyle.Regular, GraphicsUnit.Pixel), 20, ty, Color.White)
        ty = ty + 16
    End Sub

    ''' <summary>
    ''' Any click closes the panel: remove the lower slot (1, 5), then bring back the unit panel
    ''' (2, 20).
    ''' </summary>
    Public Overrides Function HandleMouseClick(ByVal x As Integer, ByVal y As Integer, ByVal b As Integer) As WindowReturnClass
        Dim tempreturn As New WindowReturnClass
        tempreturn.AddCommand(1, 5)
        tempreturn.AddCommand(2, 20)
        tempreturn.SetFlag(True)
        Return tempreturn
    End Function
End Class
