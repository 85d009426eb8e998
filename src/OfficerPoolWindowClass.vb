''' <summary>
''' Lower panel "Officer Pool": the officers in the pool of the regime whose turn it is, and the
''' officer of the selected HQ. Give / Swap hands the picked pool officer to the HQ, or swaps him
''' with the HQ's officer (ProcessingClass.SwapOfficer, which charges the officers' PP from round 1
''' on); Recruit adds a new officer from the regime's officer list to the pool
''' (ProcessingClass.RecruitOfficer, paid with rule 345's PP). Refusals and results are shown on
''' the panel.
''' </summary>
Public Class OfficerPoolWindowClass
    Inherits PlainPanelWindowClass

    Private ListId As Integer
    Private SwapId As Integer
    Private RecruitId As Integer
    Private PoolList As ListSubPartClass
    ''' <summary>
    ''' The picked pool officer (a HistoricalUnitObj index), -1 for none.
    ''' </summary>
    Public Selected As Integer = -1
    ''' <summary>
    ''' The last refusal or result, shown at the foot of the panel.
    ''' </summary>
    Public Message As String = ""

    Public Sub New(ByRef tgame As GameClass, ByVal screenbitmap As Bitmap, ByVal sx As Integer, ByVal sy As Integer)
        MyBase.New(tgame, "Officer Pool", screenbitmap, sx, sy)
        PoolList = New ListSubPartClass(PoolOfficers(), 6, 300, 0, game, False, "Officers in the pool", True, True, 0, True, 60, True, BackBitmap, 20, 40)
        ListId = AddSubPart(PoolList, 20, 40, 300, 144, 0)
        SwapId = AddSubPart(New TextButtonPartClass("Give / Swap", 120, "Give the picked officer to the HQ, or swap him with its officer", BackBitmap, 350, 160, False, False, 25), 350, 160, 120, 25, 1)
        RecruitId = AddSubPart(New TextButtonPartClass("Recruit", 120, "Recruit a new officer into the pool", BackBitmap, 480, 160, False, False, 25), 480, 160, 120, 25, 1)
        DoRefresh()
    End Sub

    ''' <summary>
    ''' The named officers in the pool of the regime whose turn it is, with their PP.
    ''' </summary>
    Private Function PoolOfficers() As ListClass
        Dim l As New ListClass
        For i As Integer = 0 To game.Data.HistoricalUnitCounter
            With game.Data.HistoricalUnitObj(i)
                If .Pool And .TempRegime = game.Data.Turn And Len(.CommanderName) > 0 Then l.add(.CommanderName, i, "PP " & Trim(Str(.PP)))
            End With
        Next
        Return l
    End Function

    ''' <summary>
    ''' The selected unit when it is an HQ of the regime whose turn it is, else -1.
    ''' </summary>
    Private Function SelectedHQ() As Integer
        Dim unr As Integer = game.EditObj.UnitSelected
        If unr < 0 Or unr > game.Data.UnitCounter Then Return -1
        If Not game.Data.UnitObj(unr).IsHQ Or game.Data.UnitObj(unr).Regime <> game.Data.Turn Then Return -1
        Return unr
    End Function

    Private Function Describe(ByVal his As Integer) As String
        With game.Data.HistoricalUnitObj(his)
            Return .CommanderName & " (PP " & Trim(Str(.PP)) & ", staff " & Trim(Str(.StaffSize)) & ", combat " & Trim(Str(.CombatMod)) & ", morale " & Trim(Str(.MoraleMod)) & ")"
        End With
    End Function

    Protected Overrides Sub DrawLines(ByVal g As Graphics, ByRef ty As Integer)
        If IsNothing(PoolList) Then Exit Sub
        Dim l As ListClass = PoolOfficers()
        Dim row As Integer = -1
        For i As Integer = 0 To l.ListCount
            If l.ListData(i) = Selected Then row = i
        Next
        If row = -1 Then
            Selected = -1
            If l.ListCount > -1 Then row = 0 : Selected = l.ListData(0)
        End If
        PoolList.Refresh(l, row)
        Dim f As New Font("Arial", 13, FontStyle.Regular, GraphicsUnit.Pixel)
        Dim s As String
        Dim unr As Integer = SelectedHQ()
        If unr = -1 Then
            s = "No HQ of yours selected."
        ElseIf game.Data.UnitObj(unr).Historical > -1 AndAlso Len(game.Data.HistoricalUnitObj(game.Data.UnitObj(unr).Historical).CommanderName) > 0 Then
            s = "HQ " & game.Data.UnitObj(unr).Name & ": " & Describe(game.Data.UnitObj(unr).Historical)
        Else
            s = "HQ " & game.Data.UnitObj(unr).Name & ": no officer"
        End If
        DrawMod.DrawTextColoured(g, s, f, 350, 45, Color.White)
        If Selected > -1 Then s = "Picked: " & Describe(Selected) Else s = "No officer in the pool."
        DrawMod.DrawTextColoured(g, s, f, 350, 65, Color.White)
        s = "PP: " & Trim(Str(game.Data.RegimeObj(game.Data.Turn).ResPts)) & "   A recruit costs " & Trim(Str(RecruitCost())) & " PP."
        DrawMod.DrawTextColoured(g, s, f, 350, 85, Color.White)
        DrawMod.DrawTextColoured(g, Message, f, 350, 125, Color.Yellow)
    End Sub

    Private Function RecruitCost() As Integer
        If game.Data.Round > 0 Then Return game.Data.RuleVar(345)
        Return 0
    End Function

    ''' <summary>
    ''' A pick in the list, Give / Swap or Recruit; the panel is drawn again and, with the resource
    ''' bar on (rule 808), the bar too (4, 66).
    ''' </summary>
    Public Overrides Function HandleMouseClick(ByVal x As Integer, ByVal y As Integer, ByVal b As Integer) As WindowReturnClass
        Dim tempreturn As WindowReturnClass = MyBase.HandleMouseClick(x, y, b)
        If tempreturn.Counter > -1 Then Return tempreturn
        Dim id As Integer = ClickedPart(x, y)
        If id = ListId Then
            If PoolOfficers().ListCount > -1 Then Selected = PoolList.GetSelect()
        ElseIf id = SwapId Then
            GiveOrSwap()
        ElseIf id = RecruitId Then
            Recruit()
        Else
            Return tempreturn
        End If
        If game.Data.RuleVar(808) <> 0 Then tempreturn.AddCommand(4, 66)
        DoRefresh()
        tempreturn.SetFlag(True)
        Return tempreturn
    End Function

    Private Sub GiveOrSwap()
        Dim unr As Integer = SelectedHQ()
        If unr = -1 Then
            Message = "Select one of your HQs on the map first."
            Exit Sub
        End If
        If Selected = -1 Then
            Message = "There is no officer in the pool to give."
            Exit Sub
        End If
        Dim his1 As Integer = game.Data.UnitObj(unr).Historical
        Dim cost As Integer = 0
        If game.Data.Round > 0 Then
            If his1 > -1 AndAlso game.Data.HistoricalUnitObj(his1).PP < 0 Then cost += Math.Abs(game.Data.HistoricalUnitObj(his1).PP)
            If game.Data.HistoricalUnitObj(Selected).PP > 0 Then cost += game.Data.HistoricalUnitObj(Selected).PP
        End If
        If cost > game.Data.RegimeObj(game.Data.Turn).ResPts Then
            Message = "Not enough PP: " & Trim(Str(cost)) & " needed."
            Exit Sub
        End If
        Dim name As String = game.Data.HistoricalUnitObj(Selected).CommanderName
        game.ProcessingObj.SwapOfficer(game.Data.Turn, his1, Selected, unr)
        Message = name & " now leads " & game.Data.UnitObj(unr).Name & " (" & Trim(Str(cost)) & " PP)."
    End Sub

    Private Sub Recruit()
        Dim cost As Integer = RecruitCost()
        If game.HandyFunctionsObj.GetStringListByID(game.Data.RegimeObj(game.Data.Turn).OfficerPool) = -1 Then
            Message = "Your regime has no officer list to recruit from."
            Exit Sub
        End If
        If cost > game.Data.RegimeObj(game.Data.Turn).ResPts Then
            Message = "Not enough PP: " & Trim(Str(cost)) & " needed."
            Exit Sub
        End If
        Dim n As Integer = game.Data.HistoricalUnitCounter
        game.ProcessingObj.RecruitOfficer(game.Data.Turn, True)
        If game.Data.HistoricalUnitCounter > n Then
            Selected = game.Data.HistoricalUnitCounter
            Message = "Recruited " & game.Data.HistoricalUnitObj(Selected).CommanderName & " (" & Trim(Str(cost)) & " PP)."
        Else
            Message = "The officer list gave no officer."
        End If
    End Sub
End Class
