''' <summary>
''' The info bar under the map: one line about the hex under the pointer (EditObj.MouseOverX,
''' MouseOverY), or the selected hex when the pointer is on no hex, followed by the answer to the
''' last order (EditObj.FeedBackString). The screen refreshes it on a type 4, data 29 command.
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
        Dim s As String = ""
        If m > -1 And m <= game.Data.MapCounter And hx > -1 And hy > -1 AndAlso hx <= game.Data.MapObj(m).MapWidth And hy <= game.Data.MapObj(m).MapHeight Then
            s = Trim(Str(hx)) & "," & Trim(Str(hy))
            With game.Data.MapObj(m).HexObj(hx, hy)
                If Len(.Name) > 0 Then s = s & "  " & .Name
                If .LandscapeType > -1 Then s = s & "  " & game.Data.LandscapeTypeObj(.LandscapeType).Name
                If .Regime > -1 Then s = s & "  " & game.Data.RegimeObj(.Regime).Name
                If .Location > -1 Then s = s & "  " & game.Data.LocObj(.Location).Name
            End With
        End If
        Dim g As Graphics = Graphics.FromImage(OwnBitmap)
        Dim f As New Font("Arial", 12, FontStyle.Regular, GraphicsUnit.Pixel)
        DrawMod.DrawTextColoured(g, s, f, 5, 3, Color.White)
        DrawMod.DrawTextColoured(g, game.EditObj.FeedBackString, f, 15 + CInt(g.MeasureString(s, f).Width), 3, Color.Yellow)
        g.Dispose()
    End Sub
End Class
