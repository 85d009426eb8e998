''' <summary>
''' A plain panel: a titled window with lines of text about the game and a Close button, after
''' which the screen puts the unit panel back in its place. Each panel fills DrawLines with its own
''' lines and adds its own controls; the panel is drawn afresh on every refresh.
''' </summary>
Public Class PlainPanelWindowClass
    Inherits WindowClass

    Protected CloseId As Integer

    ''' <summary>
    ''' By default a lower panel, 1024 by 200 with a shade of 150 and the title ttitle on the left,
    ''' drawn over the part of screenbitmap at sx,sy; other panels give their own size, shade and
    ''' title place (ttitlecenter).
    ''' </summary>
    Public Sub New(ByRef tgame As GameClass, ByVal ttitle As String, Optional ByVal screenbitmap As Bitmap = Nothing, Optional ByVal sx As Integer = -1, Optional ByVal sy As Integer = -1, Optional ByVal twidth As Integer = 1024, Optional ByVal theight As Integer = 200, Optional ByVal tshade As Integer = 150, Optional ByVal ttitlecenter As Boolean = False)
        MyBase.New(tgame, twidth, theight, tshade, -1, True, 160, True, ttitle, ttitlecenter, screenbitmap, sx, sy)
        CloseId = AddSubPart(New TextButtonPartClass("Close", 80, "Close this panel", BackBitmap, twidth - 90, 8, False, False, 25), twidth - 90, 8, 80, 25, 1)
        DoRefresh()
    End Sub

    ''' <summary>
    ''' Draws the panel afresh from the game data: a clean background, then the lines from y 45 on.
    ''' </summary>
    Public Overrides Sub DoRefresh()
        NewBackGroundAndClearAll(OwnBitmap.Width, OwnBitmap.Height)
        Dim g As Graphics = Graphics.FromImage(OwnBitmap)
        Dim ty As Integer = 45
        DrawLines(g, ty)
        g.Dispose()
    End Sub

    ''' <summary>
    ''' The panel's own lines, drawn with DrawLine from ty on; a plain panel has none.
    ''' </summary>
    Protected Overridable Sub DrawLines(ByVal g As Graphics, ByRef ty As Integer)
    End Sub

    ''' <summary>
    ''' Draws one line of text at ty and moves ty to the next line.
    ''' </summary>
    Protected Sub DrawLine(ByVal g As Graphics, ByVal s As String, ByRef ty As Integer)
        DrawMod.DrawTextColoured(g, s, New Font("Arial", 13, FontStyle.Regular, GraphicsUnit.Pixel), 20, ty, Color.White)
        ty = ty + 16
    End Sub

    ''' <summary>
    ''' The lines about the selected hex: coordinates and name, landscape, owner and location.
    ''' </summary>
    Protected Sub DrawSelectedHex(ByVal g As Graphics, ByRef ty As Integer)
        Dim m As Integer = game.EditObj.MapSelected
        If game.SelectX > -1 And game.SelectY > -1 Then
            With game.Data.MapObj(m).HexObj(game.SelectX, game.SelectY)
                DrawLine(g, "Hex " & Trim(Str(game.SelectX)) & "," & Trim(Str(game.SelectY)) & " " & .Name, ty)
                If .LandscapeType > -1 Then DrawLine(g, "Landscape: " & game.Data.LandscapeTypeObj(.LandscapeType).Name, ty)
                If .Regime > -1 Then DrawLine(g, "Owner: " & game.Data.RegimeObj(.Regime).Name, ty)
                If .Location > -1 Then DrawLine(g, "Location: " & game.Data.LocObj(.Location).Name, ty)
            End With
        Else
            DrawLine(g, "No hex selected.", ty)
        End If
    End Sub

    ''' <summary>
    ''' The lines about the selected unit: name, position and regime.
    ''' </summary>
    Protected Sub DrawSelectedUnit(ByVal g As Graphics, ByRef ty As Integer)
        If game.EditObj.UnitSelected > -1 Then
            With game.Data.UnitObj(game.EditObj.UnitSelected)
                DrawLine(g, "Unit: " & .Name, ty)
                DrawLine(g, "Position: " & Trim(Str(.X)) & "," & Trim(Str(.Y)), ty)
                If .Regime > -1 Then DrawLine(g, "Regime: " & game.Data.RegimeObj(.Regime).Name, ty)
            End With
        Else
            DrawLine(g, "No unit selected.", ty)
        End If
    End Sub

    ''' <summary>
    ''' Id of the control under x,y, -1 for none.
    ''' </summary>
    Protected Function ClickedPart(ByVal x As Integer, ByVal y As Integer) As Integer
        For i As Integer = 0 To SubPartCounter
            If x > SubPartX(i) And x < SubPartX(i) + SubPartW(i) And y > SubPartY(i) And y < SubPartY(i) + SubPartH(i) Then Return SubPartID(i)
        Next
        Return -1
    End Function

    ''' <summary>
    ''' Close removes the lower slot (1, 5) and brings back the unit panel (2, 20); any other click
    ''' goes to the control under it. A panel that acts on its controls calls this first and acts
    ''' when no command came back.
    ''' </summary>
    Public Overrides Function HandleMouseClick(ByVal x As Integer, ByVal y As Integer, ByVal b As Integer) As WindowReturnClass
        If ClickedPart(x, y) = CloseId Then
            Dim tempreturn As New WindowReturnClass
            tempreturn.AddCommand(1, 5)
            tempreturn.AddCommand(2, 20)
            tempreturn.SetFlag(True)
            Return tempreturn
        End If
        Return MyBase.HandleMouseClick(x, y, b)
    End Function
End Class
