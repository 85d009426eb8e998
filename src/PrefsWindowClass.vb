''' <summary>
''' Lower panel "Preferences": the settings EditClass reads from editobj.txt, each with a button
''' that changes it. A change takes effect on the map at once (a zoom change rebuilds the map, 1, 3
''' then 2, 12; the others redraw it, 4, 12) and is written back to editobj.txt beside the program,
''' so the next start reads it.
''' </summary>
Public Class PrefsWindowClass
    Inherits PlainPanelWindowClass

    ''' <summary>
    ''' The ids of the change buttons, in the order of the lines: zoom, hex raster, units, AS
    ''' marks, spread units, fog of war, intro sound.
    ''' </summary>
    Private PrefId(6) As Integer

    Public Sub New(ByRef tgame As GameClass, ByVal screenbitmap As Bitmap, ByVal sx As Integer, ByVal sy As Integer)
        MyBase.New(tgame, "Preferences", screenbitmap, sx, sy)
        Dim tips() As String = {"Change the zoom of the map", "Hex raster on or off", "Show units as counters, as symbols or not at all", "Show or hide the loss and kill marks on the hexes", "Spread the units of a stack or not", "Show the fog of war or not", "Intro sound on or off"}
        For i As Integer = 0 To 6
            PrefId(i) = AddSubPart(New TextButtonPartClass("Change", 70, tips(i), BackBitmap, 300, 42 + i * 21, False, False, 20, 11), 300, 42 + i * 21, 70, 20, 1)
        Next
        DoRefresh()
    End Sub

    Protected Overrides Sub DrawLines(ByVal g As Graphics, ByRef ty As Integer)
        Dim f As New Font("Arial", 13, FontStyle.Regular, GraphicsUnit.Pixel)
        Dim zoom() As String = {"zoomed out", "normal", "zoomed in"}
        Dim units() As String = {"hidden", "counters", "symbols"}
        With game.EditObj
            Dim s() As String = {"Zoom: " & zoom(Math.Max(-1, Math.Min(1, .Zoom)) + 1), "Hex raster: " & YesNo(.HexRasterOn), "Units: " & units(Math.Max(0, Math.Min(2, .HideUnit))), "Hide loss and kill marks: " & YesNo(.HideAS), "Spread units: " & YesNo(.SpreadUnit), "Show fog of war: " & YesNo(.PrefShowFOW), "Intro sound: " & YesNo(.IntroSoundOn)}
            For i As Integer = 0 To 6
                DrawMod.DrawTextColoured(g, s(i), f, 20, 45 + i * 21, Color.White)
            Next
        End With
    End Sub

    Private Function YesNo(ByVal b As Boolean) As String
        If b Then Return "yes"
        Return "no"
    End Function

    ''' <summary>
    ''' A change button steps its setting on, saves the settings and redraws the map with them.
    ''' </summary>
    Public Overrides Function HandleMouseClick(ByVal x As Integer, ByVal y As Integer, ByVal b As Integer) As WindowReturnClass
        Dim tempreturn As WindowReturnClass = MyBase.HandleMouseClick(x, y, b)
        If tempreturn.Counter > -1 Then Return tempreturn
        Dim p As Integer = Array.IndexOf(PrefId, ClickedPart(x, y))
        If p = -1 Then Return tempreturn
        With game.EditObj
            Select Case p
                Case 0
                    .Zoom = .Zoom + 1
                    If .Zoom > 1 Then .Zoom = -1
                Case 1
                    .HexRasterOn = Not .HexRasterOn
                Case 2
                    ' Symbols (2) only with rule 344; without it the drawing lowers them to counters.
                    .HideUnit = .HideUnit + 1
                    If .HideUnit > 2 Or (.HideUnit = 2 And game.Data.RuleVar(344) = 0) Then .HideUnit = 0
                Case 3
                    .HideAS = Not .HideAS
                Case 4
                    .SpreadUnit = Not .SpreadUnit
                Case 5
                    .PrefShowFOW = Not .PrefShowFOW
                Case 6
                    .IntroSoundOn = Not .IntroSoundOn
            End Select
            .SavePrefs(game.AppPath & "editobj.txt")
            ' The map draws the listed hexes only while the list holds any; an empty one redraws all.
            .TempCoordList = New CoordList
        End With
        If p = 0 Then
            tempreturn.AddCommand(1, 3)
            tempreturn.AddCommand(2, 12)
        Else
            tempreturn.AddCommand(4, 12)
        End If
        DoRefresh()
        tempreturn.SetFlag(True)
        Return tempreturn
    End Function
End Class
