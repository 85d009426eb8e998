''' <summary>
''' The combat screen (5): the battle just fought (GameClass.TempCombat) with the attacking and the
''' defending troops, each line (a part of the battle; its unit may be gone) with what it brought
''' and what it lost, the rounds, the winner and
''' whether the hex changed hands. Back or Escape returns to the play screen (screen 3).
''' </summary>
Public Class CombatScreenClass
    Inherits PlainScreenClass

    Public Sub New(ByRef tgame As GameClass)
        MyBase.New(tgame, Nothing, "Combat", False, 800, 600, 3)
        Dim w As WindowClass = MainWindow()
        Dim g As Graphics = Graphics.FromImage(w.BackBitmap)
        DrawBattle(g)
        g.Dispose()
        g = Graphics.FromImage(w.OwnBitmap)
        DrawMod.DrawSimple(g, w.BackBitmap, 0, 0)
        g.Dispose()
    End Sub

    Private Sub DrawBattle(ByVal g As Graphics)
        Dim f As New Font("Arial", 13, FontStyle.Regular, GraphicsUnit.Pixel)
        Dim fb As New Font("Arial", 13, FontStyle.Bold, GraphicsUnit.Pixel)
        Dim c As CombatClass = Game.TempCombat
        If IsNothing(c) Then
            DrawMod.DrawTextColoured(g, "No battle was fought.", f, 20, 50, Color.White)
            Exit Sub
        End If
        Dim kind As String = "Attack"
        If c.AttackType = 2 Then kind = "Land attack"
        If c.AttackType = 11 Or c.AttackType = 13 Then kind = "Artillery strike"
        If c.AttackType = 12 Then kind = "Naval attack"
        If c.AttackType = 14 Or c.AttackType = 15 Or c.AttackType = 17 Then kind = "Air strike"
        DrawMod.DrawTextColoured(g, kind & " on hex " & Trim(Str(c.TargetX)) & "," & Trim(Str(c.TargetY)) & " by " & RegimeName(c.AttReg) & " against " & RegimeName(c.DefReg), fb, 20, 50, Color.White)
        Dim ty(1) As Integer
        DrawMod.DrawTextColoured(g, "Attackers", fb, 20, 80, Color.Yellow)
        DrawMod.DrawTextColoured(g, "Defenders", fb, 410, 80, Color.Yellow)
        ty(0) = 100
        ty(1) = 100
        For p As Integer = 0 To c.PartCounter
            Dim col As Integer = 1
            If c.PartAttacker(p) Then col = 0
            If ty(col) < 460 Then
                Dim s As String = Trim(Str(c.PartStartQty(p))) & " " & Game.Data.SFTypeObj(c.PartType(p)).Name & ", lost " & Trim(Str(c.PartKilled(p)))
                DrawMod.DrawTextColoured(g, s, f, 20 + col * 390, ty(col), Color.White)
                ty(col) += 16
            End If
        Next
        Dim result As String = "No battle was fought."
        If c.BattleFought Then
            result = "Rounds fought: " & Trim(Str(c.RoundsFought)) & ".  Winner: " & RegimeName(c.WinnerRegime) & ".  "
            If c.Conquered Then result &= "The hex was taken." Else result &= "The hex was not taken."
        End If
        DrawMod.DrawTextColoured(g, result, fb, 20, 490, Color.White)
    End Sub

    Private Function RegimeName(ByVal reg As Integer) As String
        If reg < 0 Or reg > Game.Data.RegimeCounter Then Return "nobody"
        Return Game.Data.RegimeObj(reg).Name
    End Function
End Class
