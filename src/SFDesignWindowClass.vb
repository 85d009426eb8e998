''' <summary>
''' Lower panel "Design": shows the subformation types of the scenario. A click anywhere on it
''' closes it, and the screen puts the unit panel back in its place.
''' </summary>
Public Class SFDesignWindowClass
    Inherits WindowClass

    ''' <summary>
    ''' tlist1 and tlist2 are the list positions PlayScreenClass keeps in EditObj (-1 for none);
    ''' this plain panel has no lists to put them in.
    ''' </summary>
    Public Sub New(ByRef tgame As GameClass, ByVal screenbitmap As Bitmap, ByVal sx As Integer, ByVal sy As Integer, ByVal tlist1 As Integer, ByVal tlist2 As Integer)
        MyBase.New(tgame, 1024, 200, 150, -1, True, 160, True, "Design", False, screenbitmap, sx, sy)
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
        For i As Integer = 0 To game.Data.SFTypeCounter
            If ty < OwnBitmap.Height - 16 Then DrawLine(g, game.Data.SFTypeObj(i).Name, ty)
        Next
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
