''' <summary>
''' Lower panel "Transfer": shows the selected unit, whose troops would be transferred. A click
''' anywhere on it closes it, and the screen puts the unit panel back in its place.
''' </summary>
Public Class TransferWindowClass
    Inherits WindowClass

    Public Sub New(ByRef tgame As GameClass, ByVal screenbitmap As Bitmap, ByVal sx As Integer, ByVal sy As Integer)
        MyBase.New(tgame, 1024, 200, 150, -1, True, 160, True, "Transfer", False, screenbitmap, sx, sy)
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
        If game.EditObj.UnitSelected > -1 Then
            With game.Data.UnitObj(game.EditObj.UnitSelected)
                DrawLine(g, "Unit: " & .Name, ty)
                DrawLine(g, "Position: " & Trim(Str(.X)) & "," & Trim(Str(.Y)), ty)
                If .Regime > -1 Then DrawLine(g, "Regime: " & game.Data.RegimeObj(.Regime).Name, ty)
            End With
        Else
            DrawLine(g, "No unit selected.", ty)
        End If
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
