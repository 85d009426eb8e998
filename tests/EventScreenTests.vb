Imports System.Reflection
Imports System.Windows.Forms

''' <summary>
''' The event screen (screen 7) that the turn loop opens for the messages a human regime's
''' start-of-turn events gave it, and the unit pick of an action card (pop-up 3), driven through
''' Form1 from the first screen and the play screen.
''' </summary>
Public Class EventScreenTests
    ' ---------------------------------------------------------------- helpers

    ''' <summary>
    ''' Appends an execute line of type id to event e, its arguments plain numbers (kind 4).
    ''' </summary>
    Private Shared Function Exec(ByVal data As DataClass, ByVal e As Integer, ByVal id As Integer, ByVal ParamArray args() As Integer) As CommandClass
        With data.EventObj(e)
            .CommandCounter += 1
            ReDim Preserve .CommandList(.CommandCounter)
            .CommandList(.CommandCounter) = New CommandClass(0)
            .CommandList(.CommandCounter).type = 3
            .CommandList(.CommandCounter).Data(0, 1) = CStr(id)
            For k As Integer = 0 To args.Length - 1
                .CommandList(.CommandCounter).Data(0, 4 + 3 * k) = "4"
                .CommandList(.CommandCounter).Data(0, 5 + 3 * k) = CStr(args(k))
            Next
            Return .CommandList(.CommandCounter)
        End With
    End Function

    ''' <summary>
    ''' TwoRegimes (no event after moves and battles) with an event checked at the start of every
    ''' turn that gives Blue (regime 0) two messages: the first with a sound and the scenario's
    ''' event picture 0 (its file is missing) behind and in front.
    ''' </summary>
    Private Shared Function MessageGame() As GameClass
        Dim game As GameClass = TestGame.TwoRegimes()
        Dim data As DataClass = game.Data
        data.RuleVar(843) = 0
        data.AddEventPic("events/missing.png")
        data.AddEvent()
        data.EventObj(0).CheckMode = 1
        Exec(data, 0, 89).DataString = "horn.wav"
        Exec(data, 0, 2, 0, -1, 0, 0).DataString = "War has come"
        Exec(data, 0, 2, 0, -1, -1, -1).DataString = "Hold the line"
        Return game
    End Function

    ''' <summary>
    ''' The text of the first text area of screen s's first window (what it shows).
    ''' </summary>
    Private Shared Function ShownText(ByVal s As ScreenClass) As String
        Dim w As WindowClass = s.WindowList(0)
        For i As Integer = 0 To w.SubPartCounter
            If TypeOf w.SubPartList(i) Is TextAreaClass2 Then Return CStr(GetType(TextAreaClass2).GetField("OwnText", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(w.SubPartList(i)))
        Next
        Return ""
    End Function

    ''' <summary>
    ''' Screen point of hex hx,hy on the map of the pop-up pop (found with the map's own ClickMap).
    ''' </summary>
    Private Shared Function PopUpHexPoint(ByVal pop As ScreenClass, ByVal hx As Integer, ByVal hy As Integer) As Point
        Dim w As WindowClass = pop.WindowList(0)
        For i As Integer = 0 To w.SubPartCounter
            If TypeOf w.SubPartList(i) Is MapPartClass Then
                For y As Integer = 0 To w.SubPartH(i) - 1 Step 4
                    For x As Integer = 0 To w.SubPartW(i) - 1 Step 4
                        Dim c As Coordinate = w.SubPartList(i).ClickMap(x, y)
                        If c.onmap And c.x = hx And c.y = hy Then Return New Point(pop.WindowX(0) + w.SubPartX(i) + x + 8, pop.WindowY(0) + w.SubPartY(i) + y + 8)
                    Next
                Next
            End If
        Next
        Return New Point(-1, -1)
    End Function

    ''' <summary>
    ''' TwoRegimes with Blue's HQ (unit 2) at 1,1, led by officer 0 who holds card 0, and a second
    ''' Blue unit (3) at 1,5; Blue has 25 PP. Card 0 (10 PP) picks a unit: its pre-event (event
    ''' 0) marks units 0 and 3, its event (event 1) gives the picked unit (temp value 5) 10
    ''' experience.
    ''' </summary>
    Private Shared Function CardData() As DataClass
        Dim data As DataClass = TestGame.TwoRegimes().Data
        data.RuleVar(843) = 0
        Dim hq As Integer = TestGame.AddInfantry(data, 1, 1, 0, 5)
        data.UnitObj(hq).IsHQ = True
        data.AddHistoricalUnit()
        data.HistoricalUnitObj(0).Name = "1st Army"
        data.HistoricalUnitObj(0).CommanderName = "General Smith"
        data.HistoricalUnitObj(0).CommanderSpriteID = 0
        data.HistoricalUnitObj(0).HandCardCounter = 0
        data.HistoricalUnitObj(0).HandCard(0) = 0
        data.UnitObj(hq).Historical = 0
        data.UnitObj(0).HQ = hq
        TestGame.AddInfantry(data, 1, 5, 0, 5)
        data.AddEvent()
        Exec(data, 0, 102, 0)
        Exec(data, 0, 102, 3)
        data.AddEvent()
        Dim c As CommandClass = Exec(data, 1, 97, 0, 10, -1, -1)
        c.Data(0, 4) = "1"
        c.Data(0, 5) = "5"
        data.AddActionCard()
        With data.ActionCardObj(0)
            .Title = "Drill"
            .Text = "Train a unit."
            .PPCost = 10
            .PreExecuteEvent = 0
            .ExecuteEvent = 1
            .UnitSelect = True
        End With
        data.RegimeObj(0).ResPts = 25
        Return data
    End Function

    Private Shared Function Xp(ByVal data As DataClass, ByVal unr As Integer) As Integer
        Return data.SFObj(data.UnitObj(unr).SFList(0)).Xp
    End Function

    ' ---------------------------------------------------------------- 1. turn-start messages

    <Fact>
    Public Sub TurnStartMessagesAreShownOnTheEventScreenBeforeThePlayScreen()
        Dim data As DataClass = MessageGame().Data
        Dim f As PlayForm = StartedForm()
        Try
            Dim game As GameClass = GameOf(f)
            game.Data = data
            f.ClickAt(MenuButton(f.Screeny, 0))
            Assert.True(PumpUntil(Function() TypeOf f.Screeny Is EventScreenClass))
            Assert.Equal("War has come", ShownText(f.Screeny))
            Assert.Equal(game.AppPath & "sound/horn.wav", SoundMod.LastSong)
            f.ClickAt(PartPoint(Of WindowClass)(f.Screeny, "The next message"))
            Assert.IsType(Of EventScreenClass)(f.Screeny)
            Assert.Equal("Hold the line", ShownText(f.Screeny))
            f.ClickAt(PartPoint(Of WindowClass)(f.Screeny, "On to your turn"))
            Assert.IsType(Of PlayScreenClass)(f.Screeny)
            Assert.Equal(0, game.Data.Turn)
        Finally
            Finish(f)
        End Try
    End Sub

    ' ---------------------------------------------------------------- 2. a card that picks a unit

    <Fact>
    Public Sub UnitSelectCardIsPlayedOnTheUnitPickedOnTheMapAndCancelKeepsIt()
        Dim f As PlayForm = Playing(CardData())
        Try
            Dim game As GameClass = GameOf(f)
            Dim data As DataClass = game.Data
            Dim play As ScreenClass = f.Screeny
            f.ClickAt(HexPoint(play, 1, 1))
            Assert.Equal(2, game.EditObj.UnitSelected)
            ' The order bar's Details hides the HQ's officer tab; Details again brings it back.
            f.ClickAt(PartPoint(Of OrderWindowClass)(play, "Details"))
            Assert.Equal(New Point(-1, -1), PartPoint(Of PlayExtraWindowClass2)(play, "Click to play this actioncard"))
            f.ClickAt(PartPoint(Of OrderWindowClass)(play, "Details"))
            Dim pp As Integer = data.RegimeObj(0).ResPts
            ' The pre-event marks units 0 and 3; Cancel plays nothing and takes the marks off.
            f.ClickAt(PartPoint(Of PlayExtraWindowClass2)(play, "Click to play this actioncard"))
            Assert.IsType(Of MessagePopUpScreenClass)(f.Screeny)
            Assert.Equal(3, game.EditObj.PopupValue)
            Assert.True(data.UnitObj(0).TempUnitSelectable And data.UnitObj(3).TempUnitSelectable)
            Assert.False(data.UnitObj(1).TempUnitSelectable Or data.UnitObj(2).TempUnitSelectable)
            f.ClickAt(PartPoint(Of WindowClass)(f.Screeny, "Keep the card"))
            Assert.Same(play, f.Screeny)
            Assert.Equal(pp, data.RegimeObj(0).ResPts)
            Assert.Equal(0, data.HistoricalUnitObj(0).HandCardCounter)
            Assert.False(data.UnitObj(0).TempUnitSelectable)

            ' Again: unit 3 picked on the map (hex 1,5) and Select.
            f.ClickAt(PartPoint(Of PlayExtraWindowClass2)(play, "Click to play this actioncard"))
            Dim pop As ScreenClass = f.Screeny
            f.ClickAt(PopUpHexPoint(pop, 1, 5))
            f.ClickAt(PartPoint(Of WindowClass)(pop, "Play the card on Unit 3"))
            Assert.Same(play, f.Screeny)
            Assert.Equal(60, Xp(data, 3))
            Assert.Equal(50, Xp(data, 0))
            Assert.Equal(pp - 10, data.RegimeObj(0).ResPts)
            Assert.Equal(-1, data.HistoricalUnitObj(0).HandCardCounter)
            Assert.Equal(2, game.EditObj.UnitSelected)
            Assert.Equal(New Point(-1, -1), PartPoint(Of PlayExtraWindowClass2)(play, "Click to play this actioncard"))
        Finally
            Finish(f)
        End Try
    End Sub

    ' ---------------------------------------------------------------- rules and branches

    ''' <summary>
    ''' The event screen starts at the first message of the turn (older ones are not shown again),
    ''' and a human turn whose start gave no messages goes straight to the play screen.
    ''' </summary>
    <Fact>
    Public Sub OnlyTheTurnStartsMessagesAreShownAndATurnWithoutThemGoesToPlay()
        Dim game As GameClass = MessageGame()
        game.EventRelatedObj.ExecMessage(0, -1, -1, -1, "Old news")
        Dim form As New Form1()
        form.Timer1.Enabled = False
        Try
            Assert.Equal(7, New GameLoopScreenClass(game, form).HandleTimer().NewScreen)
            Assert.Equal(1, game.EditObj.FromMessage)
            Dim s As New EventScreenClass(game, form)
            Assert.Equal("War has come", ShownText(s))
            ' Red's turn: the event gives Blue two more messages, Red none.
            Assert.Equal(3, New GameLoopScreenClass(game, form).HandleTimer().NewScreen)
            Assert.Equal(1, game.Data.Turn)
            Assert.Equal(4, game.Data.RegimeObj(0).MessCounter)
        Finally
            form.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' A unit picked from the list is played on; a hex with no marked unit offers no Select; the
    ''' messages the card's event gives follow in the message pop-up, from the first of them. The
    ''' troop pop-up with no unit selected shows nothing rather than failing.
    ''' </summary>
    <Fact>
    Public Sub ListPickPlaysTheCardAndItsMessagesFollowAndTroopsWithoutAUnitShowNothing()
        Dim data As DataClass = CardData()
        Exec(data, 1, 2, 0, -1, -1, -1).DataString = "Drilled"
        Exec(data, 1, 2, 0, -1, -1, -1).DataString = "Ready"
        Dim f As PlayForm = Playing(data)
        Try
            Dim game As GameClass = GameOf(f)
            Dim play As ScreenClass = f.Screeny
            f.ClickAt(HexPoint(play, 1, 1))
            f.ClickAt(PartPoint(Of PlayExtraWindowClass2)(play, "Click to play this actioncard"))
            Dim pop As ScreenClass = f.Screeny
            ' Hex 1,5 picks unit 3; hex 2,5 (no marked unit) takes the pick and Select away.
            f.ClickAt(PopUpHexPoint(pop, 1, 5))
            Assert.NotEqual(New Point(-1, -1), PartPoint(Of WindowClass)(pop, "Play the card on Unit 3"))
            f.ClickAt(PopUpHexPoint(pop, 2, 5))
            Assert.Equal(New Point(-1, -1), PartPoint(Of WindowClass)(pop, "Play the card on Unit 3"))
            ' The list's first line (below its header) is unit 0.
            f.ClickAt(New Point(pop.WindowX(0) + 680, pop.WindowY(0) + 50 + 24))
            f.ClickAt(PartPoint(Of WindowClass)(pop, "Play the card on Unit 0"))
            Assert.Equal(60, Xp(data, 0))
            Assert.Equal(50, Xp(data, 3))
            Assert.IsType(Of MessagePopUpScreenClass)(f.Screeny)
            Assert.Same(play, f.StoredScreeny)
            Assert.Equal("Drilled", ShownText(f.Screeny))
            pop = f.Screeny
            f.ClickAt(New Point(pop.WindowX(0) + 405, pop.WindowY(0) + 557))
            Assert.Equal("Ready", ShownText(f.Screeny))
            f.ClickAt(New Point(pop.WindowX(0) + 405, pop.WindowY(0) + 557))
            Assert.Same(play, f.Screeny)

            game.EditObj.UnitSelected = -1
            game.EditObj.SFSelected = 0
            game.EditObj.PopupValue = 6
            Assert.Equal("", ShownText(New MessagePopUpScreenClass(game, f)))
        Finally
            Finish(f)
        End Try
    End Sub
End Class
