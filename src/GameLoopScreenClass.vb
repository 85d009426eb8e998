''' <summary>
''' The turn loop (screen 4). On its first timer tick it ends the turn of the regime whose turn it
''' is, moves Data.Turn to the next regime that does not sleep (a new Round when it wraps; round 1
''' with the first awake regime on a game not yet begun), runs that regime's start-of-turn routines
''' and hands the turn on: a human regime goes to the play screen (3), through the event screen (7)
''' when the start routines gave it messages; for an AI regime the AI runs
''' on Game.AIThread and the history screen (6) watches it and comes back here (command 3, 4) when
''' it is done. Data.InTurn is True from the start routines of a turn to its end, so a game loaded
''' between turns (InTurn False, as the autosave writes it) starts the turn of Data.Turn without
''' ending one.
''' </summary>
Public Class GameLoopScreenClass
    Inherits ScreenClass

    ''' <summary>
    ''' True while an AI started here plays with no history screen to watch it (there is not exactly
    ''' one human regime); the timer then waits here until the AI is done and goes on with the loop.
    ''' </summary>
    Private WaitForAI As Boolean
    ''' <summary>
    ''' The message number the turn regime's next message gets (MessCounter + 1) when StartTurn
    ''' began: the messages from it on are the ones the start routines gave.
    ''' </summary>
    Private FirstMessage As Integer

    Public Sub New(ByRef tgame As GameClass, ByVal tformref As Form1)
        MyBase.New(tgame, -1, tformref)
        DrawStatus("Processing turn...")
    End Sub

    ''' <summary>
    ''' The constructor Form1 uses when RuleVar(839) is 1; the loop is the same.
    ''' </summary>
    Public Sub New(ByRef tgame As GameClass, ByVal tformref As Form1, ByVal tflag As Boolean)
        Me.New(tgame, tformref)
    End Sub

    ''' <summary>
    ''' Writes the line s in the middle of the plain black background.
    ''' </summary>
    Private Sub DrawStatus(ByVal s As String)
        Dim g As Graphics = Graphics.FromImage(OwnBackground)
        g.Clear(Color.Black)
        Dim sz As SizeF = g.MeasureString(s, Game.GameFont1)
        DrawMod.DrawTextColoured(g, s, Game.GameFont1, CInt((Game.ScreenWidth - sz.Width) / 2), CInt((Game.ScreenHeight - sz.Height) / 2), Color.White)
        g.Dispose()
    End Sub

    ''' <summary>
    ''' Does the loop's work: see the class summary. Returns NewScreen 3 for a human regime (7, with
    ''' EditObj.FromMessage the first of them, when its start routines gave it messages), 6 for
    ''' an AI regime watched from the history screen, 1 when an event asked to quit the game, and
    ''' nothing (a repaint) while it waits for an unwatched AI.
    ''' </summary>
    Public Overrides Function HandleTimer() As ScreenReturnClass
        Dim sr As New ScreenReturnClass
        If WaitForAI Then
            If Game.AIRunning Or Game.AIThreadRunning Then Return sr
            WaitForAI = False
            If Game.Data.UseAI = 0 Then Game.AIObj.CloseAI()
            If Game.Data.UseAI = 1 Then Game.NewAIObj.CloseAI()
        End If

        NextTurn()
        ' An event of the new turn may ask for another scenario (ExecLoad); it is loaded and its
        ' turn started in its place.
        Do While Len(Game.Data.LoadGame) > 0
            Game.HandyFunctionsObj.LoadGameNow()
            NextTurn()
        Loop

        ' An event may end the game (ExecQuit): back to the first screen, as the quit buttons do.
        If Game.EditObj.DoQuit Then
            Game.Data = New DataClass(25, 25)
            Game.EditObj = New EditClass(Game.AppPath & "editobj.txt")
            Game.NewAIObj.LastRegime = -1
            Game.EditObj.ShowInitialMenu = True
            sr.NewScreen = 1
            Return sr
        End If

        If Game.Data.RegimeObj(Game.Data.Turn).AI Then
            StartAI()
            If Game.HandyFunctionsObj.GetHumanPlayers = 1 Then
                Game.EditObj.TempAIWatch = True
                sr.NewScreen = 6
                Return sr
            End If
            WaitForAI = True
            DrawStatus("AI playing: " & Game.Data.RegimeObj(Game.Data.Turn).Name)
            sr.flag = True
            Return sr
        End If
        ' A human plays with no order picked: the history screen's timer leaves its replay order
        ' (26) behind when it hands a watched AI turn back, and an order left pending at the end
        ' of the last turn leaves its target and attackers.
        OrderWindowClass.ClearOrder(Game)
        sr.NewScreen = 3
        If Game.Data.RegimeObj(Game.Data.Turn).MessCounter >= FirstMessage Then
            Game.EditObj.FromMessage = FirstMessage
            sr.NewScreen = 7
        End If
        Return sr
    End Function

    ''' <summary>
    ''' Ends the turn in progress, moves on to the next awake regime (or begins the game), saves when
    ''' AutoSave is set and starts the new turn.
    ''' </summary>
    Private Sub NextTurn()
        If Game.Data.Round = 0 Then
            BeginGame()
        ElseIf Game.Data.InTurn Then
            EndTurn()
            Dim r As Integer = NextAwakeRegime(Game.Data.Turn)
            If r <= Game.Data.Turn Then
                Game.Data.Round = Game.Data.Round + 1
                GrowStatistics(Game.Data)
            End If
            Game.Data.Turn = r
        End If
        ' Saved between turns (InTurn False), so loading the file starts this turn.
        If Game.Data.AutoSave Then
            Game.Data.serialize(Game.AppPath & "autosave" & DataClass.CONSTFILEEXTENSIONAUTOSAVE)
        End If
        StartTurn()
    End Sub

    ''' <summary>
    ''' The first regime after regime fromnr, wrapping past RegimeCounter to 0, that does not sleep;
    ''' fromnr itself when every other regime sleeps (and it is awake), 0 when all sleep.
    ''' </summary>
    Private Function NextAwakeRegime(ByVal fromnr As Integer) As Integer
        Dim r As Integer = fromnr
        For i As Integer = 0 To Game.Data.RegimeCounter
            r = r + 1
            If r > Game.Data.RegimeCounter Then r = 0
            If Game.Data.RegimeObj(r).Sleep = False Then Return r
        Next
        Return 0
    End Function

    ''' <summary>
    ''' Round 0 becomes round 1 with the first awake regime. Before that the start-of-game routines
    ''' run once: the models every regime gets (while Round is still 0, as AddSFType expects) and,
    ''' when peeking is allowed, each regime's memory of the whole map. Every regime's replay starts
    ''' from the map as it is now.
    ''' </summary>
    Private Sub BeginGame()
        Game.ProcessingObj.MakeInitialModels()
        For r As Integer = 0 To Game.Data.RegimeCounter
            If Game.Data.ShrowdPeek Then Game.ProcessingObj.SetInitialPeek(r)
            ResetHistory(r)
        Next
        Game.Data.Round = 1
        GrowStatistics(Game.Data)
        Game.Data.Turn = NextAwakeRegime(Game.Data.RegimeCounter)
    End Sub

    ''' <summary>
    ''' Ends the turn of the regime Data.Turn: its replay history starts again from the map as it is
    ''' now, so it will show what happens until its next turn.
    ''' </summary>
    Private Sub EndTurn()
        ResetHistory(Game.Data.Turn)
        Game.Data.InTurn = False
    End Sub

    ''' <summary>
    ''' The start-of-turn routines for the regime Data.Turn, in an order their comments allow:
    ''' recon before the ZOC conquest it feeds, AP penalties on the final ownership, the scenario's
    ''' events before the unit routines so what they add takes part in this turn, location repair
    ''' before production, production (which fills the HQs) before transport capacity and the
    ''' supply run, supply before ApToSf (which spends it and sets readiness, AP and SupplyConsume),
    ''' morale after readiness, training last of the unit routines as it clears UnitIsGiven that
    ''' supply and ApToSf read, reinforcement with the fresh AP and capacities, cards and auto
    ''' events, statistics and the winner check, then recon again and the production forecast for
    ''' the screens.
    ''' </summary>
    Private Sub StartTurn()
        Dim r As Integer = Game.Data.Turn
        FirstMessage = Game.Data.RegimeObj(r).MessCounter + 1
        With Game.ProcessingObj
            .SetInitialReconAndZOC(r)
            .IntialZOCConquestCheck(r)
            .InitialAPPenalty(r, True)
            Game.EventRelatedObj.DoCheckEvents(1)
            Game.EventRelatedObj.DoCheckEvents(2)
            Game.EventRelatedObj.DoCheckEvents(3)
            Game.EventRelatedObj.DoCheckEvents(4)
            .DoAutoRecoverLocations(r)
            .LocationProduction()
            .SetCapForUnitS()
            .DoSupplySystem()
            .ApToSf()
            .DoEntrench(r)
            .DoMorale(r)
            .DoTraining(r)
            .DoAutoReinforce()
            .DoDeckCards()
            .DoAutoEvents()
            .SetExtraStat(r)
            ' Troops present: each type's Qty over r's own units, counted as MakeInitialSFTypeModel counts them.
            For t As Integer = 0 To Game.Data.SFTypeCounter
                Game.Data.RegimeObj(r).SPresent(t, Game.Data.Round) = 0
            Next
            For u As Integer = 0 To Game.Data.UnitCounter
                If Game.Data.UnitObj(u).Regime = r And Game.Data.UnitObj(u).PreDef = -1 Then
                    For s As Integer = 0 To Game.Data.UnitObj(u).SFCount
                        Dim sf As SFClass = Game.Data.SFObj(Game.Data.UnitObj(u).SFList(s))
                        Game.Data.RegimeObj(r).SPresent(sf.Type, Game.Data.Round) += sf.Qty
                    Next
                End If
            Next
            .CheckForWinner()
            .SetInitialReconAndZOC(r)
            .LocationProductionPrognosis()
        End With
        Game.Data.InTurn = True
    End Sub

    ''' <summary>
    ''' Starts the AI turn of regime Data.Turn: InitAI plans it here, and ExecuteAI carries it out on
    ''' Game.AIThread, with AIRunning and AIThreadRunning set until it ends. InitAI clears AIRunning
    ''' when it ends, which the history window's timer takes (with AIThreadRunning still set) for an
    ''' AI thread that is done, and aborts; so InitAI runs before the thread starts. Every group
    ''' plays (TempAIGroup -1; the AI test form may have left one group picked).
    ''' </summary>
    Private Sub StartAI()
        Game.EditObj.TempAIGroup = -1
        Game.NewAIObj.InitAI()
        Game.AIRunning = True
        Game.AIThreadRunning = True
        Game.AIThread = New System.Threading.Thread(AddressOf RunAI)
        ' A background thread: an AI turn still running does not keep the program alive once it ends.
        Game.AIThread.IsBackground = True
        Game.AIThread.Start()
    End Sub

    ''' <summary>
    ''' The AI thread: ExecuteAI carries out the turn InitAI planned; when InitAI stopped before
    ''' planning (the regime is played through its UberRegime) LastRegime is not this regime and
    ''' nothing is executed.
    ''' </summary>
    Private Sub RunAI()
        If Game.NewAIObj.LastRegime = Game.Data.Turn Then Game.NewAIObj.ExecuteAI()
        Game.AIRunning = False
        Game.AIThreadRunning = False
    End Sub

    ''' <summary>
    ''' Grows every regime's per-round statistics to Round + 1 (and to the current item and
    ''' subformation type counts) where they are smaller, keeping what they hold.
    ''' </summary>
    Friend Shared Sub GrowStatistics(ByVal data As DataClass)
        For r As Integer = 0 To data.RegimeCounter
            With data.RegimeObj(r)
                .SProd = GrowStat(.SProd, data.ItemTypeCounter, data.Round + 1)
                .SKills = GrowStat(.SKills, data.SFTypeCounter, data.Round + 1)
                .SLoss = GrowStat(.SLoss, data.SFTypeCounter, data.Round + 1)
                .SPresent = GrowStat(.SPresent, data.SFTypeCounter, data.Round + 1)
                .ExtraStat = GrowStat(.ExtraStat, 2, data.Round + 1)
                ' Per type, not per round; AddSFType copies SASKilled with SKills's rows.
                If .SASKilled.GetUpperBound(0) < data.SFTypeCounter Then ReDim Preserve .SASKilled(data.SFTypeCounter)
            End With
        Next
    End Sub

    ''' <summary>
    ''' The table a (row, round) with at least rows + 1 rows and rounds + 1 rounds, a itself when it
    ''' is big enough.
    ''' </summary>
    Private Shared Function GrowStat(ByVal a As Integer(,), ByVal rows As Integer, ByVal rounds As Integer) As Integer(,)
        If a.GetUpperBound(0) >= rows And a.GetUpperBound(1) >= rounds Then Return a
        Dim b(Math.Max(rows, a.GetUpperBound(0)), Math.Max(rounds, a.GetUpperBound(1))) As Integer
        For i As Integer = 0 To a.GetUpperBound(0)
            For j As Integer = 0 To a.GetUpperBound(1)
                b(i, j) = a(i, j)
            Next
        Next
        Return b
    End Function

    ''' <summary>
    ''' Starts regime regnr's replay again: no steps, and the map as it is now as the starting
    ''' situation, recorded as HistoryAddHex records a hex (hexes regnr cannot see get owner -2 and
    ''' no troops when FOW is on).
    ''' </summary>
    Private Sub ResetHistory(ByVal regnr As Integer)
        Dim i, u, top, force, sft, best, pow As Integer
        Dim hx As HexClass
        With Game.Data.RegimeObj(regnr)
            .HistoryStepCounter = -1
            ReDim .HistoryStep(0)
            ReDim .HistoryForce(Game.Data.MapCounter)
            ReDim .HistorySFType(Game.Data.MapCounter)
            ReDim .HistoryOwner(Game.Data.MapCounter)
            ReDim .HistoryHis(Game.Data.MapCounter)
            ReDim .HistoryDepth(Game.Data.MapCounter)
            For m As Integer = 0 To Game.Data.MapCounter
                .HistoryForce(m) = New MapMatrix2(Game.Data.MapObj(m).MapWidth, Game.Data.MapObj(m).MapHeight)
                .HistorySFType(m) = New MapMatrix2(Game.Data.MapObj(m).MapWidth, Game.Data.MapObj(m).MapHeight)
                .HistoryOwner(m) = New MapMatrix2(Game.Data.MapObj(m).MapWidth, Game.Data.MapObj(m).MapHeight)
                .HistoryHis(m) = New MapMatrix2(Game.Data.MapObj(m).MapWidth, Game.Data.MapObj(m).MapHeight)
                .HistoryDepth(m) = New MapMatrix2(Game.Data.MapObj(m).MapWidth, Game.Data.MapObj(m).MapHeight)
                For x As Integer = 0 To Game.Data.MapObj(m).MapWidth
                    For y As Integer = 0 To Game.Data.MapObj(m).MapHeight
                        hx = Game.Data.MapObj(m).HexObj(x, y)
                        If Game.Data.FOWOn = False Or hx.Regime = regnr Or hx.SeeNow(regnr) > 0 Then
                            top = -1
                            If hx.UnitCounter > -1 Then top = hx.UnitList(0)
                            force = -1
                            sft = -1
                            If top > -1 Then
                                force = 0
                                For i = 0 To hx.UnitCounter
                                    force += Game.HandyFunctionsObj.GetPower(hx.UnitList(i), regnr, False, False, True, -1, True, False)
                                Next
                                best = -1
                                For i = 0 To Game.Data.UnitObj(top).SFCount
                                    u = Game.Data.UnitObj(top).SFList(i)
                                    pow = Game.Data.SFObj(u).Qty * Game.Data.SFTypeObj(Game.Data.SFObj(u).Type).PowerPts
                                    If pow > best Then
                                        best = pow
                                        sft = Game.Data.SFObj(u).Type
                                    End If
                                Next
                                .HistoryHis(m).Value(x, y) = Game.Data.UnitObj(top).Historical
                                .HistoryDepth(m).Value(x, y) = hx.UnitCounter + 1
                            Else
                                .HistoryHis(m).Value(x, y) = -1
                            End If
                            .HistoryOwner(m).Value(x, y) = hx.Regime
                            .HistoryForce(m).Value(x, y) = force
                            .HistorySFType(m).Value(x, y) = sft
                        Else
                            .HistoryOwner(m).Value(x, y) = -2
                            .HistoryForce(m).Value(x, y) = -1
                            .HistorySFType(m).Value(x, y) = -1
                            .HistoryHis(m).Value(x, y) = -1
                        End If
                    Next
                Next
            Next
        End With
    End Sub
End Class
