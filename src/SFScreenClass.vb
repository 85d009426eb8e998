''' <summary>
''' Screen 8, the troop types: one window (SFWindowClass) centred on the screen. Its Back button or
''' Escape returns to the play screen (screen 3).
''' </summary>
Public Class SFScreenClass
    Inherits ScreenClass

    ''' <summary>
    ''' tBradatro draws the buttons in the game's gradient style.
    ''' </summary>
    Public Sub New(ByRef tgame As GameClass, ByVal tformref As Form1, Optional ByVal tBradatro As Boolean = False)
        MyBase.New(tgame, tgame.BACKGROUND1, tformref)
        AddWindow(New SFWindowClass(tgame, tBradatro), CInt((Game.ScreenWidth - 1024) / 2), CInt((Game.ScreenHeight - 768) / 2), 1024, 768)
    End Sub

    ''' <summary>
    ''' Escape (27) returns to the play screen.
    ''' </summary>
    Public Overrides Function HandleKeyPress(ByVal nr As Integer) As ScreenReturnClass
        Dim sr As ScreenReturnClass = MyBase.HandleKeyPress(nr)
        If nr = 27 Then sr.NewScreen = 3
        Return sr
    End Function
End Class

''' <summary>
''' The troop type window: a list of the troop types (subformation types) to pick one from, and the
''' values of the picked type that the rules use: theater, unit group and movement type, attacks,
''' attack power and hit points against each unit group in the scenario (attacking / defending, as
''' CombatClass reads them), power points, AP modifier, weight, carry capacity, supply need, the
''' type it upgrades to, and its description.
''' </summary>
Public Class SFWindowClass
    Inherits WindowClass

    Private ListId As Integer
    Private BackId As Integer
    Private TypeList As ListSubPartClass
    ''' <summary>
    ''' The picked type, -1 when there are none.
    ''' </summary>
    Public Selected As Integer
    ''' <summary>
    ''' The values shown for the picked type: name and value.
    ''' </summary>
    Public Values As ListClass

    Public Sub New(ByRef tgame As GameClass, ByVal tBradatro As Boolean)
        MyBase.New(tgame, 1024, 768, -1, -1, True, 160, True, "Troop Types")
        Dim l As New ListClass
        For i As Integer = 0 To game.Data.SFTypeCounter
            l.add(game.Data.SFTypeObj(i).Name, i)
        Next
        Selected = Math.Min(0, game.Data.SFTypeCounter)
        TypeList = New ListSubPartClass(l, 36, 300, 0, game, False, "Troop types", True, True, 0, False, 50, True, BackBitmap, 20, 50)
        ListId = AddSubPart(TypeList, 20, 50, 300, 624, 0)
        BackId = AddSubPart(New TextButtonPartClass("Back", 200, "Back to the play screen", BackBitmap, 20, 710, False, False, 35, 13, Nothing, tBradatro, tBradatro), 20, 710, 200, 35, 1)
        DoRefresh()
    End Sub

    Private Sub MakeValues()
        Values = New ListClass
        If Selected = -1 Then Exit Sub
        Dim theaters() As String = {"land", "navy", "air"}
        With game.Data.SFTypeObj(Selected)
            Values.add("Theater", -1, If(.Theater >= 0 And .Theater <= 2, theaters(.Theater), Trim(Str(.Theater))))
            Values.add("Unit group", -1, Trim(Str(.UnitGroup)))
            Dim mt As String = Trim(Str(.MoveType))
            If .MoveType >= 0 And .MoveType <= 99 AndAlso Len(game.Data.TempString(.MoveType)) > 0 Then mt = mt & " (" & game.Data.TempString(.MoveType) & ")"
            Values.add("Movement type", -1, mt)
            Values.add("Attacks", -1, Trim(Str(.Attacks)))
            Values.add("Times it can be attacked", -1, Trim(Str(.MaxAttacked)))
            ' The unit groups of the scenario's types, each once.
            Dim groups As New List(Of Integer)
            For t As Integer = 0 To game.Data.SFTypeCounter
                If Not groups.Contains(game.Data.SFTypeObj(t).UnitGroup) Then groups.Add(game.Data.SFTypeObj(t).UnitGroup)
            Next
            groups.Sort()
            For Each gr As Integer In groups
                If gr >= 0 And gr <= 99 Then
                    Values.add("Power against group " & Trim(Str(gr)) & " (att / def)", -1, Trim(Str(.AttackPower(gr))) & " / " & Trim(Str(.AttackPowerDef(gr))))
                    Values.add("Hit points against group " & Trim(Str(gr)) & " (att / def)", -1, Trim(Str(.HitPoints(gr))) & " / " & Trim(Str(.HitPointsDef(gr))))
                End If
            Next
            Values.add("Hit points where none are given", -1, Trim(Str(.DefPower)))
            If .ArtRange > 0 Then Values.add("Artillery range", -1, Trim(Str(.ArtRange)))
            Values.add("Power points", -1, Trim(Str(.PowerPts)))
            Values.add("AP modifier", -1, Format(.ApMod, "0.##"))
            Values.add("Weight", -1, Trim(Str(.Weight)))
            Values.add("Carry capacity", -1, Trim(Str(.CarryCap)))
            Values.add("Basic supply need", -1, Trim(Str(.BasicSupplyNeed)))
            If .UpgradeToo > -1 And .UpgradeToo <= game.Data.SFTypeCounter Then
                Values.add("Upgrades to", -1, game.Data.SFTypeObj(.UpgradeToo).Name & " (" & Trim(Str(.UpgradeCost)) & ")")
            Else
                Values.add("Upgrades to", -1, "none")
            End If
        End With
    End Sub

    Public Overrides Sub DoRefresh()
        NewBackGroundAndClearAll(OwnBitmap.Width, OwnBitmap.Height)
        MakeValues()
        Dim g As Graphics = Graphics.FromImage(OwnBitmap)
        Dim f As New Font("Arial", 13, FontStyle.Regular, GraphicsUnit.Pixel)
        Dim fb As New Font("Arial", 16, FontStyle.Bold, GraphicsUnit.Pixel)
        If Selected = -1 Then
            DrawMod.DrawTextColoured(g, "There are no troop types.", f, 350, 50, Color.White)
        Else
            DrawMod.DrawTextColoured(g, game.Data.SFTypeObj(Selected).Name, fb, 350, 50, Color.White)
            Dim ty As Integer = 80
            For i As Integer = 0 To Values.ListCount
                DrawMod.DrawTextColoured(g, Values.ListName(i), f, 350, ty, Color.White)
                DrawMod.DrawTextColoured(g, Values.ListValue(i), f, 680, ty, Color.White)
                ty = ty + 17
            Next
            Dim d As String = game.Data.SFTypeObj(Selected).Description
            If Len(d) > 0 Then g.DrawString(d, f, Brushes.White, New RectangleF(350, ty + 10, 650, 740 - ty))
        End If
        g.Dispose()
    End Sub

    ''' <summary>
    ''' A type picked in the list shows its values; Back returns to the play screen (3, 3).
    ''' </summary>
    Public Overrides Function HandleMouseClick(ByVal x As Integer, ByVal y As Integer, ByVal b As Integer) As WindowReturnClass
        Dim tempreturn As WindowReturnClass = MyBase.HandleMouseClick(x, y, b)
        For i As Integer = 0 To SubPartCounter
            If x > SubPartX(i) And x < SubPartX(i) + SubPartW(i) And y > SubPartY(i) And y < SubPartY(i) + SubPartH(i) Then
                If SubPartID(i) = BackId Then
                    tempreturn.AddCommand(3, 3)
                    Return tempreturn
                End If
                If SubPartID(i) = ListId And Selected > -1 Then
                    Selected = TypeList.GetSelect()
                    DoRefresh()
                    tempreturn.SetFlag(True)
                End If
            End If
        Next
        Return tempreturn
    End Function
End Class
