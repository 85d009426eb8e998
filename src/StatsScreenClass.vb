''' <summary>
''' Screen 9, the statistics: one window (StatsWindowClass) centred on the screen. Its Back button
''' or Escape returns to the play screen (screen 3).
''' </summary>
Public Class StatsScreenClass
    Inherits ScreenClass

    Public Sub New(ByRef tgame As GameClass)
        MyBase.New(tgame, tgame.BACKGROUND1, Nothing)
        AddWindow(New StatsWindowClass(tgame), CInt((Game.ScreenWidth - 1024) / 2), CInt((Game.ScreenHeight - 768) / 2), 1024, 768)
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
''' The statistics window: a list of the regimes, a button for each statistic the turn loop grows
''' per round (production per item type, kills, losses and troops present per troop type, and the
''' extra statistics of rules 650 to 652, named by strings 700 to 702) and a table of the picked
''' regime's statistic by round, the last rounds that fit and the total. With fog of war or shroud
''' and rule 313 off, only the regime whose turn it is shows its figures.
''' </summary>
Public Class StatsWindowClass
    Inherits WindowClass

    Private ListId As Integer
    Private BackId As Integer
    Private RegList As ListSubPartClass
    ''' <summary>
    ''' Kind buttons: their ids and kinds (0 production, 1 kills, 2 losses, 3 present, 4 to 6 the
    ''' extra statistics).
    ''' </summary>
    Private KindId As New List(Of Integer)
    Private KindNr As New List(Of Integer)
    Public Regime As Integer
    Public Kind As Integer = 2
    ''' <summary>
    ''' The table shown: per row the name, the figure of each round shown, then the total. The first
    ''' row is the header.
    ''' </summary>
    Public Table As New List(Of String())
    Private Const MaxRounds As Integer = 10

    Public Sub New(ByRef tgame As GameClass)
        MyBase.New(tgame, 1024, 768, -1, -1, True, 160, True, "Statistics")
        Regime = Math.Max(0, game.Data.Turn)
        Dim l As New ListClass
        For i As Integer = 0 To game.Data.RegimeCounter
            l.add(game.Data.RegimeObj(i).Name, i)
        Next
        RegList = New ListSubPartClass(l, 10, 200, Regime, game, False, "Regime", True, True, 0, False, 50, True, BackBitmap, 20, 50)
        ListId = AddSubPart(RegList, 20, 50, 200, 208, 0)
        Dim names As New List(Of String)(New String() {"Production", "Kills", "Losses", "Present"})
        For i As Integer = 0 To 2
            If game.Data.RuleVar(650 + i) > 0 Then
                Dim s As String = game.Data.TempString(700 + i)
                If Len(s) = 0 Then s = "Extra statistic " & Trim(Str(i + 1))
                names.Add(s)
            Else
                names.Add("")
            End If
        Next
        Dim by As Integer = 280
        For i As Integer = 0 To 6
            If names(i) <> "" Then
                KindId.Add(AddSubPart(New TextButtonPartClass(names(i), 200, "Show " & LCase(names(i)) & " by round", BackBitmap, 20, by, False, False, 25), 20, by, 200, 25, 1))
                KindNr.Add(i)
                by = by + 30
            End If
        Next
        BackId = AddSubPart(New TextButtonPartClass("Back", 200, "Back to the play screen", BackBitmap, 20, 710, False, False, 35), 20, 710, 200, 35, 1)
        DoRefresh()
    End Sub

    ''' <summary>
    ''' Figure of the statistic kind for row nr in round r of the picked regime (0 beyond the table).
    ''' </summary>
    Private Function Figure(ByVal nr As Integer, ByVal r As Integer) As Integer
        Dim a(,) As Integer
        With game.Data.RegimeObj(Regime)
            Select Case Kind
                Case 0 : a = .SProd
                Case 1 : a = .SKills
                Case 2 : a = .SLoss
                Case 3 : a = .SPresent
                Case Else
                    a = .ExtraStat
                    nr = Kind - 4
            End Select
        End With
        If nr > a.GetUpperBound(0) Or r > a.GetUpperBound(1) Then Return 0
        Return a(nr, r)
    End Function

    ''' <summary>
    ''' Builds the table: the rows that hold a figure (every extra statistic row), rounds from the
    ''' last MaxRounds up to the current round.
    ''' </summary>
    Private Sub MakeTable()
        Table.Clear()
        Dim first As Integer = Math.Max(1, game.Data.Round - MaxRounds + 1)
        Dim head As New List(Of String)
        head.Add("")
        For r As Integer = first To game.Data.Round
            head.Add("R" & Trim(Str(r)))
        Next
        head.Add("Total")
        Table.Add(head.ToArray())
        Dim last As Integer = game.Data.SFTypeCounter
        If Kind = 0 Then last = game.Data.ItemTypeCounter
        If Kind > 3 Then last = 0
        For nr As Integer = 0 To last
            Dim row As New List(Of String)
            Dim total As Integer = 0
            For r As Integer = 1 To game.Data.Round
                total = total + Figure(nr, r)
            Next
            If Kind = 0 Then row.Add(game.Data.ItemTypeObj(nr).Name)
            If Kind > 0 And Kind < 4 Then row.Add(game.Data.SFTypeObj(nr).Name)
            If Kind > 3 Then row.Add(game.Data.TempString(696 + Kind))
            For r As Integer = first To game.Data.Round
                row.Add(Trim(Str(Figure(nr, r))))
            Next
            row.Add(Trim(Str(total)))
            If total <> 0 Or Kind > 3 Then Table.Add(row.ToArray())
        Next
    End Sub

    Public Overrides Sub DoRefresh()
        NewBackGroundAndClearAll(OwnBitmap.Width, OwnBitmap.Height)
        Dim g As Graphics = Graphics.FromImage(OwnBitmap)
        Dim f As New Font("Arial", 13, FontStyle.Regular, GraphicsUnit.Pixel)
        Dim fb As New Font("Arial", 13, FontStyle.Bold, GraphicsUnit.Pixel)
        Dim kinds() As String = {"Production", "Kills", "Losses", "Troops present", game.Data.TempString(700), game.Data.TempString(701), game.Data.TempString(702)}
        DrawMod.DrawTextColoured(g, game.Data.RegimeObj(Regime).Name & ": " & kinds(Kind) & " by round", fb, 250, 50, Color.White)
        Table.Clear()
        If (game.Data.FOWOn Or game.Data.ShrowdOn) And game.Data.RuleVar(313) = 0 And Regime <> game.Data.Turn Then
            DrawMod.DrawTextColoured(g, "Hidden by the fog of war.", f, 250, 80, Color.White)
        Else
            MakeTable()
            For i As Integer = 0 To Table.Count - 1
                For c As Integer = 0 To Table(i).Length - 1
                    Dim x As Integer = 250
                    If c > 0 Then x = 420 + (c - 1) * 50
                    DrawMod.DrawTextColoured(g, Table(i)(c), If(i = 0, fb, f), x, 80 + i * 16, Color.White)
                Next
            Next
            If Table.Count = 1 Then DrawMod.DrawTextColoured(g, "Nothing recorded yet.", f, 250, 96, Color.White)
        End If
        g.Dispose()
    End Sub

    ''' <summary>
    ''' A regime picked in the list or a statistic picked shows its table; Back returns to the play
    ''' screen (3, 3).
    ''' </summary>
    Public Overrides Function HandleMouseClick(ByVal x As Integer, ByVal y As Integer, ByVal b As Integer) As WindowReturnClass
        Dim tempreturn As WindowReturnClass = MyBase.HandleMouseClick(x, y, b)
        For i As Integer = 0 To SubPartCounter
            If x > SubPartX(i) And x < SubPartX(i) + SubPartW(i) And y > SubPartY(i) And y < SubPartY(i) + SubPartH(i) Then
                If SubPartID(i) = BackId Then
                    tempreturn.AddCommand(3, 3)
                    Return tempreturn
                End If
                If SubPartID(i) = ListId Then Regime = RegList.GetSelect()
                If KindId.Contains(SubPartID(i)) Then Kind = KindNr(KindId.IndexOf(SubPartID(i)))
                DoRefresh()
                tempreturn.SetFlag(True)
            End If
        Next
        Return tempreturn
    End Function
End Class
