''' <summary>
''' The info bar under the map: one line about the hex under the pointer (EditObj.MouseOverX,
''' MouseOverY), or the selected hex when the pointer is on no hex. The screen refreshes it on a
''' type 4, data 29 command.
''' </summary>
Public Class InfoWindowClass
    Inherits WindowClass

    Public Sub New(ByRef tgame As GameClass)
        MyBase.New(tgame, tgame.ScreenWidth - 220, 20)
        DoRefresh()
    End Sub

    ''' <summary>
    ''' Writes hex coordinates, name, landscape, owner and location of the hex on the bar.
    ''' </summary>
    Public Overrides Sub DoRefresh()
        NewBackGroundAndClearAll(OwnBitmap.Width, OwnBitmap.Height)
        Dim m As Integer = game.EditObj.MapSelected
        Dim hx As Integer = game.EditObj.MouseOverX
        Dim hy As Integer = game.EditObj.MouseOverY
        If hx < 0 Or hy < 0 Then
            hx = game.SelectX
            hy = game.SelectY
        End If
        If m < 0 Or m > game.Data.MapCounter Or hx < 0 Or hy < 0 Then Exit Sub
        If hx > game.Data.MapObj(m).MapWidth Or hy > game.Data.MapObj(m).MapHeight Then Exit Sub
        Dim s As String = Trim(Str(hx)) & "," & Trim(Str(hy))
        With game.Data.MapObj(m).HexObj(hx, hy)
            If Len(.Name) > 0 Then s = s & "  " & .Name
            If .LandscapeType > -1 Then s = s & "  " & game.Data.LandscapeTypeObj(.LandscapeType).Name
            If .Regime > -1 Then s = s & "  " & game.Data.RegimeObj(.Regime).Name
            If .Location > -1 Then s = s & "  " & game.Data.LocObj(.Location).Name
        End With
        Dim g As Graphics = Graphics.FromImage(OwnBitmap)
        DrawMod.DrawTextColoured(g, s, New Font("Arial", 12, FontStyle.Regular, GraphicsUnit.Pixel), 5, 3, Color.White)
        g.Dispose()
    End Sub
End Class
