''' <summary>
''' Lower panel "Diplomacy": every other regime with its relation to the regime whose turn it is
''' (RegimeRel: 0 war, 1 peace, 2 alliance), and buttons that declare war on the picked regime,
''' make peace or make an alliance with it (ProcessingClass.DeclareWar, MakePeace, MakeAlliance).
''' The message the routine gives, or its refusal, is shown on the panel; the map is redrawn, as a
''' declaration of war can fight battles and take hexes.
''' </summary>
Public Class DipWindowClass
    Inherits PlainPanelWindowClass

    Private ListId As Integer
    Private WarId As Integer
    Private PeaceId As Integer
    Private AllyId As Integer
    Private RegList As ListSubPartClass
    ''' <summary>
    ''' The picked regime, -1 for none.
    ''' </summary>
    Public Selected As Integer = -1
    ''' <summary>
    ''' The last message or refusal, shown at the foot of the panel.
    ''' </summary>
    Public Message As String = ""

    Public Sub New(ByRef tgame As GameClass, ByVal screenbitmap As Bitmap, ByVal sx As Integer, ByVal sy As Integer)
        MyBase.New(tgame, "Diplomacy", screenbitmap, sx, sy)
        RegList = New ListSubPartClass(OtherRegimes(), 6, 300, 0, game, False, "Regimes", True, True, 0, True, 70, True, BackBitmap, 20, 40)
        ListId = AddSubPart(RegList, 20, 40, 300, 144, 0)
        WarId = AddSubPart(New TextButtonPartClass("Declare War", 130, "Declare war on the picked regime", BackBitmap, 350, 45, False, False, 25), 350, 45, 130, 25, 1)
        PeaceId = AddSubPart(New TextButtonPartClass("Make Peace", 130, "Make peace with the picked regime", BackBitmap, 490, 45, False, False, 25), 490, 45, 130, 25, 1)
        AllyId = AddSubPart(New TextButtonPartClass("Make Alliance", 130, "Make an alliance with the picked regime", BackBitmap, 630, 45, False, False, 25), 630, 45, 130, 25, 1)
        DoRefresh()
    End Sub

    Private Function OtherRegimes() As ListClass
        Dim l As New ListClass
        Dim rel() As String = {"war", "peace", "allied"}
        For i As Integer = 0 To game.Data.RegimeCounter
            If i <> game.Data.Turn Then
                Dim r As Integer = game.Data.RegimeObj(game.Data.Turn).RegimeRel(i)
                l.add(game.Data.RegimeObj(i).Name, i, If(r >= 0 And r <= 2, rel(r), Trim(Str(r))))
            End If
        Next
        Return l
    End Function

    Protected Overrides Sub DrawLines(ByVal g As Graphics, ByRef ty As Integer)
        If IsNothing(RegList) Then Exit Sub
        Dim l As ListClass = OtherRegimes()
        Dim row As Integer = -1
        For i As Integer = 0 To l.ListCount
            If l.ListData(i) = Selected Then row = i
        Next
        If row = -1 And l.ListCount > -1 Then row = 0
        If row > -1 Then Selected = l.ListData(row) Else Selected = -1
        RegList.Refresh(l, row)
        Dim f As New Font("Arial", 13, FontStyle.Regular, GraphicsUnit.Pixel)
        If Selected > -1 Then DrawMod.DrawTextColoured(g, "Picked: " & game.Data.RegimeObj(Selected).Name, f, 350, 85, Color.White)
        DrawMod.DrawTextColoured(g, Message, f, 350, 110, Color.Yellow)
    End Sub

    ''' <summary>
    ''' A pick in the list or one of the three buttons. After a relation change the map (4, 12) and,
    ''' with rule 808, the resource bar (4, 66) are drawn again.
    ''' </summary>
    Public Overrides Function HandleMouseClick(ByVal x As Integer, ByVal y As Integer, ByVal b As Integer) As WindowReturnClass
        Dim tempreturn As WindowReturnClass = MyBase.HandleMouseClick(x, y, b)
        If tempreturn.Counter > -1 Then Return tempreturn
        Dim id As Integer = ClickedPart(x, y)
        If id = ListId Then
            If OtherRegimes().ListCount > -1 Then Selected = RegList.GetSelect()
        ElseIf id = WarId Or id = PeaceId Or id = AllyId Then
            Dim reg As Integer = game.Data.Turn
            If Selected = -1 Then
                Message = "There is no other regime."
            ElseIf game.Data.RegimeObj(reg).DipBlock Or game.Data.RegimeObj(Selected).DipBlock Then
                Message = "Diplomacy between " & game.Data.RegimeObj(reg).Name & " and " & game.Data.RegimeObj(Selected).Name & " is blocked."
            Else
                Dim mess As Integer = game.Data.RegimeObj(reg).MessCounter
                Dim r As OrderResult
                If id = WarId Then
                    r = game.ProcessingObj.DeclareWar(reg, Selected)
                ElseIf id = PeaceId Then
                    r = game.ProcessingObj.MakePeace(reg, Selected)
                Else
                    r = game.ProcessingObj.MakeAlliance(reg, Selected)
                End If
                If Not r.OK Then
                    Message = r.ErrorString & "."
                Else
                    Message = ""
                    If game.Data.RegimeObj(reg).MessCounter > mess Then Message = game.Data.RegimeObj(reg).MessString(game.Data.RegimeObj(reg).MessCounter) & "."
                    If id = WarId And Len(r.ErrorString) > 0 Then Message = Message & " Battles fought: " & r.ErrorString & "."
                    game.EditObj.TempCoordList = New CoordList
                    tempreturn.AddCommand(4, 12)
                    If game.Data.RuleVar(808) <> 0 Then tempreturn.AddCommand(4, 66)
                End If
            End If
        Else
            Return tempreturn
        End If
        DoRefresh()
        tempreturn.SetFlag(True)
        Return tempreturn
    End Function
End Class
